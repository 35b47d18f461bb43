' Declares the view class with no code of its own beyond MaxxUserControl.
Imports C1.WPF

Namespace View.Einstellungen
Public Class OnBoardingMainView
    Inherits MaxxUserControl
End Class
End Namespace
