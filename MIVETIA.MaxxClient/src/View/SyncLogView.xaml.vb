' Declares the view class with no code of its own beyond MaxxUserControl.
Imports C1.WPF.DataGrid

Namespace View
Public Class SyncLogView
    Inherits MaxxUserControl

End Class
End Namespace
