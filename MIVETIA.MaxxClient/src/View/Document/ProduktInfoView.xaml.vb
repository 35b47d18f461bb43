' The class declares no members of its own, so its content comes from its XAML.
Namespace View.Document

    Public Class ProduktInfoView

    End Class
End Namespace
