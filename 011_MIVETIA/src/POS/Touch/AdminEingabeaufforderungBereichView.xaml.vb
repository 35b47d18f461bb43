' Code-behind for an admin input area: it moves keyboard focus to the password box when the
' client's admin view control raises its focus event, and it passes key presses on to the view
' model.
Option Strict On
Option Explicit On
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace POS.Touch
''' <summary>
''' Interaction logic for AdminEingabeaufforderungBereichView.xaml
''' </summary>
Partial Public Class AdminEingabeaufforderungBereichView
	Inherits System.Windows.Controls.UserControl

	Public Sub New()
		MyBase.New()
		InitializeComponent()
	End Sub
	Private _objVm As AdminEingabeaufforderungBereichViewModel = Nothing

	''' <summary>
	''' Only a view model of this type is accepted. The handler on the previous one is removed
	''' first, so a replaced view model no longer moves focus here and no handler is added twice.
	''' </summary>
	Private Sub AdminEingabeaufforderungBereichView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
		If e.NewValue IsNot Nothing Then
			If GetType(AdminEingabeaufforderungBereichViewModel).IsAssignableFrom(e.NewValue.GetType) Then
				If _objVm IsNot Nothing Then
					RemoveHandler _objVm.Client.AdminViewSteuerung.SetFocusAdminViewEingabeSteuerung, AddressOf SetFocusPwdBox
				End If
				_objVm = CType(DataContext, AdminEingabeaufforderungBereichViewModel)
				AddHandler _objVm.Client.AdminViewSteuerung.SetFocusAdminViewEingabeSteuerung, AddressOf SetFocusPwdBox
			End If
		End If
	End Sub

	Private Sub SetFocusPwdBox(s As Object, a As EventArgs)
		Me.PwdBox.Focus()
	End Sub

	Private Sub AdminEingabeaufforderungBereichView_KeyDown(ByVal sender As Object, e As KeyEventArgs) Handles Me.KeyDown
		_objVm.KeyDown_Delegate(sender, e)
	End Sub
End Class
End Namespace
