' Toggles the split and second-copy buttons of the receipt-closing view whenever it becomes
' visible. It reads the flags from the client of the view model, which is kept from the data
' context.
Imports System.Windows

Namespace POS.Touch
Public Class BonAbschlussFertigstellenView
    Dim _objVM As BonAbschlussFertigstellenViewModel = Nothing

    Private Sub BonAbschlussFertigstellenView_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' A null context is skipped, so the previous view model stays in use.
        If e.NewValue Is Nothing Then Exit Sub
        _objVM = e.NewValue
    End Sub

    Private Sub BonAbschlussFertigstellenView_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' Only the change to visible is handled; hiding leaves both buttons untouched.
        If Visibility = Visibility.Visible Then
            If _objVM.Client.ParkFunktion.AusBonSplitten Then
                SplittenCommand.Visibility = Visibility.Visible
            Else
                SplittenCommand.Visibility = Visibility.Collapsed
            End If
            If _objVM.Client.ZweitschriftGegenscheinDruckenVisibe Then
                BonAbschlussZweitschriftCommand.Visibility = Visibility.Visible
            Else
                BonAbschlussZweitschriftCommand.Visibility = Visibility.Collapsed
            End If
        End If
    End Sub
End Class
End Namespace
