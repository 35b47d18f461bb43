' Holds text lines decoded as ISO-8859-1, one character per byte, so byte 0xE4 becomes 'ä'.
Imports System.Text

Public Class TextLinesDataObject
    Inherits DataObject

    Private _strASCIIText As String

    Public Overrides Sub FromBytes(Data As System.Collections.Generic.List(Of Byte))
        MyBase.FromBytes(Data)
        _strASCIIText = System.Text.Encoding.GetEncoding("iso-8859-1").GetString(Data.ToArray())
    End Sub

    Public ReadOnly Property ASCIIText As String
        Get
            Return _strASCIIText
        End Get
    End Property

    ''' <summary>
    ''' Does not decode the bytes itself; ASCIIText stays Nothing until FromBytes is called.
    ''' </summary>
    Sub New(ConstrInfo As DataObjectConstructionInfo)
        MyBase.New(DataObjectID.TextLines, ConstrInfo)

    End Sub

End Class
