''' <summary>
''' Exposes a single attribute byte taken from a data object's payload, set when FromBytes runs.
''' </summary>
Public Class AttributeDataObject

    Inherits DataObject

#Region "Properties" '###########################################################

    Public ReadOnly Property Attribute As Byte
        Get
            Return _byteAttribute
        End Get
    End Property
    Private _byteAttribute As Byte

#End Region

#Region "Constructor" '##########################################################

    Public Sub New(ConstrInfo As DataObjectConstructionInfo)
        MyBase.New(DataObjectID.TextLines, ConstrInfo)
    End Sub

#End Region

    Public Overrides Sub FromBytes(Data As System.Collections.Generic.List(Of Byte))
        MyBase.FromBytes(Data)
        ' Only the first byte is used and any further bytes are ignored; an empty list makes this
        ' throw ArgumentOutOfRangeException.
        _byteAttribute = Data(0)
    End Sub

End Class
