' Declares the touch view class for choosing delivery notes, with no members.
Namespace POS.Touch
Public Class LieferscheineAuswaehlenView

End Class
End Namespace
