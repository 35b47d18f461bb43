' Declares an empty class, so all behaviour of this view comes from its markup.
Namespace POS.Touch
Public Class FavoritKachelDefinierenDialogView

End Class
End Namespace
