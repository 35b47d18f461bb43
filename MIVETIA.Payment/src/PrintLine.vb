''' <summary>
''' Parses one print line: after the base class reads its part and one more byte is dropped, all
''' remaining bytes are decoded as ISO-8859-1 into one Lines entry.
''' </summary>
Public Class PrintLine
    Inherits APDU
    Private _objLines As List(Of String)
    Public ReadOnly Property Lines() As List(Of String)
        Get
            Return _objLines
        End Get
    End Property

    Public Sub New()
        MyBase.New(APDUType.PrintLine, 6, 209)
        _objLines = New List(Of String)
    End Sub

    Public Overrides Sub FromBytes(Data As List(Of Byte))
        MyBase.FromBytes(Data)

        Data.RemoveAt(0)

        Dim strLine = System.Text.Encoding.GetEncoding("iso-8859-1").GetString(Data.ToArray())

        _objLines.Add(strLine)
    End Sub

End Class
