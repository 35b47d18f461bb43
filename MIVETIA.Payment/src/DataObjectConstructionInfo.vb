''' <summary>
''' Mutable holder filled by ReadTagField and ReadDataObject, then passed to
''' DataObjectFactory.GetDataObject. After ReadDataObject, Length equals Data.Count.
''' </summary>
Public Class DataObjectConstructionInfo

#Region "Member Variables"
    ''' <summary>
    ''' Set by ReadTagField from the top two tag bits. Its four branches cover every value of those
    ''' bits, so this is always assigned after a read.
    ''' </summary>
    Private _objClassType As ClassType
    Private _objDataObjectType As DataObjectType
    ''' <summary>
    ''' Comes from GetLength, which reads at most two length bytes, so the value stays within 0 to
    ''' 65535.
    ''' </summary>
    Private _intLength As Integer
    Private _objData As List(Of Byte)
    ''' <summary>
    ''' Holds the whole first tag byte, class and constructed bits included. DataObject copies it
    ''' into an Integer field.
    ''' </summary>
    Private _bytTagByte As Byte
    ''' <summary>
    ''' Either the low five tag bits, or &amp;H1F as a marker that the number continues in further
    ''' bytes.
    ''' </summary>
    Private _intTagNumber As Integer
    ''' <summary>
    ''' Holds the number decoded by ReadTagNumber, e.g. a single continuation byte &amp;H10 gives
    ''' 16. It stays 0 when the tag fits in one byte, because ReadDataObject creates a fresh
    ''' instance for each object.
    ''' </summary>
    Private _intTagNumberNextByte As Integer
#End Region

#Region "Public Properties"
    Public Property ClassType() As ClassType
        Get
            Return _objClassType
        End Get
        Set(ByVal value As ClassType)
            _objClassType = value
        End Set
    End Property

    Public Property DataObjectType() As DataObjectType
        Get
            Return _objDataObjectType
        End Get
        Set(ByVal value As DataObjectType)
            _objDataObjectType = value
        End Set
    End Property

    Public Property Length() As Integer
        Get
            Return _intLength
        End Get
        Set(ByVal value As Integer)
            _intLength = value
        End Set
    End Property

    ''' <summary>
    ''' For constructed objects this is the same list that DataObject.GetDataObject empties while
    ''' reading children.
    ''' </summary>
    Public Property Data() As List(Of Byte)
        Get
            Return _objData
        End Get
        Set(ByVal value As List(Of Byte))
            _objData = value
        End Set
    End Property

    Public Property TagByte() As Byte
        Get
            Return _bytTagByte
        End Get
        Set(ByVal value As Byte)
            _bytTagByte = value
        End Set
    End Property

    Public Property TagNumber() As Integer
        Get
            Return _intTagNumber
        End Get
        Set(ByVal value As Integer)
            _intTagNumber = value
        End Set
    End Property

    Public Property TagNumberNextByte() As Integer
        Get
            Return _intTagNumberNextByte
        End Get
        Set(ByVal value As Integer)
            _intTagNumberNextByte = value
        End Set
    End Property
#End Region

End Class
