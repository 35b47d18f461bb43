' Keeps the OptionenDefinitionViewModel from each non-null data context and then queues keyboard
' focus into txtText.
Imports System.Windows.Threading

Namespace POS.Touch
Public Class OptionenDefinitionView

    Private _objVM As OptionenDefinitionViewModel = Nothing

    Private Sub OptionenDefinitionView_DataContextChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged

        If Not e.NewValue Is Nothing Then
            _objVM = DirectCast(e.NewValue, OptionenDefinitionViewModel)

            'Cursor ins Textfeld
            Dispatcher.BeginInvoke(DispatcherPriority.ContextIdle, Sub()
                                                                      ' This runs at ContextIdle priority, after pending
                                                                      ' layout and render work, so the text box can take
                                                                      ' focus.
                                                                      txtText.Focus()
                                                                  End Sub)

        End If

    End Sub

End Class
End Namespace
