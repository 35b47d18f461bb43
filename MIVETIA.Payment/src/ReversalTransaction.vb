''' <summary>
''' Reverses an earlier card payment identified by its receipt number and collects the terminal's
''' report of the reversal. ReversalTransaction sends the password and receipt number, then answers
''' each block the terminal sends. Status values, including the trace number of the reversed
''' payment, go into a nested AuthorizationTransactionResultData, while receipt text is gathered in
''' the outer PrintData list. The same result object is completed on success, abort or error.
''' </summary>
Public Class ReversalTransactionResultData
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
    ''' Created with the result and read-only, so status values always have a target object to be
    ''' written into.
    ''' </summary>
    Private _objAuthorizationTransactionResultData As New AuthorizationTransactionResultData
    Public ReadOnly Property AuthorizationTransactionResultData() As AuthorizationTransactionResultData
        Get
            Return _objAuthorizationTransactionResultData
        End Get
    End Property

End Class

Public Class ReversalTransaction
    Inherits Transaction


    Private _strPassword As String
    ''' <summary>
    ''' Receipt number of the payment to reverse, kept from construction until Start sends it.
    ''' </summary>
    Private _ushortReceiptNr As UShort
    Private _objResultData As New ReversalTransactionResultData

    ''' <summary>
    ''' Constructor for the ReversalTransaction
    ''' </summary>
    ''' <param name="ReceiptNr">Receipt number</param>
    ''' <param name="Password">Password</param>
    Public Sub New(ByVal AppProtocol As ApplicationProtocol, ByVal ReceiptNr As UShort, ByVal Password As String)
        MyBase.New(TransactionType.ReversalTransaction, AppProtocol)

        _ushortReceiptNr = ReceiptNr
        _strPassword = Password
    End Sub

    Public Overrides Sub Start()
        MyBase.Start()

        ' The request carries the password and the receipt number given to the constructor.
        Dim objData As New ReversalAPDU(_strPassword, _ushortReceiptNr)
        _objAppProtocol.Send(objData)
    End Sub

    ''' <summary>
    ''' Base handling runs first; if the abort flag is set afterwards, the block is neither recorded
    ''' nor answered. Unlisted block types get no answer.
    ''' </summary>
    Public Overrides Sub APDUReceived(sender As Object, e As APDUReceivedEventArgs)
        MyBase.APDUReceived(sender, e)

        If (Not _boolToAbort) Then
            If (e.APDUBlock.APDUType = APDUType.StatusInformation) Then
                Dim objAPDU As StatusInformationAPDU = e.APDUBlock

                ' A missing ReceiptNr or CardType keeps its default and the remaining fields are
                ' still copied. The acknowledgement is sent either way.
                Try

                    If objAPDU.ReceiptNr.HasValue Then _objResultData.AuthorizationTransactionResultData.ReceiptNr = objAPDU.ReceiptNr.Value

                    ' Amount is guarded the same way, so a block without it leaves any earlier
                    ' amount unchanged.
                    If (objAPDU.Amount.HasValue) Then
                        _objResultData.AuthorizationTransactionResultData.Amount = objAPDU.Amount.Value
                    End If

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

                    ' The original payment's trace number goes into TraceStorno only when the
                    ' terminal sends it.
                    If (objAPDU.OrigTraceNumber.HasValue) Then
                        _objResultData.AuthorizationTransactionResultData.TraceStorno = objAPDU.OrigTraceNumber.Value
                    End If

                    _objResultData.AuthorizationTransactionResultData.VUNumber = objAPDU.VUNumber
                    _objResultData.AuthorizationTransactionResultData.AdditionalText = objAPDU.AdditionalText

                    ' A failing expiry read is swallowed here, so the date and time assembly still
                    ' runs.
                    Try
                        _objResultData.AuthorizationTransactionResultData.ExpirationDate = objAPDU.ExpireDate.Value
                    Catch ex As Exception

                    End Try

                    Try
                        ' Year, month and day come from DateVal, and hour, minute and second come
                        ' from Time. If anything throws, DateVal keeps its previous value.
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
                ' Items from each print block are appended in arrival order.
                _objResultData.PrintData.AddRange(objPrintTextBlock.PrintoutItems)

                Dim objResponse As New APDUResponse(128, 0)
                _objAppProtocol.SendResponse(objResponse)
            ElseIf (e.APDUBlock.APDUType = APDUType.PrintLine) Then
                Dim objPrintLine As PrintLine = e.APDUBlock

                ' A PrintLine that comes before any print block gets a new empty item to hold it.
                If (_objResultData.PrintData.Count = 0) Then
                    _objResultData.PrintData.Add(New PrintoutItem)
                End If
                _objResultData.PrintData(_objResultData.PrintData.Count - 1).PrintoutData.AddRange(objPrintLine.Lines)

                Dim objResponse As New APDUResponse(128, 0)
                _objAppProtocol.SendResponse(objResponse)
            ElseIf (e.APDUBlock.APDUType = APDUType.Completion) Then
                Dim objResponse As New APDUResponse(128, 0)
                ' Completion is answered here, but success is recorded only when SendSuccessful
                ' reports this answer as sent.
                objResponse.APDUType = APDUType.CompletionResponse
                _objAppProtocol.SendResponse(objResponse)
            End If
        End If
    End Sub

    Public Overrides Sub APDUResponseReceived(sender As Object, e As APDUResponseReceivedEventArgs)

    End Sub

    ''' <summary>
    ''' Only these two answer types finish the reversal; any other successful send is ignored.
    ''' </summary>
    Public Overrides Sub SendSuccessful(sender As Object, e As AppSendSuccessfulEventArgs)
        If (e.APDUBlock.APDUType = APDUType.CompletionResponse) Then
            _objResultData.CodeNumber = TransactionStatusCode.Success
            _objResultData.Message = "Storno erfolgreich."
            Complete(_objResultData)
        ElseIf (e.APDUBlock.APDUType = APDUType.PTAbortAPDU) Then
            _objResultData.CodeNumber = TransactionStatusCode.Abort
            _objResultData.Message = "Storno abgebrochen."
            Complete(_objResultData)
        End If
    End Sub

    ''' <summary>
    ''' After base handling, the error's code and message replace the result's status, while status
    ''' fields and receipt text gathered so far are kept.
    ''' </summary>
    Protected Overrides Sub OnError(ByVal Status As TransactionStatus)
        MyBase.OnError(Status)

        _objResultData.CodeNumber = Status.CodeNumber
        _objResultData.Message = Status.Message

        Complete(_objResultData)
    End Sub

End Class
