' Exposes terminal operations to COM clients using only primitive parameter types. Port settings
' are strings and numbers, and amounts are Double. This interface has no events, so results come
' back through GetData's ByRef arguments.
Imports System.Runtime.InteropServices
<ComVisible(True)> _
Public Interface IPaymentTerminal32

    Sub Initialisieren(Passwort As String, PortName As String, BaudRate As Integer, Parity As String, DataBits As Integer, StopBits As Single)
    Sub LogOn()
    Sub LogOff()
    Sub ZahlungsvorgangStarten(Betrag As Double, BelegID As Integer, TelefonischeAutorisierung As Boolean)
    Sub StornoStarten(PTReceiptID As Integer)
    Sub EndOfDayStarten()
    Sub RepeatReceipt()
    Sub Diagnostics()

    ReadOnly Property LoggedOn As Boolean

    ''' <summary>
    ''' Status, a data flag and the data itself return through the three ByRef arguments, alongside
    ''' the Boolean result.
    ''' </summary>
    Function GetData(ByRef StatusFlag As Integer, ByRef DataFlag As Integer, ByRef Data As Object) As Boolean

End Interface
