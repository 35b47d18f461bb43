''' <summary>
''' Parses the online-flag data object. After the base class handles the bytes, FromBytes reduces
''' the first byte to a Boolean, so 0 gives False and 1 or 255 give True.
''' </summary>
Public Class OnlineFlagDataObject

    Inherits DataObject

#Region "Constructor" '##########################################################

    Public Sub New(ConstrInfo As DataObjectConstructionInfo)
        MyBase.New(DataObjectID.OnlineFlagDataObject, ConstrInfo)
    End Sub

#End Region

    Private _boolIsOnline As Boolean

    Public Overrides Sub FromBytes(Data As System.Collections.Generic.List(Of Byte))
        MyBase.FromBytes(Data)
        ' Any non-zero first byte means online. Empty data throws.
        _boolIsOnline = (Data(0) <> 0)
    End Sub

    ''' <summary>
    ''' Reads False until FromBytes has run.
    ''' </summary>
    Public ReadOnly Property IsOnline As Boolean
        Get
            Return _boolIsOnline
        End Get
    End Property


End Class
