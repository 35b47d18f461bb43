''' <summary>
''' Keeps the raw bytes of a data object that has no parser here, so they can still be read through
''' Data.
''' </summary>
Public Class NotSupportedDataObject

    Inherits DataObject

#Region "Properties" '###########################################################
    Public ReadOnly Property Data As List(Of Byte)
        Get
            Return _objData
        End Get
    End Property
    Private _objData As List(Of Byte)
#End Region

#Region "Constructor" '##########################################################

    Public Sub New(ConstrInfo As DataObjectConstructionInfo)
        MyBase.New(DataObjectID.NotSupported, ConstrInfo)
    End Sub

#End Region

    Public Overrides Sub FromBytes(Data As System.Collections.Generic.List(Of Byte))
        MyBase.FromBytes(Data)
        ' Stores the caller's list itself, not a copy, so later changes to that list show through
        ' Data.
        _objData = Data
    End Sub

End Class
