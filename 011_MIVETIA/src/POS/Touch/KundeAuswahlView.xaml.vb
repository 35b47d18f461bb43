' Code-behind for a customer selection view. It focuses the name field, forwards keys to the
' search view model and keeps the current customer scrolled into view.
Option Strict On
Option Explicit On
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports MIVETIA.POS.ApplicationTasks
Namespace POS.Touch
''' <summary>
''' Interaction logic for KundeAuswahlView.xaml
''' </summary>
Partial Public Class KundeAuswahlView
	Inherits UserControl

	Public Sub New()
		InitializeComponent()
	End Sub

	Private _objVM As KontaktsucheViewModel = Nothing
	Private Sub KundeAuswahlView_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
		' Focus is queued at context-idle priority so it is applied after the new content is in
		' place.
		Dispatcher.BeginInvoke(Windows.Threading.DispatcherPriority.ContextIdle, New NullableParameterDelegate(AddressOf Me.KundenName.Focus))

		_objVM = CType(DataContext, KontaktsucheViewModel)
	End Sub

	Protected Sub KundeAuswahlView_PreviewKeyDown(ByVal sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
		' Up and Down are marked handled so no control moves on its own; the view model moves the
		' current customer, and the grid scrolls to it below.
		If e.Key = Key.Down Or e.Key = Key.Up Then
			e.Handled = True
		End If

		' Enter inside the grid is forwarded by the grid's own handler.
		If Not (e.Key = Key.Return AndAlso KundenListeDataGrid.IsKeyboardFocusWithin) Then
			_objVM.KeyDown_Delegate(sender, e)
		End If
		If _objVM.Client.Kunden.CurrentItem IsNot Nothing Then
			KundenListeDataGrid.ScrollIntoView(_objVM.Client.Kunden.CurrentItem)
		End If
	End Sub
	Protected Sub KundenListeDataGrid_PreviewKeyDown(ByVal sender As Object, e As KeyEventArgs) Handles KundenListeDataGrid.PreviewKeyDown
		' The outer preview handler runs first and skips Enter while the grid has focus. Here
		' Enter is marked handled, so the grid does not act on it, and it is forwarded exactly
		' once.
		If e.Key = Key.Return Then
			e.Handled = True
			_objVM.KeyDown_Delegate(sender, e)
		End If
	End Sub

	Private Sub ItemDoubleClick(ByVal Sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
		_objVM.Auswaehlen()
	End Sub
End Class
End Namespace
