''' <summary>
''' Requests the terminal's turnover totals (an interim report) and completes with a status that may
''' carry an amount. ReportTransaction sends one totals request with the password and answers the
''' terminal's status, print, abort and completion blocks. Only the amount from status information
''' is kept; printed report text is acknowledged but not stored. The transaction completes when its
''' completion or abort answer has been sent successfully, or on error.
''' </summary>
Public Class ReportTransactionResultData
    Inherits TransactionStatus

    Private _decAmount As Decimal
    ''' <summary>
    ''' Betrag
    ''' </summary>
    Public Property Amount() As Decimal
        Get
            Return _decAmount
        End Get
        Set(ByVal value As Decimal)
            _decAmount = value
        End Set
    End Property
End Class

Public Class ReportTransaction
    Inherits Transaction

    Private _strPassword As String
    ''' <summary>
    ''' The amount is written into this object by each status block that carries one, so the last
    ''' such block wins.
    ''' </summary>
    Private _objResultData As New ReportTransactionResultData

    ''' <summary>
    ''' Constructor for the ReportTransaction
    ''' </summary>
    ''' <param name="Password">Password</param>
    Public Sub New(ByVal AppProtocol As ApplicationProtocol, ByVal Password As String)
        MyBase.New(TransactionType.ReportTransaction, AppProtocol)

        _strPassword = Password
    End Sub

    Public Overrides Sub Start()
        MyBase.Start()

        ' Base start logic runs before the totals request is sent with the stored password.
        Dim objData As New SendTurnoverTotalsAPDU(_strPassword)
        _objAppProtocol.Send(objData)
    End Sub

    Public Overrides Sub APDUReceived(sender As Object, e As APDUReceivedEventArgs)
        MyBase.APDUReceived(sender, e)

        ' Base handling runs first. Nothing is answered while the abort flag is set, and PrintLine
        ' blocks get no answer from this transaction.
        If (Not _boolToAbort) Then
            If (e.APDUBlock.APDUType = APDUType.StatusInformation) Then
                Dim objAPDU As StatusInformationAPDU = e.APDUBlock
                ' Amount is optional. It is only read when present, so the acknowledgement below
                ' is always reached.
                If objAPDU.Amount.HasValue Then _objResultData.Amount = objAPDU.Amount.Value

                Dim objResponse As New APDUResponse(128, 0)
                _objAppProtocol.SendResponse(objResponse)
            ElseIf (e.APDUBlock.APDUType = APDUType.PTAbortAPDU) Then
                Dim objResponse As New APDUResponse(128, 0)
                objResponse.APDUType = APDUType.PTAbortAPDU
                _objAppProtocol.SendResponse(objResponse)
            ElseIf (e.APDUBlock.APDUType = APDUType.PrintTextBlock) Then
                ' Report text is acknowledged but its content is discarded.
                Dim objResponse As New APDUResponse(128, 0)
                _objAppProtocol.SendResponse(objResponse)
            ElseIf (e.APDUBlock.APDUType = APDUType.Completion) Then
                Dim objResponse As New APDUResponse(128, 0)
                objResponse.APDUType = APDUType.CompletionResponse
                _objAppProtocol.SendResponse(objResponse)
            End If
        End If
    End Sub

    Public Overrides Sub APDUResponseReceived(sender As Object, e As APDUResponseReceivedEventArgs)

    End Sub

    ''' <summary>
    ''' Success is recorded only after the answer to the completion message has gone out; the abort
    ''' answer ends it the same way with Abort.
    ''' </summary>
    Public Overrides Sub SendSuccessful(sender As Object, e As AppSendSuccessfulEventArgs)
        If (e.APDUBlock.APDUType = APDUType.CompletionResponse) Then
            _objResultData.CodeNumber = TransactionStatusCode.Success
            _objResultData.Message = "Zwischenbericht erfolgreich."
            Complete(_objResultData)
        ElseIf (e.APDUBlock.APDUType = APDUType.PTAbortAPDU) Then
            _objResultData.CodeNumber = TransactionStatusCode.Abort
            _objResultData.Message = "Zwischenbericht abgebrochen."
            Complete(_objResultData)
        End If
    End Sub

    ''' <summary>
    ''' After base handling, the error's code and message replace the result's status, and any
    ''' amount already read is kept.
    ''' </summary>
    Protected Overrides Sub OnError(ByVal Status As TransactionStatus)
        MyBase.OnError(Status)

        _objResultData.CodeNumber = Status.CodeNumber
        _objResultData.Message = Status.Message

        Complete(_objResultData)
    End Sub

End Class
