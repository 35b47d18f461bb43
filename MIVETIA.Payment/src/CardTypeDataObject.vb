''' <summary>
''' Parses the card-type data object. FromBytes hands the bytes to the base class, then stores one
''' byte as an integer that Data returns, which reads 0 until FromBytes has run.
''' </summary>
Public Class CardTypeDataObject

    Inherits DataObject

#Region "Constructor" '##########################################################

    Public Sub New(ConstrInfo As DataObjectConstructionInfo)
        MyBase.New(DataObjectID.CardType, ConstrInfo)
    End Sub

#End Region

    Private _intData As Integer

    Public Overrides Sub FromBytes(Data As System.Collections.Generic.List(Of Byte))
        MyBase.FromBytes(Data)
        ' Only the first byte is kept, as 0 to 255. Empty data throws.
        _intData = Data(0)
    End Sub

    Public ReadOnly Property Data As Integer
        Get
            Return _intData
        End Get
    End Property


End Class
