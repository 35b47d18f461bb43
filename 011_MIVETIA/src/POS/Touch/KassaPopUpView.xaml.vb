' Declares the touch view class for the cash register pop-up, with no members.
Namespace POS.Touch
Public Class KassaPopUpView

End Class
End Namespace
