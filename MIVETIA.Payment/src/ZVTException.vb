''' <summary>
''' Defines the library's exception types: ZVTException is the base, thrown by STPBlock on a CRC
''' mismatch, and three subclasses only forward a message and an optional inner exception.
''' </summary>
Public Class ZVTException
    Inherits Exception

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

    Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
        MyBase.New(Message, InnerException)
    End Sub
End Class

''' <summary>
''' Its own subtype, so callers can catch it apart from other ZVTException cases.
''' </summary>
Public Class ZVTTerminalInUseException
    Inherits ZVTException

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

    Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
        MyBase.New(Message, InnerException)
    End Sub
End Class

''' <summary>
''' Thrown by SerialConnection.Connect when the port still cannot be opened after one retry.
''' </summary>
Public Class ZVTConnectionException
    Inherits ZVTException

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

    Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
        MyBase.New(Message, InnerException)
    End Sub
End Class

''' <summary>
''' Its own subtype, so callers can catch it apart from connection errors.
''' </summary>
Public Class ZVTTransactionException
    Inherits ZVTException

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

    Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
        MyBase.New(Message, InnerException)
    End Sub
End Class
