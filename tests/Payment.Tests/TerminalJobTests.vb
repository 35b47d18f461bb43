''' <summary>
''' Each job end to end as the host runs it: the COM class, GetData polled until the job's result,
''' against the terminal stand-in over a socat pty pair.
''' </summary>
Public Class TerminalJobTests
    Implements IClassFixture(Of TerminalFixture)

    ''' <summary>
    ''' xUnit shares one TerminalFixture across the whole class, so every test talks to the same
    ''' terminal program over the same pty. Totals and receipt numbers are only meaningful relative
    ''' to what a test did itself.
    ''' </summary>
    Private ReadOnly _pair As TerminalFixture

    Public Sub New(pair As TerminalFixture)
        _pair = pair
    End Sub

    ''' <summary>
    ''' Initialisieren takes the password, the ECR end of the pty, 9600 baud, parity "N", 8 data
    ''' bits and 2 stop bits, matching the StopBits.Two in LogOnData. The failure tests pass
    ''' "654321" instead.
    ''' </summary>
    Private Function Initialised(Optional password As String = "123456") As IPaymentTerminal32
        Dim terminal As IPaymentTerminal32 = New PaymentTerminal32()
        terminal.Initialisieren(password, _pair.Ecr, 9600, "N", 8, 2)
        Return terminal
    End Function

    ''' <summary>
    ''' LogOn only starts the job. Polling here consumes the logon's items so they are not read as
    ''' part of the next job's output.
    ''' </summary>
    Private Function LoggedOn() As IPaymentTerminal32
        Dim terminal = Initialised()
        terminal.LogOn()
        Poll(terminal)
        Return terminal
    End Function

    ''' <summary>What GetData hands out up to the job's result, which comes last (within 20 s).</summary>
    Private Function Poll(terminal As IPaymentTerminal32) As List(Of (Flag As PaymentDataFlag, Data As Object))
        ' The loop ends at the first item flagged Result. Each round first fails the test after 20
        ' s or as soon as a Timeout item has been collected. When GetData returns False, it sleeps
        ' 20 ms before asking again, and statusFlag is never looked at.
        Dim items As New List(Of (Flag As PaymentDataFlag, Data As Object))
        Dim deadline = Date.Now.AddSeconds(20)
        While items.Count = 0 OrElse items.Last().Flag <> PaymentDataFlag.Result
            Assert.True(Date.Now < deadline, "no result within 20 s")
            Assert.False(items.Any(Function(i) i.Flag = PaymentDataFlag.Timeout), "timeout")
            Dim statusFlag, dataFlag As Integer
            Dim data As Object = Nothing
            If terminal.GetData(statusFlag, dataFlag, data) Then items.Add((CType(dataFlag, PaymentDataFlag), data)) Else Thread.Sleep(20)
        End While
        Return items
    End Function

    ''' <summary>
    ''' Data is an Object returned as T through late conversion, so a wrong T fails at run time with
    ''' a cast error.
    ''' </summary>
    Private Function Result(Of T)(terminal As IPaymentTerminal32) As T
        Return Poll(terminal).Last().Data
    End Function

    ''' <summary>A .NET caller's log on to the terminal stand-in.</summary>
    Private Function LogOnData() As LogOnActionData
        ' This uses the same password and port as Initialised, but through PortSettings for the
        ' .NET API.
        Return New LogOnActionData("123456", New PortSettings With {.PortName = _pair.Ecr, .BaudRate = 9600, .DataBits = 8, .StopBits = IO.Ports.StopBits.Two})
    End Function

    ''' <summary>A .NET caller's PaymentTerminal: log on, then the jobs, each awaited by its event.</summary>
    Private Function RunDotNet(ParamArray jobs As IActionData()) As IActionCompletedEventArgs
        ' Each StartAction is followed by a wait of up to 20 s on the collection that the event
        ' handler fills, even if the event comes on another thread. The logon runs first and the
        ' jobs strictly in turn, and only the last completion is returned.
        Dim terminal As New PaymentTerminal()
        Dim results As New BlockingCollection(Of IActionCompletedEventArgs)
        AddHandler terminal.ActionCompleted, Sub(s, e) results.Add(e)
        Dim completed As IActionCompletedEventArgs = Nothing
        For Each job In New IActionData() {LogOnData()}.Concat(jobs)
            terminal.StartAction(job)
            Assert.True(results.TryTake(completed, 20000), "no result for " & job.ActionCode.ToString())
        Next
        Return completed
    End Function

    <Fact>
    Public Sub LogOnReturnsTheTerminalId()
        Dim terminal = Initialised()
        terminal.LogOn()
        Dim completed = Result(Of ILogOnCompletedEventArgs)(terminal)
        Assert.Equal(CompletionCode.Success, completed.Status)
        Assert.Equal("52500001", completed.TerminalID)
        Assert.True(terminal.LoggedOn)
    End Sub

    <Fact>
    Public Sub PaymentHandsOnStatusReceiptAndResult()
        Dim terminal = LoggedOn()
        ' The 4711 must come back as ECRReceiptID. Along the way there must be a status text and a
        ' printout, each showing the amount as "EUR 12.50".
        terminal.ZahlungsvorgangStarten(12.5, 4711, False)
        Dim items = Poll(terminal)
        Assert.Contains(items, Function(i) i.Flag = PaymentDataFlag.Status AndAlso CStr(i.Data).Contains("EUR 12.50"))
        Assert.Contains(items, Function(i) i.Flag = PaymentDataFlag.Printout AndAlso CStr(i.Data).Contains("Betrag EUR 12.50"))
        Dim completed As IPaymentCompletedEventArgs = items.Last().Data
        Assert.Equal(CompletionCode.Success, completed.Status)
        Assert.Equal(12.5D, completed.TransactionInfo.Amount)
        Assert.Equal(4711L, completed.TransactionInfo.ECRReceiptID)
    End Sub

    <Fact>
    Public Sub TelephonicAuthorisationSendsItsAmountUnderADotDecimalCulture()
        Dim terminal = LoggedOn()
        Dim culture = Thread.CurrentThread.CurrentCulture
        ' Only the start call runs under en-US, whose decimal separator is a dot. Finally restores
        ' the thread's culture even if the call throws, so later tests on this thread keep theirs.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Try
            terminal.ZahlungsvorgangStarten(7.25, 0, True)
        Finally
            Thread.CurrentThread.CurrentCulture = culture
        End Try
        Dim completed = Result(Of IPaymentCompletedEventArgs)(terminal)
        Assert.Equal(CompletionCode.Success, completed.Status)
        Assert.Equal(7.25D, completed.TransactionInfo.Amount)
    End Sub

    <Fact>
    Public Sub ReversalCancelsAPaymentByItsReceiptNumber()
        Dim terminal = LoggedOn()
        terminal.ZahlungsvorgangStarten(3.99, 0, False)
        ' The reversal is addressed by the payment's PTReceiptID. Its TraceStorno must equal the
        ' payment's TraceNumber.
        Dim paid = Result(Of IPaymentCompletedEventArgs)(terminal).TransactionInfo
        terminal.StornoStarten(paid.PTReceiptID)
        Dim reversed = Result(Of IDeletePaymentCompletedEventArgs)(terminal)
        Assert.Equal(CompletionCode.Success, reversed.Status)
        Assert.Equal(3.99D, reversed.TransactionInfo.Amount)
        Assert.Equal(paid.TraceNumber, reversed.TransactionInfo.TraceStorno)
    End Sub

    <Fact>
    Public Sub EndOfDayTotalsThePayments()
        Dim terminal = LoggedOn()
        ' The first day closing runs before this test's payments. The second is then expected to
        ' count exactly these two: 12.50 + 3.99 = 16.49, under receipt numbers first and first +
        ' 1.
        terminal.EndOfDayStarten()
        Poll(terminal)
        terminal.ZahlungsvorgangStarten(12.5, 0, False)
        Dim first = Result(Of IPaymentCompletedEventArgs)(terminal).TransactionInfo.PTReceiptID
        terminal.ZahlungsvorgangStarten(3.99, 0, False)
        Poll(terminal)
        terminal.EndOfDayStarten()
        Dim completed = Result(Of IEndOfDayCompletedEventArgs)(terminal)
        Assert.Equal(CompletionCode.Success, completed.Status)
        Assert.Equal((first, first + 1), (CLng(completed.ReceiptNrStart), CLng(completed.ReceiptNrEnd)))
        Assert.Equal((2, 16.49D), (completed.Payments(0).NumPayments, completed.Payments(0).TotalAmount))
        Assert.Empty(completed.Transactions)
    End Sub

    <Fact>
    Public Sub RepeatReceiptReprintsTheLastBooking()
        Dim terminal = LoggedOn()
        ' After the repeat, a printout starting with "Kopie" must appear, and the completion must
        ' carry the PTReceiptID of this payment.
        terminal.ZahlungsvorgangStarten(1, 0, False)
        Dim paid = Result(Of IPaymentCompletedEventArgs)(terminal).TransactionInfo
        terminal.RepeatReceipt()
        Dim items = Poll(terminal)
        Assert.Contains(items, Function(i) i.Flag = PaymentDataFlag.Printout AndAlso CStr(i.Data).StartsWith("Kopie"))
        Assert.Equal(paid.PTReceiptID, CType(items.Last().Data, IRepeatReceiptCompletedEventArgs).TransactionInfo.PTReceiptID)
    End Sub

    <Fact>
    Public Sub DiagnosticsSucceeds()
        Dim terminal = LoggedOn()
        terminal.Diagnostics()
        Assert.Equal(CompletionCode.Success, Result(Of IDiagnosticsCompletedEventArgs)(terminal).Status)
    End Sub

    <Fact>
    Public Sub LogOffEndsTheLogOn()
        Dim terminal = LoggedOn()
        terminal.LogOff()
        Assert.Equal(CompletionCode.Success, Result(Of IActionCompletedEventArgs)(terminal).Status)
        Assert.False(terminal.LoggedOn)
    End Sub

    <Fact>
    Public Sub RefundReachesANetCallerByItsEvent()
        ' RunDotNet logs on first, so the refund is the second job. The result is narrowed to
        ' IRefundCompletedEventArgs by late conversion.
        Dim completed As IRefundCompletedEventArgs = RunDotNet(New RefundActionData(2.5D, 0, 0))
        Assert.Equal(CompletionCode.Success, completed.Status)
        Assert.Equal(2.5D, completed.TransactionInfo.Amount)
    End Sub

    <Fact>
    Public Sub TurnoverReportReachesANetCallerByItsEvent()
        ' The day is closed before the single 2.00 payment, so the report that follows must show 2
        ' as its amount.
        Dim completed As IGetTransactionsCompletedEventArgs = RunDotNet(New EndOfDayActionData(), New PaymentActionData(2D, 0, 0), New GetTransactionsActionData())
        Assert.Equal(CompletionCode.Success, completed.Status)
        Assert.Equal(2D, completed.Amount)
        Assert.Empty(completed.Transactions)
    End Sub

    <Fact>
    Public Sub JobStartedFromTheCompletionEventRuns()
        Dim terminal As New PaymentTerminal()
        Dim results As New BlockingCollection(Of IActionCompletedEventArgs)
        ' The diagnostics job is started from inside the logon's completion handler. Two results
        ' are taken in order, and the second TryTake runs only if the first succeeded.
        AddHandler terminal.ActionCompleted, Sub(s, e)
                                                 results.Add(e)
                                                 If e.ActionCode = ActionCode.LogOn Then terminal.StartAction(New DiagnosticsActionData())
                                             End Sub
        terminal.StartAction(LogOnData())
        Dim completed As IActionCompletedEventArgs = Nothing
        Assert.True(results.TryTake(completed, 20000) AndAlso results.TryTake(completed, 20000), "no result for the job started from the event")
        Assert.Equal((ActionCode.Diagnostics, CompletionCode.Success), (completed.ActionCode, completed.Status))
    End Sub

    <Fact>
    Public Sub LogOnSucceedsWithConnectionSettingsSetBeforehand()
        ' Only PortName is set in ConSettings beforehand, and LogOnData then brings the full port
        ' settings. The logon must still succeed.
        Dim terminal As New PaymentTerminal() With {.ConSettings = New ConnectionSettings With {.PortName = _pair.Ecr}}
        Dim results As New BlockingCollection(Of IActionCompletedEventArgs)
        AddHandler terminal.ActionCompleted, Sub(s, e) results.Add(e)
        terminal.StartAction(LogOnData())
        Dim completed As IActionCompletedEventArgs = Nothing
        Assert.True(results.TryTake(completed, 20000), "no result for LogOn")
        Assert.Equal(CompletionCode.Success, completed.Status)
    End Sub

    <Fact>
    Public Sub PaymentBeforeLogOnIsRefused()
        ' Without LogOn, the payment call throws ZVTConnectionException at once rather than
        ' reporting through GetData.
        Assert.Throws(Of ZVTConnectionException)(Sub() Initialised().ZahlungsvorgangStarten(12.5, 0, False))
    End Sub

    <Fact>
    Public Sub TerminalAbortEndsThePaymentWithoutReceipt()
        Dim terminal = LoggedOn()
        ' With 5000 the job must end as UserAbort, and no printout item may come before the
        ' result.
        terminal.ZahlungsvorgangStarten(5000, 0, False)
        Dim items = Poll(terminal)
        Assert.DoesNotContain(items, Function(i) i.Flag = PaymentDataFlag.Printout)
        Assert.Equal(CompletionCode.UserAbort, CType(items.Last().Data, IActionCompletedEventArgs).Status)
    End Sub

    <Fact>
    Public Sub TerminalErrorAnswerEndsTheJobAtOnce()
        ' The wrong password makes the logon end with the status text "function not possible".
        ' Because Poll fails on a Timeout item, the test also shows the job did not run into a
        ' timeout.
        Dim terminal = Initialised("654321")
        terminal.LogOn()
        Dim completed = Result(Of IActionCompletedEventArgs)(terminal)
        Assert.NotEqual(CompletionCode.Success, completed.Status)
        Assert.Equal("function not possible", completed.StatusText)
    End Sub

    <Fact>
    Public Sub FailedLogOnLeavesTheTerminalFreeForANewLogOn()
        ' After the failed logon, LoggedOn stays False. Re-initialising the same object with the
        ' right password must allow a successful logon.
        Dim terminal = Initialised("654321")
        terminal.LogOn()
        Poll(terminal)
        Assert.False(terminal.LoggedOn)
        terminal.Initialisieren("123456", _pair.Ecr, 9600, "N", 8, 2)
        terminal.LogOn()
        Assert.Equal(CompletionCode.Success, Result(Of ILogOnCompletedEventArgs)(terminal).Status)
    End Sub

End Class
