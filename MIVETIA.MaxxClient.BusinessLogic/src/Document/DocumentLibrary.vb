' Wraps one SharePoint document library and holds its loaded documents, its folders and the choice
' lists (State, Priority, Belegart, Belegkreis, keywords) that feed document queries. Instances
' come only from CreateDocumentLibraryAsync. InitializeChoiceItemsAsync fills the choice lists
' from Caching.Cache and then hands them to DocumentQuery, and CreateQuery hands the same lists to
' each new query. Every collection is a private mutable list exposed through a read-only wrapper
' created once over it, so the lists are cleared and refilled in place, never replaced. The delete
' methods recycle items on the server first and drop them from the local collection only
' afterwards.
Imports Microsoft.SharePoint.Client

Imports MIVETIA.MaxxClient.Taxonomy
Imports MIVETIA.MaxxClient.List

Imports System.Threading.Tasks
Imports System.Collections.ObjectModel

Namespace Document
Partial Public Class DocumentLibrary
    Inherits ListBase

#Region "Constructor"

    ''' <summary>
    ''' Private, so callers must go through CreateDocumentLibraryAsync, which also awaits
    ''' InitializeAsync; the library's own query is bound to this instance here.
    ''' </summary>
    Private Sub New(ByVal libraryDefinition As DocumentLibraryDefinition)
        MyBase.New(libraryDefinition)

        Me._DocumentQuery = New Query.DocumentQueryDefinition(Me)

    End Sub

    ''' <summary>
    ''' The cast cannot fail for instances built here, because the only constructor takes a
    ''' DocumentLibraryDefinition.
    ''' </summary>
    Friend ReadOnly Property LibraryDefinition As DocumentLibraryDefinition
        Get
            Return CType(ListDefinition, DocumentLibraryDefinition)
        End Get
    End Property

#End Region

    Private _DocumentQuery As Query.DocumentQueryDefinition

    Public ReadOnly Property DocumentQuery As Query.DocumentQueryDefinition
        Get
            Return Me._DocumentQuery
        End Get
    End Property

    ''' <summary>
    ''' Stays Nothing until InitializeChoiceItemsAsync runs, so a query created before then receives
    ''' Nothing for users.
    ''' </summary>
    Private _userCollection As UserCollection = Nothing

    Public ReadOnly Property UserCollection As UserCollection
        Get
            Return Me._userCollection
        End Get
    End Property


    Private _DocumentItemsCollection As New ObservableCollection(Of DocumentItem)

    Private ReadOnly Property DocumentItemsCollection As ObservableCollection(Of DocumentItem)
        Get
            Return Me._DocumentItemsCollection
        End Get
    End Property

    ''' <summary>
    ''' Field initializers run in declaration order: this wrapper reads _DocumentItemsCollection
    ''' through the property, so that field must stay declared above it or the wrapper would get
    ''' Nothing and throw.
    ''' </summary>
    Private _DocumentItems As New ReadOnlyObservableCollection(Of DocumentItem)(DocumentItemsCollection)

    Public ReadOnly Property DocumentItems As ReadOnlyObservableCollection(Of DocumentItem)
        Get
            Return Me._DocumentItems
        End Get
    End Property

    Private ReadOnly StateChoiceItemsList As New List(Of String)
    Private _StateChoiceItems As New ReadOnlyCollection(Of String)(StateChoiceItemsList)

    Public ReadOnly Property StateChoiceItems As ReadOnlyCollection(Of String)
        Get
            Return Me._StateChoiceItems
        End Get
    End Property

    Private ReadOnly PriorityChoiceItemsList As New List(Of String)
    Private _PriorityChoiceItems As New ReadOnlyCollection(Of String)(PriorityChoiceItemsList)

    Public ReadOnly Property PriorityChoiceItems As ReadOnlyCollection(Of String)
        Get
            Return Me._PriorityChoiceItems
        End Get
    End Property

    Private ReadOnly BelegartChoiceItemsList As New List(Of ReferenceValue)
    Private _BelegartChoiceItems As New ReadOnlyCollection(Of ReferenceValue)(BelegartChoiceItemsList)

    Public ReadOnly Property BelegartChoiceItems As ReadOnlyCollection(Of ReferenceValue)
        Get
            Return Me._BelegartChoiceItems
        End Get
    End Property

    Private ReadOnly BelegkreisChoiceItemsList As New List(Of ReferenceValue)
    Private _BelegkreisChoiceItems As New ReadOnlyCollection(Of ReferenceValue)(BelegkreisChoiceItemsList)

    Public ReadOnly Property BelegkreisChoiceItems As ReadOnlyCollection(Of ReferenceValue)
        Get
            Return Me._BelegkreisChoiceItems
        End Get
    End Property

    Private _KeywordChoiceItemsList As New List(Of KeywordItem)

    Private ReadOnly Property KeywordChoiceItemsList As List(Of KeywordItem)
        Get
            Return Me._KeywordChoiceItemsList
        End Get
    End Property

    ''' <summary>
    ''' Same ordering rule as the document wrapper: _KeywordChoiceItemsList must be declared above
    ''' this line.
    ''' </summary>
    Private _KeywordChoiceItems As New ReadOnlyCollection(Of KeywordItem)(KeywordChoiceItemsList)

    Public ReadOnly Property KeywordChoiceItems As ReadOnlyCollection(Of KeywordItem)
        Get
            Return Me._KeywordChoiceItems
        End Get
    End Property

    Private _BelegkreisItemsList As New List(Of CustomListItem)

    Friend ReadOnly Property BelegkreisItemsList As List(Of CustomListItem)
        Get
            Return Me._BelegkreisItemsList
        End Get
    End Property

    ''' <summary>
    ''' Relies on _BelegkreisItemsList being initialized earlier in declaration order.
    ''' </summary>
    Private _BelegkreisItems As New ReadOnlyCollection(Of CustomListItem)(BelegkreisItemsList)

    Friend ReadOnly Property BelegkreisItems As ReadOnlyCollection(Of CustomListItem)
        Get
            Return Me._BelegkreisItems
        End Get
    End Property

    Public Sub ClearDocumentItems()
        Me.DocumentItemsCollection.Clear()
    End Sub

    ''' <summary>
    ''' Only removes the item from the local collection; nothing is changed on the server.
    ''' </summary>
    Public Sub RemoveDocument(ByVal item As DocumentItem)

        If Me.DocumentItemsCollection.Contains(item) Then Me.DocumentItemsCollection.Remove(item)

    End Sub

    ''' <summary>
    ''' The returned item is not added to DocumentItems by any of the CreateDocument overloads.
    ''' </summary>
    Public Function CreateDocument(ByVal fileName As String, ByVal content As Byte(), ByVal overwriteIfExists As Boolean) As DocumentItem

        Return New DocumentItem(New DocumentCreationItem(fileName, content, overwriteIfExists), Me)

    End Function

    Public Function CreateDocument(ByVal path As String, ByVal overwriteIfExists As Boolean) As DocumentItem

        Return New DocumentItem(New DocumentCreationItem(path, overwriteIfExists), Me)

    End Function

    Public Function CreateDocument(ByVal creationItem As DocumentCreationItem) As DocumentItem

        Return New DocumentItem(creationItem, Me)

    End Function

    ''' <summary>
    ''' The index must lie between 0 and Count, otherwise the collection throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Public Sub InsertDocumentItem(ByVal index As Integer, ByVal item As DocumentItem)

        Me.DocumentItemsCollection.Insert(index, item)

    End Sub

    Public Function IndexOfDocumentItem(ByVal item As DocumentItem) As Integer

        Return Me.DocumentItemsCollection.IndexOf(item)

    End Function

    Public Sub MoveDocumentItem(ByVal oldIndex As Integer, ByVal newIndex As Integer)

        Me.DocumentItemsCollection.Move(oldIndex, newIndex)

    End Sub

    ''' <summary>
    ''' Each call yields a separate query carrying the current choice lists; ExecuteQueryAsync still
    ''' uses only DocumentQuery.
    ''' </summary>
    Public Function CreateQuery() As Query.DocumentQueryDefinition

        Dim newDocumentQuery As New Query.DocumentQueryDefinition(Me)

        InitializeChoiceItemsQuery(newDocumentQuery)

        Return newDocumentQuery

    End Function

    Private Sub InitializeChoiceItemsQuery(ByVal query As Query.DocumentQueryDefinition)

        With query
            ' Belegart choices are passed as their Value strings and Belegkreis items as their
            ' Titles, while folders are passed as the live read-only collection.
            .InitializeChoiceItems(Me.UserCollection, _
                                   Me.FolderItems, _
                                   Me.StateChoiceItemsList, _
                                   Me.PriorityChoiceItemsList, _
                                   Me.BelegartChoiceItemsList.Select(Function(b) b.Value), _
                                   Me.BelegkreisItems.Select(Function(b) b.Title), _
                                   Me.KeywordChoiceItemsList)
        End With
    End Sub

    Private ReadOnly FolderCollection As New ObservableCollection(Of FolderItem)
    Private _FolderItems As New ReadOnlyObservableCollection(Of FolderItem)(FolderCollection)

    Public ReadOnly Property FolderItems As ReadOnlyObservableCollection(Of FolderItem)
        Get
            Return Me._FolderItems
        End Get
    End Property


    ''' <summary>
    ''' The new folder is not added to FolderItems.
    ''' </summary>
    Public Function CreateFolder() As FolderItem
        Return New FolderItem(Me.SPList, Me.LibraryDefinition)
    End Function

    Public Shared Async Function CreateDocumentLibraryAsync(ByVal libraryDefinition As DocumentLibraryDefinition) As Task(Of DocumentLibrary)

        Dim result As New DocumentLibrary(libraryDefinition)
        Await result.InitializeAsync()
        Return result

    End Function

    ''' <summary>
    ''' Every list is cleared and refilled in place, so wrappers already handed out show the new
    ''' contents. Belegkreis choice values are built from BelegkreisItems after that list is
    ''' refilled, so this order must be kept.
    ''' </summary>
    Public Async Function InitializeChoiceItemsAsync(ByVal users As UserCollection, ByVal keywords As IEnumerable(Of KeywordItem)) As Task

        Me.StateChoiceItemsList.Clear()
        Me.StateChoiceItemsList.AddRange(Await Caching.Cache.GetStateChoicesAsync(Me))

        Me.PriorityChoiceItemsList.Clear()
        Me.PriorityChoiceItemsList.AddRange(Await Caching.Cache.GetPriorityChoicesAsync(Me))

        Me.FolderCollection.Clear()
        For Each fi In Await Caching.Cache.GetFolderItemsAsync(Me)
            Me.FolderCollection.Add(fi)
        Next

        Me.BelegkreisItemsList.Clear()
        Me.BelegkreisItemsList.AddRange(Await Caching.Cache.GetBelegkreisItemsAsync(Me))

        Me.BelegkreisChoiceItemsList.Clear()
        If Me.BelegkreisItems.Count > 0 Then

            Dim fieldDef As FieldDefinition = Me.ListDefinition.GetFieldDefinitionByTitle("Belegkreis")
            Me.BelegkreisChoiceItemsList.AddRange(From be In Me.BelegkreisItems Select be.ToReferenceValue(fieldDef))

        End If

        ' Belegart items are fetched before the list is cleared, so the old entries stay in place
        ' while the cache call is awaited.
        Dim cks = Await Caching.Cache.GetBelegartItemsAsync(Me)
        Me.BelegartChoiceItemsList.Clear()
        If cks.Count > 0 Then

            Dim fieldDef = Me.ListDefinition.GetFieldDefinitionByTitle("Belegart")
            Me.BelegartChoiceItemsList.AddRange(From ba In cks Select ba.ToReferenceValue(fieldDef))

        End If

        Me.SetProperty(Me._userCollection, users, NameOf(UserCollection))

        Me.KeywordChoiceItemsList.Clear()
        Me.KeywordChoiceItemsList.AddRange(keywords)

        ' Runs last so DocumentQuery receives the complete lists, users and keywords included.
        Me.InitializeChoiceItemsQuery(Me.DocumentQuery)

    End Function

    Public Async Function DeleteDocumentAsync(ByVal item As DocumentItem) As Task

        ' If recycling throws, the item stays in the local collection.
        Await item.RecycleItemAsync()

        ' Zugehöriges Listenelement aus Cache entfernen
        If Me.DocumentItemsCollection.Contains(item) Then Me.DocumentItemsCollection.Remove(item)

    End Function

    Public Async Function DeleteDocumentsAsync(ByVal items As IEnumerable(Of DocumentItem)) As Task

        ' Materialized once so both loops see the same items, even if the source enumerable is
        ' lazy or changes.
        Dim itemsToRemove As List(Of DocumentItem) = items.ToList

        For Each di In itemsToRemove

            ' Each Recycle call is only queued on the context; the single ExecuteQueryAsync below
            ' sends all of them in one round trip.
            di.SPListItem.Recycle()

        Next

        Await Me.ListDefinition.Client.Context.ExecuteQueryAsync

        ' Local removal happens only after the batch succeeded; on failure the collection is left
        ' untouched.
        For Each di In itemsToRemove

            If Me.DocumentItemsCollection.Contains(di) Then Me.DocumentItemsCollection.Remove(di)

        Next

    End Function


    ''' <summary>
    ''' Needs no library instance: it finds the list by title and the item by its unique id.
    ''' </summary>
    Public Shared Async Function DownloadDocumentByUniqueIdAsync(ByVal client As ClientContext, ByVal documentLibraryName As String, _
                                                                 ByVal uniqueId As Guid, ByVal destination As System.IO.Stream) As Task

        Dim item As ListItem = client.Context.Web.Lists.GetByTitle(documentLibraryName).GetItemByUniqueId(uniqueId)
        Dim result As ClientResult(Of System.IO.Stream) = item.File.OpenBinaryStream

        ' The stream in result.Value is available only after this round trip.
        Await client.Context.ExecuteQueryAsync

        ' Bytes are written at the destination's current position, and the destination is left
        ' open.
        Await result.Value.CopyToAsync(destination)

    End Function

    ''' <summary>
    ''' Returns one entry per folder, keyed by folder Id, telling whether userName may edit it; for
    ''' folders with Ids 3 and 7, where only folder 3 is editable, the result is {3: True, 7:
    ''' False}.
    ''' </summary>
    Public Shared Async Function GetUserPermissions(ByVal client As ClientContext, ByVal documentLibraryName As String, ByVal userName As String) As Task(Of Dictionary(Of Integer, Boolean))

        ' Builds a full library, including its asynchronous initialization, only to list its
        ' folders.
        Dim library As DocumentLibrary = Await DocumentLibrary.CreateDocumentLibraryAsync(New DocumentLibraryDefinition(client, documentLibraryName))
        Dim rootFolder As Query.FolderQueryDefinition = New Query.FolderQueryDefinition(library)
        Dim result As IEnumerable(Of FolderItem) = Await rootFolder.GetFolderItemsAsync

        Dim spUser As User = client.Context.Web.EnsureUser(userName)
        client.Context.Load(spUser, Function(u) u.LoginName)

        ' Ensures the user and loads LoginName, which the per-folder calls below need.
        Await client.Context.ExecuteQueryAsync

        For Each fo In result

            fo.LoadUserPermissions(spUser.LoginName)

        Next

        ' GetUserEditPermissions is read only after this second round trip.
        Await client.Context.ExecuteQueryAsync

        Dim folderPermissionsDict As New Dictionary(Of Integer, Boolean)

        For Each fo In result

            ' Dictionary.Add throws if two folders share an Id.
            folderPermissionsDict.Add(fo.Id, fo.GetUserEditPermissions(spUser.LoginName))

        Next

        Return folderPermissionsDict

    End Function

End Class
End Namespace
