''' <summary>
''' Logs on to the payment terminal with a password and reports the terminal ID it returns. Start
''' sends the registration unless a connection failure has already been seen. The terminal's
''' completion is answered with a CompletionResponse, and success is reported once that reply is
''' confirmed as sent. A connection failure, a confirmed reply or an error each completes the
''' transaction and unsubscribes from ConnectFailed.
''' </summary>
Public Class LogOnTransactionResultData

    Inherits TransactionStatus

    Public Property TerminalID As String

End Class

Public Class LogOnTransaction

    Inherits Transaction

    Private _booConnectFailed As Boolean = False
    Private _objResultData As New LogOnTransactionResultData
    Private _strPassword As String

    Sub New(AppProtocol As ApplicationProtocol, Password As String)
        MyBase.New(Payment.TransactionType.LogOnTransaction, AppProtocol)
        _strPassword = Password
        ' Subscribed at construction, so a connection failure raised before or during Start is
        ' still caught.
        AddHandler AppProtocol.ConnectFailed, AddressOf AppProtocol_ConnectFailed
    End Sub

    Private Sub AppProtocol_ConnectFailed(sender As Object, e As EventArgs)
        _objResultData.CodeNumber = TransactionStatusCode.Failed
        ' The event data must be a ConnectFailedEventArgs; otherwise the cast throws
        ' InvalidCastException.
        _objResultData.Message = CType(e, ConnectFailedEventArgs).Exception.Message
        Complete(_objResultData)
        ' Set so that a later Start skips sending the registration.
        _booConnectFailed = True
        RemoveHandler _objAppProtocol.ConnectFailed, AddressOf AppProtocol_ConnectFailed
    End Sub

    Public Overrides Sub Start()
        MyBase.Start()
        If Not _booConnectFailed Then
            Dim objCommand As New RegistrationAPDU(_strPassword)
            _objAppProtocol.Send(objCommand)
        End If
    End Sub

    Overrides Sub APDUReceived(sender As Object, e As APDUReceivedEventArgs)
        MyBase.APDUReceived(sender, e)
        If _boolToAbort Then Exit Sub

        If e.APDUBlock.APDUType = APDUType.Completion Then
            Dim completion As CompletionAPDU = e.APDUBlock
            ' Kept on the result record before the reply is sent, so SendSuccessful completes with
            ' it filled in.
            _objResultData.TerminalID = completion.TerminalID
            Dim objResponse As New APDUResponse(128, 0)
            objResponse.APDUType = APDUType.CompletionResponse
            _objAppProtocol.SendResponse(objResponse)
        End If
    End Sub

    Overrides Sub APDUResponseReceived(sender As Object, e As APDUResponseReceivedEventArgs)
    End Sub

    Overrides Sub SendSuccessful(sender As Object, e As AppSendSuccessfulEventArgs)
        If e.APDUBlock.APDUType = APDUType.CompletionResponse Then
            _objResultData.CodeNumber = TransactionStatusCode.Success
            _objResultData.Message = "Log On successful"
            RemoveHandler _objAppProtocol.ConnectFailed, AddressOf AppProtocol_ConnectFailed
            Complete(_objResultData)
        End If
    End Sub

    Protected Overrides Sub OnError(Status As TransactionStatus)
        MyBase.OnError(Status)
        _objResultData.CodeNumber = Status.CodeNumber
        _objResultData.Message = Status.Message
        RemoveHandler _objAppProtocol.ConnectFailed, AddressOf AppProtocol_ConnectFailed
        Complete(_objResultData)
    End Sub

End Class
