' Declares the view class with no code of its own beyond MaxxUserControl.
Imports System.Windows.Controls

Namespace View
Public Class FilterSettingView
    Inherits MaxxUserControl


End Class
End Namespace
