' Code-behind for a busy indicator view; it only loads its XAML-defined content.
Option Strict On
Option Explicit On
Imports System.Windows.Controls

Namespace POS.Touch
''' <summary>
''' Interaction logic for BusyIndicatorView.xaml
''' </summary>
Partial Public Class BusyIndicatorView
	Inherits System.Windows.Controls.UserControl

	Public Sub New()
		MyBase.New()
		InitializeComponent()
	End Sub
End Class
End Namespace
