''' <summary>
''' Send erfolgreich.
''' </summary>
''' <remarks></remarks>
Public Class SendSuccessfulEventArgs : Inherits EventArgs

End Class
