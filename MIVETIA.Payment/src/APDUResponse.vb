' Holds the two-byte answer (CCRC and APRC) and writes it back out;
' APDUFactory.SerializeAPDUResponse creates it from received bytes, and its type is set to
' Response.
Imports System.Collections.Generic

Public Class APDUResponse
    Implements IAPDU

    Private _objAPDUType As APDUType
    Private _byteCCRC As Byte
    Private _byteAPRC As Byte

    Public Property APDUType As APDUType Implements IAPDU.APDUType
        Get
            Return _objAPDUType
        End Get
        Set(value As APDUType)
            _objAPDUType = value
        End Set
    End Property

    Public Sub New(CCRC As Byte, APRC As Byte)
        _byteCCRC = CCRC
        _byteAPRC = APRC
        _objAPDUType = APDUType.Response
    End Sub

    Public ReadOnly Property CCRC As Byte
        Get
            Return _byteCCRC
        End Get
    End Property

    Public ReadOnly Property APRC As Byte
        Get
            Return _byteAPRC
        End Get
    End Property

    ''' <summary>
    ''' Writes CCRC then APRC, adding a zero byte only when CCRC is &amp;H80: (&amp;H80, &amp;H00)
    ''' gives 80 00 00, while (&amp;H84, x) gives just 84 x.
    ''' </summary>
    Public Overridable Function GetBytes() As List(Of Byte) Implements IAPDU.GetBytes
        Dim Result As New List(Of Byte)
        Result.Add(_byteCCRC)
        Result.Add(_byteAPRC)
        If _byteCCRC = &H80 Then
            Result.Add(&H0)
        End If

        Return Result
    End Function


End Class
