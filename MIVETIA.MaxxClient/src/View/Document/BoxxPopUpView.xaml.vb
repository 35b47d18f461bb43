Imports System.Windows
Imports System.Windows.Threading

Namespace View.Document

    Public Class BoxxPopUpView
        Inherits MaxxUserControl

        Public Sub New()
            ' The view's StaticResources come from the merged styles, so they are merged before loading.
            ThemeManager.GenerateTheme(Me)
            InitializeComponent()
        End Sub

        Private Sub BoxxPopUpView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
            ' Deferred to ContextIdle so focus lands once layout and bindings settle.
            Me.Dispatcher.BeginInvoke(DispatcherPriority.ContextIdle, Sub() cmdSchließen.Focus())
        End Sub
    End Class
End Namespace
