' When a customer's notes are shown, puts the caret at the end of the existing text so typing adds
' to it.
Imports System.Windows.Threading
Namespace POS.Touch
Public Class KundenNotizenView


  
    Private Sub KundenNotizenView_DataContextChanged(ByVal sender As System.Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles MyClass.DataContextChanged

        ' Does nothing when the DataContext is cleared.
        If Not e.NewValue Is Nothing Then
            ' The call is deferred so the bound note text is loaded before its length is read.
            Me.Dispatcher.BeginInvoke(DispatcherPriority.ContextIdle, Sub()


                                          ' Selection start equal to the text length puts the
                                          ' caret after the last character, and length zero leaves
                                          ' nothing selected.
                                          NotizTextBox.SelectionStart = NotizTextBox.Text.Length
                                          NotizTextBox.SelectionLength = 0
                                          NotizTextBox.Focus()
                                      End Sub)

        End If


    End Sub

End Class
End Namespace
