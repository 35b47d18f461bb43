' The host's card-terminal jobs (IPaymentTerminal32), run as the host runs them: the class by its
' ProgId, late bound; each job is started, then GetData is polled until the job's result, and every
' item is printed. The object lives for the whole run, so several commands may follow one another,
' separated by "+":  PaymentInit /tmp/zvt-ecr + PaymentLogOn + PaymentPay 12.50
' Refund and the turnover report are reached only by .NET callers: their commands use
' PaymentTerminal and its events, as such a caller does.
Partial Public Module HostCommands

    Private _payment As Object

    Private ReadOnly Property Payment As Object
        Get
            If _payment Is Nothing Then _payment = CreateObject("MIVETIA.PaymentTerminal32")
            Return _payment
        End Get
    End Property

    ''' <summary>PaymentInit port [password=123456] [baud=9600] [parity=N] [data bits=8] [stop bits=2]</summary>
    Public Sub PaymentInit(args As String())
        Job(args, Sub(a) Payment.Initialisieren(Arg(a, 1, "123456"), a(0), CInt(Arg(a, 2, "9600")), Arg(a, 3, "N"), CInt(Arg(a, 4, "8")), CSng(Val(Arg(a, 5, "2")))), False)
    End Sub

    Public Sub PaymentLogOn(args As String())
        Job(args, Sub(a) Payment.LogOn())
    End Sub

    ''' <summary>PaymentPay amount [ECR receipt id]</summary>
    Public Sub PaymentPay(args As String())
        Job(args, Sub(a) Payment.ZahlungsvorgangStarten(Val(a(0)), CInt(Arg(a, 1, "0")), False))
    End Sub

    ''' <summary>PaymentTelephonic amount [ECR receipt id]</summary>
    Public Sub PaymentTelephonic(args As String())
        Job(args, Sub(a) Payment.ZahlungsvorgangStarten(Val(a(0)), CInt(Arg(a, 1, "0")), True))
    End Sub

    ''' <summary>PaymentReversal terminal receipt number</summary>
    Public Sub PaymentReversal(args As String())
        Job(args, Sub(a) Payment.StornoStarten(CInt(a(0))))
    End Sub

    Public Sub PaymentEndOfDay(args As String())
        Job(args, Sub(a) Payment.EndOfDayStarten())
    End Sub

    Public Sub PaymentRepeatReceipt(args As String())
        Job(args, Sub(a) Payment.RepeatReceipt())
    End Sub

    Public Sub PaymentDiagnostics(args As String())
        Job(args, Sub(a) Payment.Diagnostics())
    End Sub

    Public Sub PaymentLogOff(args As String())
        Job(args, Sub(a) Payment.LogOff())
    End Sub

    ''' <summary>PaymentRefund port password amount (.NET callers only)</summary>
    Public Sub PaymentRefund(args As String())
        DotNetJob(args(0), args(1), New MIVETIA.Payment.RefundActionData(CDec(Val(args(2))), 0, 0))
    End Sub

    ''' <summary>PaymentReport port password (.NET callers only)</summary>
    Public Sub PaymentReport(args As String())
        DotNetJob(args(0), args(1), New MIVETIA.Payment.GetTransactionsActionData())
    End Sub

    Private Function Arg(args As String(), index As Integer, preset As String) As String
        Return If(args.Length > index, args(index), preset)
    End Function

    ''' <summary>Runs one command on its arguments up to "+", then the command after it.</summary>
    Private Sub Job(args As String(), start As Action(Of String()), Optional poll As Boolean = True)
        Dim own = args.TakeWhile(Function(a) a <> "+").ToArray()
        start(own)
        If poll Then PollPayment()
        PosWeiter(args)
    End Sub

    ''' <summary>Polls GetData as the host does until the job's result or timeout (200 s at most).</summary>
    Private Sub PollPayment()
        Dim statusFlag, dataFlag As Integer
        Dim data As Object = Nothing
        Dim deadline = Date.Now.AddSeconds(200)
        While Date.Now < deadline
            If Not Payment.GetData(statusFlag, dataFlag, data) Then
                Threading.Thread.Sleep(50)
                Continue While
            End If
            Select Case dataFlag
                Case MIVETIA.Payment.PaymentDataFlag.Status : Print("status {0}: {1}", statusFlag, data)
                Case MIVETIA.Payment.PaymentDataFlag.Printout : Print("receipt:{0}  {1}", vbCrLf, Replace(data, vbCrLf, vbCrLf & "  "))
                Case MIVETIA.Payment.PaymentDataFlag.Timeout : Print("timeout: {0}", data) : Return
                Case MIVETIA.Payment.PaymentDataFlag.Result : PrintResult(data) : Return
            End Select
        End While
    End Sub

    Private Sub Print(format As String, ParamArray values As Object())
        Console.WriteLine(String.Format(Globalization.CultureInfo.InvariantCulture, format, values))
    End Sub

    ''' <summary>The completed job, late bound: its code and text, then what its action returns.</summary>
    Private Sub PrintResult(result As Object)
        Print("result {0} {1}: {2}", CInt(result.Status), result.ActionCode, result.StatusText)
        Select Case CInt(result.ActionCode)
            Case MIVETIA.Payment.ActionCode.LogOn
                Print("terminal id {0}", result.TerminalID)
            Case MIVETIA.Payment.ActionCode.Payment, MIVETIA.Payment.ActionCode.DeletePayment, MIVETIA.Payment.ActionCode.Refund, MIVETIA.Payment.ActionCode.RepeatReceipt, MIVETIA.Payment.ActionCode.TelephonicAuthorisation
                Dim info = result.TransactionInfo
                Print("receipt {0}, amount {1}, trace {2}, card {3}", info.PTReceiptID, info.Amount, info.TraceNumber, info.CardName)
            Case MIVETIA.Payment.ActionCode.EndOfDay
                Print("receipts {0} - {1}", result.ReceiptNrStart, result.ReceiptNrEnd)
                ' A refused end of day has no totals.
                If result.Payments IsNot Nothing Then
                    For Each total In result.Payments
                        Print("{0}: {1}, amount {2}", total.CardName, total.NumPayments, total.TotalAmount)
                    Next
                End If
            Case MIVETIA.Payment.ActionCode.GetTransactions
                Print("amount {0}", result.Amount)
        End Select
    End Sub

    ''' <summary>A .NET caller's job: log on, then the job, each awaited through the events.</summary>
    Private Sub DotNetJob(port As String, password As String, job As MIVETIA.Payment.IActionData)
        Dim terminal As New MIVETIA.Payment.PaymentTerminal
        Dim done As New Threading.AutoResetEvent(False)
        AddHandler terminal.StatusChanged, Sub(s, e) Print("status {0}: {1}", CInt(e.Code), e.StatusText)
        AddHandler terminal.TransactionTimeout, Sub(s, e)
                                                    Print("timeout: {0}", e.Action)
                                                    done.Set()
                                                End Sub
        AddHandler terminal.ActionCompleted, Sub(s, e)
                                                 Dim receipts = TryCast(e, MIVETIA.Payment.IRefundCompletedEventArgs)
                                                 If receipts IsNot Nothing Then
                                                     For Each item In receipts.Printout
                                                         Print("receipt:{0}  {1}", vbCrLf, String.Join(vbCrLf & "  ", item.PrintoutData))
                                                     Next
                                                 End If
                                                 PrintResult(e)
                                                 done.Set()
                                             End Sub
        terminal.StartAction(New MIVETIA.Payment.LogOnActionData(password, New MIVETIA.Payment.PortSettings With {
            .PortName = port, .BaudRate = 9600, .Parity = IO.Ports.Parity.None, .DataBits = 8, .StopBits = IO.Ports.StopBits.Two}))
        done.WaitOne(200000)
        terminal.StartAction(job)
        done.WaitOne(200000)
    End Sub

End Module
