' Declares the directory selection dialog class, which adds no code here.
Namespace POS.Touch
Public Class VerzeichnisWaehlenDialog
End Class
End Namespace
