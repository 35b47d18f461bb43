Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Runtime.Serialization

''' <summary>
''' Zur Verwendung des Zeitstempelkonzeptes dieses Objekt in einem 
''' Objektgraphen verwenden.
''' </summary>
''' <remarks></remarks>
<DataContract>
<KnownType(GetType(Timestamp))>
Public MustInherit Class UpdateableObjectBase
    Inherits ObjectBase
    Implements IUpdateableObject

    ''' <summary>
    ''' The "timestamp" member is required, so data without it is rejected. The initializer reads
    ''' ObjectGuid through Timestamp(Me) before any derived constructor body runs, so ObjectGuid
    ''' overrides must not depend on state set there.
    ''' </summary>
    <DataMember(Name:="timestamp", IsRequired:=True)>
    Friend _objTimestamp As ITimestamp = New Timestamp(Me)

    Protected Sub New()
        ' Links both guids in both directions: a change on the timestamp is copied to this object,
        ' and a change here is copied to the timestamp.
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

    Public Event TimestampGuidChanged As EventHandler(Of EventArgs) Implements IUpdateableObject.TimestampGuidChanged

    Private _TimestampGuid As Guid = Guid.Empty
    <ComponentModel.Browsable(False)>
    <DataMember(Name:="ts")>
    Public Overridable Property TimestampGuid As Guid Implements IUpdateableObject.TimestampGuid
        Get
            Return _TimestampGuid
        End Get
        Set(value As Guid)
            If Not _TimestampGuid.Equals(value) Then
                _TimestampGuid = value
                RaiseEvent TimestampGuidChanged(Me, New EventArgs)
                OnPropertyChanged("TimestampGuid")
            End If
        End Set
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
        ' Delegates to the shared rules so UpdateableDataObjectBase decides the same way.
        Return UpdateableObjectBase.UpdateRequired(Me, Timestamps)
    End Function

    ''' <summary>
    ''' If there is no stored timestamp, an empty TimestampGuid gives False and a set guid gives
    ''' True. Equal guids give True only when CurrentVersion differs from DatenbankVersion.
    ''' Differing guids always give True.
    ''' </summary>
    Friend Shared Function UpdateRequired(CachingObject As IUpdateableObject,
                                          Timestamps As ITimestamps) As Boolean
        Dim DbTimestamp As ITimestamp = Timestamps.GetTimestamp(CachingObject)
        If DbTimestamp Is Nothing Then
            'Es gibt keinen neueren Zeitstempel
            'Es ist auch kein Aktualisierungsbedarf vorhanden,
            'falls das Objekt nicht gespeichert wurde.
            If CachingObject.TimestampGuid.Equals(Guid.Empty) Then Return False
            'Sind aber bereits dirty, das reicht
            Return True
        Else
            If CachingObject.TimestampGuid.Equals(DbTimestamp.TimestampGuid) Then
                'Timeguid ist gleich, Datenbankversion prüfen
                If CachingObject.CurrentVersion <> DbTimestamp.DatenbankVersion Then
                    Return True
                Else
                    Return False
                End If
            Else
                'Eine neuere Version ist vorhanden
                'Bedarf der Aktualisierung
                Return True
            End If
        End If
    End Function

#Region "event handling"
    Private Sub AddHandlerTimestampGuidChanged()
        AddHandler _objTimestamp.TimestampChanged, AddressOf ts_TimestampGuidChanged
        AddHandler Me.TimestampGuidChanged, AddressOf me_TimestampGuidChanged

    End Sub

    ''' <summary>
    ''' DataContract deserialization runs neither constructors nor field initializers, so the
    ''' handlers must be attached again here.
    ''' </summary>
    <OnDeserialized()>
    Friend Sub OnDeserialized(context As System.Runtime.Serialization.StreamingContext)
        'Syncroisation einleiten
        AddHandlerTimestampGuidChanged()
    End Sub

    Private Sub ts_TimestampGuidChanged()
        ' Checking equality first stops the two handlers from calling each other endlessly,
        ' because the second assignment finds the values already equal.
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
