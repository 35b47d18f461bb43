' Declares a view that inherits MaxxUserControl and adds no members of its own.
Namespace View.Document
    Public Class PropertiesErrorView
        Inherits MaxxUserControl
    End Class
End Namespace
