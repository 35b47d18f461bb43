' Stand-in for the ZVT card payment terminal, a device that is not rebuilt. It answers the ECR on the
' far end of a socat pty pair, framed as the public ZVT protocol frames it (10 02, APDU, 10 03, CRC;
' ACK 06, NAK 15), and works out every answer from what it receives: the amount it is sent, the
' receipt and trace numbers it counts, the end-of-day totals it sums over the payments not reversed,
' the password it was started with, and the credit left on the card in its reader.
' Usage: mono PaymentTerminal.exe <pty> [password, 6 digits] [credit on the card]
Module Terminal

    Private Class Booking
        Public Kind As String, Amount As Decimal, Receipt As Integer, Trace As Integer, OrigTrace As Integer, Time As Date, Reversed As Boolean
    End Class

    Private ReadOnly _in As New BlockingCollection(Of Integer)
    Private _out As FileStream
    Private _password As String = "123456"
    Private _credit As Decimal = 1000D
    Private Const TerminalID As Long = 52500001
    Private Const NotPossible As Byte = &H83
    Private _registered As Boolean
    Private _receipt, _trace As Integer
    Private ReadOnly _batch As New List(Of Booking)
    Private _last As Booking
    Private _next As List(Of Byte)

    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.WriteLine("usage: PaymentTerminal <pty> [password] [credit]")
            Return 2
        End If
        If args.Length > 1 Then _password = args(1)
        If args.Length > 2 Then _credit = Decimal.Parse(args(2), CultureInfo.InvariantCulture)
        Dim reader As New FileStream(args(0), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        _out = New FileStream(args(0), FileMode.Open, FileAccess.Write, FileShare.ReadWrite)
        Dim feed As New Thread(Sub()
                                   Dim b = reader.ReadByte()
                                   While b >= 0
                                       _in.Add(b)
                                       b = reader.ReadByte()
                                   End While
                                   _in.CompleteAdding()
                               End Sub) With {.IsBackground = True}
        feed.Start()
        Console.WriteLine("terminal ready on " & args(0))
        Try
            Do
                Dim command = If(_next, ReadFrame())
                _next = Nothing
                Try
                    Handle(command)
                Catch ex As OperationCanceledException
                End Try
            Loop
        Catch ex As EndOfStreamException
            Return 0
        End Try
    End Function

    ''' <summary>The next byte from the ECR, or -1 when none came within the timeout.</summary>
    Private Function Read(Optional timeout As Integer = -1) As Integer
        Dim b As Integer
        If _in.TryTake(b, timeout) Then Return b
        If _in.IsCompleted Then Throw New EndOfStreamException()
        Return -1
    End Function

    ''' <summary>The next frame from the ECR, answered with ACK, or with NAK on a bad CRC.</summary>
    Private Function ReadFrame() As List(Of Byte)
        Do
            If Read() = &H10 AndAlso Read() = 2 Then
                Dim apdu As New List(Of Byte)
                Do
                    Dim b = Read()
                    If b = &H10 AndAlso Read() = 3 Then Exit Do
                    apdu.Add(CByte(b))
                Loop
                Dim crc = Read() Or (Read() << 8)
                Write(New Byte() {If(crc = Crc16(apdu), 6, &H15)})
                If crc = Crc16(apdu) Then Return apdu
            End If
        Loop
    End Function

    Private Sub Write(bytes As IEnumerable(Of Byte))
        _out.Write(bytes.ToArray(), 0, bytes.Count)
        _out.Flush()
    End Sub

    ''' <summary>CRC-16/KERMIT over the APDU and ETX.</summary>
    Private Function Crc16(apdu As List(Of Byte)) As Integer
        Dim value = 0
        For Each b In apdu.Concat({CByte(3)})
            value = value Xor b
            For bit = 1 To 8
                value = If((value And 1) <> 0, (value >> 1) Xor &H8408, value >> 1)
            Next
        Next
        Return value
    End Function

    ''' <summary>Sends one APDU, DLE doubled, written again on NAK or when no ACK comes within 1 s, three times at most.</summary>
    Private Sub Send(apdu As List(Of Byte))
        Dim frame As New List(Of Byte) From {&H10, 2}
        For Each b In apdu
            frame.Add(b)
            If b = &H10 Then frame.Add(b)
        Next
        Dim crc = Crc16(apdu)
        frame.AddRange({&H10, 3, CByte(crc And &HFF), CByte(crc >> 8)})
        For attempt = 1 To 3
            Write(frame)
            Dim answer As Integer
            Do
                answer = Read(1000)
            Loop Until answer = 6 OrElse answer = &H15 OrElse answer = -1
            If answer = 6 Then Return
        Next
    End Sub

    Private Function Apdu(cls As Byte, ins As Byte, data As IEnumerable(Of Byte)) As List(Of Byte)
        Dim result As New List(Of Byte) From {cls, ins}
        result.AddRange(If(data.Count < 255, New Byte() {data.Count}, New Byte() {&HFF, data.Count And &HFF, data.Count >> 8}))
        result.AddRange(data)
        Return result
    End Function

    ''' <summary>
    ''' The terminal as master: one APDU, then the ECR's answer 80 00 00. A new command from the ECR
    ''' instead ends the current one and is handled next.
    ''' </summary>
    Private Sub Say(cls As Byte, ins As Byte, data As IEnumerable(Of Byte))
        Send(Apdu(cls, ins, data))
        Dim answer = ReadFrame()
        If answer(0) = &H80 Then Return
        _next = answer
        Throw New OperationCanceledException("the ECR sent another command")
    End Sub

    Private Function Bcd(value As Long, bytes As Integer) As Byte()
        Dim digits = value.ToString().PadLeft(bytes * 2, "0"c)
        Return Enumerable.Range(0, bytes).Select(Function(i) CByte(Convert.ToInt32(digits.Substring(i * 2, 2), 16))).ToArray()
    End Function

    Private Function FromBcd(bytes As IEnumerable(Of Byte)) As Long
        Return Long.Parse(String.Concat(bytes.Select(Function(b) b.ToString("X2"))))
    End Function

    ''' <summary>A BER-TLV object: tag, length (81/82 forms from 128 on), content.</summary>
    Private Function Tlv(tag As Byte, content As IEnumerable(Of Byte)) As Byte()
        Dim n = content.Count
        Dim length = If(n < 128, New Byte() {n}, If(n < 256, New Byte() {&H81, n}, New Byte() {&H82, n >> 8, n And &HFF}))
        Return {tag}.Concat(length).Concat(content).ToArray()
    End Function

    Private Function Text(line As String) As Byte()
        Return Tlv(7, Encoding.ASCII.GetBytes(line))
    End Function

    Private Sub Handle(command As List(Of Byte))
        Dim code = CInt(command(0)) << 8 Or command(1)
        Dim data = command.Skip(3).ToList()
        Dim withPassword = {&H600, &H610, &H620, &H621, &H630, &H631, &H650, &H501}.Contains(code)
        If (withPassword AndAlso FromBcd(data.Take(3)).ToString("000000") <> _password) OrElse (Not _registered AndAlso code <> &H600) Then
            Send(New List(Of Byte) From {&H84, NotPossible, 0})
            Return
        End If
        Select Case code
            Case &H600 ' registration
                _registered = True
                Ok()
                Say(6, &HF, New Byte() {&H27, 0, &H29}.Concat(Bcd(TerminalID, 4)))
            Case &H602 ' log off
                _registered = False
                Ok()
            Case &H601, &H621, &H631 ' authorisation, telephonic authorisation, refund
                Dim at = data.IndexOf(4, If(withPassword, 3, 0))
                Pay(If(code = &H601, "Zahlung", If(code = &H621, "Tel. Autorisierung", "Gutschrift")), FromBcd(data.Skip(at + 1).Take(6)) / 100D)
            Case &H630 ' reversal
                Reverse(CInt(FromBcd(data.Skip(4).Take(2))))
            Case &H650
                EndOfDay()
            Case &H620 ' repeat receipt
                Ok()
                If _last Is Nothing Then
                    Say(6, &H1E, {NotPossible})
                Else
                    Conclude(_last, "Kopie")
                End If
            Case &H610 ' turnover report
                Ok()
                Say(4, &HF, New Byte() {&H27, 0, 4}.Concat(Bcd(Sales().Sum(Function(b) b.Amount) * 100, 6)))
                Say(6, &HF, {&H27, 0})
            Case &H670, &H501 ' diagnosis, status enquiry
                Ok()
                Say(6, &HF, {&H27, 0})
            Case Else
                Send(New List(Of Byte) From {&H84, NotPossible, 0})
        End Select
    End Sub

    Private Sub Ok()
        Send(New List(Of Byte) From {&H80, 0, 0})
    End Sub

    ''' <summary>Intermediate status: code, timeout in minutes (BCD), display text.</summary>
    Private Sub Status(code As Byte, line As String)
        Say(4, &HFF, New Byte() {code, 1}.Concat(Tlv(6, Tlv(&H24, Text(line)))))
    End Sub

    Private Function Sales() As IEnumerable(Of Booking)
        Return _batch.Where(Function(b) Not b.Reversed AndAlso (b.Kind = "Zahlung" OrElse b.Kind = "Tel. Autorisierung"))
    End Function

    Private Sub Pay(kind As String, amount As Decimal)
        Ok()
        Status(&HA, String.Format(CultureInfo.InvariantCulture, "{0} EUR {1:0.00}: Karte bitte", kind, amount))
        If kind <> "Gutschrift" AndAlso amount > _credit Then
            Say(6, &H1E, {&H71}) ' credit not sufficient
            Return
        End If
        _credit += If(kind = "Gutschrift", amount, -amount)
        Book(kind, amount, 0)
    End Sub

    Private Sub Reverse(receipt As Integer)
        Ok()
        Dim original = _batch.FirstOrDefault(Function(b) b.Receipt = receipt AndAlso b.Kind <> "Storno")
        If original Is Nothing OrElse original.Reversed Then
            Say(6, &H1E, {If(original Is Nothing, &HB5, &HB4)}) ' reversal not possible, already reversed
            Return
        End If
        original.Reversed = True
        _credit += original.Amount
        Book("Storno", original.Amount, original.Trace)
    End Sub

    Private Sub Book(kind As String, amount As Decimal, origTrace As Integer)
        _receipt += 1
        _trace += 1
        _last = New Booking With {.Kind = kind, .Amount = amount, .Receipt = _receipt, .Trace = _trace, .OrigTrace = origTrace, .Time = Date.Now}
        _batch.Add(_last)
        Conclude(_last, "")
    End Sub

    ''' <summary>Status information, receipt and completion of one booking.</summary>
    Private Sub Conclude(b As Booking, copy As String)
        Dim info As New List(Of Byte) From {&H27, 0, 4}
        info.AddRange(Bcd(b.Amount * 100, 6))
        info.Add(&HB) : info.AddRange(Bcd(b.Trace, 3))
        info.Add(&HC) : info.AddRange(Bcd(CLng(b.Time.ToString("HHmmss")), 3))
        info.Add(&HD) : info.AddRange(Bcd(CLng(b.Time.ToString("MMdd")), 2))
        info.Add(&HE) : info.AddRange(Bcd(2812, 2))
        info.Add(&H87) : info.AddRange(Bcd(b.Receipt, 2))
        info.Add(&H29) : info.AddRange(Bcd(TerminalID, 4))
        info.AddRange({&H8A, 5, &H8B, &HF0, &HF8}) : info.AddRange(Encoding.ASCII.GetBytes("Girocard"))
        If b.OrigTrace > 0 Then info.Add(&H37) : info.AddRange(Bcd(b.OrigTrace, 3))
        Say(4, &HF, info)
        Print({copy, b.Kind, "Terminal-ID " & TerminalID, "Beleg-Nr. " & b.Receipt, "Trace-Nr. " & b.Trace,
               b.Time.ToString("dd.MM.yyyy HH:mm:ss"), "Girocard", String.Format(CultureInfo.InvariantCulture, "Betrag EUR {0:0.00}", b.Amount)})
        Say(6, &HF, {&H27, 0})
    End Sub

    ''' <summary>One receipt as a print text block: its lines, then the attribute that ends it.</summary>
    Private Sub Print(lines As IEnumerable(Of String))
        Say(6, &HD3, Tlv(6, Tlv(&H25, lines.Where(Function(l) l <> "").SelectMany(AddressOf Text).Concat(New Byte() {9, 1, &HFF}))))
    End Sub

    ''' <summary>Totals of the batch's sales (all paid with the Girocard in the reader), then a new batch.</summary>
    Private Sub EndOfDay()
        Ok()
        Dim count = Sales().Count()
        Dim total = Sales().Sum(Function(b) b.Amount)
        Dim first = If(_batch.Count = 0, 0, _batch.Min(Function(b) b.Receipt))
        Dim last = If(_batch.Count = 0, 0, _batch.Max(Function(b) b.Receipt))
        Dim totals As New List(Of Byte) From {&H27, 0, &H60, &HF0, &HF5, &HF3}
        totals.AddRange(Bcd(first, 2).Concat(Bcd(last, 2)))
        totals.Add(CByte(count)) : totals.AddRange(Bcd(total * 100, 6))
        For brand = 2 To 7
            totals.Add(0) : totals.AddRange(Bcd(0, 6))
        Next
        Say(4, &HF, totals)
        Print({"Kassenschnitt", "Belege " & first & " - " & last, "Girocard " & count,
               String.Format(CultureInfo.InvariantCulture, "Summe EUR {0:0.00}", total)})
        Say(6, &HF, {&H27, 0})
        _batch.Clear()
    End Sub

End Module
