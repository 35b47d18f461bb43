''' <summary>
''' Checks how the payment protocol handles incomplete, faulty or unexpected input at two levels.
''' Parsed messages and transactions are fed directly, and the serial link is driven through a
''' PtyPair whose far end the test reads and writes as files. The parsing tests call FromBytes on
''' hand-built byte lists and check which fields come out. The transaction tests raise APDUReceived
''' and SendSuccessful by hand to act as the terminal's replies. The link tests open the ECR end at
''' 9600 baud, 8 data bits and two stop bits, and use ReadBytes to wait at most 3 s for output,
''' closing the connection before the pair is disposed.
''' </summary>
Public Class ProtocolFaultTests

    <Fact>
    Public Sub IntermediateStatusReadsItsTimeoutFromTheByteAfterTheStatus()
        Dim withText As New IntermediateStatusInformation()
        withText.FromBytes(New List(Of Byte) From {4, &HFF, 10, &HA, 2, 6, 7, &H24, 5, 7, 3, &H41, &H42, &H43})
        ' The timeout is checked twice: first in a message that also carries a display text, then
        ' in one that has only the timeout.
        Assert.Equal((2, "ABC"), (withText.TimeoutMinutes.Value, withText.DisplayText))
        Dim timeoutOnly As New IntermediateStatusInformation()
        timeoutOnly.FromBytes(New List(Of Byte) From {4, &HFF, 2, &HA, 3})
        Assert.Equal(3, timeoutOnly.TimeoutMinutes)
    End Sub

    <Fact>
    Public Sub StatusInformationKeepsCardNameWithoutTlvAndExpiryDespiteABadTime()
        Dim info As New StatusInformationAPDU()
        ' One unreadable field must not stop the parse. Time comes out as Nothing, while
        ' ExpireDate and CardName are still filled.
        info.FromBytes(New List(Of Byte) From {4, &HF, 15, &H27, 0, &HE, &H28, &H12, &HC, &H99, &H99, &H99, &H8B, &HF0, &HF4, &H56, &H49, &H53, &H41})
        Assert.Equal(New Date(2028, 12, 1), info.ExpireDate.Value)
        Assert.Null(info.Time)
        Assert.Equal("VISA", info.CardName)
    End Sub

    <Fact>
    Public Sub PaymentKeepsAmountAndCardTypeOfAStatusWithoutReceiptNumber()
        Dim info As New StatusInformationAPDU()
        info.FromBytes(New List(Of Byte) From {4, &HF, 11, &H27, 0, 4, 0, 0, 0, 0, &H12, &H50, &H8A, 5})
        ' The status is fed first and the completion response second; that response is what raises
        ' TransactionCompleted. Until then result stays Nothing, so the final line would throw on
        ' result.CodeNumber if completion never came.
        Dim payment As New AuthorizationTransaction(New ApplicationProtocol(), New PaymentActionData(12.5D, 0, 0))
        Dim result As AuthorizationTransactionResultData = Nothing
        AddHandler payment.TransactionCompleted, Sub(s, e) result = e.Status
        payment.APDUReceived(Nothing, New APDUReceivedEventArgs(info))
        payment.SendSuccessful(Nothing, New AppSendSuccessfulEventArgs(New APDUResponse(128, 0) With {.APDUType = APDUType.CompletionResponse}))
        Assert.Equal((TransactionStatusCode.Success, 12.5D, 5), (result.CodeNumber, result.Amount, result.CardID))
    End Sub

    <Fact>
    Public Sub StatusOnlyTransactionsCompleteWithSuccessUnderTheirOwnType()
        Dim protocol As New ApplicationProtocol()
        ' Each job gets only a completion response, with no status before it. Each must still end
        ' with Success under its own TransactionType.
        Dim jobs As (Job As Transaction, Type As TransactionType)() = {(New SetDateTransaction(protocol, "123456", Date.Now), TransactionType.SetDate), (New ResetTransaction(protocol), TransactionType.Reset),
                                                                        (New SetTerminalIDTransaction(protocol), TransactionType.SetTerminalIDTransaction)}
        For Each job In jobs
            Dim completed As TransactionCompletedEventArgs = Nothing
            ' The handler is added to this iteration's job only, so completed always belongs to
            ' the job being checked.
            AddHandler job.Job.TransactionCompleted, Sub(s, e) completed = e
            job.Job.SendSuccessful(Nothing, New AppSendSuccessfulEventArgs(New APDUResponse(128, 0) With {.APDUType = APDUType.CompletionResponse}))
            Assert.Equal((job.Type, TransactionStatusCode.Success), (completed.Transaction.TransactionType, completed.Status.CodeNumber))
        Next
    End Sub

    <Fact>
    Public Sub NakWritesThePendingFrameAgain()
        Using pair As New PtyPair()
            Dim connection As New SerialConnection()
            connection.Connect(New ConnectionSettings With {.PortName = pair.Ecr, .BaudRate = 9600, .DataBits = 8, .StopBits = IO.Ports.StopBits.Two, .ReadTimeout = 500, .WriteTimeout = 500})
            Using far As New FileStream(pair.Far, FileMode.Open, FileAccess.Read, FileShare.ReadWrite),
                  back As New FileStream(pair.Far, FileMode.Open, FileAccess.Write, FileShare.ReadWrite)
                ' The frame is read as nine bytes. After the single byte &H15 is written back, the
                ' same nine bytes must arrive again. If the repeat never comes, ReadBytes returns
                ' Nothing and the comparison fails.
                connection.Send(New List(Of Byte) From {6, &H70, 0}, False)
                Dim frame = ReadBytes(far, 9)
                back.WriteByte(&H15)
                back.Flush()
                Assert.Equal(frame, ReadBytes(far, 9))
            End Using
            connection.Close()
        End Using
    End Sub

    <Fact>
    Public Sub ReportAcknowledgesAStatusWithoutAmount()
        Using pair As New PtyPair()
            Dim protocol As New ApplicationProtocol()
            protocol.OpenConnection(New ConnectionSettings With {.PortName = pair.Ecr, .BaudRate = 9600, .DataBits = 8, .StopBits = IO.Ports.StopBits.Two, .ReadTimeout = 500, .WriteTimeout = 500})
            Dim status As New StatusInformationAPDU()
            status.FromBytes(New List(Of Byte) From {4, &HF, 2, &H27, 0})
            Using far As New FileStream(pair.Far, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                ' "Call New" invokes the handler on a new object without keeping a variable. The
                ' status without an amount must be answered, and the first seven of the nine bytes
                ' read must equal the expected frame.
                Call New ReportTransaction(protocol, "123456").APDUReceived(protocol, New APDUReceivedEventArgs(status))
                Assert.Equal(New Byte() {&H10, 2, &H80, 0, 0, &H10, 3}, ReadBytes(far, 9).Take(7))
            End Using
            protocol.CloseConnection()
        End Using
    End Sub

    <Fact>
    Public Sub UnreadableCommandFromTheTerminalEndsTheExchangeAtOnce()
        Using pair As New PtyPair()
            Dim protocol As New ApplicationProtocol()
            Dim ended As New ManualResetEventSlim()
            AddHandler protocol.TransactionTimeout, Sub(s, e) ended.Set()
            protocol.OpenConnection(New ConnectionSettings With {.PortName = pair.Ecr, .BaudRate = 9600, .DataBits = 8, .StopBits = IO.Ports.StopBits.Two, .ReadTimeout = 500, .WriteTimeout = 500})
            ' After the self test is sent, the far end writes the single byte 6 and then two
            ' frames built by STPBlock. TransactionTimeout must be raised within 3 s.
            protocol.Send(New SelfTestAPDU())
            Using back As New FileStream(pair.Far, FileMode.Open, FileAccess.Write, FileShare.ReadWrite)
                back.WriteByte(6)
                For Each apdu In {New List(Of Byte) From {&H80, 0, 0}, New List(Of Byte) From {6, &HE0, 0}}
                    Dim frame = New STPBlock(False) With {.APDUData = apdu}.ToBytes().ToArray()
                    back.Write(frame, 0, frame.Length)
                Next
                back.Flush()
                Assert.True(ended.Wait(3000), "the exchange was not ended")
            End Using
            protocol.Destroy()
        End Using
    End Sub

    ''' <summary>Count bytes from the far end, or Nothing when they don't come within 3 s.</summary>
    Private Function ReadBytes(stream As FileStream, count As Integer) As Byte()
        ' ReadByte blocks, so the reads run on a task. This lets the caller give up after 3 s
        ' instead of hanging the test.
        Dim reading = Task.Run(Function()
                                   Dim bytes(count - 1) As Byte
                                   For i = 0 To count - 1
                                       bytes(i) = CByte(stream.ReadByte())
                                   Next
                                   Return bytes
                               End Function)
        Return If(reading.Wait(3000), reading.Result, Nothing)
    End Function

End Class
