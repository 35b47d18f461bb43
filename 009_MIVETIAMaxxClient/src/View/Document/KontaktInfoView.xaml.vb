Namespace View.Document

    ''' <summary>
    ''' Code-behind only; job actions and status bind in XAML.
    ''' </summary>
    Public Class KontaktInfoView
    End Class
End Namespace
