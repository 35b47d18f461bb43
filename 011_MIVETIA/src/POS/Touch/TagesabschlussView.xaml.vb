' Code-behind for a daily closing view. On load it focuses the actual cash count field, once at
' once and again at context-idle priority so that later layout work does not take the focus away.
Option Strict On
Option Explicit On
Imports System.Windows
Imports MIVETIA.POS.ApplicationTasks
Namespace POS.Touch
''' <summary>
''' Interaction logic for TagesabschlussView.xaml
''' </summary>
Partial Public Class TagesabschlussView
	Inherits System.Windows.Controls.UserControl

	Public Sub New()
		InitializeComponent()
	End Sub

	Private Sub TagesabschlussView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
		txtIstKassastand.Focus()
		Dispatcher.BeginInvoke(Windows.Threading.DispatcherPriority.ContextIdle, New NullableParameterDelegate(AddressOf Me.txtIstKassastand.Focus))
	End Sub

End Class
End Namespace
