' Lets a user browse the file system one folder at a time and store the chosen folder's path.
' Assigning SelectedDirectory rebuilds the Directories list and raises change notification, and a
' Nothing selection lists the logical drives instead. GoToHome, DirectoryBack and
' InitializeSelectedDirectory all navigate through that setter. DirectoryBeschreiben copies the
' selection's full path into DirectoryMIVETIAFakt. When listing fails, ExceptionIsThrown is raised
' and the view falls back to the parent folder or the drive list.
Imports System.IO
Imports System.Collections.ObjectModel

Namespace POS.Client
Public Class Directories
    Inherits ObjectBase

    Sub New()
    End Sub

    Private _strDirectoryMIVETIAFakt As String = String.Empty
    Public Property DirectoryMIVETIAFakt As String
        Get
            Return _strDirectoryMIVETIAFakt
        End Get
        Set(value As String)
            SetProperty(_strDirectoryMIVETIAFakt, value)
        End Set
    End Property

    Private _objSelectedDirectory As DirectoryInfo = Nothing
    Public Property SelectedDirectory As DirectoryInfo
        Get
            Return _objSelectedDirectory
        End Get
        Set(value As DirectoryInfo)
            ' The child list is rebuilt only when SetProperty returns True.
            If SetProperty(_objSelectedDirectory, value) Then
                _objDirectories = GetDirectories()

                ' Directories has no setter, so its change must be announced by hand after the
                ' backing field is replaced.
                OnPropertyChanged("Directories")
            End If
        End Set
    End Property

    Public Sub GoToHome()
        SelectedDirectory = Nothing
    End Sub

    Public Sub DirectoryBack()
        If SelectedDirectory Is Nothing Then Return

        ' At a drive root Parent is Nothing, so the selection stays on the root while the list
        ' switches to the drives.
        If SelectedDirectory.Parent IsNot Nothing Then
            SelectedDirectory = SelectedDirectory.Parent
        Else
            _objDirectories = GetLogicalDrives()
        End If
        OnPropertyChanged("Directories")
    End Sub

    Public Sub DirectoryBeschreiben(Abbrechen As Boolean)
        Try
            If Abbrechen Then
                DirectoryMIVETIAFakt = String.Empty
            Else
                If SelectedDirectory Is Nothing Then
                    DirectoryMIVETIAFakt = String.Empty
                Else
                    DirectoryMIVETIAFakt = SelectedDirectory.FullName
                End If

                ' Cancelling clears the path without error, but confirming with no selection
                ' throws.
                If String.IsNullOrEmpty(DirectoryMIVETIAFakt) Then Throw New Exception("Bitte wählen Sie einen Pfad aus!")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Event ExceptionIsThrown As EventHandler(Of EventArgs)

    Private Function GetDirectories() As ObservableCollection(Of DirectoryInfo)
        Try
            Dim observableDirectories As ObservableCollection(Of DirectoryInfo) = Nothing
            If SelectedDirectory IsNot Nothing Then
                ' Keeps subfolders that are not hidden, so a folder marked Hidden and Directory is
                ' dropped.
                observableDirectories = New ObservableCollection(Of DirectoryInfo)(SelectedDirectory.GetDirectories().Where(Function(a As DirectoryInfo) (a.Attributes.HasFlag(FileAttributes.Directory) = True Or a.Attributes.HasFlag(FileAttributes.ReadOnly) = True) AndAlso a.Attributes.HasFlag(FileAttributes.Hidden) = False))
            Else
                observableDirectories = New ObservableCollection(Of DirectoryInfo)
                observableDirectories = GetLogicalDrives()
            End If

            Return observableDirectories
        Catch ex As Exception
            ' DirectoryBack re-enters the setter for the parent folder, which refills
            ' _objDirectories before the return below reads it.
            RaiseEvent ExceptionIsThrown(Me, EventArgs.Empty)
            DirectoryBack()
        End Try
        Return _objDirectories
    End Function

    Private Function GetLogicalDrives() As ObservableCollection(Of DirectoryInfo)
        Dim observableDirectories As ObservableCollection(Of DirectoryInfo) = New ObservableCollection(Of DirectoryInfo)
        For Each item As String In Directory.GetLogicalDrives()
            Dim dirItem As DirectoryInfo = New DirectoryInfo(item)
            observableDirectories.Add(dirItem)
        Next

        Return observableDirectories
    End Function

    Private _objDirectories As ObservableCollection(Of DirectoryInfo) = Nothing
    Public ReadOnly Property Directories As ObservableCollection(Of DirectoryInfo)
        Get
            Return _objDirectories
        End Get
    End Property

    Public Sub InitializeSelectedDirectory()
        Try
            ' A stored path is restored through the setter; otherwise the list is filled once,
            ' from the current selection or from the drives.
            If Not String.IsNullOrEmpty(DirectoryMIVETIAFakt) Then
                SelectedDirectory = New DirectoryInfo(DirectoryMIVETIAFakt)
            ElseIf _objDirectories Is Nothing Then
                _objDirectories = GetDirectories()
            End If
        Catch ex As Exception
            RaiseEvent ExceptionIsThrown(Me, EventArgs.Empty)
            ' An unusable stored path ends here, with the drive list shown.
            _objDirectories = GetLogicalDrives()
            OnPropertyChanged("Directories")
        End Try
    End Sub

End Class
End Namespace
