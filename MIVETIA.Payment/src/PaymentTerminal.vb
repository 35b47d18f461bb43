''' <summary>
''' Stellt die Schnittstelle nach Außen dar.
''' </summary>
''' <remarks></remarks>
Public Class PaymentTerminal

    Implements IPaymentTerminal


    ''' <summary>
    ''' Runs one terminal action at a time. It turns each IActionData into a transaction object,
    ''' starts it over a shared ApplicationProtocol, and maps the transaction's completion into
    ''' ActionCompleted and its status changes into StatusChanged. The protocol object and the
    ''' password come from the first successful call path through HandleLogOn, and every later
    ''' action needs them. Each finished or timed-out transaction is cleared and the connection is
    ''' closed, so StartAction reopens it before the next action. _objCurrAction keeps the last
    ''' started action only so the timeout handler can report its ActionCode.
    ''' </summary>
    Private _objCurrAction As IActionData
    Public Event ActionCompleted As EventHandler(Of IActionCompletedEventArgs) Implements IPaymentTerminal.ActionCompleted
    Public Event StatusChanged As EventHandler(Of IStatusEventArgs) Implements IPaymentTerminal.StatusChanged
    Public Event TransactionTimeout As EventHandler(Of ITimeoutEventArgs) Implements IPaymentTerminal.TransactionTimeout

    ''' <summary>
    ''' OSI
    ''' </summary>
    ''' <remarks></remarks>
    Private _objApplicationProtocol As ApplicationProtocol = Nothing
    ''' <summary>
    ''' Aktuell laufende Transaktion. (Sofern eine läuft.)
    ''' </summary>
    ''' <remarks></remarks>
    Private _objCurrTransaction As Transaction = Nothing
    ''' <summary>
    ''' Passwort.
    ''' </summary>
    ''' <remarks></remarks>
    Private _strPassword As String = ""
    ''' <summary>
    ''' Verbindungseinstellungen NULL = Nicht verbunden.
    ''' </summary>
    ''' <remarks></remarks>
    Private _objConnectionSettings As ConnectionSettings
    ''' <summary>
    ''' Boolean, da: (Ein?)Ausgeloggt <=> Nicht verbunden! (Beziehung!) = True => Alles Verbunden / Eingeloggt.
    ''' </summary>
    ''' <remarks></remarks>
    Private _boolCurrentlyLoggedOn As Boolean = False

    ''' <summary>
    ''' Verbindungseinstellungen.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ConSettings As ConnectionSettings
        Get
            Return _objConnectionSettings
        End Get
        Set(ByVal value As ConnectionSettings)
            _objConnectionSettings = value
        End Set
    End Property

    ''' <summary>
    ''' Boolean der Flagt ob wir Eingeloggt sind.
    ''' True => Alle Aktionen verfügbar.
    ''' False => NUR LogOn  verfügbar.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LoggedOn As Boolean Implements IPaymentTerminal.LoggedOn
        Get
            Return _boolCurrentlyLoggedOn
        End Get
    End Property

    ''' <summary>
    ''' Startet eine Aktion.
    ''' Die Zugehörigen Daten werden über einen "DataContainer", 
    ''' basierend auf IActionData, mit gegeben.
    ''' </summary>
    ''' <param name="Data"></param>
    ''' <remarks></remarks>
    Public Sub StartAction(ByVal Data As IActionData) Implements IPaymentTerminal.StartAction

        ' => Transaktion wird gerade ausgeführt.
        If _objCurrTransaction IsNot Nothing Then
            ' Only one transaction may exist at a time; _objCurrTransaction becomes Nothing again
            ' only through ClearTransaction, which runs on completion, on a timeout, on a dirty
            ' abort or at LogOn/LogOff.
            Throw New ZVTTransactionException("Es wird gerade eine Transaktion ausgeführt.")
        End If

        ' (Physik) - Verbindung muß: Connection in den Settings != Nothing / (Software)
        ' (Verbindungen / Eingeloggt?)
        If _objConnectionSettings IsNot Nothing AndAlso _objApplicationProtocol IsNot Nothing Then
            ' The protocol is opened only once settings exist and the first LogOn has created
            ' the protocol object.
            Connect()
        End If

        ' Verbindung besteht NICHT => LogOn
        If _objApplicationProtocol Is Nothing AndAlso Data.ActionCode <> ActionCode.LogOn Then
            ' Before the first LogOn the protocol is Nothing, so LogOn is the only action that
            ' gets past this check; every other action is refused here.
            Throw New ZVTConnectionException("Keine Verbindung zum Terminal. (Log On?)")
        End If

        HandleAction(Data)
    End Sub
  

    ''' <summary>
    ''' Bricht eine Transaktion ab. DirtyAbort bedeutett, daß das Terminal NICHT über den
    ''' Abbruch informiert wird. (Empfohlen BEI LogOn).
    ''' </summary>
    ''' <param name="DirtyAbort"></param>
    ''' <remarks></remarks>
    Public Sub AbortAction(ByVal DirtyAbort As Boolean) Implements IPaymentTerminal.AbortAction
        ' A non-dirty abort only asks the transaction to stop and keeps it as current, so
        ' StartAction keeps refusing new actions until TransactionComplete or a timeout clears it.
        If _objCurrTransaction IsNot Nothing Then _objCurrTransaction.Abort()

        If DirtyAbort = True Then
            ClearTransaction()
        End If

    End Sub

    ''' <summary>
    ''' Baut eine Verbindung auf.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Connect()
        ' Opens with whatever _objConnectionSettings holds at call time, including settings
        ' assigned through ConSettings, and needs _objApplicationProtocol to be created first.
        _objApplicationProtocol.OpenConnection(_objConnectionSettings)
    End Sub

    ''' <summary>
    ''' Schliesst alle Verbindungen.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CloseConnection()
        _objApplicationProtocol.CloseConnection()
        ' Runs after each completed transaction and after each timeout, so _boolIsMaster is always
        ' True when the next Connect opens the port.
        _objApplicationProtocol._boolIsMaster = True
    End Sub

    ''' <summary>
    ''' Erstellt eine neue Zustandsmaschine auf Basis der Daten.
    ''' </summary>
    ''' <param name="Data"></param>
    ''' <remarks></remarks>
    Private Sub HandleAction(ByVal Data As IActionData)
        ' Stored before dispatch so TransactionTimeoutHandler can report the action code even
        ' after the transaction object has been replaced.
        _objCurrAction = Data

        ' In every transaction case both handlers are attached before Start, so events the
        ' transaction raises from Start still reach this class. An ActionCode not listed here
        ' starts nothing and leaves _objCurrTransaction as Nothing.
        Select Case Data.ActionCode
            Case ActionCode.LogOn
                HandleLogOn(Data)
            Case ActionCode.Payment
                _objCurrTransaction = New AuthorizationTransaction(_objApplicationProtocol, Data)
                AddHandler _objCurrTransaction.TransactionStatusChanged, AddressOf TransactionStatusChanged
                AddHandler _objCurrTransaction.TransactionCompleted, AddressOf TransactionComplete
                _objCurrTransaction.Start()
            Case ActionCode.TelephonicAuthorisation
                _objCurrTransaction = New TelephonicAuthorisationTransaction(_objApplicationProtocol, Data, _strPassword)
                AddHandler _objCurrTransaction.TransactionStatusChanged, AddressOf TransactionStatusChanged
                AddHandler _objCurrTransaction.TransactionCompleted, AddressOf TransactionComplete
                _objCurrTransaction.Start()
            Case ActionCode.DeletePayment
                ' An implicit narrowing conversion: if Data does not implement
                ' IDeletePaymentActionData, it fails at run time with an InvalidCastException
                ' before any transaction is created.
                Dim DeleteData As IDeletePaymentActionData = Data
                _objCurrTransaction = New ReversalTransaction(_objApplicationProtocol, DeleteData.PTReceiptID, _strPassword)
                AddHandler _objCurrTransaction.TransactionStatusChanged, AddressOf TransactionStatusChanged
                AddHandler _objCurrTransaction.TransactionCompleted, AddressOf TransactionComplete
                _objCurrTransaction.Start()
            Case ActionCode.Diagnostics
                ' Diagnostics and LogOff build their transactions without the password; every
                ' other transaction except LogOn gets the _strPassword captured at LogOn.
                _objCurrTransaction = New SelfTestTransaction(_objApplicationProtocol)
                AddHandler _objCurrTransaction.TransactionStatusChanged, AddressOf TransactionStatusChanged
                AddHandler _objCurrTransaction.TransactionCompleted, AddressOf TransactionComplete
                _objCurrTransaction.Start()
            Case ActionCode.Refund
                _objCurrTransaction = New RefundTransaction(_objApplicationProtocol, Data, _strPassword)
                AddHandler _objCurrTransaction.TransactionStatusChanged, AddressOf TransactionStatusChanged
                AddHandler _objCurrTransaction.TransactionCompleted, AddressOf TransactionComplete
                _objCurrTransaction.Start()
            Case ActionCode.LogOff
                HandleLogOff(Data)
            Case ActionCode.GetTransactions
                _objCurrTransaction = New ReportTransaction(_objApplicationProtocol, _strPassword)
                AddHandler _objCurrTransaction.TransactionStatusChanged, AddressOf TransactionStatusChanged
                AddHandler _objCurrTransaction.TransactionCompleted, AddressOf TransactionComplete
                _objCurrTransaction.Start()
            Case ActionCode.RepeatReceipt
                _objCurrTransaction = New RepeatReceiptTransaction(_objApplicationProtocol, _strPassword)
                AddHandler _objCurrTransaction.TransactionStatusChanged, AddressOf TransactionStatusChanged
                AddHandler _objCurrTransaction.TransactionCompleted, AddressOf TransactionComplete
                _objCurrTransaction.Start()
            Case ActionCode.EndOfDay
                _objCurrTransaction = New EndOfDayTransaction(_objApplicationProtocol, _strPassword)
                AddHandler _objCurrTransaction.TransactionStatusChanged, AddressOf TransactionStatusChanged
                AddHandler _objCurrTransaction.TransactionCompleted, AddressOf TransactionComplete
                _objCurrTransaction.Start()
        End Select
    End Sub

    ''' <summary>
    ''' Erzeugt ein LogOn.
    ''' </summary>
    ''' <param name="Data"></param>
    ''' <remarks></remarks>
    Private Sub HandleLogOn(ByVal Data As ILogOnActionData)

        ' The flag is only set by a successful LogOn, so after a failed LogOn a new one is
        ' allowed, and after a successful one LogOff must complete first.
        If _boolCurrentlyLoggedOn = True Then
            Throw New ZVTTerminalInUseException("Terminal currently in use.")
        End If


        ' Settings are rebuilt from the caller's PortSettings on every LogOn. Handshake and the
        ' two timeouts are fixed here and ignore anything the caller supplied.
        _objConnectionSettings = New ConnectionSettings()
        _objConnectionSettings.PortName = Data.PortSettings.PortName
        _objConnectionSettings.BaudRate = Data.PortSettings.BaudRate
        _objConnectionSettings.Parity = Data.PortSettings.Parity
        _objConnectionSettings.DataBits = Data.PortSettings.DataBits
        _objConnectionSettings.StopBits = Data.PortSettings.StopBits
        _objConnectionSettings.Handshake = IO.Ports.Handshake.None
        _objConnectionSettings.ReadTimeout = 500
        _objConnectionSettings.WriteTimeout = 500
        _objConnectionSettings.Password = Data.Password
        _strPassword = Data.Password


        ' The protocol is created and subscribed only once, so repeated LogOns reuse it without
        ' stacking handlers. TransactionTimeout and SendTimeout both go to the same handler. When
        ' the protocol already exists, StartAction has opened the connection before this point.
        If _objApplicationProtocol Is Nothing Then
            _objApplicationProtocol = New ApplicationProtocol()
            AddHandler _objApplicationProtocol.TransactionTimeout, AddressOf TransactionTimeoutHandler
            AddHandler _objApplicationProtocol.ConnectFailed, Sub(sender As Object, e As ConnectFailedEventArgs)
                                                                  Throw New ZVTException("Verbindungsaufbau fehlgeschlagen.")
                                                              End Sub
            AddHandler _objApplicationProtocol.SendTimeout, AddressOf TransactionTimeoutHandler

            Connect()
        End If

        ' Drops any leftover transaction, with its handlers, before the LogOn transaction takes
        ' the slot.
        ClearTransaction()

        _objCurrTransaction = New LogOnTransaction(_objApplicationProtocol, _strPassword)
        AddHandler _objCurrTransaction.TransactionStatusChanged, AddressOf TransactionStatusChanged
        AddHandler _objCurrTransaction.TransactionCompleted, AddressOf TransactionComplete
        _objCurrTransaction.Start()
    End Sub

    ''' <summary>
    ''' Tritt ein, wenn keine Antwort auf einen Befehl kommt.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub TransactionTimeoutHandler(ByVal sender As Object, ByVal e As EventArgs)

        ' Timeouts that arrive while no transaction is current, for example after a dirty abort or
        ' after completion, are ignored. Otherwise the event is raised first and then the
        ' transaction is cleared and the port closed. The logged-on flag is left unchanged.
        If _objCurrTransaction IsNot Nothing Then
            Dim TimeoutArgs As New TimeoutEventArgs(_objCurrAction.ActionCode)
            RaiseEvent TransactionTimeout(Me, TimeoutArgs)

            ClearTransaction()
            CloseConnection()
        End If
         

    End Sub

    ''' <summary>
    ''' There is no LoggedOn check here. The flag is reset only when the LogOff transaction
    ''' completes, whatever status it reports.
    ''' </summary>
    Private Sub HandleLogOff(ByVal Data As ILogOffActionData)
        ClearTransaction()
        _objCurrTransaction = New LogOffTransaction(_objApplicationProtocol)
        AddHandler _objCurrTransaction.TransactionStatusChanged, AddressOf TransactionStatusChanged
        AddHandler _objCurrTransaction.TransactionCompleted, AddressOf TransactionComplete
        _objCurrTransaction.Start()
    End Sub

    ''' <summary>
    ''' Versucht den Status irgendwie zu mappen und 
    ''' gibt ihn als Event ala Action aus.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub TransactionComplete(ByVal sender As Object, ByVal e As TransactionCompletedEventArgs)

        ' Clearing and closing happen before any event is raised, so a handler of ActionCompleted
        ' finds no current transaction and may call StartAction again straight away.
        ClearTransaction()
        CloseConnection()

        ' LogOn war erfolgreich?
        If e.Transaction.TransactionType = TransactionType.LogOnTransaction Then
            ' Only a successful LogOn logs on; after a failed one a new LogOn may be started.
            _boolCurrentlyLoggedOn = (e.Status.CodeNumber = TransactionStatusCode.Success)

            ' e.Status is cast to the result class that matches the TransactionType, and each
            ' branch relies on that pairing. In every branch the completion code comes from
            ' StatusCodeFactory.GetCompletionCode and is cast to CompletionCode.
            Dim LogOnData As LogOnTransactionResultData = e.Status

            Dim args As New LogOnCompletedEventArgs(CType(StatusCodeFactory.GetCompletionCode(LogOnData), CompletionCode), LogOnData.Message, LogOnData.TerminalID)
            RaiseEvent ActionCompleted(Me, args)

        ElseIf e.Transaction.TransactionType = TransactionType.AuthorizationTransaction Then
            Dim result As AuthorizationTransactionResultData = e.Status
            ' A non-empty AdditionalText is raised as a StatusChanged event before
            ' ActionCompleted, so subscribers see the text first.
            SendStatusBMP3C(result.AdditionalText)

            ' ReceiptNr is passed as both the first and the fifth argument of TransactionInfo. The
            ' same argument order is repeated in the telephonic, reversal, refund and
            ' repeat-receipt branches.
            Dim Info As New TransactionInfo(result.ReceiptNr, result.Amount, result.DateVal, result.ECRReceiptNr, _
                                            result.ReceiptNr, result.CardID, result.CardName, result.TerminalID, result.CardNumber, result.GenNr, result.EMV46, result.EMV47, _
                                            result.ExpirationDate, result.SignatureRequired, result.NFC, result.TraceNumber, result.VUNumber, result.AdditionalText, result.TraceStorno)

            Dim args As New PaymentCompletedEventArgs(Info, CType(StatusCodeFactory.GetCompletionCode(result), CompletionCode), result.Message, result.PrintData)
            RaiseEvent ActionCompleted(Me, args)

        ElseIf e.Transaction.TransactionType = TransactionType.TelephonicAuthorisationTransaction Then
            Dim result As TelephonicAuthorisationTransactionResultData = e.Status
            SendStatusBMP3C(result.AdditionalText)

            Dim Info As New TransactionInfo(result.ReceiptNr, result.Amount, result.DateVal, result.ECRReceiptNr, _
                                           result.ReceiptNr, result.CardID, result.CardName, result.TerminalID, result.CardNumber, result.GenNr, result.EMV46, result.EMV47, _
                                           result.ExpirationDate, result.SignatureRequired, result.NFC, result.TraceNumber, result.VUNumber, result.AdditionalText, result.TraceStorno)


            Dim args As New PaymentCompletedEventArgs(Info, CType(StatusCodeFactory.GetCompletionCode(result), CompletionCode), result.Message, result.PrintData)
            RaiseEvent ActionCompleted(Me, args)

        ElseIf e.Transaction.TransactionType = TransactionType.SelfTestTransaction Then
            Dim Data As SelfTestTransactionResultData = e.Status

            ' The diagnostics result code is always OK here; the outcome of the self test is
            ' carried only in the completion code and the message.
            Dim args As New DiagnosticsCompletedEventArgs(IDiagnosticsResultCode.OK, CType(StatusCodeFactory.GetCompletionCode(Data), CompletionCode), Data.Message)
            RaiseEvent ActionCompleted(Me, args)

        ElseIf e.Transaction.TransactionType = TransactionType.ReportTransaction Then
            Dim Data As ReportTransactionResultData = e.Status

            Dim args As New GetTransactionsCompletedEventArgs(CType(StatusCodeFactory.GetCompletionCode(Data), CompletionCode), Data.Message, Data.Amount)
            RaiseEvent ActionCompleted(Me, args)

        ElseIf e.Transaction.TransactionType = TransactionType.LogOffTransaction Then
            ' Set to False regardless of the LogOff status, so a failed LogOff still allows a new
            ' LogOn.
            _boolCurrentlyLoggedOn = False

            Dim Data As LogOffTransactionResultData = e.Status

            Dim args As New LogOffCompletedEventArgs(CType(StatusCodeFactory.GetCompletionCode(Data), CompletionCode), Data.Message)
            RaiseEvent ActionCompleted(Me, args)

        ElseIf e.Transaction.TransactionType = TransactionType.ReversalTransaction Then
            Dim Data As ReversalTransactionResultData = e.Status

            ' The receipt details come from the authorization result nested in the reversal
            ' result, while the completion code, message and print data come from the reversal
            ' result itself. The repeat-receipt branch below follows the same split.
            Dim Result As AuthorizationTransactionResultData = Data.AuthorizationTransactionResultData

            Dim Info As New TransactionInfo(Result.ReceiptNr, Result.Amount, Result.DateVal, Result.ECRReceiptNr, _
                                            Result.ReceiptNr, Result.CardID, Result.CardName, Result.TerminalID, Result.CardNumber, Result.GenNr, Result.EMV46, Result.EMV47, _
                                            Result.ExpirationDate, Result.SignatureRequired, Result.NFC, Result.TraceNumber, Result.VUNumber, Result.AdditionalText, Result.TraceStorno)

            Dim args As New DeletePaymentCompletedEventArgs(Info, CType(StatusCodeFactory.GetCompletionCode(Data), CompletionCode), Data.Message, Data.PrintData)
            RaiseEvent ActionCompleted(Me, args)

        ElseIf e.Transaction.TransactionType = TransactionType.RefundTransaction Then
            Dim result As RefundTransactionResultData = e.Status
            SendStatusBMP3C(result.AdditionalText)

            Dim Info As New TransactionInfo(result.ReceiptNr, result.Amount, result.DateVal, result.ECRReceiptNr, _
                                           result.ReceiptNr, result.CardID, result.CardName, result.TerminalID, result.CardNumber, result.GenNr, result.EMV46, result.EMV47, _
                                           result.ExpirationDate, result.SignatureRequired, result.NFC, result.TraceNumber, result.VUNumber, result.AdditionalText, result.TraceStorno)


            Dim args As New RefundCompletedEventArgs(Info, CType(StatusCodeFactory.GetCompletionCode(result), CompletionCode), result.Message, result.PrintData)
            RaiseEvent ActionCompleted(Me, args)

        ElseIf e.Transaction.TransactionType = TransactionType.RepeatReceipt Then
            Dim Data As RepeatReceiptTransactionResultData = e.Status

            Dim result As AuthorizationTransactionResultData = Data.AuthorizationTransactionResultData

            Dim Info As New TransactionInfo(result.ReceiptNr, result.Amount, result.DateVal, result.ECRReceiptNr, _
                                            result.ReceiptNr, result.CardID, result.CardName, result.TerminalID, result.CardNumber, result.GenNr, result.EMV46, result.EMV47, _
                                            result.ExpirationDate, result.SignatureRequired, result.NFC, result.TraceNumber, result.VUNumber, result.AdditionalText, result.TraceStorno)

            Dim args As New RepeatReceiptCompletedEventArgs(Info, CType(StatusCodeFactory.GetCompletionCode(Data), CompletionCode), Data.Message, Data.PrintData)
            RaiseEvent ActionCompleted(Me, args)

        ElseIf e.Transaction.TransactionType = TransactionType.EndOfDayTransaction Then
            Dim Data As EndOfDayTransactionResultData = e.Status
            ' A completed transaction whose type matches none of these branches raises no
            ' ActionCompleted, though it has already been cleared and the connection closed.
            Dim args As New EndOfDayCompletedEventArgs(CType(StatusCodeFactory.GetCompletionCode(Data), CompletionCode), Data.Message, Data.PrintData, Data.ReceiptNrStart, Data.ReceiptNrEnd, Data.Payments)
            RaiseEvent ActionCompleted(Me, args)

        End If

    End Sub

    ''' <summary>
    ''' Räumt die aktuelle Transaktion ab.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ClearTransaction()
        ' Safe to call repeatedly: with no current transaction it does nothing. Handlers are
        ' removed so that late events from a destroyed transaction no longer reach this class.
        If _objCurrTransaction IsNot Nothing Then
            _objCurrTransaction.Destroy()
            RemoveHandler _objCurrTransaction.TransactionCompleted, AddressOf TransactionComplete
            RemoveHandler _objCurrTransaction.TransactionStatusChanged, AddressOf TransactionStatusChanged
            _objCurrTransaction = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Null or empty text raises nothing. Otherwise the text is sent with StatusCode.None and no
    ''' further data.
    ''' </summary>
    Private Sub SendStatusBMP3C(AdditionalText As String)
        If Not String.IsNullOrEmpty(AdditionalText) Then
            Dim result As StatusEventArgs = New StatusEventArgs(StatusCode.None, AdditionalText, Nothing)
            RaiseEvent StatusChanged(Me, result)
        End If
    End Sub

    ''' <summary>
    ''' Ermittelt das passende  Event um den neuen Status zu Signalisieren.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub TransactionStatusChanged(ByVal sender As Object, ByVal e As TransactionStatusChangedEventArgs)
        ' Status für Transaktion
        If e.Status IsNot Nothing Then
            ' The factory may map a status to Nothing, and such status changes are not forwarded
            ' to subscribers.
            Dim args As StatusEventArgs = StatusCodeFactory.GetStatusEventArgs(e.Status)
            If args IsNot Nothing Then
                RaiseEvent StatusChanged(Me, args)
            End If
        End If
    End Sub

End Class
