''' <summary>
''' Runs a terminal end-of-day closing, collecting the receipt number range, per-card totals and
''' print data, and handles a software update the terminal may ask for. A completion with result
''' code 224 sets UpdateRequired; when that completion's reply is confirmed, SendSuccessful starts a
''' timer that repeatedly sends status enquiries. Polling stops when an enquiry is answered, on
''' abort or error, or on a completion with code 0. Code 0 also clears the update flags, so its
''' confirmed reply reports success. UpdateRequired and IsUpdating carry this state from
''' APDUReceived to SendSuccessful.
''' </summary>
Public Class EndOfDayTransactionResultData

    Inherits TransactionStatus

    Public Property PrintData As New List(Of IPrintoutItem)
    Public Property ReceiptNrStart As Integer
    Public Property ReceiptNrEnd As Integer
    Public Property Payments As List(Of IPaymentInfo)

End Class

Public Class EndOfDayTransaction

    Inherits Transaction

    Private _strPassword As String
    Private _objResultData As EndOfDayTransactionResultData
    ''' <summary>
    ''' Created only in StatusAbfrageStarten; Nothing until an update has been requested.
    ''' </summary>
    Private _objTimerStatusAbfrage As System.Timers.Timer
    ''' <summary>
    ''' Whether polling should continue. It is read and written under _objTimerLock, so a stop from
    ''' another thread is not undone by the timer handler re-enabling itself.
    ''' </summary>
    Private _boolStatusAbfrageAktiv As Boolean
    Private ReadOnly _objTimerLock As New Object
    Public Sub New(AppProtocol As ApplicationProtocol, Password As String)
        MyBase.New(Payment.TransactionType.EndOfDayTransaction, AppProtocol)
        _strPassword = Password
        _objResultData = New EndOfDayTransactionResultData
    End Sub

    ''' <summary>
    ''' Set by a completion with code 224, or by any non-zero code while an update runs; it keeps
    ''' SendSuccessful from reporting success.
    ''' </summary>
    Private Property UpdateRequired As Boolean = False
    ''' <summary>
    ''' True from the start of polling until a completion with code 0. Only StatusAbfrageStarten
    ''' sets it, so the timer exists whenever it is True.
    ''' </summary>
    Private Property IsUpdating As Boolean

    Public Overrides Sub Start()
        MyBase.Start()
        Dim objCommand As New EndOfDayAPDU(_strPassword)
        _objAppProtocol.Send(objCommand)
    End Sub

    Overrides Sub APDUReceived(sender As Object, e As APDUReceivedEventArgs)
        MyBase.APDUReceived(sender, e)
        If _boolToAbort Then Exit Sub

        If e.APDUBlock.APDUType = APDUType.StatusInformation Then
            Dim objStatusinfo As StatusInformationAPDU = e.APDUBlock
            Try
                _objResultData.ReceiptNrStart = objStatusinfo.StartReceiptNr
                _objResultData.ReceiptNrEnd = objStatusinfo.EndReceiptNr

                _objResultData.Payments = New List(Of IPaymentInfo)
                ' Seven entries in fixed order, each holding one card brand's count and amount. An
                ' exception partway through leaves the list with only the entries added so far.
                _objResultData.Payments.Add(New PaymentInfo("Girocard", objStatusinfo.NumGirocard, objStatusinfo.AmountGirocard))
                _objResultData.Payments.Add(New PaymentInfo("JCB", objStatusinfo.NumJCB, objStatusinfo.AmountJCB))
                _objResultData.Payments.Add(New PaymentInfo("Eurocard", objStatusinfo.NumEurocard, objStatusinfo.AmountEurocard))
                _objResultData.Payments.Add(New PaymentInfo("Amex", objStatusinfo.NumAmex, objStatusinfo.AmountAmex))
                _objResultData.Payments.Add(New PaymentInfo("VISA", objStatusinfo.NumVisa, objStatusinfo.AmountVisa))
                _objResultData.Payments.Add(New PaymentInfo("Diners", objStatusinfo.NumDiners, objStatusinfo.AmountDiners))
                _objResultData.Payments.Add(New PaymentInfo("Remaining Cards", objStatusinfo.NumRemainingCards, objStatusinfo.AmountRemainingCards))

            Catch ex As Exception
            End Try
            Dim objResponse As New APDUResponse(128, 0)
            _objAppProtocol.SendResponse(objResponse)
        ElseIf e.APDUBlock.APDUType = APDUType.PTAbortAPDU Then
            Dim objResponse As New APDUResponse(128, 0)
            objResponse.APDUType = APDUType.PTAbortAPDU
            _objAppProtocol.SendResponse(objResponse)
        ElseIf e.APDUBlock.APDUType = APDUType.PrintTextBlock Then
            Dim objPrintTextBlock As PrintTextBlockAPDU = e.APDUBlock
            _objResultData.PrintData.AddRange(objPrintTextBlock.PrintoutItems)
            Dim objResponse As New APDUResponse(128, 0)
            _objAppProtocol.SendResponse(objResponse)
        ElseIf e.APDUBlock.APDUType = APDUType.PrintLine Then
            Dim objPrintLineBlock As PrintLine = e.APDUBlock
            If _objResultData.PrintData.Count = 0 Then
                _objResultData.PrintData.Add(New PrintoutItem())
            End If
            _objResultData.PrintData(_objResultData.PrintData.Count - 1).PrintoutData.AddRange(objPrintLineBlock.Lines)
            Dim objResponse As New APDUResponse(128, 0)
            _objAppProtocol.SendResponse(objResponse)
        ElseIf e.APDUBlock.APDUType = APDUType.Completion Then
            Dim objResponse As New APDUResponse(128, 0)
            objResponse.APDUType = APDUType.CompletionResponse
            _objAppProtocol.SendResponse(objResponse)
            Dim objCompl As CompletionAPDU = e.APDUBlock
            ' Trace: code 224 with no update running starts the update path. A 224 that arrives
            ' while updating falls to the last branch and counts as still in progress. Any other
            ' code while no update runs leaves the flags as they are, so SendSuccessful reports
            ' success.
            If objCompl.ResultCode = 224 And Me.IsUpdating = False Then
                Me.UpdateRequired = True
            ElseIf objCompl.ResultCode = 0 Then
                StatusAbfrageBeenden()
                Me.UpdateRequired = False
                Me.IsUpdating = False
            Else
                If Me.IsUpdating Then
                    RaiseStatusChanged(New TransactionStatus With {.OptionalText = String.Format("Softwareupdate in Arbeit (Code {0})... ", objCompl.ResultCode)})
                    Me.UpdateRequired = True
                    SyncLock _objTimerLock
                        _boolStatusAbfrageAktiv = True
                        ' The timer is not Nothing here, because IsUpdating is only True after
                        ' StatusAbfrageStarten has created it.
                        If Not _objTimerStatusAbfrage.Enabled Then _objTimerStatusAbfrage.Enabled = True
                    End SyncLock
                End If
            End If
        End If
    End Sub

    Private Sub StatusAbfrageStarten()
        Me.IsUpdating = True
        RaiseStatusChanged(New TransactionStatus With {.OptionalText = "Softwareupdate verfügbar..."})
        _objTimerStatusAbfrage = New System.Timers.Timer
        ' The first enquiry comes after 10 seconds; the elapsed handler then shortens the interval
        ' to 2 seconds.
        _objTimerStatusAbfrage.Interval = 10000
        _objTimerStatusAbfrage.AutoReset = True
        AddHandler _objTimerStatusAbfrage.Elapsed, AddressOf TimerStatusAbfrageElapsed
        _boolStatusAbfrageAktiv = True
        _objTimerStatusAbfrage.Enabled = True
    End Sub

    Private Sub StatusAbfrageBeenden()
        SyncLock _objTimerLock
            _boolStatusAbfrageAktiv = False
            If _objTimerStatusAbfrage IsNot Nothing Then _objTimerStatusAbfrage.Stop()
        End SyncLock
    End Sub

    Private Sub TimerStatusAbfrageElapsed()
        ' The timer is disabled while an enquiry is sent, so the next enquiry waits a full
        ' interval after this send. It is re-enabled only if polling was not stopped in the
        ' meantime.
        _objTimerStatusAbfrage.Enabled = False
        StatusAbfrageSenden()
        If _objTimerStatusAbfrage.Interval = 10000 Then
            _objTimerStatusAbfrage.Interval = 2000
        End If
        SyncLock _objTimerLock
            If _boolStatusAbfrageAktiv Then _objTimerStatusAbfrage.Enabled = True
        End SyncLock
    End Sub

    Private Sub StatusAbfrageSenden()
        RaiseStatusChanged(New TransactionStatus With {.OptionalText = "Statusabfrage senden... "})
        _objAppProtocol._boolIsMaster = True
        _objAppProtocol.Send(New StatusEnquiryAPDU(_strPassword))
    End Sub

    Overrides Sub APDUResponseReceived(sender As Object, e As APDUResponseReceivedEventArgs)
        If e.APDUBlock IsNot Nothing And e.APDUResponseBlock IsNot Nothing Then
            ' An answered status enquiry ends polling; the update flags stay set until a
            ' completion with code 0 clears them.
            If e.APDUBlock.APDUType = APDUType.StatusEnquiry And e.APDUResponseBlock.APDUType = APDUType.Response Then
                StatusAbfrageBeenden()
            End If
        End If
    End Sub

    Overrides Sub SendSuccessful(sender As Object, e As AppSendSuccessfulEventArgs)
        If e.APDUBlock.APDUType = APDUType.CompletionResponse Then
            If Me.UpdateRequired Then
                ' While an update is required the transaction stays open: polling starts on the
                ' first such completion and is not restarted on later ones.
                If Me.IsUpdating = False Then StatusAbfrageStarten()
            Else
                _objResultData.CodeNumber = TransactionStatusCode.Success
                _objResultData.Message = "Tagesabschluss erfolgreich."
                Complete(_objResultData)
            End If
        ElseIf e.APDUBlock.APDUType = APDUType.PTAbortAPDU Then
            StatusAbfrageBeenden()
            _objResultData.CodeNumber = TransactionStatusCode.Abort
            _objResultData.Message = "Tagesabschluss abgebrochen."
            Complete(_objResultData)
        End If
    End Sub

    ''' <summary>
    ''' Polling is stopped before completing, so the timer sends no further enquiries after an
    ''' error.
    ''' </summary>
    Protected Overrides Sub OnError(Status As TransactionStatus)
        MyBase.OnError(Status)
        StatusAbfrageBeenden()
        _objResultData.CodeNumber = Status.CodeNumber
        _objResultData.Message = Status.Message
        Complete(_objResultData)
    End Sub

End Class
