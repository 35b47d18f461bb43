''' <summary>
''' Reads two receipt parameter characters from the first four bytes of a data object's payload.
''' </summary>
Public Class ReceiptParameterDataObject

    Inherits DataObject

#Region "Properties" '###########################################################

    Private _charPos1 As Char
    Private _charPos2 As Char

#End Region

#Region "Properties" '###########################################################

    Public ReadOnly Property Pos1 As Char
        Get
            Return _charPos1
        End Get
    End Property

    Public ReadOnly Property Pos2 As Char
        Get
            Return _charPos2
        End Get
    End Property

#End Region

#Region "Constructor" '##########################################################

    Public Sub New(ConstrInfo As DataObjectConstructionInfo)
        MyBase.New(DataObjectID.ReceiptParameterDataObject, ConstrInfo)
    End Sub

#End Region

    Public Overrides Sub FromBytes(Data As System.Collections.Generic.List(Of Byte))
        MyBase.FromBytes(Data)
        ' Bytes after the first four are ignored. Fewer than four bytes makes GetRange throw
        ' ArgumentException, and a decoded string shorter than two characters makes the indexing
        ' below throw.
        Dim objStrio As String = BCD.BCDToString(Data.GetRange(0, 4), "")
        Dim liste As New List(Of Char)(objStrio.ToCharArray())
        _charPos1 = liste(0)
        _charPos2 = liste(1)

    End Sub

End Class
