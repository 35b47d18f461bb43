' Parameterless exception for a timed-out build of the document display; its message comes from
' the public constant, so callers can compare against it.
Namespace Exceptions
    Public Class ConversionTimeoutException
        Inherits MIVETIA.MaxxClient.Exceptions.MaxxExceptionBase
        Public Const MessageTextConversionTimeout As String = "Timeout bei der Erstellung der Dokumenten-Anzeige."

        Public Sub New()
            MyBase.New(MessageTextConversionTimeout)

        End Sub
    End Class
End Namespace
