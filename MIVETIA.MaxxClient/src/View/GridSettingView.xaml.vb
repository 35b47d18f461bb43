' Declares the view class with no code of its own beyond MaxxUserControl.
Namespace View
Public Class GridSettingView
    Inherits MaxxUserControl
End Class
End Namespace
