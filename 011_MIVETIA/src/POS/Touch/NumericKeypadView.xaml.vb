' Code-behind for the numeric keypad. When a DataContext is set, it may switch the background to
' white and then focuses txtEingabe once the dispatcher reaches ContextIdle. Dialog view models
' get the caret placed at the end of the text. KeyDown is forwarded only to dialog view models.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading
Namespace POS.Touch
Public Class NumericKeypadView

    Private Sub KeyboardView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If e.NewValue Is Nothing = False Then

            ' CType throws if the new DataContext is not a NumericKeyPadViewModelBase.
            If CType(Me.DataContext, NumericKeyPadViewModelBase).WhiteBackground Then

                Me.MainGrid.Background = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White)

            End If

            If GetType(NumericKeyPadDialogViewModel).IsAssignableFrom(e.NewValue.GetType) Then

                ' ContextIdle priority runs this after pending layout and rendering work, so the
                ' caret is placed after the field is ready.
                Me.Dispatcher.BeginInvoke(New Action(Sub()

                                                                              ' For example, a Value of 125 becomes "125", with
                                                                              ' length 3, so the caret lands after the last digit.
                                                                              Me.txtEingabe.SelectionStart = Me.txtEingabe.Value.ToString.Length

                                                                              Me.txtEingabe.SelectionLength = 0

                                                                              Me.txtEingabe.Focus()
                                                                          End Sub), DispatcherPriority.ContextIdle)

            Else

            ' Other view models get the value's text selected instead of the caret placement.
            Me.Dispatcher.BeginInvoke(New Action(Sub()

                                                                          Me.txtEingabe.Select(0, Me.txtEingabe.Value.ToString.Length + 3)

                                                                          Me.txtEingabe.Focus()

                                                                      End Sub), DispatcherPriority.ContextIdle)

            End If

        End If

    End Sub

    Protected Sub KeyboardView_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

        ' IsAssignableFrom also accepts subclasses of the dialog view model. Other view models
        ' leave KeyDown unhandled here.
        If GetType(NumericKeyPadDialogViewModel).IsAssignableFrom(Me.DataContext.GetType) Then

            CType(Me.DataContext, NumericKeyPadDialogViewModel).KeyDown_Delegate(sender, e)

        End If

    End Sub

End Class
End Namespace
