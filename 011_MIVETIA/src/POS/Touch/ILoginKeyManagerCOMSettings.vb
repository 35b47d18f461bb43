' Serial-port settings using the System.IO.Ports Parity and StopBits enums; PortName is read-only
' while ComPort is a settable Integer.
Imports System.IO.Ports

Namespace POS.Touch
    ''' <summary>
    ''' Einstellungen für seriellen Port des LogonKeyManagers
    ''' </summary>
    Public Interface ILoginKeyManagerCOMSettings
        Inherits IObjectBase
        ReadOnly Property PortName As String
        Property ComPort As Integer

        Property BaudRate As Integer

        Property Parity As Parity

        Property DataBits As Integer

        Property StopBits As StopBits

    End Interface
End Namespace
