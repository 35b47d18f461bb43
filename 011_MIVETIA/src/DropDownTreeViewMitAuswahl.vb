' Wraps a MIVETIATreeView in a drop-down button and connects the two. On Loaded it takes the tree
' from Content and subscribes to the tree's KeyUp and item-click events. Keyboard handling on both
' the button and the tree then moves focus, commits or clears the tree's MySelectedItem and closes
' the popup. The chosen container's header text can be copied into the button Header. An optional
' DeleteButton template part clears the selection and may raise ButtonNothingClick.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' Drop-down button whose Content must be a MIVETIATreeView, picked up on Loaded. Enter, Tab,
''' Escape or an item click closes it, and an optional "DeleteButton" template part clears the
''' selection.
''' </summary>
Public Class DropDownTreeViewMitAuswahl
    Inherits C1.WPF.C1DropDownButton
    Implements IDisposable

    ''' <summary>
    ''' Set only in the Loaded handler from Content and Nothing until then, so the key handlers that
    ''' use it rely on Loaded having run.
    ''' </summary>
    Private WithEvents _objTreeView As MIVETIATreeView
    Private _objMouseHelper As C1.WPF.C1TapHelper
    Private _objButton As Button

    ''' <summary>
    ''' Default True. When False, the delete button also raises ButtonNothingClick after clearing
    ''' the selection.
    ''' </summary>
    Public Shared ReadOnly SetDeleteButtonNothingProperty As DependencyProperty = DependencyProperty.Register("SetDeleteButtonNothing", GetType(Boolean), GetType(DropDownTreeViewMitAuswahl), New PropertyMetadata(True))

    Public Event ButtonNothingClick As EventHandler(Of EventArgs)

    ''' <summary>
    ''' Read only when Loaded and Unloaded run. The default True subscribes ItemClick, so a click on
    ''' any tree item closes the popup when AutoClose is set.
    ''' </summary>
    Public Shared ReadOnly CloseDropDownByItemClickProperty As DependencyProperty = DependencyProperty.Register("CloseDropDownByItemClick", GetType(Boolean), GetType(DropDownTreeViewMitAuswahl), New PropertyMetadata(True))

    ''' <summary>
    ''' Default False keeps the DeleteButton part collapsed. It is read in OnApplyTemplate, so a
    ''' later change leaves the visibility alone until the template is applied again.
    ''' </summary>
    Public Shared ReadOnly ShowDeleteButtonProperty As DependencyProperty = DependencyProperty.Register("ShowDeleteButton", GetType(Boolean), GetType(DropDownTreeViewMitAuswahl), New PropertyMetadata(False))

    ''' <summary>
    ''' Default True lets UpdateSelection copy the selected node's header text into Header.
    ''' </summary>
    Public Shared ReadOnly HeaderAutomaticProperty As DependencyProperty = DependencyProperty.Register("HeaderAutomatic", GetType(Boolean), GetType(DropDownTreeViewMitAuswahl), New PropertyMetadata(True))

    Public ReadOnly Property TreeView As MIVETIATreeView
        Get
            Return _objTreeView
        End Get

    End Property

    Public Sub New()
        _objMouseHelper = Nothing
        _objButton = Nothing
    End Sub

    ''' <summary>
    ''' Turns the container's Header into text with ToString. A Nothing item, or HeaderAutomatic set
    ''' to False, leaves Header unchanged.
    ''' </summary>
    Private Sub UpdateSelection(ByVal SelectedItem As C1.WPF.C1TreeViewItem)
        If SelectedItem IsNot Nothing AndAlso HeaderAutomatic Then
            Header = SelectedItem.Header.ToString
        End If
    End Sub


    ''' <summary>
    ''' Down opens the popup and moves focus into the tree; Delete or Backspace clears the tree's
    ''' data selection.
    ''' </summary>
    Private Sub DropDownTreeView_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Down Then
            If Me.IsDropDownOpen = False Then
                Me.IsDropDownOpen = True
            End If
            If Me.IsDropDownOpen = True Then
                Dim objItemCurrent As C1.WPF.C1TreeViewItem

                ' Only the first root container is looked up. With nothing selected, Down selects
                ' it, and the tree's SelectionChanged handler then copies its DataContext into
                ' MySelectedItem.
                objItemCurrent = _objTreeView.ItemContainerGenerator.ContainerFromIndex(0)

                If _objTreeView.MySelectedItem Is Nothing Then
                    If objItemCurrent IsNot Nothing Then
                        objItemCurrent.IsSelected = True
                    End If
                Else
                    ' With a selection already present, focus goes to the tree and then to the
                    ' selected container, so arrow keys continue from it.
                    _objTreeView.Focus()
                    _objTreeView.SelectedItem.Focus()
                End If

                ' Queued on the dispatcher so the tree takes focus again after the pending work
                ' triggered by opening the popup has run.
                Me.Dispatcher.BeginInvoke(Sub()
                                              _objTreeView.Focus()
                                          End Sub)

            End If
            Return
        ElseIf e.Key = Key.Delete Or e.Key = Key.Back Then
            ' Assigning through the property runs FindItemNode(Nothing), which walks the tree and
            ' deselects every container it visits.
            _objTreeView.MySelectedItem = Nothing

        End If


    End Sub

    Private Sub DropDownClose()
        Me.IsDropDownOpen = False
    End Sub

    ''' <summary>
    ''' Content must be a MIVETIATreeView or Nothing; any other content fails the implicit
    ''' conversion. Loaded can fire more than once, and the matching removal in Unloaded keeps one
    ''' subscription at a time.
    ''' </summary>
    Private Sub DropDownTreeView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        _objTreeView = Me.Content
        If _objTreeView IsNot Nothing Then
            AddHandler _objTreeView.KeyUp, AddressOf KeyDownDelegate
            If CloseDropDownByItemClick Then
                AddHandler _objTreeView.ItemClickMIVETIA, AddressOf ItemClick
            End If
        End If
    End Sub

    Private Sub TreeViewSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If Me.AutoClose Then
            DropDownClose()
        End If
    End Sub

    Private Sub ItemClick(sender As Object, e As EventArgs)
        If Me.AutoClose Then
            DropDownClose()
        End If
    End Sub

    ''' <summary>
    ''' Runs on the tree's KeyUp, so it sees each key after the tree has moved its own selection.
    ''' Enter or Tab commits the focused container: its DataContext becomes MySelectedItem, its
    ''' header goes to Header, the popup closes and focus returns to the button.
    ''' </summary>
    Private Sub KeyDownDelegate(sender As Object, e As KeyEventArgs)
        If (e.Key = Key.Enter Or e.Key = Key.Tab) AndAlso _objTreeView.SelectedItem IsNot Nothing Then
            _objTreeView.MySelectedItem = _objTreeView.SelectedItem.DataContext
            UpdateSelection(_objTreeView.SelectedItem)
            DropDownClose()
            Me.Focus()
        End If

        ' Delete here clears only the displayed Header and closes the popup.
        If e.Key = Key.Delete Then
            Header = String.Empty
            DropDownClose()
        End If

        If e.Key = Key.Escape Then
            DropDownClose()
        End If
        ' Arrow keys pull focus back into the open tree if focus went elsewhere.
        If e.Key = Key.Up Or e.Key = Key.Down Then
            If IsDropDownOpen AndAlso Not _objTreeView.IsFocused Then
                _objTreeView.Focus()
            End If
        End If

    End Sub
    Private Sub ItemClicked(sender As Object, e As C1.WPF.SourcedEventArgs)
        UpdateSelection(_objTreeView.SelectedItem)
    End Sub

    Public Overrides Sub OnApplyTemplate()

        ' DeleteButton is optional; without it no clear action is wired.
        _objButton = Me.GetTemplateChild("DeleteButton")

        If _objButton IsNot Nothing Then
            If ShowDeleteButton Then
                _objButton.Visibility = Windows.Visibility.Visible
            Else
                _objButton.Visibility = Windows.Visibility.Collapsed
            End If
        End If
        ' The Click handler is attached only when the part ended up visible, so a hidden button
        ' gets no handler.
        If _objButton IsNot Nothing AndAlso _objButton.Visibility = Windows.Visibility.Visible Then
            If _objButton IsNot Nothing Then
                If ShowDeleteButton = False Then
                    _objButton.Visibility = Windows.Visibility.Collapsed
                End If
            End If

            ' Both branches clear MySelectedItem through its setter, which deselects every
            ' container; only a False SetDeleteButtonNothing also raises ButtonNothingClick.
            AddHandler _objButton.Click, Sub()
                                             If SetDeleteButtonNothing Then
                                                 Me.TreeView.MySelectedItem = Nothing
                                             Else
                                                 Me.TreeView.MySelectedItem = Nothing
                                                 RaiseEvent ButtonNothingClick(Me, EventArgs.Empty)
                                             End If
                                         End Sub
        End If

        MyBase.OnApplyTemplate()
    End Sub

    Public Property SetDeleteButtonNothing As Boolean
        Get
            Return GetValue(SetDeleteButtonNothingProperty)
        End Get
        Set(value As Boolean)
            SetValue(SetDeleteButtonNothingProperty, value)
        End Set
    End Property

    Public Property CloseDropDownByItemClick As Boolean
        Get
            Return DirectCast(GetValue(CloseDropDownByItemClickProperty), Boolean)
        End Get
        Set(value As Boolean)
            SetValue(CloseDropDownByItemClickProperty, value)
        End Set
    End Property

    Public Property ShowDeleteButton As Boolean
        Get
            Return DirectCast(GetValue(ShowDeleteButtonProperty), Boolean)
        End Get
        Set(value As Boolean)
            SetValue(ShowDeleteButtonProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Removes what Loaded added. The ItemClick removal matches the Loaded subscription only when
    ''' CloseDropDownByItemClick has the same value at both times.
    ''' </summary>
    Private Sub DropDownTreeView_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        If _objTreeView IsNot Nothing Then
            RemoveHandler _objTreeView.KeyUp, AddressOf KeyDownDelegate
            If CloseDropDownByItemClick Then
                RemoveHandler _objTreeView.ItemClickMIVETIA, AddressOf ItemClick
            End If
        End If
    End Sub

    Public Property HeaderAutomatic As Boolean
        Get
            Return DirectCast(GetValue(HeaderAutomaticProperty), Boolean)
        End Get
        Set(value As Boolean)
            SetValue(HeaderAutomaticProperty, value)
        End Set
    End Property

    ' To detect redundant calls
    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


    Private Sub DropDownTreeViewMitAuswahl_IsDropDownOpenChanged(sender As Object, e As C1.WPF.PropertyChangedEventArgs(Of Boolean)) Handles Me.IsDropDownOpenChanged

    End Sub
End Class
