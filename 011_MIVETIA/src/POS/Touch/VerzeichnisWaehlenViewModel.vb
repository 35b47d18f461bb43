' Backs the directory selection dialog and delegates navigation, selection and the final
' write-back to the client's Directories object. The constructor initialises the selected
' directory and shows a permission error whenever Directories raises ExceptionIsThrown. The
' commands then navigate, set the selection, and finish or cancel the dialog.
Imports System.IO

Namespace POS.Touch
Public Class VerzeichnisWaehlenViewModel
    Inherits POSViewModelBase

    Public Sub New(ByVal CurrentClient As Client.POSClientBase)
        MyBase.new(CurrentClient)
        Titel = "Bitte wählen Sie ein Verzeichnis"
        Client.Directories.InitializeSelectedDirectory()

        AddHandler Client.Directories.ExceptionIsThrown, Sub(sender As Object, e As EventArgs) UIFunctions.ShowMessageBoxError("Sie haben nicht die Berechtigung hier etwas zu speichern!")
    End Sub

    ''' <summary>
    ''' Called through SetVerzeichnisCommand with the DirectoryInfo picked in the view.
    ''' </summary>
    Private Sub SetVerzeichnis(ByVal Info As DirectoryInfo)
        Client.Directories.SelectedDirectory = Info
    End Sub

    Private Sub FertigDelegate()
        Try
            ' DirectoryBeschreiben gets False on finish and True on cancel, matching the flag
            ' passed to Close; if it throws, Close is skipped, the dialog stays open and the
            ' message is shown.
            Me.Client.Directories.DirectoryBeschreiben(False)
            Me.Close(False)
        Catch ex As Exception
            UIFunctions.ShowMessageBoxError(ex.Message)
        End Try
    End Sub

    Private Sub AbbrechenDelegate()
        Try
            Me.Client.Directories.DirectoryBeschreiben(True)
            Me.Close(True)
        Catch ex As Exception
            UIFunctions.ShowMessageBoxError(ex.Message)
        End Try
    End Sub

    Public Property HomeCommand As Command = New Command(Sub()
                                                             Me.Client.Directories.GoToHome()
                                                         End Sub)
    Public Property DirectoryBackCommand As Command = New Command(Sub()
                                                                      Me.Client.Directories.DirectoryBack()
                                                                  End Sub)
    Public Property FertigCommand As Command = New Command(AddressOf FertigDelegate)
    Public Property AbbrechenCommand As Command = New Command(AddressOf AbbrechenDelegate)
    Public Property SetVerzeichnisCommand As Command(Of DirectoryInfo) = New Command(Of DirectoryInfo)(AddressOf SetVerzeichnis)

End Class
End Namespace
