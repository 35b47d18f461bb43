' A COM-visible serial connection. COM clients see only the Open overload that takes a port number
' and a settings string.
Imports System.Runtime.InteropServices


Namespace POS.Touch.LogOnKey

    <ComVisible(True)>
    Public Interface ILogOnKeySerialConnection

        Sub Close()

        <ComVisible(False)>
        Sub Open(Settings As ILoginKeyManagerCOMSettings)

        Sub Open(ComPort As Int16, Settings As [String])

    End Interface


End Namespace
