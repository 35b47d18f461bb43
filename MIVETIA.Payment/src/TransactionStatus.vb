''' <summary>
''' Plain status records passed between transactions and their handlers. TransactionStatus holds a
''' code, a message and an optional text. The two EventArgs classes wrap it for the status-changed
''' and completed events. Result classes of the individual transactions derive from
''' TransactionStatus to add their data, so a handler can cast Status to the concrete type.
''' </summary>
Public Class TransactionStatus

    Private _intCodeNumber As TransactionStatusCode
    Private _strMessage As String
    Private _OptionalText As String

    Sub New()
    End Sub

    Public Property CodeNumber() As TransactionStatusCode
        Get
            Return _intCodeNumber
        End Get
        Set(ByVal Value As TransactionStatusCode)
            _intCodeNumber = Value
        End Set
    End Property

    Public Property Message() As String
        Get
            Return _strMessage
        End Get
        Set(ByVal Value As String)
            _strMessage = Value
        End Set
    End Property

    Public Property OptionalText As String
        Get
            Return _OptionalText
        End Get
        Set(ByVal value As String)
            _OptionalText = value
        End Set
    End Property

End Class

Public Class TransactionStatusChangedEventArgs
    Inherits EventArgs

    Dim _objStatus As TransactionStatus

    Public ReadOnly Property Status() As TransactionStatus
        Get
            Return _objStatus
        End Get
    End Property

    ''' <summary>
    ''' Stored as given; a Nothing status from StatusCodeFactory.GetStatusCode reaches handlers as
    ''' Nothing.
    ''' </summary>
    Public Sub New(ByVal Status As TransactionStatus)
        _objStatus = Status
    End Sub

End Class

''' <summary>
''' Transaction identifies the sender, so a handler shared by several transactions can tell them
''' apart.
''' </summary>
Public Class TransactionCompletedEventArgs
    Inherits EventArgs

    Dim _objStatus As TransactionStatus
    Dim _objTransaction As Transaction

    Public ReadOnly Property Status() As TransactionStatus
        Get
            Return _objStatus
        End Get
    End Property

    Public ReadOnly Property Transaction() As Transaction
        Get
            Return _objTransaction
        End Get
    End Property
    ''' <summary>
    ''' The transaction is passed as Me by Complete, so a handler can cast it to the concrete
    ''' subclass.
    ''' </summary>
    Public Sub New(ByVal T As Transaction, ByVal Status As TransactionStatus)
        _objTransaction = T
        _objStatus = Status
    End Sub
End Class
