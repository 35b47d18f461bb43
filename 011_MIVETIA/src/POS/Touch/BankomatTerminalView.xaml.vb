' Code-behind for a terminal view whose status list scrolls so that the selected entry stays
' visible whenever the selection changes.
Option Strict On
Option Explicit On
Imports System.Windows.Controls
Namespace POS.Touch
''' <summary>
''' Interaction logic for BankomatTerminalView.xaml
''' </summary>
Partial Public Class BankomatTerminalView
	Inherits System.Windows.Controls.UserControl

	Public Sub New()
		InitializeComponent()
	End Sub

	Private Sub BankomatStatus_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles Statusliste.SelectionChanged
		Statusliste.ScrollIntoView(Statusliste.SelectedItem)
	End Sub
End Class
End Namespace
