' Kinds of list: none, a custom list or a document library.
Namespace List
	Public Enum ListType
        None
        CustomList
        DocumentLibrary
    End Enum
End Namespace
