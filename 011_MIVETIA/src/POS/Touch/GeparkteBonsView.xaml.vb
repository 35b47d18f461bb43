' Declares the GeparktePositionenView class without adding any code-behind members.
Namespace POS.Touch
Public Class GeparktePositionenView
End Class
End Namespace
