' Pairs a fixed object Guid with a changeable timestamp Guid and a version number, and all three
' are required serialized members. Setting TimestampGuid raises TimestampChanged only when the
' value actually differs.
Imports System.Runtime.Serialization
<DataContractAttribute()>
Public Class Timestamp
    Implements ITimestamp


    <DataMember(Name:="objectguid", IsRequired:=True)>
    Friend _objObjectGuid As Guid

    ''' <summary>
    ''' Copies both Guids once and doesn't subscribe to the object, so later changes on the object
    ''' aren't followed.
    ''' </summary>
    Public Sub New(UpdateableObject As IUpdateableObject)
        Me.New(UpdateableObject.ObjectGuid)
        Me.TimestampGuid = UpdateableObject.TimestampGuid
    End Sub

    Private Sub New()
    End Sub

    Sub New(ObjectGuid As Guid)
        Me._objObjectGuid = ObjectGuid
    End Sub

    Public ReadOnly Property ObjectGuid As Guid Implements ITimestamp.ObjectGuid
        Get
            Return Me._objObjectGuid
        End Get
    End Property

    Public Event TimestampChanged As EventHandler(Of EventArgs) Implements ITimestamp.TimestampChanged
    Private _objTimestampGuid As Guid
    <DataMember(Name:="timestampguid", IsRequired:=True)>
    Public Property TimestampGuid As Guid Implements ITimestamp.TimestampGuid
        Get
            Return Me._objTimestampGuid
        End Get
        Set(ByVal value As Guid)
            If Not Me._objTimestampGuid.Equals(value) Then
                Me._objTimestampGuid = value
                RaiseEvent TimestampChanged(Me, New EventArgs)
            End If
        End Set
    End Property


    ''' <summary>
    ''' SetDatenbankVersion overwrites this without raising any event.
    ''' </summary>
    <DataMember(Name:="version", IsRequired:=True)>
    Friend _intDatenbankVersion As Integer
    Public ReadOnly Property DatenbankVersion As Integer Implements ITimestamp.DatenbankVersion
        Get
            Return Me._intDatenbankVersion
        End Get
    End Property

    Public Sub SetDatenbankVersion(NewVersion As Integer) Implements ITimestamp.SetDatenbankVersion
        Me._intDatenbankVersion = NewVersion
    End Sub

End Class
