''' <summary>
''' Frames one APDU for the serial link and parses frames back. ToBytes writes DLE STX, the data
''' with each 0x10 doubled, DLE ETX, then a two-byte CRC with the low byte first. FromBytes strips
''' that framing, checks the CRC and leaves the bare APDU. On both sides the CRC covers the
''' unescaped APDU plus the ETX byte, which is why the two methods agree. With auto-resend on, each
''' block's timer raises OnResend every second until IsAcknowledged is set, so the owner must
''' Dispose the block to stop it.
''' </summary>
Public Class STPBlockEventArgs
    Inherits EventArgs
End Class

Public Class STPBlockCompletedEventArgs
    Inherits EventArgs

    Private _objSTPBlock As STPBlock

    Public ReadOnly Property STPBlock As STPBlock
        Get
            Return _objSTPBlock
        End Get
    End Property

    Public Sub New(ByVal Block As STPBlock)
        _objSTPBlock = Block
    End Sub

End Class

Public Class STPBlockResendEventArgs
    Inherits EventArgs
End Class

Public Class STPBlock
    Implements IDisposable

    Public Event OnAcknowledged As EventHandler(Of STPBlockEventArgs)
    Public Event OnTransmissionError As EventHandler(Of STPBlockEventArgs)
    Public Event OnCompleted As EventHandler(Of STPBlockCompletedEventArgs)
    Public Event OnResend As EventHandler(Of STPBlockResendEventArgs)

    Private Const DLE As Byte = 16
    Private Const STX As Byte = 2
    Private Const ETX As Byte = 3

    Private _boolsIsAcknowledged As Boolean = False
    Private _objAPDUData As List(Of Byte)
    Private _intNumSent As Integer
    Private _objResendTimer As New Timers.Timer()
#Region "Events"
    Public Sub Acknowledged()
        RaiseEvent OnAcknowledged(Me, New STPBlockEventArgs)
    End Sub

    Public Sub TransmissionError()
        RaiseEvent OnTransmissionError(Me, New STPBlockEventArgs)
    End Sub

    Public Sub Complete(ByVal Block As STPBlock)
        RaiseEvent OnCompleted(Me, New STPBlockCompletedEventArgs(Block))
    End Sub

#End Region
#Region "Public properties"
    Public Property IsAcknowledged As Boolean
        Get
            Return _boolsIsAcknowledged
        End Get
        Set(value As Boolean)
            _boolsIsAcknowledged = value
        End Set
    End Property

    Public Property APDUData As List(Of Byte)
        Get
            Return _objAPDUData
        End Get
        Set(value As List(Of Byte))
            _objAPDUData = value
        End Set
    End Property

    Public Property NumSent As Integer
        Get
            Return _intNumSent
        End Get
        Set(value As Integer)
            _intNumSent = value
        End Set
    End Property

    Public ReadOnly Property ResendTimer As Timers.Timer
        Get
            Return _objResendTimer
        End Get
    End Property
#End Region
#Region "Constructors"
    Public Sub New()
        Me.New(True)
    End Sub

    ''' <summary>
    ''' The timer starts here, so resend requests begin one second after construction whether or not
    ''' the block has been written; with AutoResend False the timer is neither hooked nor started.
    ''' </summary>
    Public Sub New(ByVal AutoResend As Boolean)
        NumSent = 0
        If AutoResend Then
            Me.ResendTimer.Interval = 1000
            AddHandler Me.ResendTimer.Elapsed, AddressOf ResendTimerElapsed
            Me.ResendTimer.Start()
        End If
    End Sub
#End Region
#Region "Parse Data"
    ''' <summary>
    ''' Mutates Data in place, so the caller's list ends up holding only the APDU. For example, 10
    ''' 02 05 10 10 07 10 03 lo hi becomes 05 10 10 07 03, then 05 10 07 03 for the CRC check, and
    ''' finally 05 10 07. Leading 0x06 bytes are stripped only when the first byte is not DLE and
    ''' the second is not STX.
    ''' </summary>
    Public Sub FromBytes(Data As List(Of Byte))
        ' <DLE><STX>[ APDU Data ]<DLE><ETX><CRC Low><CRC High>
        ' Remove Escape
        ' [DATA] = <Length>

        ' Remove junk data
        If Not (Data(0) = DLE) And Not (Data(1) = STX) Then
            ' Clean Buffer of wrong Data
            Do While Data(0) = 6
                ' Remove successfullCode
                Data.RemoveAt(0)
            Loop
        End If

        'Remove Start Escapes
        Data.RemoveAt(0)
        Data.RemoveAt(0)

        ' Remove End Escapes
        Data.RemoveAt(Data.Count - 4)

        ' With the start bytes gone and the DLE before ETX removed (fourth from the end in DLE ETX
        ' lo hi), the tail is ETX, CRC low, CRC high.
        Dim byteCRCLow = Data(Data.Count - 2)
        Dim byteCRCHigh = Data(Data.Count - 1)

        ' Remove CRC from Data
        Data.RemoveAt(Data.Count - 1)
        Data.RemoveAt(Data.Count - 1)

        'Data in Sync DEL <Data> <DEL>
        RemoveDelimiter(Data)

        ' GetCRC and Check if all Data which are sent is fine
        Dim byteCRC As List(Of Byte) = GetCRC(Data)

        If Not (byteCRC(0) = byteCRCLow) OrElse Not (byteCRC(1) = byteCRCHigh) Then
            Throw New ZVTException("CRC checksumme stimmt nicht überein.")
        End If

        ' Drops the ETX, which was kept only so the checksum matches the sender's calculation.
        Data.RemoveAt(Data.Count - 1)

        Me.APDUData = Data
    End Sub

    ''' <summary>
    ''' Escapes a copy, so APDUData itself is never altered, and computes the CRC over the unescaped
    ''' data; for example, APDU 05 10 becomes 10 02 05 10 10 10 03 lo hi.
    ''' </summary>
    Public Function ToBytes() As List(Of Byte)
        Dim result As New List(Of Byte)
        result.AddRange(GetStartEscapes())

        If Me.APDUData IsNot Nothing Then
            Dim buffer As New List(Of Byte)(Me.APDUData)
            DelimitData(buffer)
            result.AddRange(buffer)
        End If

        'Endescapes
        result.AddRange(GetEndEscapes())
        result.AddRange(GetCRC())

        Return result
    End Function
#Region "Escape Logic"
    ''' <summary>
    ''' Example: 05 10 07 becomes 05 10 10 07; the extra increment skips the inserted byte so the
    ''' same 0x10 is not doubled again.
    ''' </summary>
    Private Sub DelimitData(Data As List(Of Byte))
        'If byte is 0x10, add another 0x10 byte

        Dim i As Integer = 0

        While i < Data.Count
            If Data(i) = DLE Then
                Data.Insert(i, DLE)
                i += 1
            End If

            i += 1
        End While
    End Sub

    ''' <summary>
    ''' After removing a duplicate, i moves past the kept 0x10, so 10 10 10 10 collapses to 10 10
    ''' and not to a single 10.
    ''' </summary>
    Private Sub RemoveDelimiter(Data As List(Of Byte))
        'Delete second 0x10 after delimiter

        Dim i As Integer = 0

        While i < Data.Count
            If Data(i) = DLE AndAlso Data(i + 1) = DLE Then
                Data.RemoveAt(i + 1)
            End If

            i += 1
        End While
    End Sub
    
    Private Function GetStartEscapes() As List(Of Byte)
        'Always 0x10 0x02

        Dim bytes As New List(Of Byte)

        bytes.Add(DLE)
        bytes.Add(STX)

        Return bytes
    End Function

    Private Function GetEndEscapes() As List(Of Byte)
        'Always 0x10 0x03

        Dim bytes As New List(Of Byte)

        bytes.Add(DLE)
        bytes.Add(ETX)

        Return bytes
    End Function
    ''' <summary>
    ''' When APDUData is Nothing, the result is the CRC of ETX alone.
    ''' </summary>
    Private Function GetCRC() As List(Of Byte)
        Dim bytes As New List(Of Byte)

        '+1 byte for end sequence
        If Me.APDUData IsNot Nothing Then
            bytes.AddRange(Me.APDUData)
        End If
        bytes.Add(ETX)

        Dim int As Integer = MIVETIA.Payment.CRC16.CRC16Kermit(bytes)
        ' The CRC fits in 16 bits, so high is at most 255; for example, 0x1234 gives high 0x12 and
        ' low 0x34, and low goes first, matching the order FromBytes reads.
        Dim high As Byte = int \ 256
        Dim low As Byte = int - (256 * high)

        Return New List(Of Byte) From {low, high}
    End Function

    ''' <summary>
    ''' Used when parsing, where Data already ends in ETX.
    ''' </summary>
    Private Function GetCRC(ByVal Data As List(Of Byte)) As List(Of Byte)
        Dim int As Integer = MIVETIA.Payment.CRC16.CRC16Kermit(Data)
        Dim high As Byte = int \ 256
        Dim low As Byte = int - (256 * high)

        Return New List(Of Byte) From {low, high}
    End Function
#End Region
#End Region

    ''' <summary>
    ''' Timers.Timer repeats by default, so this runs every interval on a pool thread; once
    ''' acknowledged it stays silent but keeps ticking until Dispose.
    ''' </summary>
    Private Sub ResendTimerElapsed(sender As Object, e As Timers.ElapsedEventArgs)
        If Not Me.IsAcknowledged Then
            RaiseEvent OnResend(Me, New STPBlockResendEventArgs)
        End If
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                RemoveHandler Me.ResendTimer.Elapsed, AddressOf ResendTimerElapsed
                Me.ResendTimer.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode in Dispose(disposing As Boolean) weiter oben ein.
        Dispose(True)
    End Sub
#End Region
End Class
