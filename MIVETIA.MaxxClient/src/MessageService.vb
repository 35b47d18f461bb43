''' <summary>
''' Shows messages and dialogs for the view model: message boxes use WPF with the caption maxx, the
''' save dialog uses Microsoft.Win32, and the folder picker uses Windows Forms. Each method waits
''' until the user closes the dialog and returns the answer, with Nothing meaning no choice was
''' made.
''' </summary>
Public Class MessageService
    Implements IMessageService

    Public Sub ShowErrorMessageBox(message As String) Implements IMessageService.ShowErrorMessageBox
        System.Windows.MessageBox.Show(message, "maxx", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
    End Sub

    Public Sub ShowException(ex As Exception) Implements IMessageService.ShowException
        ' Only the message is shown, not the exception type or stack trace.
        System.Windows.MessageBox.Show(ex.Message, "maxx", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
    End Sub

    Public Sub ShowInfoMessageBox(message As String) Implements IMessageService.ShowInfoMessageBox
        System.Windows.MessageBox.Show(message, "maxx", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
    End Sub

    Public Function ShowYesNoMessageBox(message As String) As Boolean Implements IMessageService.ShowYesNoMessageBox
        ' Any result other than Yes gives False.
        If System.Windows.MessageBox.Show(message, "maxx", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question) = System.Windows.MessageBoxResult.Yes Then Return True Else Return False
    End Function

    Public Function ShowYesNoCancelMessageBox(message As String) As Boolean? Implements IMessageService.ShowYesNoCancelMessageBox
        ' Yes gives True and No gives False; Cancel or any other result gives Nothing, so callers
        ' must test all three states.
        Select Case System.Windows.MessageBox.Show(message, "maxx", System.Windows.MessageBoxButton.YesNoCancel, System.Windows.MessageBoxImage.Question)
            Case System.Windows.MessageBoxResult.Yes : Return True
            Case System.Windows.MessageBoxResult.No : Return False
            Case Else : Return Nothing
        End Select
    End Function

    Public Function ShowSaveFileDialog(initialFileName As String) As String Implements IMessageService.ShowSaveFileDialog
        Dim sfd As New Microsoft.Win32.SaveFileDialog With {.FileName = initialFileName}
        ' ShowDialog returns a nullable Boolean, and GetValueOrDefault turns Nothing into False,
        ' so only a confirmed choice returns a file name.
        Dim result = sfd.ShowDialog.GetValueOrDefault
        If result Then Return sfd.FileName Else Return Nothing
    End Function

    Public Function ShowFolderBrowserDialog() As String Implements IMessageService.ShowFolderBrowserDialog
        ' Using disposes the dialog even when the path is returned from inside the block.
        Using fbd As New System.Windows.Forms.FolderBrowserDialog
            Dim result As System.Windows.Forms.DialogResult = fbd.ShowDialog

            ' Any result other than OK returns Nothing rather than an empty path.
            If result = System.Windows.Forms.DialogResult.OK Then
                Return fbd.SelectedPath
            Else
                Return Nothing
            End If

        End Using
    End Function

End Class
