Imports System.Windows

''' <summary>
''' Text box that selects all of its text on keyboard focus while SelectAllOnFocus is True, which is
''' the default.
''' </summary>
Public Class TextBox
    Inherits System.Windows.Controls.TextBox

    ''' <summary>
    ''' The immediate SelectAll also checks the flag. The ContextIdle one runs after the click
    ''' that gave focus has placed the caret, which would otherwise leave nothing selected.
    ''' </summary>
    Private Sub TextBox_GotFocus(sender As Object, e As RoutedEventArgs) Handles Me.GotKeyboardFocus

        ' 'SelectAll' for textBox
        If Me.SelectAllOnFocus Then
            Me.SelectAll()
        End If
        Me.Dispatcher.BeginInvoke(Windows.Threading.DispatcherPriority.ContextIdle, Sub()
                                                                                        If Me.SelectAllOnFocus Then
                                                                                            Me.SelectAll()
                                                                                        End If
                                                                                    End Sub)

    End Sub


    Public Shared ReadOnly SelectAllOnFocusProperty As DependencyProperty = DependencyProperty.Register("SelectAllOnFocus", GetType(Boolean), GetType(TextBox), New PropertyMetadata(True))

    Public Property SelectAllOnFocus As Boolean
        Get
            Return GetValue(SelectAllOnFocusProperty)
        End Get
        Set(value As Boolean)
            SetValue(SelectAllOnFocusProperty, value)
        End Set
    End Property

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns the plain UIElement peer instead of the TextBox peer.
    ''' </summary>
    Protected Overrides Function OnCreateAutomationPeer() As Automation.Peers.AutomationPeer
        Return New Automation.Peers.UIElementAutomationPeer(Me)
    End Function

End Class
