' Moves keyboard focus along the text boxes as they fill. Once the first or second box holds
' exactly six characters, focus jumps to the next box.
Imports System.Windows.Controls

Namespace View.Einstellungen
Public Class SharePointView
    Inherits MaxxUserControl

    Private Sub txtLizenz1_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtLizenz1.TextChanged

        ' The check is an exact match, so text longer than six characters does not advance focus.
        If txtLizenz1.Text.Length = 6 Then
            txtLizenz2.Focus()
        End If

    End Sub

    Private Sub txtLizenz2_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtLizenz2.TextChanged
        If txtLizenz2.Text.Length = 6 Then
            txtLizenz3.Focus()
        End If
    End Sub

End Class
End Namespace
