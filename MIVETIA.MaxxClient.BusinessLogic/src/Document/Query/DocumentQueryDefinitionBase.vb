' Supplies the folder-related part of document-library queries: a choice item type for assignee
' lists, the selected folder, the recursion flag and the list of folders to choose from.
' InitializeChoiceItems replaces the folder choices each time it is called. When items are
' fetched, the hook OnGetListItemCollection runs first, then the selected folder, if any, is
' turned into a server-relative path for the base query.
Imports System.Collections.ObjectModel
Imports Microsoft.SharePoint.Client
Imports System.Threading.Tasks
Imports MIVETIA.MaxxClient.List
Imports MIVETIA.MaxxClient.Query

Namespace Document.Query
''' <summary>
''' Pairs a display value with an object GUID, and ToString returns the value so lists show it
''' directly.
''' </summary>
Public Class AssignedToChoiceItem
   Inherits ObjectBase
   Friend Sub New(value As String, objectId As Guid)
      Me._Value = value
      Me._ObjectId = objectId
   End Sub
   Public ReadOnly Property Value As String
   Public ReadOnly Property ObjectId As Guid
   Public Overrides Function ToString() As String
      Return Me.Value
   End Function
End Class
End Namespace

Namespace Document.Query
Public MustInherit Class DocumentQueryDefinitionBase
   Inherits QueryDefinitionBase
   Implements IDocumentQueryDefinitionBase


   Friend Sub New(documentLibrary As DocumentLibrary)
      Me.New(documentLibrary, customFieldParameters:=Nothing)
   End Sub
   Friend Sub New(documentLibrary As DocumentLibrary, customFieldParameters As CustomFieldParameters)
      MyBase.New(documentLibrary, customFieldParameters)
   End Sub


#Region "Folder"
   Public Property Folder As FolderItem Implements IDocumentQueryDefinitionBase.Folder
      Get
         Return Me._folder
      End Get
      Set(value As FolderItem)
         MyBase.SetProperty(Me._folder, value, "Folder")
      End Set
   End Property
   Private _folder As FolderItem = Nothing
#End Region

#Region "Recursive"
   Public Property Recursive As Boolean Implements IDocumentQueryDefinitionBase.Recursive
      Get
         Return Me._recursive
      End Get
      Set(value As Boolean)
         MyBase.SetProperty(Me._recursive, value, "Recursive")
      End Set
   End Property
   Private _recursive As Boolean = True

#End Region

#Region "FolderItems"
   Private ReadOnly FolderCollection As New ObservableCollection(Of FolderItem)

   ''' <summary>
   ''' Read-only view over FolderCollection that reflects each Clear and Add made by
   ''' InitializeChoiceItems.
   ''' </summary>
   Public ReadOnly Property FolderItems As ReadOnlyObservableCollection(Of FolderItem) = New ReadOnlyObservableCollection(Of FolderItem)(FolderCollection) Implements IDocumentQueryDefinitionBase.FolderItems
#End Region


   Public Overridable Overloads Sub InitializeChoiceItems(users As UserCollection, folderItems As IEnumerable(Of FolderItem))
      MyBase.InitializeChoiceItems(users)

      Me.FolderCollection.Clear()
      For Each folderItem In folderItems
         Me.FolderCollection.Add(folderItem)
      Next
   End Sub


   Protected Overridable Sub OnGetListItemCollection()

   End Sub

   Protected Overrides Function GetViewFieldNames(includeCustomFields As Boolean) As IEnumerable(Of String)
      Dim result = New List(Of String)(MyBase.GetViewFieldNames(includeCustomFields))
      ' DocumentItemBase reads FileDirRef to derive an item's folder, so it must be among the view
      ' fields.
      result.Add("FileDirRef")
      result.Add("FileRef")
      Return result
   End Function

#Region "GetListItemCollectionAsync"
   Protected Overrides Async Function GetListItemCollectionAsync() As Task(Of ListItemCollection)

      Me.OnGetListItemCollection()

      Dim folderName As String = Nothing
      ' The folder counts only when the Folder parameter is selected and a folder is set;
      ' otherwise Nothing is passed. Example: root "/lib/Docs" and name "\Sub\Inner" give
      ' "/lib/Docs/Sub/Inner".
      If Me.ParameterIsSelected("Folder") AndAlso Not Me.Folder Is Nothing Then
         folderName = String.Format("{0}/{1}",
                                    Me.List.RootFolderServerRelativeUrl,
                                    Me.Folder.Name.Replace("\", "/").TrimStart("/"c))
      End If

      Return Await Me.GetListItemCollectionAsync(folderName)

   End Function
#End Region

End Class

End Namespace
