' Code-behind that only loads the contact view's XAML-defined content.
Option Strict On
Option Explicit On
Imports System.Windows.Controls

Namespace POS.Touch
	Partial Public Class KontaktView

		Public Sub New()
			MyBase.New()
			InitializeComponent()
		End Sub

	End Class
End Namespace
