' Code-behind for a cash deposit or withdrawal screen. It keeps the amount box focused on load and
' whenever the client's deposit or withdrawal object reports a change to "ArtBetrag".
Option Strict On
Option Explicit On
Imports System.Windows
Imports MIVETIA.POS.ApplicationTasks
Namespace POS.Touch
Partial Public Class BareinlageBarentnahmeView
	Public Sub New()
		InitializeComponent()
	End Sub

	''' <summary>
	''' The old view model's handler is removed before the new one is subscribed, so only the
	''' current data context triggers focus.
	''' </summary>
	Private Sub BareinlageBarentnahmeView_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
		Dim oldModel = TryCast(e.OldValue, BareinlageBarentnahmeViewModel)
		If oldModel IsNot Nothing Then
			RemoveHandler oldModel.Client.BarEinlageEntnahme.PropertyChanged, AddressOf BarEinlageEntnahme_PropertyChanged
		End If
		AddHandler CType(DataContext, BareinlageBarentnahmeViewModel).Client.BarEinlageEntnahme.PropertyChanged, AddressOf BarEinlageEntnahme_PropertyChanged
	End Sub

	Private Sub BarEinlageEntnahme_PropertyChanged(sender1 As Object, e1 As System.ComponentModel.PropertyChangedEventArgs)
		If e1.PropertyName.Equals("ArtBetrag") Then
			SetFocus()
		End If
	End Sub

	Private Sub BareinlageBarentnahmeView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
		SetFocus()
	End Sub

	Private Sub SetFocus()
		txtBetrag.Focus()
		' Focus is set at once and again at context-idle priority, after pending layout and input
		' work. Select-on-focus is then set to always, so the whole amount is selected when the
		' box receives focus.
		Dispatcher.BeginInvoke(Windows.Threading.DispatcherPriority.ContextIdle, New NullableParameterDelegate(Sub()
																										  txtBetrag.SelectOnFocus = C1.WPF.SelectOnFocusCondition.Always
																										  txtBetrag.Focus()
																									  End Sub))
	End Sub

	Private Sub TextBox_GotFocus(sender As Object, e As RoutedEventArgs) Handles TextBox.GotFocus
		' Selecting all is deferred to context-idle priority so it runs after the focus change has
		' finished.
		Dispatcher.BeginInvoke(Windows.Threading.DispatcherPriority.ContextIdle, New NullableParameterDelegate(Sub()
																										  Me.TextBox.SelectAll()
																									  End Sub))
	End Sub
End Class
End Namespace
