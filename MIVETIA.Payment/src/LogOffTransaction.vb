''' <summary>
''' Runs the log-off exchange. Start sends a LogOffAPDU. The transaction then ends either in
''' APDUResponseReceived with Success or in OnError with the error's code and message. Both paths
''' fill the same result object, which adds no fields of its own.
''' </summary>
Public Class LogOffTransactionResultData

    Inherits TransactionStatus

End Class

''' <summary>
''' Sends a log-off and completes on the first response to it.
''' </summary>
Public Class LogOffTransaction

    Inherits Transaction

    Private _objResultData As New LogOffTransactionResultData

    Sub New(AppProtocol As ApplicationProtocol)
        MyBase.New(Payment.TransactionType.LogOffTransaction, AppProtocol)
    End Sub

    Public Overrides Sub Start()
        MyBase.Start()
        Dim objCommand As New LogOffAPDU()
        _objAppProtocol.Send(objCommand)
    End Sub

    ''' <summary>
    ''' Only the base handling runs. Unlike the other transactions, received blocks get no response
    ''' here.
    ''' </summary>
    Overrides Sub APDUReceived(sender As Object, e As APDUReceivedEventArgs)
        MyBase.APDUReceived(sender, e)
    End Sub

    ''' <summary>
    ''' Any response counts as success; its contents are not inspected.
    ''' </summary>
    Overrides Sub APDUResponseReceived(sender As Object, e As APDUResponseReceivedEventArgs)
        _objResultData.CodeNumber = TransactionStatusCode.Success
        _objResultData.Message = "Log Off successful"
        Complete(_objResultData)
    End Sub

    ''' <summary>
    ''' Nothing happens here because completion waits for the response, not for the send to finish.
    ''' </summary>
    Overrides Sub SendSuccessful(sender As Object, e As AppSendSuccessfulEventArgs)

    End Sub

    ''' <summary>
    ''' The error's code and message are copied into the result only after MyBase.OnError has run.
    ''' </summary>
    Protected Overrides Sub OnError(Status As TransactionStatus)
        MyBase.OnError(Status)
        _objResultData.CodeNumber = Status.CodeNumber
        _objResultData.Message = Status.Message
        Complete(_objResultData)
    End Sub

End Class
