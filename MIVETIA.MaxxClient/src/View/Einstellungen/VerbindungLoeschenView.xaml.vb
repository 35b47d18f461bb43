' Declares the view class with no code of its own beyond MaxxUserControl.
Namespace View.Einstellungen
Public Class VerbindungLoeschenView
    Inherits MaxxUserControl

End Class
End Namespace
