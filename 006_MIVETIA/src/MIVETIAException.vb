''' <summary>
''' The program's own exception type; it only passes message and inner exception to Exception.
''' </summary>
Public Class MIVETIAException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class
