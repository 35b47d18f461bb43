''' <summary>
''' Carries a keyword store request as three separate lists: changed keywords with their term GUIDs,
''' new names, and GUIDs to delete.
''' </summary>
Public Class StoreKeywordsRequestData

    Public Property ModifiedKeywords As IEnumerable(Of Keyword)
    Public Property NewKeywords As IEnumerable(Of String)
    Public Property DeleteKeywords As IEnumerable(Of Guid)

End Class

Public Class Keyword

    ''' <summary>
    ''' A Keyword built without setting values keeps Guid.Empty here and Nothing as its name.
    ''' </summary>
    Public Property TermGuid As Guid = Guid.Empty
    Public Property Name As String = Nothing

End Class
