Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Runtime.Serialization

''' <summary>
''' Zur Verwendung des Zeitstempelkonzeptes dieses Objekt in einem 
''' Objektgraphen verwenden.
''' </summary>
''' <remarks></remarks>
<DataContract>
<KnownType(GetType(Timestamp))>
Public MustInherit Class UpdateableDataObjectBase
    Inherits DataObjectBase
    Implements IUpdateableDataObject

    ''' <summary>
    ''' Serialized under its field name and not required, unlike the required "timestamp" member of
    ''' UpdateableObjectBase, so the two data contracts differ.
    ''' </summary>
    <DataMember>
    Friend _objTimestamp As ITimestamp = New Timestamp(Me)

    Protected Sub New()
        AddHandlerTimestampGuidChanged()
    End Sub

    ''' <summary>
    ''' Eindeutige Guid des Objekts.
    ''' </summary>
    ''' <remarks></remarks>
    Public MustOverride ReadOnly Property ObjectGuid As Guid Implements IUpdateableObject.ObjectGuid

    ''' <summary>
    ''' Die unterstützte Objektversion.
    ''' </summary>
    ''' <remarks></remarks>
    Public MustOverride ReadOnly Property CurrentVersion As Integer Implements IUpdateableObject.CurrentVersion

    Public ReadOnly Property Timestamp As ITimestamp Implements IUpdateableObject.Timestamp
        Get
            Return _objTimestamp
        End Get
    End Property

    ''' <summary>
    ''' Prüft, ob das zugehörige Datenbankobjekt mit den aktuellen Werten
    ''' aktualisiert werden muss, weil es in einer anderen Version gespeichert
    ''' wurde.
    ''' </summary>
    ''' <param name="Timestamps">Zeitstempelsammlung.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function UpdateRequired(Timestamps As ITimestamps) As Boolean Implements IUpdateableObject.UpdateRequired
        ' Uses the same decision rules as UpdateableObjectBase.
        Return UpdateableObjectBase.UpdateRequired(Me, Timestamps)
    End Function

#Region "event handling"
    Private Sub AddHandlerTimestampGuidChanged()
        AddHandler _objTimestamp.TimestampChanged, AddressOf ts_TimestampGuidChanged
        AddHandler Me.TimestampGuidChanged, AddressOf me_TimestampGuidChanged

    End Sub

    ''' <summary>
    ''' Deserialization skips constructors and field initializers, so the synchronisation handlers
    ''' must be attached again here.
    ''' </summary>
    <OnDeserialized()>
    Friend Sub OnDeserialized(context As System.Runtime.Serialization.StreamingContext)
        'Syncroisation einleiten
        AddHandlerTimestampGuidChanged()
    End Sub

    Private Sub ts_TimestampGuidChanged()
        ' Checking equality first keeps the two handlers from triggering each other in a loop.
        If Not _objTimestamp.TimestampGuid.Equals(TimestampGuid) Then
            TimestampGuid = _objTimestamp.TimestampGuid
        End If
    End Sub

    Private Sub me_TimestampGuidChanged()
        If Not _objTimestamp.TimestampGuid.Equals(TimestampGuid) Then
            _objTimestamp.TimestampGuid = TimestampGuid
        End If
    End Sub
#End Region
End Class
