' A ListBox for use inside a MaxxDropDown. It creates MaxxDropDownListBoxItem containers, and they
' close the owning drop-down on Enter or Escape. On Loaded it finds that owner either as its
' direct parent or as the parent of an enclosing Grid, which are the two layouts MaxxDropDown
' accepts.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Public Class MaxxDropDownListBox
    Inherits ListBox

    Private _dropDown As MaxxDropDown

    Public Sub New()

        _dropDown = Nothing

    End Sub

    ''' <summary>
    ''' Each generated container gets the key handler. After closing, focus goes back to the
    ''' drop-down, so typing continues there.
    ''' </summary>
    Protected Overrides Function GetContainerForItemOverride() As DependencyObject

        Dim objListBoxItem As New MaxxDropDownListBoxItem()
        AddHandler objListBoxItem.KeyDown, Sub(sender As Object, e As KeyEventArgs)
                                               If e.Key = Key.Enter Or e.Key = Key.Escape Then
                                                   If _dropDown IsNot Nothing AndAlso _dropDown.IsDropDownOpen = True Then
                                                       _dropDown.IsDropDownOpen = False
                                                       _dropDown.Focus()
                                                   End If
                                               End If

                                           End Sub
        Return objListBoxItem

    End Function

    Private Sub ListBoxDropDownBranchen_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If GetType(MaxxDropDown).IsAssignableFrom(Parent.GetType) Then
            _dropDown = CType(Parent, MaxxDropDown)
        ElseIf GetType(Grid).IsAssignableFrom(Parent.GetType) Then
            Dim objGrid As Grid = CType(Parent, Grid)
            If GetType(MaxxDropDown).IsAssignableFrom(objGrid.Parent.GetType) Then
                _dropDown = CType(objGrid.Parent, MaxxDropDown)
            End If

        Else
            ' Any parent other than a MaxxDropDown or a Grid throws here. A Grid that is not
            ' inside a MaxxDropDown leaves _dropDown as Nothing.
            Throw New NotImplementedException
        End If
    End Sub

End Class
