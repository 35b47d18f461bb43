' Code-behind for a formula entry dialog view; it only loads its XAML-defined content.
Option Strict On
Option Explicit On
Imports System.Windows.Controls

Namespace POS.Touch
''' <summary>
''' Interaction logic for FormelEingebenDialogView.xaml
''' </summary>
Partial Public Class FormelEingebenDialogView
	Inherits System.Windows.Controls.UserControl

	Public Sub New()
		InitializeComponent()
	End Sub
End Class
End Namespace
