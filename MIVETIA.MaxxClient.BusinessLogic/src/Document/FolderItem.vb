' Represents a folder of a SharePoint document library, either created new from a list or loaded
' from an existing list item. A new folder is written through CreateNewSPListItem, which uses the
' list passed to the first constructor and the current Name as leaf name. Edit rights are looked
' up per user in two steps: LoadUserPermissions queues the request, and GetUserEditPermissions
' reads the result after the client context has run the query.
Imports Microsoft.SharePoint.Client


Namespace Document
Public Class FolderItem
   Inherits DocumentItemBase

   Friend Sub New(list As Microsoft.SharePoint.Client.List, documentLibraryDefinition As DocumentLibraryDefinition)
      MyBase.New(documentLibraryDefinition)
      Me._SPList = list
   End Sub
   Private ReadOnly Property SPList As Microsoft.SharePoint.Client.List = Nothing

   Private Sub New(listItem As ListItem, rootFolderServerRelativeUrl As String, documentLibraryDefinition As DocumentLibraryDefinition)
      MyBase.New(listItem, rootFolderServerRelativeUrl, documentLibraryDefinition, setCustomValues:=False)
      ' Loaded folders take their name from FileLeafRef, and custom values are not read for them.
      Me.Name = Me.SPListItem("FileLeafRef").ToString()
   End Sub

   Friend Shared Function FromSPListItem(listItem As ListItem, rootFolderServerRelativeUrl As String, documentLibraryDefinition As DocumentLibraryDefinition) As FolderItem
      Return New FolderItem(listItem, rootFolderServerRelativeUrl, documentLibraryDefinition)
   End Function

   Friend Overrides Function CreateNewSPListItem() As ListItem
      Dim parameters = New ListItemCreationInformation()
      parameters.UnderlyingObjectType = FileSystemObjectType.Folder
      parameters.LeafName = Me.Name
      Return Me.SPList.AddItem(parameters)
   End Function

   Private _name As String = Nothing
   Public Property Name As String
      Get
         Return Me._name
      End Get
      Set(value As String)
         ' The stored name is the sanitized form, so setting the same raw name again can still
         ' count as a change when sanitizing altered it.
         If Not String.Equals(Me._name, value) Then
            Me._name = FileNameHelper.GetValidFileName(value)
            Me.OnPropertyChanged("Name")
         End If
      End Set
   End Property

   Public Overrides Function ToString() As String
      Return Me.Name
   End Function

#Region "Permissions"
   Private ReadOnly Property UserPermissions As New Dictionary(Of String, ClientResult(Of BasePermissions))

   Friend Sub LoadUserPermissions(userName As String)
      If Not Me.UserPermissions.ContainsKey(userName) Then
         Me.UserPermissions.Add(userName, Me.SPListItem.GetUserEffectivePermissions(userName))
      End If
   End Sub

   Friend Function GetUserEditPermissions(userName As String) As Boolean
      If Not Me.UserPermissions.ContainsKey(userName) Then
         Throw New InvalidOperationException("User permissions not initialized.")
      End If
      Return Me.UserPermissions(userName).Value.Has(PermissionKind.EditListItems)
   End Function
#End Region
End Class
End Namespace
