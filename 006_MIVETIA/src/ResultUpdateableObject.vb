' Extends Result with the timestamp of one updateable object, serialized together with the
' gathered values. The constructors either take a timestamp directly or copy it from an updateable
' object. When they copy it, they also subscribe to that object's TimestampGuidChanged so later
' changes reach the stored timestamp. RefreshObject and RefreshTimestampGuid write the stored
' timestamp guid back onto the object and onto its own Timestamp. Both methods reject an object
' whose ObjectGuid differs from the stored one.
Imports System.Runtime.Serialization
<DataContractAttribute(), KnownType(GetType(Timestamp))>
Public Class ResultUpdateableObject
    Inherits Result


    ''' <summary>
    ''' Declared as an interface, so the serializer relies on the KnownType attribute to handle
    ''' Timestamp instances.
    ''' </summary>
    <DataMember()>
    Friend _objTimestamp As ITimestamp


    Friend Sub New()
    End Sub

    Sub New(ResultForObject As IUpdateableDataObject)
        MyBase.New(ResultForObject)
        Initialize(ResultForObject)
    End Sub

    Sub New(UpdateableObject As IUpdateableObject, ResultForObjects As IEnumerable(Of IDataObjectBase))
        MyBase.New(ResultForObjects)
        Initialize(UpdateableObject)
    End Sub

    Sub New(Timestamp As ITimestamp, ResultForObjects As IEnumerable(Of IDataObjectBase))
        MyBase.New(ResultForObjects)
        Me._objTimestamp = Timestamp
    End Sub

    Sub New(Timestamp As ITimestamp, ResultForObject As IDataObjectBase)
        MyBase.New(ResultForObject)
        Me._objTimestamp = Timestamp
    End Sub

    Sub New(Timestamp As ITimestamp)
        Me._objTimestamp = Timestamp
    End Sub

    ''' <summary>
    ''' The handler copies the sender's new timestamp guid into the stored timestamp only while the
    ''' sender's ObjectGuid matches the stored timestamp's ObjectGuid.
    ''' </summary>
    Private Sub Initialize(UpdateableObject As IUpdateableObject)
        Me._objTimestamp = UpdateableObject.Timestamp
        AddHandler UpdateableObject.TimestampGuidChanged, Sub(sender As Object, e As EventArgs)
                                                              Dim Obj As IUpdateableObject = sender
                                                              If Obj.ObjectGuid.Equals(Me._objTimestamp.ObjectGuid) Then Me._objTimestamp.TimestampGuid = Obj.TimestampGuid
                                                          End Sub
    End Sub

    Public ReadOnly Property Timestamp As ITimestamp
        Get
            Return Me._objTimestamp
        End Get
    End Property

    ''' <summary>
    ''' Each of the two Guids is set only when it differs. The base restore walk then runs on the
    ''' same object, and its missing-entry result is returned.
    ''' </summary>
    Public Overloads Function RefreshObject(UpdateableObject As IUpdateableObject) As Boolean
        If UpdateableObject.ObjectGuid.Equals(Me._objTimestamp.ObjectGuid) Then
            If Not UpdateableObject.TimestampGuid.Equals(Me._objTimestamp.TimestampGuid) Then UpdateableObject.TimestampGuid = Me._objTimestamp.TimestampGuid

            If Not UpdateableObject.Timestamp.TimestampGuid.Equals(Me._objTimestamp.TimestampGuid) Then UpdateableObject.Timestamp.TimestampGuid = Me._objTimestamp.TimestampGuid
        Else
            Throw New ArgumentException("Ungültiges UpdateableObject")
        End If
        Return MyBase.RefreshKeysSwitcher(UpdateableObject)
    End Function

    ''' <summary>
    ''' Applies the same timestamp sync as RefreshObject but leaves the other gathered values
    ''' unrestored.
    ''' </summary>
    Public Sub RefreshTimestampGuid(UpdateableObject As IUpdateableObject)
        If UpdateableObject.ObjectGuid.Equals(Me._objTimestamp.ObjectGuid) Then
            If Not UpdateableObject.TimestampGuid.Equals(Me._objTimestamp.TimestampGuid) Then UpdateableObject.TimestampGuid = Me._objTimestamp.TimestampGuid

            If Not UpdateableObject.Timestamp.TimestampGuid.Equals(Me._objTimestamp.TimestampGuid) Then UpdateableObject.Timestamp.TimestampGuid = Me._objTimestamp.TimestampGuid

        Else
            Throw New ArgumentException("Ungültiges UpdateableObject")
        End If
    End Sub
End Class
