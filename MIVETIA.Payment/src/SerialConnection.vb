' Runs one serial link: Connect opens the port and starts a polling reader, and Send frames
' outgoing data as an STPBlock and writes it. While a sent block awaits its answer, a received 6
' completes it and 21 makes it write again. With no block outstanding, bytes go to STPBuilder, and
' each complete frame is CRC-checked, answered with 6 or 21, and raised as APDUDataReceived
' holding just the APDU. DataReceived locks the builder because both the port event and the reader
' thread call it.
Imports System.IO.Ports

Public Class SerialConnection

    Private _objPort As SerialPort
    ''' <summary>
    ''' Holds the block awaiting an answer; Nothing means incoming bytes are treated as frame data.
    ''' </summary>
    Private _objCurrSTPBlock As STPBlock = Nothing
    Private _objSTPBuilder As STPBuilder
#Region "Events"
    Public Event SendSuccessful As EventHandler(Of SendSuccessfulEventArgs)
    Public Event APDUDataReceived As EventHandler(Of APDUDataReceivedEventArgs)
    Public Event SendTimeout As EventHandler(Of EventArgs)
#End Region
#Region "Locals"
    Public ReadOnly Property Port As SerialPort
        Get
            Return _objPort
        End Get
    End Property

    Public ReadOnly Property IsOpen As Boolean
        Get
            If Me.Port IsNot Nothing Then
                Return Me.Port.IsOpen
            End If
            Return False
        End Get
    End Property
#End Region

#Region "Constructor"
    Public Sub New()
        _objSTPBuilder = New STPBuilder
        AddHandler _objSTPBuilder.DataComplete, AddressOf DataComplete
    End Sub
#End Region

#Region "COM Port"

    ''' <summary>
    ''' If Open throws, the port is closed and opened once more, and only a second failure raises
    ''' ZVTConnectionException wrapping the first error. Each call creates a new port and starts
    ''' another reader thread.
    ''' </summary>
    Public Sub Connect(ByVal Settings As ConnectionSettings)
        _objPort = New SerialPort

        Me.Port.PortName = Settings.PortName
        Me.Port.BaudRate = Settings.BaudRate
        Me.Port.Parity = Settings.Parity
        Me.Port.DataBits = Settings.DataBits
        Me.Port.StopBits = Settings.StopBits
        Me.Port.Handshake = Settings.Handshake
        Me.Port.ReadTimeout = Settings.ReadTimeout
        Me.Port.WriteTimeout = Settings.WriteTimeout

        AddHandler Me.Port.DataReceived, AddressOf DataReceived
        Try
            Me.Port.Open()

            If Not Me.Port.IsOpen Then
                Throw New ZVTConnectionException("Verbindungsaufbau fehlgeschlagen")
            End If
        Catch ex As Exception
            Try
                Me.Port.Close()
                Me.Port.Open()
            Catch ex2 As Exception
                Throw New ZVTConnectionException("Verbindungsaufbau fehlgeschlagen", ex)
            End Try
        End Try

        ' Mono never raises DataReceived: this loop hands the bytes to the same handler until the
        ' port is closed.
        Dim objPort As SerialPort = Me.Port
        ' The loop tests the captured local, so it ends when this port closes even after Close has
        ' set _objPort to Nothing.
        Dim objReader As New Threading.Thread(Sub()
                                                  While objPort.IsOpen
                                                      Try
                                                          If objPort.BytesToRead > 0 Then DataReceived(objPort, Nothing) Else Threading.Thread.Sleep(10)
                                                      Catch ex As Exception
                                                          Threading.Thread.Sleep(10)
                                                      End Try
                                                  End While
                                              End Sub) With {.IsBackground = True}
        objReader.Start()
    End Sub
#End Region

    Public Sub Send(Data As List(Of Byte))
        Send(Data, True)
    End Sub

    ''' <summary>
    ''' Disposes any previous block, answered or not, so at most one block is outstanding at a time.
    ''' </summary>
    Public Sub Send(ByVal Data As List(Of Byte), AutoResend As Boolean)
        ClearRequest()

        _objCurrSTPBlock = New STPBlock(AutoResend)

        _objCurrSTPBlock.APDUData = Data
        AddHandler _objCurrSTPBlock.OnResend, AddressOf OnResend

        WriteCurrSTPBlock()
    End Sub

    Private Sub WriteCurrSTPBlock()
        Try
            ' NumSent values 0, 1 and 2 allow a write, so a block goes out at most three times;
            ' the next timer tick or 21 raises SendTimeout and drops the block.
            If _objCurrSTPBlock.NumSent <= 2 Then

                Dim strData As List(Of Byte)

                _objCurrSTPBlock.NumSent += 1

                strData = _objCurrSTPBlock.ToBytes

                ' A write skipped because the port is closed still counts toward the three.
                If Me.Port.IsOpen Then
                    Me.Port.Write(strData.ToArray, 0, strData.Count)
                End If
            Else
                RaiseEvent SendTimeout(Me, EventArgs.Empty)
                ClearRequest()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Parses a copy of the buffer; FromBytes strips buf down to the APDU, and that stripped list
    ''' is what APDUDataReceived carries. A CRC failure is answered with 21 and raises no event.
    ''' </summary>
    Private Sub DataComplete(sender As Object, e As DataCompleteEventArgs)
        Dim objSTP As STPBlock = New STPBlock
        Dim buf As List(Of Byte) = New List(Of Byte)(e.Buffer)

        Try
            objSTP.FromBytes(buf)
            objSTP.Dispose()

            ' Acknowledges with 6 before listeners are notified.
            Me.Port.Write({6}, 0, 1)

            RaiseEvent APDUDataReceived(Me, New APDUDataReceivedEventArgs(buf))

        Catch ex As ZVTException

            ' Bytes werden beim CRC Check geleert ... 

            Me.Port.Write({21}, 0, 1)
        End Try
    End Sub

    ''' <summary>
    ''' Reads until no bytes remain. While a block is outstanding, any byte other than 6 or 21 is
    ''' dropped; once an ACK clears the block, later bytes in the same pass go to the builder.
    ''' </summary>
    Private Sub DataReceived(sender As Object, e As SerialDataReceivedEventArgs)
        ' The event and the reading loop never read at the same time.
        SyncLock _objSTPBuilder
            Try

                While Me.Port IsNot Nothing AndAlso Me.Port.IsOpen AndAlso Me.Port.BytesToRead > 0

                    Dim intByte As Integer = Me.Port.ReadByte()

                    If _objCurrSTPBlock IsNot Nothing Then
                        If Not _objCurrSTPBlock.IsAcknowledged Then
                            If intByte = 6 Then
                                _objCurrSTPBlock.IsAcknowledged = True
                                ' Clearing before raising lets a SendSuccessful handler call Send
                                ' without its new block being cleared afterwards.
                                ClearRequest()
                                RaiseEvent SendSuccessful(Me, New SendSuccessfulEventArgs)
                            ElseIf intByte = 21 Then
                                ' A 21 writes the block again; it counts toward the three writes.
                                WriteCurrSTPBlock()
                            End If
                        End If
                    Else
                        _objSTPBuilder.AddToBuffer(intByte)
                    End If
                End While
            Catch ex As TimeoutException
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs on the timer's thread, outside the lock that DataReceived holds.
    ''' </summary>
    Private Sub OnResend(sender As Object, e As STPBlockResendEventArgs)
        WriteCurrSTPBlock()
    End Sub

#Region "COM Port"
    ''' <summary>
    ''' Closing ends the reader thread's loop; if Close throws, the port reference is dropped
    ''' anyway.
    ''' </summary>
    Public Sub Close()
        If Me.Port IsNot Nothing Then
            Try
                Me.Port.Close()
                RemoveHandler Me.Port.DataReceived, AddressOf DataReceived
                _objPort = Nothing
            Catch ex As Exception
                _objPort = Nothing
            End Try
        End If
    End Sub
#End Region

#Region "Clear current STP Block }"
    ''' <summary>
    ''' Unhooks OnResend before disposing, so the dropped block's timer can no longer trigger a
    ''' write.
    ''' </summary>
    Private Sub ClearRequest()
        If _objCurrSTPBlock IsNot Nothing Then
            RemoveHandler _objCurrSTPBlock.OnResend, AddressOf OnResend
            _objCurrSTPBlock.Dispose()
            _objCurrSTPBlock = Nothing
        End If
    End Sub
#End Region

End Class
