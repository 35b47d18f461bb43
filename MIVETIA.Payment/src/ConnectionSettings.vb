''' <summary>
''' Holds the serial-port parameters (System.IO.Ports parity, stop bits and handshake types) plus a
''' password for one terminal connection, with no validation or defaults. In the code shown,
''' PaymentTerminal.HandleLogOn fills a new instance on every LogOn. It copies port name, baud rate,
''' parity, data bits and stop bits from the caller, fixes handshake to None and both timeouts to
''' 500, and hands the object to ApplicationProtocol.OpenConnection. Unset fields keep their .NET
''' defaults: Nothing for the strings and zero for the numbers and enums.
''' </summary>
Public Class ConnectionSettings

    Private _strPortName As String
    Private _intBaudRate As Integer
    Private _objParity As IO.Ports.Parity
    Private _intDataBits As Integer
    Private _objStopBits As IO.Ports.StopBits
    Private _objHandshake As IO.Ports.Handshake
    Private _intReadTimeout As Integer
    Private _intWriteTimeout As Integer
    ''' <summary>
    ''' Set to the same value as PaymentTerminal._strPassword at LogOn, so both copies stay equal
    ''' until the next LogOn.
    ''' </summary>
    Private _strPassword As String

    Public Property PortName() As String
        Get
            Return _strPortName
        End Get
        Set(ByVal value As String)
            _strPortName = value
        End Set
    End Property

    Public Property BaudRate() As Integer
        Get
            Return _intBaudRate
        End Get
        Set(ByVal value As Integer)
            _intBaudRate = value
        End Set 
    End Property

    Public Property Parity() As IO.Ports.Parity
        Get
            Return _objParity
        End Get
        Set(ByVal value As IO.Ports.Parity)
            _objParity = value
        End Set 
    End Property

    Public Property DataBits() As Integer
        Get
            Return _intDataBits
        End Get
        Set(ByVal value As Integer)
            _intDataBits = value
        End Set 
    End Property

    Public Property StopBits() As IO.Ports.StopBits
        Get
            Return _objStopBits
        End Get
        Set(ByVal value As IO.Ports.StopBits)
            _objStopBits = value
        End Set 
    End Property

    Public Property Handshake() As IO.Ports.Handshake
        Get
            Return _objHandshake
        End Get
        Set(ByVal value As IO.Ports.Handshake)
            _objHandshake = value
        End Set 
    End Property

    Public Property ReadTimeout() As Integer
        Get
            Return _intReadTimeout
        End Get
        Set(ByVal value As Integer)
            _intReadTimeout = value
        End Set 
    End Property

    Public Property WriteTimeout() As Integer
        Get
            Return _intWriteTimeout
        End Get
        Set(ByVal value As Integer)
            _intWriteTimeout = value
        End Set 
    End Property

    Public Property Password() As String
        Get
            Return _strPassword
        End Get
        Set(ByVal value As String)
            _strPassword = value
        End Set 
    End Property

End Class
