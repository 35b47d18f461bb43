''' <summary>
''' Runs a card payment authorization against a payment terminal and collects its outcome. Start
''' sends an authorization command for the amount, and APDUReceived then answers each terminal
''' message, filling the result record from status information and gathering receipt print data. The
''' final status is set only in SendSuccessful, once the reply to the terminal's completion or abort
''' has gone out, or in OnError; both pass the same result record to Complete. Success requires that
''' a status information block arrived first.
''' </summary>
Public Class AuthorizationTransactionResultData

    Inherits TransactionStatus

    Public Property ReceiptNr As Integer
    Public Property Amount As Decimal
    Public Property TerminalID As String
    Public Property CardName As String
    Public Property DateVal As DateTime
    Public Property CardNumber As String
    Public Property CardID As Integer
    Public Property ECRReceiptNr As Long
    ''' <summary>
    ''' Receipt output in arrival order: print text blocks add whole items, while print lines are
    ''' appended to the last item.
    ''' </summary>
    Public Property PrintData As New List(Of IPrintoutItem)
    Public Property GenNr As String
    Public Property EMV46 As String
    Public Property EMV47 As String
    Public Property ExpirationDate As DateTime
    Public Property SignatureRequired As Boolean
    Public Property NFC As Boolean
    Public Property TraceNumber As Integer
    Public Property VUNumber As String
    Public Property AdditionalText As String
    Public Property TraceStorno As Integer

End Class

Public Class AuthorizationTransaction

    Inherits Transaction

    ''' <summary>
    ''' One result record per transaction, filled step by step as messages arrive and then handed to
    ''' Complete.
    ''' </summary>
    Private _objResultData As New AuthorizationTransactionResultData
    Private _data As PaymentActionData
    ''' <summary>
    ''' Set by the first status information block; in SendSuccessful it decides whether a completion
    ''' counts as success or failure.
    ''' </summary>
    Private _booStatusInformationExists As Boolean

    Sub New(AppProtocol As ApplicationProtocol, Data As PaymentActionData)
        MyBase.New(Payment.TransactionType.AuthorizationTransaction, AppProtocol)
        _data = Data
    End Sub


    Public Overrides Sub Start()
        MyBase.Start()
        Dim objCommand As New AuthorisationAPDU(_data.Amount, 0)
        _objAppProtocol.Send(objCommand)
    End Sub

    Overrides Sub APDUReceived(sender As Object, e As APDUReceivedEventArgs)
        MyBase.APDUReceived(sender, e)
        ' Once an abort has been flagged, incoming messages are neither processed nor acknowledged
        ' here.
        If _boolToAbort Then Exit Sub

        If e.APDUBlock.APDUType = APDUType.StatusInformation Then
            _booStatusInformationExists = True
            Dim objStatusinfo As StatusInformationAPDU = e.APDUBlock
            ' A missing optional field keeps its default and the remaining fields are still copied.
            ' The block is still acknowledged below, so a partial status never stalls the exchange.
            Try
                If objStatusinfo.ReceiptNr.HasValue Then _objResultData.ReceiptNr = objStatusinfo.ReceiptNr.Value
                If objStatusinfo.Amount.HasValue Then _objResultData.Amount = objStatusinfo.Amount.Value
                _objResultData.TerminalID = objStatusinfo.TerminalID
                _objResultData.CardName = objStatusinfo.CardName
                _objResultData.CardNumber = objStatusinfo.PAN
                If objStatusinfo.CardType.HasValue Then _objResultData.CardID = objStatusinfo.CardType.Value
                ' The cash register receipt number comes from the caller's action data, not from
                ' the terminal.
                _objResultData.ECRReceiptNr = _data.ECRReceiptID
                _objResultData.GenNr = objStatusinfo.GenNr
                _objResultData.SignatureRequired = objStatusinfo.SignatureRequired
                _objResultData.NFC = objStatusinfo.NFC
                _objResultData.EMV46 = objStatusinfo.EMV46
                _objResultData.EMV47 = objStatusinfo.EMV47
                If objStatusinfo.TraceNumber.HasValue Then _objResultData.TraceNumber = objStatusinfo.TraceNumber.Value
                _objResultData.VUNumber = objStatusinfo.VUNumber
                _objResultData.AdditionalText = objStatusinfo.AdditionalText

                ' Value on an empty Nullable throws, so these inner blocks leave ExpirationDate or
                ' DateVal at their defaults without skipping the steps after them.
                Try
                    _objResultData.ExpirationDate = objStatusinfo.ExpireDate.Value
                Catch ex As Exception

                End Try
                Try
                    ' The date parts come from DateVal and the clock parts from Time; if either
                    ' has no value, the whole timestamp stays at its default.
                    _objResultData.DateVal = New Date(objStatusinfo.DateVal.Value.Year, objStatusinfo.DateVal.Value.Month, objStatusinfo.DateVal.Value.Day, objStatusinfo.Time.Value.Hour, objStatusinfo.Time.Value.Minute, objStatusinfo.Time.Value.Second)
                Catch ex As Exception

                End Try
            Catch ex As Exception
            End Try
            Dim objResponse As New APDUResponse(128, 0)
            _objAppProtocol.SendResponse(objResponse)
        ElseIf e.APDUBlock.APDUType = APDUType.PTAbortAPDU Then
            Dim objResponse As New APDUResponse(128, 0)
            ' The reply carries the abort type, so SendSuccessful reports the transaction as
            ' aborted once this reply is sent.
            objResponse.APDUType = APDUType.PTAbortAPDU
            _objAppProtocol.SendResponse(objResponse)
        ElseIf e.APDUBlock.APDUType = APDUType.PrintTextBlock Then
            Dim objPrintTextBlock As PrintTextBlockAPDU = e.APDUBlock
            _objResultData.PrintData.AddRange(objPrintTextBlock.PrintoutItems)
            Dim objResponse As New APDUResponse(128, 0)
            _objAppProtocol.SendResponse(objResponse)
        ElseIf e.APDUBlock.APDUType = APDUType.PrintLine Then
            Dim objPrintLineBlock As PrintLine = e.APDUBlock
            ' A print line that arrives before any print text block gets a fresh item to hold it,
            ' so the index below is never -1.
            If _objResultData.PrintData.Count = 0 Then
                _objResultData.PrintData.Add(New PrintoutItem())
            End If
            _objResultData.PrintData(_objResultData.PrintData.Count - 1).PrintoutData.AddRange(objPrintLineBlock.Lines)
            Dim objResponse As New APDUResponse(128, 0)
            _objAppProtocol.SendResponse(objResponse)
        ElseIf e.APDUBlock.APDUType = APDUType.Completion Then
            Dim objResponse As New APDUResponse(128, 0)
            ' The result is not decided here but later, when SendSuccessful confirms this
            ' CompletionResponse.
            objResponse.APDUType = APDUType.CompletionResponse
            _objAppProtocol.SendResponse(objResponse)
        End If
    End Sub

    Overrides Sub APDUResponseReceived(sender As Object, e As APDUResponseReceivedEventArgs)

    End Sub

    Overrides Sub SendSuccessful(sender As Object, e As AppSendSuccessfulEventArgs)
        If e.APDUBlock.APDUType = APDUType.CompletionResponse Then
            ' Example: a terminal that sends Completion without any status information yields
            ' Failed, even if print lines arrived.
            If Not _booStatusInformationExists Then
                _objResultData.CodeNumber = TransactionStatusCode.Failed
                _objResultData.Message = "Zahlung nicht möglich."
            Else
                _objResultData.CodeNumber = TransactionStatusCode.Success
                _objResultData.Message = "Zahlung erfolgreich."
            End If
            Complete(_objResultData)
        ElseIf e.APDUBlock.APDUType = APDUType.PTAbortAPDU Then
            _objResultData.CodeNumber = TransactionStatusCode.Abort
            _objResultData.Message = "Zahlung abgebrochen."
            Complete(_objResultData)
        End If
    End Sub

    ''' <summary>
    ''' Errors reported through the base class overwrite the code and message on the same record and
    ''' complete the transaction. Fields already copied are kept.
    ''' </summary>
    Protected Overrides Sub OnError(Status As TransactionStatus)
        MyBase.OnError(Status)
        _objResultData.CodeNumber = Status.CodeNumber
        _objResultData.Message = Status.Message
        Complete(_objResultData)
    End Sub

End Class
