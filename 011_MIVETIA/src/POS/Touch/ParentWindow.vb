' Shared slot for the main touch view, filled when its DataContext arrives.
Namespace POS.Touch
Public Class ParentWindow

    Public Shared Property MainWindow As System.Windows.Controls.UserControl

End Class
End Namespace
