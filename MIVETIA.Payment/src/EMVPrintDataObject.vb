' Holds EMV print text decoded from a data object's bytes as ISO-8859-1, where each byte becomes
' exactly one character.
Imports System.Text

Public Class EMVPrintDataObject : Inherits DataObject

    Private _strASCIIText As String
    Sub New(ConstrInfo As DataObjectConstructionInfo)
        MyBase.New(DataObjectID.EMVPrintData, ConstrInfo)
        ' Decoding happens at construction, unlike the text-lines object, so ASCIIText is set as
        ' soon as the object exists.
        Me.FromBytes(ConstrInfo.Data)
    End Sub

    Public Overrides Sub FromBytes(Data As System.Collections.Generic.List(Of Byte))
        MyBase.FromBytes(Data)
        _strASCIIText = System.Text.Encoding.GetEncoding("iso-8859-1").GetString(Data.ToArray())
    End Sub

    Public ReadOnly Property ASCIIText As String
        Get
            Return _strASCIIText
        End Get
    End Property

End Class
