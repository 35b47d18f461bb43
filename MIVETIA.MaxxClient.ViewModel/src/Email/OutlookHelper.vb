' Wraps the folder tree of a running Outlook instance for data binding and tracks which folder and
' mail the user has picked. OutlookHelper attaches to Outlook, reads the Deleted Items entry ID,
' and then builds one OutlookFolder per store; each folder recursively wraps its own subfolders at
' construction. A folder's mails are loaded only when RefreshEmailItems is called.
' SelectDefaultMailItem and GetReferenceEmails both work on SelectedFolder and SelectedEmailItem,
' so a folder must be selected and its mails refreshed before they can find anything.
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop


Namespace Email
Public Class OutlookFolder
    Inherits BindingObjectBase
    Private _folder As Outlook.Folder

    Friend Sub New(ByVal folder As Outlook.Folder, ByVal outlookHelper As OutlookHelper)
        Me.New(folder, Nothing, outlookHelper)
    End Sub

    ''' <summary>
    ''' Builds the whole subtree eagerly, so one call walks every descendant folder through COM. The
    ''' Deleted Items flag compares against the helper's stored entry ID, which must already be set
    ''' when this runs.
    ''' </summary>
    Friend Sub New(ByVal folder As Outlook.Folder, ByVal parentOutlookFolder As OutlookFolder, ByVal outlookHelper As OutlookHelper)
        Me._folder = folder
        Me._Name = folder.Name
        Me._Parent = parentOutlookFolder
        Me._EntryID = folder.EntryID
        If EntryID.Equals(outlookHelper.FolderDeletedItemsEntryID) Then Me._IsFolderDeletedItems = True
        Me._IsEmailFolder = (folder.DefaultItemType = Outlook.OlItemType.olMailItem)
        For Each subFolder As Outlook.Folder In folder.Folders
            Me.SubFoldersCollection.Add(New OutlookFolder(subFolder, Me, outlookHelper))
        Next
    End Sub

    Public Overrides Function ToString() As String
        Return Me.Name
    End Function

#Region "Properties"
    Private _Name As String
    Public ReadOnly Property Name As String
        Get
            Return Me._Name
        End Get
    End Property

    Private _Parent As OutlookFolder
    Public ReadOnly Property Parent As OutlookFolder
        Get
            Return Me._Parent
        End Get
    End Property

    Private _EntryID As String
    Public ReadOnly Property EntryID As String
        Get
            Return Me._EntryID
        End Get
    End Property

    Private _IsFolderDeletedItems As Boolean = False
    Public ReadOnly Property IsFolderDeletedItems As Boolean
        Get
            Return Me._IsFolderDeletedItems
        End Get
    End Property

    Private _IsEmailFolder As Boolean = False
    Public ReadOnly Property IsEmailFolder As Boolean
        Get
            Return Me._IsEmailFolder
        End Get
    End Property

    ''' <summary>
    ''' Joins the names from the root down with "/", for example root "Mailbox", child "Inbox",
    ''' grandchild "Projects" gives "Mailbox/Inbox/Projects".
    ''' </summary>
    Public ReadOnly Property FullName As String
        Get
            If Me.Parent Is Nothing Then
                Return Me.Name
            Else
                Return $"{Me.Parent.FullName}/{Me.Name}"
            End If
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Replaces the bound list with a fresh snapshot of the folder and then publishes the new count
    ''' through SetProperty, so bindings on EmailCount are notified.
    ''' </summary>
    Public Sub RefreshEmailItems()
        Me.EmailItemsCollection.Clear()
        For Each item In Me.GetEmailItems()
            Me.EmailItemsCollection.Add(item)
        Next
        Me.SetProperty(Me._emailCount, Me.EmailItemsCollection.Count, "EmailCount")
    End Sub

    ''' <summary>
    ''' Only items that cast to MailItem are kept; other item kinds in the folder are skipped
    ''' because TryCast yields Nothing for them. The result is sorted newest first by EmailDateTime.
    ''' </summary>
    Public Function GetEmailItems() As IEnumerable(Of EmailItem)
        Dim items As New List(Of EmailItem)

        For Each item As Object In Me._folder.Items.Cast(Of Object)()
            Dim mailItem = TryCast(item, Outlook.MailItem)
            If mailItem IsNot Nothing Then
                items.Add(New EmailItem(mailItem, Me))
            End If
        Next
        Return items.OrderByDescending(Function(i) i.EmailDateTime)
    End Function

#Region "SubFolder"
    ''' <summary>
    ''' The private collection must be declared before the read-only wrapper, because the wrapper's
    ''' initializer reads it and initializers run in declaration order. Consumers see changes but
    ''' cannot modify the list.
    ''' </summary>
    Private ReadOnly Property SubFoldersCollection As New ObjectModel.ObservableCollection(Of OutlookFolder)
    Public ReadOnly Property SubFolders As New ObjectModel.ReadOnlyObservableCollection(Of OutlookFolder)(Me.SubFoldersCollection)
#End Region

#Region "EmailItems"
    Private ReadOnly Property EmailItemsCollection As New ObjectModel.ObservableCollection(Of EmailItem)
    Public ReadOnly Property EmailItems As New ObjectModel.ReadOnlyObservableCollection(Of EmailItem)(Me.EmailItemsCollection)

    Private _emailCount As Integer = 0
    Public ReadOnly Property EmailCount As Integer
        Get
            Return Me._emailCount
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Lazy pre-order depth-first walk that yields each folder before all of its descendants.
    ''' </summary>
    Friend Shared Iterator Function GetAllFolderItems(ByVal folders As IEnumerable(Of OutlookFolder)) As IEnumerable(Of OutlookFolder)
        For Each folder In folders
            Yield folder
            For Each subFolder In GetAllFolderItems(folder.SubFolders)
                Yield subFolder
            Next
        Next
    End Function
End Class

Public Class OutlookHelper
    Inherits ObjectBase

    Public Sub New()
        Me.Initialize()
    End Sub

    ''' <summary>
    ''' Throws MIVETIAException when no process named OUTLOOK exists, so the constructor fails
    ''' rather than starting Outlook.
    ''' </summary>
    Private Sub Initialize()
        If Process.GetProcessesByName("OUTLOOK").Count > 0 Then
            ' Outlook runs once per user, so New attaches to the running instance (no COM here).
            Me.outlookApplication = New Outlook.Application()
        Else
            Throw New MIVETIAException("Hinzufügen nicht möglich, da Microsoft Outlook nicht geöffnet ist.")
        End If

        Dim [nameSpace] = Me.outlookApplication.GetNamespace("MAPI")
        ' Read before the tree is built, because each OutlookFolder constructor compares its entry
        ' ID against this value.
        Me._folderDeletedItemsEntryID = [nameSpace].GetDefaultFolder(Outlook.OlDefaultFolders.olFolderDeletedItems).EntryID
        For Each folder As Outlook.Folder In [nameSpace].Folders
            Me.RootElementsCollection.Add(New OutlookFolder(folder, Me))
        Next

        'Select current folder if selected
        If (Me.outlookApplication.ActiveExplorer() IsNot Nothing) Then
            If (Me.outlookApplication.ActiveExplorer().CurrentFolder.DefaultItemType = Outlook.OlItemType.olMailItem) Then
                Me.SelectedFolder = OutlookFolder.GetAllFolderItems(Me.RootElementsCollection).Where(Function(f) f.EntryID.Equals(Me.outlookApplication.ActiveExplorer().CurrentFolder.EntryID)).FirstOrDefault()
            End If
        End If
    End Sub

#Region "Properties"
    Private Property outlookApplication As Outlook.Application = Nothing
    Private _RootElementsCollection As New ObjectModel.ObservableCollection(Of OutlookFolder)
    Public ReadOnly Property RootElementsCollection As ObjectModel.ObservableCollection(Of OutlookFolder)
        Get
            Return Me._RootElementsCollection
        End Get
    End Property
    Public ReadOnly Property RootElements As New ObjectModel.ReadOnlyObservableCollection(Of OutlookFolder)(Me.RootElementsCollection)


    Private _selectedFolder As OutlookFolder
    Public Property SelectedFolder As OutlookFolder
        Get
            Return Me._selectedFolder
        End Get
        Set(value As OutlookFolder)
            ' When SetProperty returns True, the selected mail is cleared because it belonged to
            ' the previous folder.
            If Me.SetProperty(Me._selectedFolder, value, "SelectedFolder") Then
                'Reset
                Me.SelectedEmailItem = Nothing

            End If
        End Set
    End Property

    Private _selectedEmailItem As EmailItem
    Public Property SelectedEmailItem As EmailItem
        Get
            Return Me._selectedEmailItem
        End Get
        Set(value As EmailItem)
            Me.SetProperty(Me._selectedEmailItem, value, "SelectedEmailItem")
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Copies Outlook's first selected item into SelectedEmailItem, but only when the explorer
    ''' shows the same folder as SelectedFolder. It searches the already loaded EmailItems, so
    ''' RefreshEmailItems must run first, or the result is Nothing.
    ''' </summary>
    Public Sub SelectDefaultMailItem()
        If Me.outlookApplication.ActiveExplorer() IsNot Nothing Then
            If Me.outlookApplication.ActiveExplorer().CurrentFolder.EntryID.Equals(Me.SelectedFolder.EntryID) Then
                If Me.outlookApplication.ActiveExplorer().Selection.Count > 0 Then
                    ' Outlook selections are 1-based, so Item(1) is the first selected item.
                    Dim selectedMailItem = TryCast(outlookApplication.ActiveExplorer().Selection.Item(1), Outlook.MailItem)
                    If selectedMailItem IsNot Nothing Then
                        Me.SelectedEmailItem = Me.SelectedFolder.EmailItems.Where(Function(e) e.EntryID.Equals(selectedMailItem.EntryID)).FirstOrDefault()
                    End If
                End If
            End If
        End If
    End Sub

    Private _folderDeletedItemsEntryID As String
    Friend ReadOnly Property FolderDeletedItemsEntryID As String
        Get
            Return Me._folderDeletedItemsEntryID
        End Get
    End Property


    ''' <summary>
    ''' Returns an empty sequence unless both a folder and a mail are selected. Otherwise it returns
    ''' the mail's conversation items, with the Deleted Items entry ID passed along, sorted newest
    ''' first.
    ''' </summary>
    Public Function GetReferenceEmails() As IEnumerable(Of EmailItem)
        Dim result As New List(Of EmailItem)

        If Me.SelectedFolder IsNot Nothing Then
            If Me.SelectedEmailItem IsNot Nothing Then
                result.AddRange(Me.SelectedEmailItem.GetConversationItems(FolderDeletedItemsEntryID))
            End If
        End If

        Return result.OrderByDescending(Function(i) i.EmailDateTime)
    End Function

    ''' <summary>
    ''' Follows Parent links up to the folder that has no parent.
    ''' </summary>
    Private Function GetRootFolder(ByVal folder As OutlookFolder) As OutlookFolder
        Dim currentFolder = folder
        While (Not currentFolder.Parent Is Nothing)
            currentFolder = currentFolder.Parent
        End While
        Return currentFolder
    End Function

End Class
End Namespace
