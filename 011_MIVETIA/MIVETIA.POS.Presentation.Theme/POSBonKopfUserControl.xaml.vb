''' <summary>
''' Adds no code to its XAML view; the class body is empty.
''' </summary>
Public Class POSBonKopfUserControl
End Class
