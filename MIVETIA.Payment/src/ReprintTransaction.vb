''' <summary>
''' Carries only the status code and message; no receipt data is kept for a reprint.
''' </summary>
Public Class ReprintTransactionResultData
    Inherits TransactionStatus

End Class

''' <summary>
''' Requests a reprint and acknowledges the terminal's messages without keeping any of their
''' content.
''' </summary>
Public Class ReprintTransaction
    Inherits Transaction


    Private _ushortReceiptNr As UShort
    Private _objResultData As New ReprintTransactionResultData

    ''' <summary>
    ''' Constructor for the ReprintTransaction
    ''' </summary>
    ''' <param name="ReceiptNr">Receipt number</param>
    Public Sub New(ByVal AppProtocol As ApplicationProtocol, ByVal ReceiptNr As UShort)
        MyBase.New(TransactionType.ReprintTransaction, AppProtocol)

        _ushortReceiptNr = ReceiptNr
    End Sub

    ''' <summary>
    ''' Start the reprint request sequence
    ''' </summary>
    Public Overrides Sub Start()
        MyBase.Start()

        Dim objData As New ReprintAPDU
        _objAppProtocol.Send(objData)
    End Sub

    ''' <summary>
    ''' Called when an APDU block was received by the payment terminal
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Public Overrides Sub APDUReceived(sender As Object, e As APDUReceivedEventArgs)
        MyBase.APDUReceived(sender, e)

        If (Not _boolToAbort) Then
            If (e.APDUBlock.APDUType = APDUType.StatusInformation) Then
                ' Status information is acknowledged but not read.
                Dim objResponse As New APDUResponse(128, 0)
                _objAppProtocol.SendResponse(objResponse)
            ElseIf (e.APDUBlock.APDUType = APDUType.PTAbortAPDU) Then
                Dim objResponse As New APDUResponse(128, 0)
                ' Typed PTAbortAPDU so that SendSuccessful completes the reprint as aborted.
                objResponse.APDUType = APDUType.PTAbortAPDU
                _objAppProtocol.SendResponse(objResponse)
            ElseIf (e.APDUBlock.APDUType = APDUType.PrintTextBlock) Then
                ' The printed content is discarded; only the acknowledgement matters here.
                Dim objResponse As New APDUResponse(128, 0)
                _objAppProtocol.SendResponse(objResponse)
            ElseIf (e.APDUBlock.APDUType = APDUType.Completion) Then
                Dim objResponse As New APDUResponse(128, 0)
                ' Success is reported only after this CompletionResponse has been sent.
                objResponse.APDUType = APDUType.CompletionResponse
                _objAppProtocol.SendResponse(objResponse)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Called when an APDU response was received by the payment terminal
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Public Overrides Sub APDUResponseReceived(sender As Object, e As APDUResponseReceivedEventArgs)

    End Sub

    ''' <summary>
    ''' Called when an APDU block was successfully sent by the payment terminal
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Public Overrides Sub SendSuccessful(sender As Object, e As AppSendSuccessfulEventArgs)
        ' Acknowledgements of other messages do not end the transaction.
        If (e.APDUBlock.APDUType = APDUType.CompletionResponse) Then
            _objResultData.CodeNumber = TransactionStatusCode.Success
            _objResultData.Message = "Reprint successful"
            Complete(_objResultData)
        ElseIf (e.APDUBlock.APDUType = APDUType.PTAbortAPDU) Then
            _objResultData.CodeNumber = TransactionStatusCode.Abort
            _objResultData.Message = "Reprint abgebrochen."
            Complete(_objResultData)
        End If
    End Sub

    Protected Overrides Sub OnError(ByVal Status As TransactionStatus)
        MyBase.OnError(Status)

        ' On error, the caller receives the same result object carrying the error's code and
        ' message.
        _objResultData.CodeNumber = Status.CodeNumber
        _objResultData.Message = Status.Message

        Complete(_objResultData)
    End Sub

End Class
