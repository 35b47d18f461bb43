''' <summary>
''' Runs a telephonic authorisation for the amount in a TelephonicAuthorisationActionData and
''' gathers what the terminal reports into a TelephonicAuthorisationTransactionResultData. Start
''' sends a TelephonicAuthorisationAPDU with the password and amount. StatusInformation fills the
''' card, amount, receipt and trace fields, and PrintTextBlock and PrintLine build up the receipt
''' text; each of these is answered with APDUResponse(128, 0). One result object lasts for the whole
''' exchange, so later APDUs overwrite or extend earlier data. The outcome is raised from
''' SendSuccessful after the reply to Completion or an abort, or from OnError on a terminal error
''' answer.
''' </summary>
Public Class TelephonicAuthorisationTransactionResultData
    Inherits TransactionStatus


    Private _receiptNr As Integer

    ''' <summary>
    ''' Stays 0 unless a StatusInformation APDU carried a receipt number.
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
    ''' Stays 0 unless the terminal reported an amount; it is not taken from the requested amount.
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

    Public Property TerminalID() As String
        Get
            Return _strTerminalID
        End Get
        Set(ByVal value As String)
            _strTerminalID = value
        End Set
    End Property

    Private _strCardName As String

    Public Property CardName() As String
        Get
            Return _strCardName
        End Get
        Set(ByVal value As String)
            _strCardName = value
        End Set
    End Property

    ''' <summary>
    ''' Built from two terminal fields, the date and the time, in APDUReceived; it keeps the
    ''' DateTime default if either is missing.
    ''' </summary>
    Private _objDateVal As DateTime
    Public Property DateVal() As DateTime
        Get
            Return _objDateVal
        End Get
        Set(ByVal value As DateTime)
            _objDateVal = value
        End Set
    End Property

    Private _strCardNumber As String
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
    ''' Filled from the terminal's CardType when present, otherwise 0.
    ''' </summary>
    Public Property CardID() As Integer
        Get
            Return _intCardID
        End Get
        Set(ByVal value As Integer)
            _intCardID = value
        End Set
    End Property

    Private _lngECRReceiptNr As Long
    ''' <summary>
    ''' Taken from the action data's ECRReceiptID, not from the terminal.
    ''' </summary>
    Public Property ECRReceiptNr() As Long
        Get
            Return _lngECRReceiptNr
        End Get
        Set(ByVal value As Long)
            _lngECRReceiptNr = value
        End Set
    End Property

    Private _strPrintData As New List(Of IPrintoutItem)
    ''' <summary>
    ''' Starts as an empty list so APDUReceived can append without a check; setting it to Nothing
    ''' would make the next print APDU throw.
    ''' </summary>
    Public Property PrintData() As List(Of IPrintoutItem)
        Get
            Return _strPrintData
        End Get
        Set(ByVal value As List(Of IPrintoutItem))
            _strPrintData = value
        End Set
    End Property

    Private _strGenNr As String
    Public Property GenNr() As String
        Get
            Return _strGenNr
        End Get
        Set(ByVal value As String)
            _strGenNr = value
        End Set
    End Property

    Private _strEMV46 As String
    Public Property EMV46() As String
        Get
            Return _strEMV46
        End Get
        Set(ByVal value As String)
            _strEMV46 = value
        End Set
    End Property

    Private _strEMV47 As String
    Public Property EMV47() As String
        Get
            Return _strEMV47
        End Get
        Set(ByVal value As String)
            _strEMV47 = value
        End Set
    End Property


    Private _objExpirationDate As DateTime
    ''' <summary>
    ''' Keeps the DateTime default when the terminal gives no usable expiry date, because reading it
    ''' has its own empty catch.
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
    Public Property SignatureRequired() As Boolean
        Get
            Return _boolSignatureRequired
        End Get
        Set(ByVal value As Boolean)
            _boolSignatureRequired = value
        End Set
    End Property

    Private _booNFC As Boolean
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
    ''' Stays 0 unless the terminal sent a trace number.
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
    Public Property VUNumber() As String
        Get
            Return _strVUNumber
        End Get
        Set(ByVal value As String)
            _strVUNumber = value
        End Set
    End Property


    Private _strAdditionalText As String
    Public Property AdditionalText() As String
        Get
            Return _strAdditionalText
        End Get
        Set(ByVal value As String)
            _strAdditionalText = value
        End Set
    End Property

    Private _intTraceStorno As Integer
    Public Property TraceStorno() As Integer
        Get
            Return _intTraceStorno
        End Get
        Set(ByVal value As Integer)
            _intTraceStorno = value
        End Set
    End Property

End Class

Public Class TelephonicAuthorisationTransaction
    Inherits Transaction

    ''' <summary>
    ''' Shared by every callback of this transaction and never reset, so a field set by one
    ''' StatusInformation stays until a later one overwrites it.
    ''' </summary>
    Private _objResultData As New TelephonicAuthorisationTransactionResultData
    Private _data As TelephonicAuthorisationActionData
    Private _strPassword As String

    Public Sub New(ByVal AppProtocol As ApplicationProtocol, ByVal Data As TelephonicAuthorisationActionData, ByVal Password As String)
        MyBase.New(TransactionType.TelephonicAuthorisationTransaction, AppProtocol)
        _data = Data
        _strPassword = Password
    End Sub


    Public Overrides Sub Start()
        MyBase.Start()

        ' Only the amount is sent from the action data; its ECRReceiptID is used later, when
        ' filling the result.
        Dim TelephonicAuthorisationAPDU As New TelephonicAuthorisationAPDU(_strPassword, _data.Amount, 0)
        _objAppProtocol.Send(TelephonicAuthorisationAPDU)

    End Sub


    Public Overrides Sub APDUReceived( _
        ByVal sender As Object, ByVal e As APDUReceivedEventArgs)

        MyBase.APDUReceived(sender, e)

        If Not (_boolToAbort) Then

            ' The base has already raised the status for this APDU, so this branch only copies its
            ' data and replies.
            If (e.APDUBlock.APDUType = APDUType.StatusInformation) Then

                Dim StatusInformationAPDU As StatusInformationAPDU = CType(e.APDUBlock, StatusInformationAPDU)
                ' The outer catch means a failing read skips the remaining fields but does not
                ' stop the reply below from being sent.
                Try

                    ' Nullable fields are copied only when present, so a missing value keeps what
                    ' an earlier StatusInformation set, or 0.
                    If (StatusInformationAPDU.ReceiptNr.HasValue) Then _objResultData.ReceiptNr = StatusInformationAPDU.ReceiptNr.Value
                    If (StatusInformationAPDU.Amount.HasValue) Then _objResultData.Amount = StatusInformationAPDU.Amount.Value
                    _objResultData.TerminalID = StatusInformationAPDU.TerminalID
                    _objResultData.CardName = StatusInformationAPDU.CardName
                    _objResultData.CardNumber = StatusInformationAPDU.PAN
                    If (StatusInformationAPDU.CardType.HasValue) Then _objResultData.CardID = StatusInformationAPDU.CardType.Value
                    _objResultData.ECRReceiptNr = _data.ECRReceiptID
                    _objResultData.GenNr = StatusInformationAPDU.GenNr
                    _objResultData.SignatureRequired = StatusInformationAPDU.SignatureRequired
                    _objResultData.NFC = StatusInformationAPDU.NFC
                    _objResultData.EMV46 = StatusInformationAPDU.EMV46
                    _objResultData.EMV47 = StatusInformationAPDU.EMV47

                    If (StatusInformationAPDU.TraceNumber.HasValue) Then
                        _objResultData.TraceNumber = StatusInformationAPDU.TraceNumber.Value
                    End If

                    _objResultData.VUNumber = StatusInformationAPDU.VUNumber
                    _objResultData.AdditionalText = StatusInformationAPDU.AdditionalText

                    Try
                        _objResultData.ExpirationDate = StatusInformationAPDU.ExpireDate.Value
                    Catch ex As Exception

                    End Try

                    Try
                        ' Joins the year, month and day of DateVal with the hour, minute and
                        ' second of Time, dropping fractions: a Time of 14:05:09.500 gives
                        ' 14:05:09. If either value is missing, the catch leaves DateVal as it
                        ' was.
                        _objResultData.DateVal = New DateTime( _
                        StatusInformationAPDU.DateVal.Value.Year, StatusInformationAPDU.DateVal.Value.Month, StatusInformationAPDU.DateVal.Value.Day, _
                                StatusInformationAPDU.Time.Value.Hour, StatusInformationAPDU.Time.Value.Minute, StatusInformationAPDU.Time.Value.Second)
                    Catch ex As Exception

                    End Try

                Catch ex As Exception

                End Try


                Dim Response As New APDUResponse(128, 0)
                _objAppProtocol.SendResponse(Response)

            ElseIf (e.APDUBlock.APDUType = APDUType.PTAbortAPDU) Then

                Dim Response As New APDUResponse(128, 0)
                ' The reply echoes PTAbortAPDU so SendSuccessful can complete with Abort.
                Response.APDUType = APDUType.PTAbortAPDU
                _objAppProtocol.SendResponse(Response)

            ElseIf e.APDUBlock.APDUType = APDUType.PrintTextBlock Then

                Dim PrintTextBlockAPDU As PrintTextBlockAPDU = CType(e.APDUBlock, PrintTextBlockAPDU)
                ' Appends, so several text blocks build up one printout in the order they arrive.
                _objResultData.PrintData.AddRange(PrintTextBlockAPDU.PrintoutItems)

                Dim Response As New APDUResponse(128, 0)
                _objAppProtocol.SendResponse(Response)

            ElseIf e.APDUBlock.APDUType = APDUType.PrintLine Then

                Dim PrintLineAPDU As PrintLine = CType(e.APDUBlock, PrintLine)

                ' A PrintLine that comes before any text block needs an item to hold its lines, so
                ' an empty PrintoutItem is created first.
                If (_objResultData.PrintData.Count = 0) Then
                    _objResultData.PrintData.Add(New PrintoutItem())
                End If

                ' Lines always go onto the last item: after a text block of two items, a following
                ' PrintLine extends the second one.
                _objResultData.PrintData(_objResultData.PrintData.Count - 1). _
                PrintoutData.AddRange(PrintLineAPDU.Lines)

                Dim Response As New APDUResponse(128, 0)
                _objAppProtocol.SendResponse(Response)

            ElseIf e.APDUBlock.APDUType = APDUType.Completion Then
                Dim Response As New APDUResponse(128, 0)
                Response.APDUType = APDUType.CompletionResponse
                _objAppProtocol.SendResponse(Response)

            End If

        End If
    End Sub

    Public Overrides Sub APDUResponseReceived( _
        ByVal sender As Object, ByVal e As APDUResponseReceivedEventArgs)

    End Sub

    Public Overrides Sub SendSuccessful( _
        ByVal sender As Object, ByVal e As AppSendSuccessfulEventArgs)

        ' Success is decided here, once the CompletionResponse has been sent, not when the
        ' Completion arrived.
        If (e.APDUBlock.APDUType = APDUType.CompletionResponse) Then
            _objResultData.CodeNumber = TransactionStatusCode.Success
            _objResultData.Message = "Telefonische Authorisierung erfolgreich."

            Complete(_objResultData)

        ElseIf (e.APDUBlock.APDUType = APDUType.PTAbortAPDU) Then
            _objResultData.CodeNumber = TransactionStatusCode.Abort
            _objResultData.Message = "Telefonische Authorisierung abgebrochen."

            Complete(_objResultData)

        End If
    End Sub

    ''' <summary>
    ''' Overwrites only code and message; card and print data gathered so far stay in the result, so
    ''' handlers still see partial data with the error.
    ''' </summary>
    Protected Overrides Sub OnError(ByVal Status As TransactionStatus)
        MyBase.OnError(Status)
        _objResultData.CodeNumber = Status.CodeNumber
        _objResultData.Message = Status.Message

        Complete(_objResultData)
    End Sub

End Class
