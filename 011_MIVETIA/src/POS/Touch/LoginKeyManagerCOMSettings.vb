' Holds serial-port parameters for a login key manager, with defaults of COM1, 115200 baud, no
' parity, 8 data bits and one stop bit. PortName is derived from ComPort on each read rather than
' stored, and the ComPort setter also announces a PortName change so that listeners see both stay
' in step.
Imports System.ComponentModel

Namespace POS.Touch
Public Class LoginKeyManagerCOMSettings
    Inherits ObjectBase
    Implements ILoginKeyManagerCOMSettings

#Region " Private Variables "

    Private _intComPort As Integer = 1
    Private _intBaudRate As Integer = 115200
    ''' <summary>
    ''' These are values of the System.IO.Ports enums, the same ones that SerialPort uses for its
    ''' Parity and StopBits settings.
    ''' </summary>
    Private _objParity As Ports.Parity = Ports.Parity.None
    Private _intDataBits As Integer = 8
    Private _objStopBits As Ports.StopBits = Ports.StopBits.One

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Formats the number into the name: ComPort 3 gives "COM3". There is no range check, so 0
    ''' gives "COM0".
    ''' </summary>
    Public ReadOnly Property PortName As String Implements ILoginKeyManagerCOMSettings.PortName
        Get
            Return String.Format("COM{0}", Me.ComPort)
        End Get
    End Property

    Public Property ComPort As Integer Implements ILoginKeyManagerCOMSettings.ComPort
        Get
            Return Me._intComPort
        End Get
        Set(ByVal value As Integer)
            ' PortName is announced as changed only when SetProperty returns True, since its text
            ' depends on ComPort.
            If SetProperty(Me._intComPort, value, "ComPort") Then
                OnPropertyChanged("PortName")
            End If
        End Set
    End Property

    Public Property BaudRate As Integer Implements ILoginKeyManagerCOMSettings.BaudRate
        Get
            Return Me._intBaudRate
        End Get
        Set(ByVal value As Integer)
            SetProperty(Me._intBaudRate, value, "BaudRate")
        End Set
    End Property

    Public Property Parity As System.IO.Ports.Parity Implements ILoginKeyManagerCOMSettings.Parity
        Get
            Return Me._objParity
        End Get
        Set(ByVal value As System.IO.Ports.Parity)
            SetProperty(Me._objParity, value, "Parity")
        End Set
    End Property

    Public Property DataBits As Integer Implements ILoginKeyManagerCOMSettings.DataBits
        Get
            Return Me._intDataBits
        End Get
        Set(ByVal value As Integer)
            SetProperty(Me._intDataBits, value, "DataBits")
        End Set
    End Property

    Public Property StopBits As System.IO.Ports.StopBits Implements ILoginKeyManagerCOMSettings.StopBits
        Get
            Return Me._objStopBits
        End Get
        Set(ByVal value As System.IO.Ports.StopBits)
            SetProperty(Me._objStopBits, value, "StopBits")
        End Set
    End Property

#End Region

End Class
End Namespace
