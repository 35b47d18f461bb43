' Code-behind partial class for this view; it adds no logic beyond its XAML.
Namespace POS.Touch
Public Class ExceptionDialogView

End Class
End Namespace
