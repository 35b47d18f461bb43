' Reads a logon-key device over a serial port and exposes the result to .NET and COM callers
' through the StateChanged event. Open hooks the receive handler once, then opens the port unless
' it is already open. Each burst of received bytes is decoded as ASCII and raised on the
' dispatcher of the thread that built the object. Text starting with "OUT" produces empty event
' args, and other text yields a 12-character value. Under Mono a background thread polls the port
' in place of the DataReceived event.
Imports System
Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Threading
Imports MIVETIA.Caching.Client

Namespace POS.Touch.LogOnKey
    ''' <summary>
    ''' The GUID and ComSourceInterfaces make the class creatable from COM, and let COM clients sink
    ''' StateChanged through ILogOnKeySerialConnectionEvents.
    ''' </summary>
    <Guid("DF2BEBF0-9756-44B4-AC38-47C6D6320798"), ComVisible(True)>
    <ClassInterface(ClassInterfaceType.None)>
    <ComSourceInterfaces(GetType(ILogOnKeySerialConnectionEvents))>
    Public Class SerialConnection
        Implements ILogOnKeySerialConnection

        ''' <summary>
        ''' Ensures the DataReceived handler is attached only once, so repeated Open calls don't
        ''' raise StateChanged twice for one message.
        ''' </summary>
        Private _booInitialized As Boolean = False

        <ComVisible(False)>
        Public Delegate Sub OnStateChanged(sender As Object, e As StateChangedEventArgs)
        Public Event StateChanged As OnStateChanged

        Private ReadOnly Property COMPort As SerialPort
            Get
                Return _COMPort
            End Get
        End Property

        Private _COMPort As New SerialPort
        Private _objDispatcher As Dispatcher = Nothing

        Public Sub New()
            ' Captures the constructing thread's dispatcher. Build the object on the UI thread if
            ' handlers touch the UI.
            _objDispatcher = Dispatcher.CurrentDispatcher
        End Sub

        <ComVisible(False)>
        Public Sub Open(Settings As ILoginKeyManagerCOMSettings) Implements ILogOnKeySerialConnection.Open
            If _booInitialized = False Then
                Initialize()
            End If
            OpenPort(Settings)
        End Sub

        ''' <summary>
        ''' Settings is "baud,parity,databits,stopbits". For example, "9600,N,8,1" gives BaudRate
        ''' 9600, Parity.None, DataBits 8 and StopBits.One. Fewer than four fields throws
        ''' IndexOutOfRangeException.
        ''' </summary>
        <ComVisible(True)>
        Public Sub Open(ComPort As Short, Settings As String) Implements ILogOnKeySerialConnection.Open
            If _booInitialized = False Then
                Initialize()
            End If

            Dim _objLoginKeyManagerCOMSettings As LoginKeyManagerCOMSettings = New LoginKeyManagerCOMSettings
            Dim _objArray() As String = Settings.Split(Char.Parse(","))
            With _objLoginKeyManagerCOMSettings
                .ComPort = ComPort
                .BaudRate = _objArray(0)

                Select Case _objArray(1).ToString.ToUpper
                    Case "E"
                        .Parity = Parity.Even
                    Case "M"
                        .Parity = Parity.Mark
                    Case "N"
                        .Parity = Parity.None
                    Case "O"
                        .Parity = Parity.Odd
                    Case "S"
                        .Parity = Parity.Space
                    Case Else
                        Throw New NotSupportedException(String.Format("Parity {0} not supported", _objArray(1).ToString.ToUpper))
                End Select
                .DataBits = _objArray(2)
                ' Only 1, 1.5 and 2 are accepted. Anything else, including 0, throws
                ' NotSupportedException.
                Select Case CSng(_objArray(3))
                    Case 1
                        .StopBits = StopBits.One
                    Case 1.5
                        .StopBits = StopBits.OnePointFive
                    Case 2
                        .StopBits = StopBits.Two

                    Case Else
                        Throw New NotSupportedException(String.Format("StopBits {0} not supported", _objArray(3)))
                End Select

            End With

            OpenPort(_objLoginKeyManagerCOMSettings)
        End Sub

        Private Sub OpenPort(Settings As ILoginKeyManagerCOMSettings)
            ' If the port is already open, the new settings are ignored. Call Close first to
            ' change them.
            If Me.COMPort.IsOpen = False Then
                With Settings
                    ' The setting MIVETIA_COM<n> points the port at a device of this machine.
                    Me.COMPort.PortName = If(Environment.GetEnvironmentVariable("MIVETIA_" & .PortName), .PortName)
                    Me.COMPort.BaudRate = .BaudRate
                    Me.COMPort.Parity = .Parity
                    Me.COMPort.DataBits = .DataBits
                    Me.COMPort.StopBits = .StopBits
                End With

                Try
                    Me.COMPort.Open()
                    Me.COMPort.ReadTimeout = 2000
                    Me.COMPort.DtrEnable = True
                    ' Mono is detected by whether the Mono.Runtime type exists. The reader thread
                    ' is a background thread, so it doesn't keep the process alive.
                    If Type.GetType("Mono.Runtime") IsNot Nothing Then
                        Dim Leser As New System.Threading.Thread(AddressOf Lesen) With {.IsBackground = True}
                        Leser.Start()
                    End If
                Catch ex As Exception
                    CacheContainer.UIFunctions.ShowException(ex)
                End Try

            End If
        End Sub

        <ComVisible(True)>
        Public Sub Close() Implements ILogOnKeySerialConnection.Close
            Try
                If Me.COMPort.IsOpen = True Then
                    Me.COMPort.Close()
                    System.Threading.Thread.Sleep(200)
                End If
            Catch ex As Exception
                CacheContainer.UIFunctions.ShowException(ex)
            End Try
        End Sub

        Private Sub Initialize()
            If _booInitialized = False Then

                AddHandler Me.COMPort.DataReceived, AddressOf OnSerialDataReceivedEventHandler

                _booInitialized = True

            End If
        End Sub

        ''' <summary>
        ''' SerialPort.DataReceived never fires under Mono: this loop raises the same handler while
        ''' the port is open.
        ''' </summary>
        Private Sub Lesen()
            Do While Me.COMPort.IsOpen
                Try
                    If Me.COMPort.BytesToRead > 0 Then
                        OnSerialDataReceivedEventHandler(Me.COMPort, Nothing)
                    Else
                        ' Polls every 50 ms while no bytes are waiting.
                        System.Threading.Thread.Sleep(50)
                    End If
                Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is IO.IOException
                    Exit Do
                End Try
            Loop
        End Sub

        ''' <summary>
        ''' Runs on a thread other than the UI thread: SerialPort's event thread, or the Lesen
        ''' thread under Mono.
        ''' </summary>
        Private Sub OnSerialDataReceivedEventHandler(sender As Object, e As SerialDataReceivedEventArgs)
            ' The 200 ms wait lets the rest of a message arrive, so a single read usually gets the
            ' whole text.
            System.Threading.Thread.Sleep(200)

            Dim _intBytesAvailable As Integer = Me.COMPort.BytesToRead
            ' With zero bytes available the buffer is empty, and the resulting empty string raises
            ' no event.
            Dim _bytBuffer(_intBytesAvailable - 1) As Byte
            Me.COMPort.Read(_bytBuffer, 0, _intBytesAvailable)
            Dim _strState As String = Encoding.ASCII.GetString(_bytBuffer)

            ' The decoded text is captured and the event raised on the dispatcher thread, so
            ' handlers can touch the UI. (The overload with a priority is the one Mono has.)
            _objDispatcher.BeginInvoke(DispatcherPriority.Normal, New Action(Sub()
                                           If _strState.StartsWith("OUT") Then
                                               RaiseEvent StateChanged(Me, StateChangedEventArgs.Empty)
                                           Else
                                               ' Any other message needs at least 14 characters.
                                               ' The 12 after the first two are passed on, and
                                               ' shorter text is ignored.
                                               If _strState.Length >= 14 Then
                                                   RaiseEvent StateChanged(Me, New StateChangedEventArgs(_strState.Substring(2, 12)))
                                               End If
                                           End If
                                       End Sub))

        End Sub


    End Class
End Namespace
