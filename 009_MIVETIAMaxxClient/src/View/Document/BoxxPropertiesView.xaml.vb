Namespace View.Document

    ''' <summary>
    ''' Code-behind only; the fields bind to CurrentItem in XAML.
    ''' </summary>
    Public Class BoxxPropertiesView
        Inherits MaxxUserControl

    End Class
End Namespace
