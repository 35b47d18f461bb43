' Declares this view class without any code-behind members of its own.
Namespace POS.Touch
Public Class ProduWarengruppeKachelDefinierenDialogViewktebereichView

End Class
End Namespace
