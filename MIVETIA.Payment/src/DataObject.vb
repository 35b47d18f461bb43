''' <summary>
''' Decodes BER-TLV style bytes into data objects. Each object records its tag's class, its
''' primitive or constructed flag, its tag number and its content length. Every shared parse routine
''' removes what it reads from the front of the List(Of Byte) it is given, so each call moves past
''' the bytes it consumed. GetDataObject reads one top-level object through ReadDataObject, which
''' chains ReadTagField, GetLength and DataObjectFactory. It then walks nested content with an
''' explicit stack instead of recursion. Subclasses decode their own content by overriding
''' FromBytes, which is empty in the base.
''' </summary>
Public Class DataObject

#Region "Member Variables"
    Private _objClassType As ClassType
    Private _intLength As Integer
    Private _objDataObjectType As DataObjectType
    Private _intTagNumber As Integer
    Private _byteTagByte As Integer
    ''' <summary>
    ''' Holds the tag number decoded from the bytes after the first tag byte. It is set only when
    ''' the low five bits of that first byte are all ones.
    ''' </summary>
    Private _intTagNumberNextByte As Integer
    ''' <summary>
    ''' GetDataObject checks this, not DataObjectType, to decide whether an object's content is
    ''' parsed into children.
    ''' </summary>
    Protected _objDataObjectID As DataObjectID
#End Region

#Region "Constructor(s)"
    ''' <summary>
    ''' Copies the parsed tag and length details. The content bytes in ConstrInfo.Data are not
    ''' stored by this constructor.
    ''' </summary>
    Public Sub New(ByVal ObjectID As DataObjectID, _
                   ByVal ConstrInfo As DataObjectConstructionInfo)
        _objDataObjectID = ObjectID
        _intTagNumber = ConstrInfo.TagNumber
        _intTagNumberNextByte = ConstrInfo.TagNumberNextByte
        _byteTagByte = ConstrInfo.TagByte
        _intLength = ConstrInfo.Length
        _objClassType = ConstrInfo.ClassType
        _objDataObjectType = ConstrInfo.DataObjectType
    End Sub
#End Region

#Region "Public Properties"
    Public ReadOnly Property ClassType() As ClassType
        Get
            Return _objClassType
        End Get
    End Property

    Public ReadOnly Property Length() As Integer
        Get
            Return _intLength
        End Get
    End Property

    Public ReadOnly Property DataObjectType() As DataObjectType
        Get
            Return _objDataObjectType
        End Get
    End Property

    Public ReadOnly Property TagNumber() As Integer
        Get
            Return _intTagNumber
        End Get
    End Property

    Public ReadOnly Property TagByte() As Integer
        Get
            Return _byteTagByte
        End Get
    End Property

    Public ReadOnly Property TagNumberNextByte() As Integer
        Get
            Return _intTagNumberNextByte
        End Get
    End Property

    Public ReadOnly Property DatObjectID() As DataObjectID
        Get
            Return _objDataObjectID
        End Get
    End Property
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' The base implementation ignores the content. DataObjectFactory passes each primitive
    ''' object's content bytes here.
    ''' </summary>
    Public Overridable Sub FromBytes(ByVal Data As List(Of Byte))

    End Sub
#End Region

#Region "Public Shared Methods"
    ''' <summary>
    ''' Reads a length field and removes its bytes from Data. An empty list throws from the List
    ''' indexer.
    ''' </summary>
    Public Shared Function GetLength(ByVal Data As List(Of Byte)) As Integer
        Dim intLength As Integer = 0

        Dim byteCurrent As Byte = Data(0)
        Data.RemoveAt(0)

        ' Short form: when the high bit is clear the byte is the length itself, so 0x05 means 5
        ' content bytes.
        If (byteCurrent And &H80) = 0 Then
            intLength = byteCurrent
        ElseIf (byteCurrent And &H7F) = 0 Then
            intLength = 0
        ElseIf (byteCurrent And &H7F) = &H1 Then
            Dim byteNext As Byte = Data(0)
            Data.RemoveAt(0)
            intLength = byteNext
        ElseIf (byteCurrent And &H7F) = &H2 Then
            Dim byteNextA As Byte = Data(0)
            Dim byteNextB As Byte = Data(1)
            Data.RemoveRange(0, 2)

            intLength = byteNextA
            intLength <<= 8
            intLength = intLength Or byteNextB
        End If

        Return intLength

    End Function

    ''' <summary>
    ''' Returns the first object in Data and consumes its bytes; any bytes after it stay in Data.
    ''' Children are parsed depth-first. The stack holds each pending parent together with the
    ''' unread rest of its content, and the top entry is read until its content list is empty. A
    ''' constructed child is pushed, so its own children are filled before its later siblings.
    ''' Children are added in byte order.
    ''' </summary>
    Public Shared Function GetDataObject(ByVal Data As List(Of Byte)) As DataObject
        Dim objData As List(Of Byte) = Nothing
        Dim objDataObject As DataObject = ReadDataObject(Data, objData)

        Dim objPending As New Stack(Of KeyValuePair(Of ConstructedDataObject, List(Of Byte)))
        ' The cast expects every object whose ID is Constructed to be a ConstructedDataObject; any
        ' other type makes CType throw.
        If objDataObject.DatObjectID = DataObjectID.Constructed Then
            objPending.Push(New KeyValuePair(Of ConstructedDataObject, List(Of Byte))(CType(objDataObject, ConstructedDataObject), objData))
        End If

        While objPending.Count > 0
            Dim objCurrent As KeyValuePair(Of ConstructedDataObject, List(Of Byte)) = objPending.Peek()
            ' ReadDataObject shrinks the content list as it reads, so an empty list means every
            ' child of this parent has been read.
            If objCurrent.Value.Count = 0 Then
                objPending.Pop()
            Else
                Dim objSubData As List(Of Byte) = Nothing
                Dim objSubDataObject As DataObject = ReadDataObject(objCurrent.Value, objSubData)
                objCurrent.Key.SubDataObjects.Add(objSubDataObject)
                If objSubDataObject.DatObjectID = DataObjectID.Constructed Then
                    objPending.Push(New KeyValuePair(Of ConstructedDataObject, List(Of Byte))(CType(objSubDataObject, ConstructedDataObject), objSubData))
                End If
            End If
        End While

        Return objDataObject
    End Function

    ''' <summary>
    ''' Reads one tag-length-value triple from the front of Data. Content returns the same list that
    ''' is placed in ConstrInfo.Data, and GetDataObject later consumes it to read children.
    ''' </summary>
    Private Shared Function ReadDataObject(ByVal Data As List(Of Byte), ByRef Content As List(Of Byte)) As DataObject
        Dim objConstrInfo As New DataObjectConstructionInfo

        ReadTagField(objConstrInfo, Data)
        Dim intLength As Integer = GetLength(Data)
        ' Stops a length larger than the remaining bytes (for example length 10 with 4 bytes left)
        ' before GetRange runs.
        If intLength > Data.Count Then
            Throw New ArgumentException("Data object length exceeds the available data.")
        End If
        objConstrInfo.Length = intLength
        Dim objData As New List(Of Byte)
        objData.AddRange(Data.GetRange(0, intLength))
        Data.RemoveRange(0, intLength)
        objConstrInfo.Data = objData
        Content = objData
        Return DataObjectFactory.GetDataObject(objConstrInfo)
    End Function

    ''' <summary>
    ''' Decodes the first tag byte: bits 7-6 give the class, bit 5 the constructed flag, and bits
    ''' 4-0 the number. For example, 0x5F is application class, primitive, with the number
    ''' continuing in the next bytes.
    ''' </summary>
    Public Shared Sub ReadTagField(ByVal ConstrInfo As DataObjectConstructionInfo, _
                                   ByVal Data As List(Of Byte))
        Dim byteCurrent As Byte = Data(0)
        Data.RemoveAt(0)

        ConstrInfo.TagByte = byteCurrent

        If (byteCurrent And &HC0) = &H0 Then
            ConstrInfo.ClassType = ClassType.UniversalClass
        ElseIf (byteCurrent And &HC0) = &H40 Then
            ConstrInfo.ClassType = ClassType.ApplicationClass
        ElseIf (byteCurrent And &HC0) = &H80 Then
            ConstrInfo.ClassType = ClassType.ContextSpecificClass
        ElseIf (byteCurrent And &HC0) = &HC0 Then
            ConstrInfo.ClassType = ClassType.PrivateClass
        End If

        If (byteCurrent And &H20) = &H0 Then
            ConstrInfo.DataObjectType = DataObjectType.Primitive
        ElseIf (byteCurrent And &H20) = &H20 Then
            ConstrInfo.DataObjectType = DataObjectType.Constructed
        End If

        ' When all five low bits are set the tag number is multi-byte. TagNumber then stays at
        ' 0x1F, and the real number goes to TagNumberNextByte.
        If (byteCurrent And &H1F) = &H1F Then
            ConstrInfo.TagNumber = &H1F
            ConstrInfo.TagNumberNextByte = ReadTagNumber(Data)
        Else
            ConstrInfo.TagNumber = byteCurrent And &H1F
        End If
    End Sub

    ''' <summary>
    ''' Reads base-128 digits, most significant first, until it reaches a byte with bit 7 clear,
    ''' removing each byte from Data as it goes. For example, 0x81 0x01 gives (1 shifted left 7) OR
    ''' 1, which is 129, and a single 0x10 gives 16.
    ''' </summary>
    Public Shared Function ReadTagNumber(ByVal Data As List(Of Byte)) As Integer
        Dim objBytes As New List(Of Byte)

        Dim byteCurrent As Byte
        Do
            byteCurrent = Data(0)
            Data.RemoveAt(0)
            objBytes.Add(CByte(byteCurrent And &H7F))
        Loop While (byteCurrent And &H80) <> 0

        Dim intTagNumber As Integer = 0
        While objBytes.Count > 0
            Dim byteNext As Byte = objBytes(0)
            objBytes.RemoveAt(0)
            intTagNumber <<= 7
            intTagNumber = intTagNumber Or byteNext
        End While

        Return intTagNumber
    End Function
#End Region

End Class
