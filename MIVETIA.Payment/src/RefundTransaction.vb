''' <summary>
''' Runs a refund (credit) on a payment terminal and gathers its result. RefundTransaction sends one
''' refund request when started, then reacts to each block the terminal sends. Status information is
''' copied into a RefundTransactionResultData, receipt text is gathered into PrintData, and each
''' handled block is acknowledged. The transaction finishes in one of three ways: once the answer to
''' the terminal's completion message has been sent successfully, once the answer to its abort
''' message has been sent successfully, or when an error is reported. All three paths hand the same
''' result object to Complete.
''' </summary>
Public Class RefundTransactionResultData
    Inherits TransactionStatus

    Private _receiptNr As Integer
    ''' <summary>
    ''' Belegnummer
    ''' </summary>
    Public Property ReceiptNr() As Integer
        Get
            Return _receiptNr
        End Get
        Set(ByVal value As Integer)
            _receiptNr = value
        End Set
    End Property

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

    Private _strTerminalID As String
    ''' <summary>
    ''' Terminal ID
    ''' </summary>
    Public Property TerminalID() As String
        Get
            Return _strTerminalID
        End Get
        Set(ByVal value As String)
            _strTerminalID = value
        End Set
    End Property

    Private _strCardName As String
    ''' <summary>
    ''' Kartenbezeichnung
    ''' </summary>
    Public Property CardName() As String
        Get
            Return _strCardName
        End Get
        Set(ByVal value As String)
            _strCardName = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty list, so the PrintTextBlock and PrintLine handlers can append to it
    ''' without creating it first.
    ''' </summary>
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
    ''' Holds the terminal's date joined with its time of day. It keeps its previous value when
    ''' building that combined value throws.
    ''' </summary>
    Private _objDateVal As DateTime
    ''' <summary>
    ''' Belegdatum
    ''' </summary>
    Public Property DateVal() As DateTime
        Get
            Return _objDateVal
        End Get
        Set(ByVal value As DateTime)
            _objDateVal = value
        End Set
    End Property

    Private _strCardNumber As String
    ''' <summary>
    ''' Kartennummer
    ''' </summary>
    Public Property CardNumber() As String
        Get
            Return _strCardNumber
        End Get
        Set(ByVal value As String)
            _strCardNumber = value
        End Set
    End Property

    Private _intCardID As Integer
    ''' <summary>
    ''' Karten-ID
    ''' </summary>
    Public Property CardID() As Integer
        Get
            Return _intCardID
        End Get
        Set(ByVal value As Integer)
            _intCardID = value
        End Set
    End Property

    ''' <summary>
    ''' Filled from the caller's refund data, not from anything the terminal reports.
    ''' </summary>
    Private _lngECRReceiptNr As Long
    ''' <summary>
    ''' ECR Belegnummer
    ''' </summary>
    Public Property ECRReceiptNr() As Long
        Get
            Return _lngECRReceiptNr
        End Get
        Set(ByVal value As Long)
            _lngECRReceiptNr = value
        End Set
    End Property

    Private _strGenNr As String
    ''' <summary>
    ''' Genehmigungsnummer
    ''' </summary>
    Public Property GenNr() As String
        Get
            Return _strGenNr
        End Get
        Set(ByVal value As String)
            _strGenNr = value
        End Set
    End Property

    Private _strEMV46 As String
    ''' <summary>
    ''' EMV Tag 46 = Report von ec Schnittstelle
    ''' </summary>
    Public Property EMV46() As String
        Get
            Return _strEMV46
        End Get
        Set(ByVal value As String)
            _strEMV46 = value
        End Set
    End Property

    Private _strEMV47 As String
    ''' <summary>
    ''' EMV Tag 47 = Report von kartenherausgebender Stelle
    ''' </summary>
    Public Property EMV47() As String
        Get
            Return _strEMV47
        End Get
        Set(ByVal value As String)
            _strEMV47 = value
        End Set
    End Property

    ''' <summary>
    ''' Keeps its previous value when reading the expiry date from a status block throws, because
    ''' that failure is swallowed.
    ''' </summary>
    Private _objExpirationDate As DateTime
    ''' <summary>
    ''' Ablaufdatum
    ''' </summary>
    Public Property ExpirationDate() As DateTime
        Get
            Return _objExpirationDate
        End Get
        Set(ByVal value As DateTime)
            _objExpirationDate = value
        End Set
    End Property

    Private _boolSignatureRequired As Boolean
    ''' <summary>
    ''' Signature required
    ''' </summary>
    Public Property SignatureRequired() As Boolean
        Get
            Return _boolSignatureRequired
        End Get
        Set(ByVal value As Boolean)
            _boolSignatureRequired = value
        End Set
    End Property

    Private _booNFC As Boolean
    ''' <summary>
    ''' NFC/Kann-zahlung
    ''' </summary>
    Public Property NFC() As Boolean
        Get
            Return _booNFC
        End Get
        Set(ByVal value As Boolean)
            _booNFC = value
        End Set
    End Property

    Private _intTraceNumber As Integer
    ''' <summary>
    ''' Trace-Nummer
    ''' </summary>
    Public Property TraceNumber() As Integer
        Get
            Return _intTraceNumber
        End Get
        Set(ByVal value As Integer)
            _intTraceNumber = value
        End Set
    End Property

    Private _strVUNumber As String
    ''' <summary>
    ''' VU-Nummer (der Akzeptanz)
    ''' </summary>
    Public Property VUNumber() As String
        Get
            Return _strVUNumber
        End Get
        Set(ByVal value As String)
            _strVUNumber = value
        End Set
    End Property

    Private _strAdditionalText As String
    ''' <summary>
    ''' Additional Text (Kartentyp)
    ''' </summary>
    Public Property AdditionalText() As String
        Get
            Return _strAdditionalText
        End Get
        Set(ByVal value As String)
            _strAdditionalText = value
        End Set
    End Property

    Private _intTraceStorno As Integer
    ''' <summary>
    ''' Trace-Nummer des stornierten Beleges (Von EMV46 abgeleitet)
    ''' </summary>
    Public Property TraceStorno() As Integer
        Get
            Return _intTraceStorno
        End Get
        Set(ByVal value As Integer)
            _intTraceStorno = value
        End Set
    End Property


End Class

Public Class RefundTransaction
    Inherits Transaction

    ''' <summary>
    ''' One result object is filled across all received blocks and passed to Complete on success,
    ''' abort or error. Later status blocks overwrite the unguarded fields, while HasValue-guarded
    ''' fields keep earlier values when a later block lacks them.
    ''' </summary>
    Private _objResultData As New RefundTransactionResultData

    ''' <summary>
    ''' Input captured at construction and used only when Start builds the refund request.
    ''' </summary>
    Private _data As RefundActionData
    Private _strPassword As String
    ''' <summary>
    ''' Only stores its arguments; nothing is sent to the terminal until Start is called.
    ''' </summary>
    Public Sub New(ByVal AppProtocol As ApplicationProtocol, ByVal Data As RefundActionData, ByVal Password As String)
        MyBase.New(TransactionType.RefundTransaction, AppProtocol)

        _data = Data
        _strPassword = Password
    End Sub

    Public Overrides Sub Start()
        MyBase.Start()

        ' Base start logic runs before the request is built from the refund amount and the
        ' password.
        Dim objData As New RefundAPDU(_data.Amount, 0, _strPassword)
        _objAppProtocol.Send(objData)
    End Sub

    ''' <summary>
    ''' Base handling runs first; if the abort flag is set afterwards, the block is neither recorded
    ''' nor answered. Each handled type is answered with an APDUResponse built from 128 and 0. Block
    ''' types not listed here get no answer from this method.
    ''' </summary>
    Public Overrides Sub APDUReceived(sender As Object, e As APDUReceivedEventArgs)
        MyBase.APDUReceived(sender, e)

        If (Not _boolToAbort) Then
            If (e.APDUBlock.APDUType = APDUType.StatusInformation) Then
                Dim objAPDU As StatusInformationAPDU = e.APDUBlock

                ' A missing ReceiptNr, Amount or CardType keeps its default and the remaining
                ' fields are still copied. The acknowledgement below is sent either way.
                Try

                    If objAPDU.ReceiptNr.HasValue Then _objResultData.ReceiptNr = objAPDU.ReceiptNr.Value
                    If objAPDU.Amount.HasValue Then _objResultData.Amount = objAPDU.Amount.Value
                    ' These reference and flag fields are replaced by every status block, unlike
                    ' the HasValue-guarded ones.
                    _objResultData.TerminalID = objAPDU.TerminalID
                    _objResultData.CardName = objAPDU.CardName
                    _objResultData.CardNumber = objAPDU.PAN
                    If objAPDU.CardType.HasValue Then _objResultData.CardID = objAPDU.CardType.Value
                    ' The ECR receipt number comes from the caller's refund data rather than the
                    ' terminal.
                    _objResultData.ECRReceiptNr = _data.ECRReceiptID
                    _objResultData.GenNr = objAPDU.GenNr
                    _objResultData.SignatureRequired = objAPDU.SignatureRequired
                    _objResultData.NFC = objAPDU.NFC
                    _objResultData.EMV46 = objAPDU.EMV46
                    _objResultData.EMV47 = objAPDU.EMV47

                    If (objAPDU.TraceNumber.HasValue) Then
                        _objResultData.TraceNumber = objAPDU.TraceNumber.Value
                    End If

                    _objResultData.VUNumber = objAPDU.VUNumber
                    _objResultData.AdditionalText = objAPDU.AdditionalText

                    ' Isolated in its own Try so that a failing expiry read does not skip the date
                    ' and time assembly below.
                    Try
                        _objResultData.ExpirationDate = objAPDU.ExpireDate.Value
                    Catch ex As Exception

                    End Try

                    Try
                        ' Takes the year, month and day from DateVal and the hour, minute and
                        ' second from Time, dropping any fractional seconds. If either read or the
                        ' combination throws, DateVal keeps its previous value.
                        _objResultData.DateVal = New DateTime(
                            objAPDU.DateVal.Value.Year, objAPDU.DateVal.Value.Month,
                            objAPDU.DateVal.Value.Day, objAPDU.Time.Value.Hour,
                            objAPDU.Time.Value.Minute, objAPDU.Time.Value.Second)
                    Catch ex As Exception

                    End Try
                Catch ex As Exception

                End Try

                ' Acknowledges the status block. Unlike the abort and completion answers, its type
                ' is not changed after construction.
                Dim objResponse As New APDUResponse(128, 0)
                _objAppProtocol.SendResponse(objResponse)

            ElseIf (e.APDUBlock.APDUType = APDUType.PTAbortAPDU) Then
                Dim objResponse As New APDUResponse(128, 0)
                ' Retyped so that, once this answer is sent, SendSuccessful finishes the
                ' transaction as aborted.
                objResponse.APDUType = APDUType.PTAbortAPDU
                _objAppProtocol.SendResponse(objResponse)
            ElseIf (e.APDUBlock.APDUType = APDUType.PrintTextBlock) Then
                Dim objPrintTextBlock As PrintTextBlockAPDU = e.APDUBlock
                ' Appends the block's items in arrival order, so a receipt spread over several
                ' blocks accumulates in one list.
                _objResultData.PrintData.AddRange(objPrintTextBlock.PrintoutItems)

                Dim objResponse As New APDUResponse(128, 0)
                _objAppProtocol.SendResponse(objResponse)
            ElseIf (e.APDUBlock.APDUType = APDUType.PrintLine) Then
                Dim objPrintLine As PrintLine = e.APDUBlock

                ' A PrintLine that arrives before any print block gets an empty item to hold its
                ' lines.
                If (_objResultData.PrintData.Count = 0) Then
                    _objResultData.PrintData.Add(New PrintoutItem)
                End If
                ' Lines always extend the last item. For example, after a text block with two
                ' items, they are added to the item at index 1.
                _objResultData.PrintData(_objResultData.PrintData.Count - 1).PrintoutData.AddRange(objPrintLine.Lines)

                Dim objResponse As New APDUResponse(128, 0)
                _objAppProtocol.SendResponse(objResponse)
            ElseIf (e.APDUBlock.APDUType = APDUType.Completion) Then
                Dim objResponse As New APDUResponse(128, 0)
                ' The transaction does not finish here; it finishes only when SendSuccessful
                ' reports this answer as sent.
                objResponse.APDUType = APDUType.CompletionResponse
                _objAppProtocol.SendResponse(objResponse)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Responses from the terminal need no handling in this transaction.
    ''' </summary>
    Public Overrides Sub APDUResponseReceived(sender As Object, e As APDUResponseReceivedEventArgs)

    End Sub

    ''' <summary>
    ''' Sends of any type other than these two change nothing, so the request and the plain
    ''' acknowledgements never end the transaction.
    ''' </summary>
    Public Overrides Sub SendSuccessful(sender As Object, e As AppSendSuccessfulEventArgs)
        If (e.APDUBlock.APDUType = APDUType.CompletionResponse) Then
            _objResultData.CodeNumber = TransactionStatusCode.Success
            _objResultData.Message = "Gutschrift erfolgreich."
            Complete(_objResultData)
        ElseIf (e.APDUBlock.APDUType = APDUType.PTAbortAPDU) Then
            _objResultData.CodeNumber = TransactionStatusCode.Abort
            _objResultData.Message = "Gutschrift abgebrochen."
            Complete(_objResultData)
        End If
    End Sub

    ''' <summary>
    ''' Base error handling runs first. The error's code and message then overwrite the result's
    ''' status, while fields and print data gathered so far are kept and delivered with it.
    ''' </summary>
    Protected Overrides Sub OnError(ByVal Status As TransactionStatus)
        MyBase.OnError(Status)

        _objResultData.CodeNumber = Status.CodeNumber
        _objResultData.Message = Status.Message

        Complete(_objResultData)
    End Sub

End Class
