' Code-behind partial class for this view; it adds no logic beyond its XAML.
Imports System.Windows.Controls
Namespace POS.Touch
Public Class FunktionsButtonDefinierenView

End Class
End Namespace
