' Declares the touch view class for the receipt closing area, with no members of its own.
Namespace POS.Touch
Public Class BonAbschlussbereichView

End Class
End Namespace
