Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Runtime.Serialization

''' <summary>
''' Allgemeiner Zeitstempel.
''' </summary>
''' <remarks></remarks>
<DataContract>
<Table("SYS_Timestamps")>
Public Class Timestamp : Implements ITimestamp

    <DataMember(Name:="objectguid", IsRequired:=True)>
    Friend _objObjectGuid As Guid

    Friend Sub New()

    End Sub

    ''' <summary>
    ''' Instanziert Zeitstempel für ein Aktualisierbares Objekt.
    ''' </summary>
    ''' <param name="UpdateableObject"></param>
    ''' <remarks></remarks>
    Public Sub New(UpdateableObject As IUpdateableObject)
        _objObjectGuid = UpdateableObject.ObjectGuid
        ' Taken from the object once; from then on the owner's handlers keep both guids in sync.
        ' Setting the property raises TimestampChanged before any handler is attached.
        TimestampGuid = UpdateableObject.TimestampGuid
    End Sub

    ''' <summary>
    ''' Instanziert einen Zeitstempel zu einer bekannten Objektguid der er zugeordnet werden soll.
    ''' </summary>
    ''' <param name="ObjectGuid"></param>
    ''' <remarks></remarks>
    Public Sub New(ObjectGuid As Guid)
        ' TimestampGuid stays Guid.Empty and the version stays 0 until they are set.
        _objObjectGuid = ObjectGuid
    End Sub

    ''' <summary>
    ''' Eindeutige Guid des Objekts.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property ObjectGuid As Guid Implements ITimestamp.ObjectGuid
        Get
            Return _objObjectGuid
        End Get
    End Property

    Public Event TimestampChanged As EventHandler(Of EventArgs) Implements ITimestamp.TimestampChanged

    ''' <summary>
    ''' ConcurrencyCheck lets a data layer that honours data annotations compare the original guid
    ''' on update, so a save fails when the stored row carries another guid.
    ''' </summary>
    Private _objTimestampGuid As Guid
    ''' <summary>
    ''' Die Version des aktuellen Objektzustands.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <ConcurrencyCheck()>
    <DataMember(Name:="timestampguid", IsRequired:=True)>
    Public Property TimestampGuid As Guid Implements ITimestamp.TimestampGuid
        Get
            Return _objTimestampGuid
        End Get
        Set(value As Guid)
            ' Raised only on a real change; the owners' sync handlers rely on this.
            If Not _objTimestampGuid.Equals(value) Then
                _objTimestampGuid = value
                RaiseEvent TimestampChanged(Me, New EventArgs)
            End If
        End Set
    End Property

    <DataMember(Name:="version", IsRequired:=True)>
    Friend _intDatenbankVersion As Integer

    ''' <summary>
    ''' Die durch den Zeitstempel umfasste Datenbankobjektversion.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DatenbankVersion As Integer Implements ITimestamp.DatenbankVersion
        Get
            Return _intDatenbankVersion
        End Get
    End Property

    ''' <summary>
    ''' Does not raise TimestampChanged, so owners are not told about version changes.
    ''' </summary>
    Public Sub SetDatenbankVersion(NewVersion As Integer) Implements ITimestamp.SetDatenbankVersion
        _intDatenbankVersion = NewVersion
    End Sub


End Class
