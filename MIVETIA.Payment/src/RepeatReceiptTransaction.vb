''' <summary>
''' Asks the terminal to repeat its last receipt and gathers what it sends back.
''' RepeatReceiptTransaction sends one request carrying the password, then answers each block the
''' terminal delivers. Status values go into a nested AuthorizationTransactionResultData, and
''' receipt text goes into the outer PrintData list. The transaction completes with that result when
''' its answer to the terminal's completion or abort message has been sent successfully, or when an
''' error is reported.
''' </summary>
Public Class RepeatReceiptTransactionResultData
    Inherits TransactionStatus

    Private _strPrintData As New List(Of IPrintoutItem)
    ''' <summary>
    ''' Daten Äußere Belegseite
    ''' </summary>
    Public Property PrintData() As List(Of IPrintoutItem)
        Get
            Return _strPrintData
        End Get
        Set(ByVal value As List(Of IPrintoutItem))
            _strPrintData = value
        End Set
    End Property

    ''' <summary>
    ''' Created together with the result and exposed read-only, so the handlers can write into it
    ''' without ever creating it.
    ''' </summary>
    Private _objAuthorizationTransactionResultData As New AuthorizationTransactionResultData
    Public ReadOnly Property AuthorizationTransactionResultData() As AuthorizationTransactionResultData
        Get
            Return _objAuthorizationTransactionResultData
        End Get
    End Property
End Class

Public Class RepeatReceiptTransaction
    Inherits Transaction

    Private _strPassword As String
    ''' <summary>
    ''' Filled across all received blocks and handed to Complete on every finishing path.
    ''' </summary>
    Private _objResultData As New RepeatReceiptTransactionResultData

    ''' <summary>
    ''' Only stores the password; the request is built when Start runs.
    ''' </summary>
    Public Sub New(ByVal AppProtocol As ApplicationProtocol, ByVal Password As String)
        MyBase.New(TransactionType.RepeatReceipt, AppProtocol)

        _strPassword = Password
    End Sub

    Public Overrides Sub Start()
        MyBase.Start()

        ' The request carries only the password; no receipt number is sent.
        Dim objData As New RepeatReceiptAPDU(_strPassword)
        _objAppProtocol.Send(objData)
    End Sub

    ''' <summary>
    ''' Base handling runs first; if the abort flag is set afterwards, nothing is recorded or
    ''' answered. Block types not listed get no answer.
    ''' </summary>
    Public Overrides Sub APDUReceived(sender As Object, e As APDUReceivedEventArgs)
        MyBase.APDUReceived(sender, e)

        If (Not _boolToAbort) Then
            If (e.APDUBlock.APDUType = APDUType.StatusInformation) Then
                Dim objAPDU As StatusInformationAPDU = e.APDUBlock

                ' A missing ReceiptNr, Amount or CardType keeps its default and the remaining
                ' fields are still copied; the acknowledgement is sent anyway. ECRReceiptNr is
                ' never set for a repeat.
                Try

                    If objAPDU.ReceiptNr.HasValue Then _objResultData.AuthorizationTransactionResultData.ReceiptNr = objAPDU.ReceiptNr.Value
                    If objAPDU.Amount.HasValue Then _objResultData.AuthorizationTransactionResultData.Amount = objAPDU.Amount.Value
                    ' Status fields go into the nested authorization result, not the outer object,
                    ' so callers read them through AuthorizationTransactionResultData.
                    _objResultData.AuthorizationTransactionResultData.TerminalID = objAPDU.TerminalID
                    _objResultData.AuthorizationTransactionResultData.CardName = objAPDU.CardName
                    _objResultData.AuthorizationTransactionResultData.CardNumber = objAPDU.PAN
                    If objAPDU.CardType.HasValue Then _objResultData.AuthorizationTransactionResultData.CardID = objAPDU.CardType.Value
                    _objResultData.AuthorizationTransactionResultData.GenNr = objAPDU.GenNr
                    _objResultData.AuthorizationTransactionResultData.SignatureRequired = objAPDU.SignatureRequired
                    _objResultData.AuthorizationTransactionResultData.NFC = objAPDU.NFC
                    _objResultData.AuthorizationTransactionResultData.EMV46 = objAPDU.EMV46
                    _objResultData.AuthorizationTransactionResultData.EMV47 = objAPDU.EMV47

                    If (objAPDU.TraceNumber.HasValue) Then
                        _objResultData.AuthorizationTransactionResultData.TraceNumber = objAPDU.TraceNumber.Value
                    End If

                    _objResultData.AuthorizationTransactionResultData.VUNumber = objAPDU.VUNumber
                    _objResultData.AuthorizationTransactionResultData.AdditionalText = objAPDU.AdditionalText

                    ' Kept separate so that a failing expiry read does not skip the date and time
                    ' assembly.
                    Try
                        _objResultData.AuthorizationTransactionResultData.ExpirationDate = objAPDU.ExpireDate.Value
                    Catch ex As Exception

                    End Try

                    Try
                        ' Joins the date of DateVal with the hour, minute and second of Time. If
                        ' anything here throws, the previous value stays.
                        _objResultData.AuthorizationTransactionResultData.DateVal = New DateTime(
                            objAPDU.DateVal.Value.Year, objAPDU.DateVal.Value.Month,
                            objAPDU.DateVal.Value.Day, objAPDU.Time.Value.Hour,
                            objAPDU.Time.Value.Minute, objAPDU.Time.Value.Second)
                    Catch ex As Exception

                    End Try
                Catch ex As Exception

                End Try

                Dim objResponse As New APDUResponse(128, 0)
                _objAppProtocol.SendResponse(objResponse)

            ElseIf (e.APDUBlock.APDUType = APDUType.PTAbortAPDU) Then
                Dim objResponse As New APDUResponse(128, 0)
                objResponse.APDUType = APDUType.PTAbortAPDU
                _objAppProtocol.SendResponse(objResponse)
            ElseIf (e.APDUBlock.APDUType = APDUType.PrintTextBlock) Then
                Dim objPrintTextBlock As PrintTextBlockAPDU = e.APDUBlock
                ' Receipt items are collected on the outer result, beside the nested authorization
                ' data.
                _objResultData.PrintData.AddRange(objPrintTextBlock.PrintoutItems)

                Dim objResponse As New APDUResponse(128, 0)
                _objAppProtocol.SendResponse(objResponse)
            ElseIf (e.APDUBlock.APDUType = APDUType.PrintLine) Then
                Dim objPrintLine As PrintLine = e.APDUBlock

                ' An empty item is created when a PrintLine arrives first, so its lines still have
                ' a target.
                If (_objResultData.PrintData.Count = 0) Then
                    _objResultData.PrintData.Add(New PrintoutItem)
                End If
                ' Lines extend whichever item was added last.
                _objResultData.PrintData(_objResultData.PrintData.Count - 1).PrintoutData.AddRange(objPrintLine.Lines)

                Dim objResponse As New APDUResponse(128, 0)
                _objAppProtocol.SendResponse(objResponse)
            ElseIf (e.APDUBlock.APDUType = APDUType.Completion) Then
                Dim objResponse As New APDUResponse(128, 0)
                objResponse.APDUType = APDUType.CompletionResponse
                ' Completion is only answered here. Success is recorded once this answer is
                ' reported as sent.
                _objAppProtocol.SendResponse(objResponse)
            End If
        End If
    End Sub

    Public Overrides Sub APDUResponseReceived(sender As Object, e As APDUResponseReceivedEventArgs)

    End Sub

    ''' <summary>
    ''' Only the completion and abort answers end the transaction; any other successful send is
    ''' ignored.
    ''' </summary>
    Public Overrides Sub SendSuccessful(sender As Object, e As AppSendSuccessfulEventArgs)
        If (e.APDUBlock.APDUType = APDUType.CompletionResponse) Then
            _objResultData.CodeNumber = TransactionStatusCode.Success
            _objResultData.Message = "Repeat Receipt erfolgreich."
            Complete(_objResultData)
        ElseIf (e.APDUBlock.APDUType = APDUType.PTAbortAPDU) Then
            _objResultData.CodeNumber = TransactionStatusCode.Abort
            _objResultData.Message = "Repeat Receipt abgebrochen."
            Complete(_objResultData)
        End If
    End Sub

    ''' <summary>
    ''' Base handling runs first; then the error status replaces the result's code and message,
    ''' while gathered data stays attached.
    ''' </summary>
    Protected Overrides Sub OnError(ByVal Status As TransactionStatus)
        MyBase.OnError(Status)

        _objResultData.CodeNumber = Status.CodeNumber
        _objResultData.Message = Status.Message

        Complete(_objResultData)
    End Sub

End Class
