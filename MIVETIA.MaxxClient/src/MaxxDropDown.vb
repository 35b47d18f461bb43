' Adds keyboard handling to a C1DropDown whose content is a ListBox, or a Grid with a ListBox as
' its first child. Loaded locates that list box. Down then opens the drop-down, selects the first
' item and moves focus into the list. Enter or Escape close it, and Tab released inside the list
' closes it and returns focus to the drop-down. The template's arrow toggle is taken out of the
' tab order and exposed read-only.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports C1.WPF
Public Class MaxxDropDown
    Inherits C1DropDown

    ''' <summary>
    ''' Stays Nothing until Loaded finds a list box in the content.
    ''' </summary>
    Private _listBox As ListBox
    Private _toogleButton As Primitives.ToggleButton

    Public Sub New()

        _listBox = Nothing

    End Sub

    ''' <summary>
    ''' Uses PreviewKeyDown, so the keys are seen before the content handles them. Down acts only
    ''' while the drop-down is closed.
    ''' </summary>
    Private Sub DropDownTreeView_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        If e.Key = Key.Down Then
            If IsDropDownOpen = False Then

                'Set Flag to open Drop Down
                IsDropDownOpen = True

                If IsDropDownOpen = True AndAlso _listBox.Items.Count > 0 Then
                    ' The container for index 0 can still be Nothing if it has not been generated
                    ' yet, so the selection is guarded.
                    Dim selListBoxItem As ListBoxItem = CType(_listBox.ItemContainerGenerator.ContainerFromIndex(0), ListBoxItem)

                    If selListBoxItem IsNot Nothing Then
                        selListBoxItem.IsSelected = True
                    End If

                    ' Focus is queued at ContextIdle priority, so it runs after pending layout and
                    ' render work for the opened popup.
                    Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.ContextIdle, New Action(Sub()
                                                                                                                    _listBox.Focus()
                                                                                                                    Keyboard.Focus(_listBox)
                                                                                                                End Sub))
                End If
            End If
        ElseIf e.Key = Key.Enter Or e.Key = Key.Escape Then
            If IsDropDownOpen = True Then
                IsDropDownOpen = False
            End If
        End If
    End Sub

    Private Sub DropDownTreeView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' In the Grid layout the first child must be a ListBox, or the cast throws. Any other
        ' content leaves _listBox as Nothing.
        If GetType(ListBox).IsAssignableFrom(Content.GetType) Then
            _listBox = CType(Content, ListBox)
        ElseIf GetType(Grid).IsAssignableFrom(Content.GetType) Then
            Dim objLayout As Grid = CType(Content, Grid)
            _listBox = CType(objLayout.Children(0), ListBox)
        End If

        If _listBox Is Nothing = False Then
            AddHandler _listBox.KeyUp,
                Sub(sender1 As Object, e1 As KeyEventArgs)
                    If e1.Key = Key.Tab Then
                        IsDropDownOpen = False
                        Focus()
                    End If
                End Sub
        End If
    End Sub

    Public ReadOnly Property ToogleButton() As Primitives.ToggleButton
        Get
            Return _toogleButton
        End Get
    End Property

    ''' <summary>
    ''' The template must provide a ToggleButton named ArrowToggle, because IsTabStop is set on it
    ''' without a check.
    ''' </summary>
    Public Overrides Sub OnApplyTemplate()
        _toogleButton = TryCast(GetTemplateChild("ArrowToggle"), Primitives.ToggleButton)
        _toogleButton.IsTabStop = False
        MyBase.OnApplyTemplate()
    End Sub
End Class
