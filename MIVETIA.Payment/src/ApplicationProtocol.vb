' Sits between callers and a SerialConnection: outgoing APDU objects become bytes, incoming bytes
' become APDU or APDUResponse objects, and the connection's outcomes are re-raised as this class's
' own events. A master flag decides how incoming data is parsed, either as a response to the last
' command sent or as a command from the other side. The GrantMaster bit of sent and received
' blocks flips that flag. A single replaceable timer raises TransactionTimeout when no further
' block arrives in time.
Imports System.IO.Ports
Imports System.Timers

Public Class ApplicationProtocol

    Private _objSerialConnection As SerialConnection
    Public Property SerialConnection() As SerialConnection
        Get
            Return _objSerialConnection
        End Get
        Set(ByVal value As SerialConnection)
            _objSerialConnection = value
        End Set
    End Property

    Public Event APDUReceived As EventHandler(Of APDUReceivedEventArgs)
    Public Event APDUResponseReceived As EventHandler(Of APDUResponseReceivedEventArgs)
    Public Event AppSendSuccessful As EventHandler(Of AppSendSuccessfulEventArgs)
    Public Event SendTimeout As EventHandler(Of EventArgs)
    Public Event ConnectFailed As EventHandler(Of EventArgs)
    Public Event TransactionTimeout As EventHandler(Of EventArgs)

    ''' <summary>
    ''' True means incoming data is read as a response to the last command sent. It is a public
    ''' field, so callers can also set it directly.
    ''' </summary>
    Public _boolIsMaster As Boolean = True
    ''' <summary>
    ''' The last command sent. It is checked for LogOff and GrantMaster when a response arrives, and
    ''' it is handed out with APDUResponseReceived.
    ''' </summary>
    Private _objLastSentAPDU As APDU
    ''' <summary>
    ''' The last block of either kind sent. AppSendSuccessful reports it when the connection
    ''' confirms a send.
    ''' </summary>
    Private _objLastSentIAPDU As IAPDU

    ''' <summary>
    ''' ResetTimer replaces this timer each time a block arrives, rather than restarting it.
    ''' </summary>
    Private _objTransactionTimeout As Timer

    ''' <summary>
    ''' The handlers attached here are detached again in Destroy.
    ''' </summary>
    Public Sub New()
        Me.SerialConnection = New SerialConnection()
        AddHandler Me.SerialConnection.APDUDataReceived, AddressOf APDUDataReceived
        AddHandler Me.SerialConnection.SendSuccessful, AddressOf SendSuccessfulEventHandler
        AddHandler Me.SerialConnection.SendTimeout, AddressOf SerialConnectionSendTimeout
    End Sub

    Private Sub TransactionTimeoutElapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        RaiseEvent TransactionTimeout(Me, e)
    End Sub

    Private Sub APDUDataReceived(ByVal sender As Object, ByVal e As APDUDataReceivedEventArgs)
        Try
            ' A reply to a LogOff is read as a response even when this side is not master.
            If Me._boolIsMaster Or Me._objLastSentAPDU.APDUType = APDUType.LogOff Then
                'APDUResponse block is only received in response to a 
                'command (APDU) block from the master. 
                Me.ResetTimer(180000)
                Dim APDUResponseBlock As APDUResponse = APDUFactory.SerializeAPDUResponse(e.APDUData)
                ' Once the command that handed over the master role has been answered, this side
                ' waits for commands from the other side.
                If Me._objLastSentAPDU.GrantMaster Then
                    Me._boolIsMaster = False
                End If
                RaiseEvent APDUResponseReceived(Me, New APDUResponseReceivedEventArgs(APDUResponseBlock, Me._objLastSentAPDU))
            Else
                'Intermediate status information block is 
                'received in response to a proceed command.

                Dim APDUReceived As APDU = APDUFactory.SerializeAPDU(e.APDUData)

                If APDUReceived.APDUType = APDUType.IntermediateStatusInformation Then
                    Dim objIsi As IntermediateStatusInformation = CType(APDUReceived, IntermediateStatusInformation)
                    If objIsi.TimeoutMinutes.HasValue Then
                        ' This is the other side's timeout in minutes plus a 10 second margin. For
                        ' example, 2 minutes gives 2 * 60 + 10 = 130 seconds, so the timer is set
                        ' to 130000 ms.
                        Dim APDUtimeout As Integer = objIsi.TimeoutMinutes.Value * 60 + 10
                        Me.ResetTimer(APDUtimeout * 1000)
                    Else
                        Me.ResetTimer(180000)
                    End If
                End If

                If APDUReceived IsNot Nothing Then
                    ' The other side hands the master role back, so the next incoming data is read
                    ' as a response.
                    If APDUReceived.GrantMaster Then
                        Me._boolIsMaster = True
                    End If

                    RaiseEvent APDUReceived(Me, New APDUReceivedEventArgs(APDUReceived))
                End If

            End If
        Catch ex As Exception
            ' A block that can't be read or handled stays unanswered, so the exchange ends as it
            ' would when no answer comes, without waiting for the timer.
            RaiseEvent TransactionTimeout(Me, EventArgs.Empty)
        End Try
    End Sub

    Public Sub Send(ByVal APDUBlock As APDU)
        Dim boolSendSuccessful As Boolean = True
        ' StatusEnquiry and SelfTest are passed to the connection with False as the second
        ' argument; every other type gets True.
        If APDUBlock.APDUType = APDUType.StatusEnquiry Then
            boolSendSuccessful = False
        End If

        If APDUBlock.APDUType = APDUType.SelfTest Then
            boolSendSuccessful = False
        End If
        ' These are stored before the bytes go out, so a reply or send confirmation raised during
        ' or after Send finds this block.
        Me._objLastSentAPDU = APDUBlock
        Me._objLastSentIAPDU = APDUBlock
        Dim APDUBytes As List(Of Byte) = APDUBlock.GetBytes()
        Me.SerialConnection.Send(APDUBytes, boolSendSuccessful)
    End Sub

    Public Sub SendResponse(ByVal APDUResponseBlock As APDUResponse)
        ' Only the generic last block changes. The last command stays, so its GrantMaster and
        ' LogOff checks still apply to the next response.
        Me._objLastSentIAPDU = APDUResponseBlock
        Dim APDUResponseBytes As List(Of Byte) = APDUResponseBlock.GetBytes()
        Me.SerialConnection.Send(APDUResponseBytes)
    End Sub

    Public Sub OpenConnection(ByVal Settings As ConnectionSettings)
        Try
            ' Connection errors reach the caller through ConnectFailed and are not thrown.
            Me.SerialConnection.Connect(Settings)
        Catch ex As Exception
            RaiseEvent ConnectFailed(Me, New ConnectFailedEventArgs(ex))
        End Try
    End Sub

    Public Sub CloseConnection()
        Me.SerialConnection.Close()
    End Sub

    Private Sub SendSuccessfulEventHandler(ByVal sender As Object, ByVal e As SendSuccessfulEventArgs)
        RaiseEvent AppSendSuccessful(Me, New AppSendSuccessfulEventArgs(Me._objLastSentIAPDU))
    End Sub

    ''' <summary>
    ''' System.Timers.Timer repeats by default, so TransactionTimeout keeps firing every Interval ms
    ''' until the next reset or Destroy. The old timer is stopped and unhooked first, so only one
    ''' timer raises the event.
    ''' </summary>
    Public Sub ResetTimer(ByVal Interval As Integer)
        If Not _objTransactionTimeout Is Nothing Then
            Me._objTransactionTimeout.Stop()
            RemoveHandler Me._objTransactionTimeout.Elapsed, AddressOf TransactionTimeoutElapsed
            Me._objTransactionTimeout.Dispose()
            Me._objTransactionTimeout = Nothing
        End If
        Me._objTransactionTimeout = New Timer
        Me._objTransactionTimeout.Interval = Interval
        AddHandler Me._objTransactionTimeout.Elapsed, AddressOf TransactionTimeoutElapsed
        Me._objTransactionTimeout.Start()
    End Sub

    Public Sub Destroy()
        ' The connection is closed before its handlers are detached, and the timer is torn down
        ' last.
        Me.CloseConnection()
        RemoveHandler Me.SerialConnection.APDUDataReceived, AddressOf APDUDataReceived
        RemoveHandler Me.SerialConnection.SendSuccessful, AddressOf SendSuccessfulEventHandler
        RemoveHandler Me.SerialConnection.SendTimeout, AddressOf SerialConnectionSendTimeout
        If Not Me._objTransactionTimeout Is Nothing Then
            Me._objTransactionTimeout.Stop()
            RemoveHandler Me._objTransactionTimeout.Elapsed, AddressOf TransactionTimeoutElapsed
            Me._objTransactionTimeout.Dispose()
            Me._objTransactionTimeout = Nothing
        End If
    End Sub

    Private Sub SerialConnectionSendTimeout(sender As Object, e As EventArgs)
        RaiseEvent SendTimeout(Me, EventArgs.Empty)
    End Sub

End Class
