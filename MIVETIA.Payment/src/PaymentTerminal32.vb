''' <summary>
''' What GetData hands out in Data, told by its DataFlag. The items come in the order the events
''' delivered them; a job's Result (or Timeout) is its last item, after its receipts.
''' </summary>
Public Enum PaymentDataFlag
    ''' <summary>Nothing is waiting: GetData returns False, StatusFlag is 0 and Data Nothing.</summary>
    None = 0
    ''' <summary>StatusChanged: StatusFlag is its StatusCode, Data its text.</summary>
    Status = 1
    ''' <summary>ActionCompleted: StatusFlag is its CompletionCode, Data the IActionCompletedEventArgs
    ''' (ActionCode, Status, StatusText and the job's own results, such as TransactionInfo).</summary>
    Result = 2
    ''' <summary>One receipt of the result that follows: StatusFlag is that result's CompletionCode,
    ''' Data the receipt's lines joined by CR LF.</summary>
    Printout = 3
    ''' <summary>TransactionTimeout: StatusFlag is StatusCode.Timeout, Data the job's ActionCode.</summary>
    Timeout = 4
End Enum

''' <summary>
''' The class the host creates through COM: one PaymentTerminal behind IPaymentTerminal32. Each job
''' starts the matching action; what the terminal answers arrives by the PaymentTerminal events and
''' waits in a queue until the host polls it with GetData (see PaymentDataFlag).
''' </summary>
<Guid("6F1D2C8B-3B7E-4A51-9C0D-2E5B7A9F4C31")> _
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("MIVETIA.PaymentTerminal32")> _
Public Class PaymentTerminal32
    Implements IPaymentTerminal32

    Private WithEvents _objTerminal As New PaymentTerminal
    Private ReadOnly _objData As New Queue(Of Object())
    Private _strPassword As String
    Private _objPortSettings As PortSettings

    ''' <summary>
    ''' Parity by name or first letter (None/N, Odd/O, Even/E, Mark/M, Space/S); StopBits 1, 1.5 or 2.
    ''' </summary>
    Public Sub Initialisieren(Passwort As String, PortName As String, BaudRate As Integer, Parity As String, DataBits As Integer, StopBits As Single) Implements IPaymentTerminal32.Initialisieren
        _strPassword = Passwort
        _objPortSettings = New PortSettings With {.PortName = PortName, .BaudRate = BaudRate, .DataBits = DataBits}
        Select Case UCase(Left(Trim(Parity), 1))
            Case "N" : _objPortSettings.Parity = IO.Ports.Parity.None
            Case "O" : _objPortSettings.Parity = IO.Ports.Parity.Odd
            Case "E" : _objPortSettings.Parity = IO.Ports.Parity.Even
            Case "M" : _objPortSettings.Parity = IO.Ports.Parity.Mark
            Case "S" : _objPortSettings.Parity = IO.Ports.Parity.Space
            Case Else : Throw New ArgumentException("Parität unbekannt: " & Parity, NameOf(Parity))
        End Select
        Select Case StopBits
            Case 1 : _objPortSettings.StopBits = IO.Ports.StopBits.One
            Case 1.5 : _objPortSettings.StopBits = IO.Ports.StopBits.OnePointFive
            Case 2 : _objPortSettings.StopBits = IO.Ports.StopBits.Two
            Case Else : Throw New ArgumentException("Stoppbits unbekannt: " & StopBits, NameOf(StopBits))
        End Select
    End Sub

    Public Sub LogOn() Implements IPaymentTerminal32.LogOn
        _objTerminal.StartAction(New LogOnActionData(_strPassword, _objPortSettings))
    End Sub

    Public Sub LogOff() Implements IPaymentTerminal32.LogOff
        _objTerminal.StartAction(New LogOffActionData())
    End Sub

    ''' <summary>
    ''' TelefonischeAutorisierung True starts a telephonic authorisation instead of a payment.
    ''' </summary>
    Public Sub ZahlungsvorgangStarten(Betrag As Double, BelegID As Integer, TelefonischeAutorisierung As Boolean) Implements IPaymentTerminal32.ZahlungsvorgangStarten
        If TelefonischeAutorisierung Then
            _objTerminal.StartAction(New TelephonicAuthorisationActionData(CDec(Betrag), 0, BelegID))
        Else
            _objTerminal.StartAction(New PaymentActionData(CDec(Betrag), 0, BelegID))
        End If
    End Sub

    Public Sub StornoStarten(PTReceiptID As Integer) Implements IPaymentTerminal32.StornoStarten
        _objTerminal.StartAction(New DeletePaymentActionData(PTReceiptID))
    End Sub

    Public Sub EndOfDayStarten() Implements IPaymentTerminal32.EndOfDayStarten
        _objTerminal.StartAction(New EndOfDayActionData())
    End Sub

    Public Sub RepeatReceipt() Implements IPaymentTerminal32.RepeatReceipt
        _objTerminal.StartAction(New RepeatReceiptActionData())
    End Sub

    Public Sub Diagnostics() Implements IPaymentTerminal32.Diagnostics
        _objTerminal.StartAction(New DiagnosticsActionData())
    End Sub

    Public ReadOnly Property LoggedOn As Boolean Implements IPaymentTerminal32.LoggedOn
        Get
            Return _objTerminal.LoggedOn
        End Get
    End Property

    ''' <summary>
    ''' Takes the oldest waiting item: True with its flags and data, False when none waits.
    ''' </summary>
    Public Function GetData(ByRef StatusFlag As Integer, ByRef DataFlag As Integer, ByRef Data As Object) As Boolean Implements IPaymentTerminal32.GetData
        SyncLock _objData
            Dim objItem As Object() = If(_objData.Count > 0, _objData.Dequeue(), {0, PaymentDataFlag.None, Nothing})
            StatusFlag = objItem(0)
            DataFlag = objItem(1)
            Data = objItem(2)
            Return DataFlag <> PaymentDataFlag.None
        End SyncLock
    End Function

    Private Sub Add(StatusFlag As Integer, DataFlag As PaymentDataFlag, Data As Object)
        _objData.Enqueue({StatusFlag, DataFlag, Data})
    End Sub

    Private Sub StatusChanged(sender As Object, e As IStatusEventArgs) Handles _objTerminal.StatusChanged
        SyncLock _objData
            Add(e.Code, PaymentDataFlag.Status, e.StatusText)
        End SyncLock
    End Sub

    Private Sub ActionCompleted(sender As Object, e As IActionCompletedEventArgs) Handles _objTerminal.ActionCompleted
        Dim objPrintout = e.GetType().GetProperty("Printout")
        SyncLock _objData
            If objPrintout IsNot Nothing AndAlso objPrintout.GetValue(e) IsNot Nothing Then
                For Each objItem As IPrintoutItem In objPrintout.GetValue(e)
                    Add(e.Status, PaymentDataFlag.Printout, String.Join(vbCrLf, objItem.PrintoutData))
                Next
            End If
            Add(e.Status, PaymentDataFlag.Result, e)
        End SyncLock
    End Sub

    Private Sub TransactionTimeout(sender As Object, e As ITimeoutEventArgs) Handles _objTerminal.TransactionTimeout
        SyncLock _objData
            Add(StatusCode.Timeout, PaymentDataFlag.Timeout, e.Action)
        End SyncLock
    End Sub

End Class
