' Base for document-library items that also records the item's folder relative to the library
' root, taken from the FileDirRef field.
Namespace Document
Public MustInherit Class DocumentItemBase
   Inherits List.ListItemBase
   Implements IDocumentItemBase

   Protected Sub New(documentLibraryDefinition As DocumentLibraryDefinition)
      MyBase.New(documentLibraryDefinition)
   End Sub

   Protected Sub New(listItem As Microsoft.SharePoint.Client.ListItem, rootFolderServerRelativeUrl As String, documentLibraryDefinition As DocumentLibraryDefinition, setCustomValues As Boolean)
      MyBase.New(listItem, documentLibraryDefinition, setCustomValues)
      ' Example: root "/lib/Docs" and FileDirRef "/lib/Docs/Sub/Inner" give "Sub/Inner", and an
      ' item at the root gets an empty string.
      Me._folder = Me.SPListItem("FileDirRef").ToString().Substring(rootFolderServerRelativeUrl.Length).TrimStart("/"c)
   End Sub

   Public ReadOnly Property Folder As String Implements IDocumentItemBase.Folder
      Get
         Return _folder
      End Get
   End Property
   Private _folder As String = Nothing
   Protected Sub SetFolder(value As String)
      MyBase.SetProperty(Me._folder, value, "Folder")
   End Sub
End Class

End Namespace
