''' <summary>
''' Collects received bytes one at a time until they form a complete frame, then hands a copy to
''' DataComplete handlers and empties the buffer. A frame counts as complete when its third-last
''' byte is ETX and is preceded by an odd-length run of DLE bytes.
''' </summary>
Public Class DataCompleteEventArgs
    Inherits EventArgs

    Private _objBuffer As List(Of Byte)

    Public Property Buffer As List(Of Byte)
        Get
            Return _objBuffer
        End Get
        Set(value As List(Of Byte))
            _objBuffer = value
        End Set
    End Property

    Public Sub New(ByVal Buffer As List(Of Byte))
        Me.Buffer = Buffer
    End Sub
End Class

Public Class STPBuilder

    Private Const DLE As Byte = 16
    Private Const STX As Byte = 2
    Private Const ETX As Byte = 3
    Public Event DataComplete As EventHandler(Of DataCompleteEventArgs)

    Private _objBuffer As New List(Of Byte)

    Public Sub AddToBuffer(ByVal Data As Byte)
        _objBuffer.Add(Data)

        ' Six bytes is the shortest frame: DLE STX DLE ETX plus two CRC bytes. The copy passed to
        ' handlers survives the Clear that follows.
        If _objBuffer.Count >= 6 AndAlso IsComplete() Then
            RaiseEvent DataComplete(Me, New DataCompleteEventArgs(New List(Of Byte)(_objBuffer)))
            _objBuffer.Clear()
        End If
    End Sub

    Private Function IsComplete() As Boolean
        ' Example: a frame ending 10 03 lo hi has one DLE before the ETX, so it is complete; one
        ' ending 10 10 03 lo hi has two, meaning an escaped data 0x10 followed by a data 0x03, so
        ' reading continues.
        If _objBuffer(_objBuffer.Count - 3) = ETX Then
            'Check for delimiter 0x10 0x10
            Dim isDelimiter As Boolean = False
            For i = _objBuffer.Count - 4 To 0 Step -1
                If _objBuffer(i) = DLE Then
                    isDelimiter = Not isDelimiter
                Else
                    Exit For
                End If
            Next

            Return isDelimiter
        End If
        Return False
    End Function

    Public Function GetBufferSize() As Integer
        Return _objBuffer.Count
    End Function
End Class
