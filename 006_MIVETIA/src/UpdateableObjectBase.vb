' Base for updateable objects that own an ITimestamp and a TimestampGuid, kept equal by two event
' handlers wired in the constructor and again after deserialization. The shared UpdateRequired
' compares an object's TimestampGuid and CurrentVersion with the entry an ITimestamps source
' returns. The other three updateable bases here call it too.
Imports System.ComponentModel
Imports System.Runtime.Serialization

<DataContract>
<KnownType(GetType(Timestamp))>
Public MustInherit Class UpdateableObjectBase
    Inherits ObjectBase
    Implements IUpdateableObject

    ''' <summary>
    ''' Required data member "timestamp". Its initializer runs before New, so the handlers wired
    ''' there have a target.
    ''' </summary>
    <DataMember(Name:="timestamp", IsRequired:=True)>
    Friend _objTimestamp As ITimestamp = New Timestamp(Me)

    Protected Sub New()
        AddHandlerTimestampGuidChanged()
    End Sub

    Public MustOverride ReadOnly Property ObjectGuid As Guid Implements IUpdateableObject.ObjectGuid
    Public MustOverride ReadOnly Property CurrentVersion As Integer Implements IUpdateableObject.CurrentVersion

    Public ReadOnly Property Timestamp As ITimestamp Implements IUpdateableObject.Timestamp
        Get
            Return _objTimestamp
        End Get
    End Property

    Private _TimestampGuid As Guid = Guid.Empty
    <Browsable(False)>
    <DataMember(Name:="ts")>
    Public Overridable Property TimestampGuid As Guid Implements ITimestampGuid.TimestampGuid
        Get
            Return _TimestampGuid
        End Get
        Set(value As Guid)
            ' Only a real change raises events, so the copy made by a link handler triggers no
            ' further copy.
            If Not _TimestampGuid.Equals(value) Then
                _TimestampGuid = value
                RaiseEvent TimestampGuidChanged(Me, New EventArgs)
                OnPropertyChanged("TimestampGuid")
            End If

        End Set

    End Property
    Public Event TimestampGuidChanged(sender As Object, e As EventArgs) Implements ITimestampGuid.TimestampGuidChanged

    Public Overridable Function UpdateRequired(Timestamps As ITimestamps) As Boolean Implements IUpdateableObject.UpdateRequired
        Return UpdateRequired(Me, Timestamps)
    End Function
    Friend Shared Function UpdateRequired(CachingObject As IUpdateableObject, Timestamps As ITimestamps) As Boolean
        Dim objTimestamp As ITimestamp = Timestamps.GetTimestamp(CachingObject)

        ' When no entry is known, an update is needed only if this object already has a
        ' TimestampGuid other than Guid.Empty.
        If objTimestamp Is Nothing Then
            If CachingObject.TimestampGuid.Equals(Guid.Empty) Then
                Return False
            Else
                Return True
            End If
        Else
            ' Example: the same Guid with CurrentVersion 4 and DatenbankVersion 5 returns True,
            ' and with 5 and 5 returns False. A different Guid returns True whatever the versions.
            If CachingObject.TimestampGuid.Equals(objTimestamp.TimestampGuid) Then
                If CachingObject.CurrentVersion <> objTimestamp.DatenbankVersion Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return True
            End If
        End If

    End Function

    ''' <summary>
    ''' Two-way link: TimestampChanged copies the Timestamp's Guid into TimestampGuid, and
    ''' TimestampGuidChanged copies it the other way.
    ''' </summary>
    Private Sub AddHandlerTimestampGuidChanged()
        AddHandler _objTimestamp.TimestampChanged, Sub()
                                                       If Not _objTimestamp.TimestampGuid.Equals(TimestampGuid) Then
                                                           TimestampGuid = _objTimestamp.TimestampGuid
                                                       End If
                                                   End Sub

        AddHandler TimestampGuidChanged, Sub()
                                             If Not _objTimestamp.TimestampGuid.Equals(TimestampGuid) Then
                                                 _objTimestamp.TimestampGuid = TimestampGuid
                                             End If
                                         End Sub
    End Sub
    ''' <summary>
    ''' Deserialization bypasses the constructor, so the link handlers are attached again here.
    ''' </summary>
    <OnDeserialized()>
    Friend Sub OnDeserialized(context As StreamingContext)
        AddHandlerTimestampGuidChanged()
    End Sub
End Class
