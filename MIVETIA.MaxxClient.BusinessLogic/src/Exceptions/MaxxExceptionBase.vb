' Abstract exception base whose only constructor requires a message, which subclasses supply.
Namespace Exceptions
    Public MustInherit Class MaxxExceptionBase
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
End Namespace
