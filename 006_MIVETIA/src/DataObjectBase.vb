' Base for persisted data objects: holds an integer primary key, a concurrency Guid, an identity
' Guid, and created and last-modified metadata, each raising its own changed event plus
' OnPropertyChanged on a real change. The setters guard the data: ID and CreatedBy can be set only
' from or to zero, CreatedDate cannot move once set, and LastModifiedDate must not fall before
' CreatedDate. Setting LastModifiedBy or LastModifiedDate also fills CreatedBy or CreatedDate
' while those are still empty. MapDataObjectBaseProperties copies these fields between instances
' in an order the setter checks depend on.
Imports System.Collections
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Runtime.Serialization
Imports MIVETIA.DateExtensions

<DataContract>
Public MustInherit Class DataObjectBase
    Inherits ObjectBase
    Implements IDataObjectBase

#Region "Primary Key"
    Private _intID As Integer = 0
    ''' <summary>
    ''' Key with DatabaseGeneratedOption.None means the database does not generate IDs, so the value
    ''' must be assigned here. EmitDefaultValue False leaves zero out of the serialized data.
    ''' </summary>
    <Browsable(False), DataMember(EmitDefaultValue:=False, Name:="id"), Key, DatabaseGeneratedAttribute(DatabaseGeneratedOption.None)>
    Public Property ID() As Integer Implements IDataObjectBase.ID
        Get
            Return _intID
        End Get
        Set(value As Integer)
            If _intID = value Then Exit Property
            ' A change is allowed only while the key is unset or when it is reset to zero, e.g.
            ' 0→5 and 5→0 succeed but 5→7 throws.
            If _intID = 0 Or value = 0 Then
                _intID = value
                RaiseEvent IDChanged(Me, New EventArgs())
                OnPropertyChanged(NameOf(ID))
            Else
                Throw New PrimaryKeyNotChangeableException
            End If
        End Set
    End Property
#End Region

#Region "Optimistic Concurency"
    ''' <summary>
    ''' ConcurrencyCheck makes the Entity Framework compare this value on update, giving optimistic
    ''' concurrency.
    ''' </summary>
    <Browsable(False), ConcurrencyCheck(), DataMember(EmitDefaultValue:=False, Name:="ts")>
    Public Overridable Property TimestampGuid() As Guid Implements ITimestampGuid.TimestampGuid
        Get
            Return _TimestampGuid
        End Get
        Set(value As Guid)
            If _TimestampGuid.Equals(value) Then Exit Property
            _TimestampGuid = value
            RaiseEvent TimestampGuidChanged(Me, New EventArgs())
            OnPropertyChanged(NameOf(TimestampGuid))
        End Set
    End Property
    Private _TimestampGuid As Guid = Guid.Empty
#End Region

#Region "Guid"
    <Browsable(False)>
    Public ReadOnly Property Guid() As Guid Implements IDataObjectBase.Guid
        Get
            Return _guid
        End Get
    End Property
    ''' <summary>
    ''' Each new instance starts with a fresh Guid. MapDataObjectBaseProperties writes this field
    ''' directly because the property is read-only.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False, Name:="guid")> Friend _guid As Guid = Guid.NewGuid()
#End Region

#Region "Created Metadata"
    <Browsable(False), DataMember(EmitDefaultValue:=False, Name:="cb")>
    Public Property CreatedBy() As Integer Implements IDataObjectBase.CreatedBy
        Get
            Return _intCreatedBy
        End Get
        Set(value As Integer)

            If _intCreatedBy = value Then Exit Property

            ' Same rule as ID: set from zero or reset to zero, otherwise throw.
            If _intCreatedBy = 0 Or value = 0 Then
                _intCreatedBy = value
                RaiseEvent CreatedByChanged(Me, New EventArgs())
                OnPropertyChanged(NameOf(CreatedBy))
            Else
                Throw New ArgumentException("CreatedBy kann nicht geändert werden.")
            End If

        End Set
    End Property
    Private _intCreatedBy As Integer = 0

    Public ReadOnly Property CreatedByName() As String Implements IDataObjectBase.CreatedByName
        Get
            ' Looks the user up in GlobalCache.Users and falls back to "Benutzer" plus the number
            ' when no name is found.
            Dim strName As String = GlobalCache.Users.Where(Function(b) b.ID = CreatedBy).Select(Function(b) b.Name).FirstOrDefault()
            If Not String.IsNullOrEmpty(strName) Then
                Return strName
            Else
                Return $"Benutzer {CreatedBy}"
            End If
        End Get
    End Property

    <Browsable(False), DataMember(EmitDefaultValue:=False, Name:="cd")>
    Public Property CreatedDate() As DateTime Implements IDataObjectBase.CreatedDate
        Get
            ' DateTime.MinValue stands for "not set" both when reading and when writing.
            If _datCreatedDate.HasValue Then
                Return _datCreatedDate.Value
            Else
                Return DateTime.MinValue
            End If
        End Get
        Set(value As DateTime)
            ' The value is rounded first so the later comparisons see the same precision as the
            ' stored value.
            value = value.RoundToSQLDateTime
            ' Xor is true in two cases: nothing is stored and a real date comes in, so it is
            ' stored, or a date is stored and MinValue comes in, so it is cleared. If both are
            ' real dates, they must compare equal under MIVETIADateCompare or the setter throws.
            ' MinValue onto an empty date does nothing.
            If _datCreatedDate.HasValue Xor value <> DateTime.MinValue Then
                If _datCreatedDate.HasValue Then
                    _datCreatedDate = Nothing
                Else
                    _datCreatedDate = value
                End If
                RaiseEvent CreatedDateChanged(Me, New EventArgs())
                OnPropertyChanged(NameOf(CreatedDate))
            ElseIf _datCreatedDate.HasValue Then
                If _datCreatedDate.Value.MIVETIADateCompare(value) <> 0 Then
                    Throw New ArgumentException("CreatedDate kann nicht geändert werden.")
                End If
            End If
        End Set
    End Property
    Private _datCreatedDate As DateTime?
#End Region

#Region "LastModified Metadata"
    Private _intLastModifiedBy As Integer = 0
    <Browsable(False), DataMember(EmitDefaultValue:=False, Name:="lmb")>
    Public Property LastModifiedBy() As Integer Implements IDataObjectBase.LastModifiedBy
        Get
            Return _intLastModifiedBy
        End Get
        Set(value As Integer)
            If _intLastModifiedBy = value Then Exit Property

            ' Only objects with a positive ID must keep a modifier, so new objects may still carry
            ' zero.
            If Me.ID > 0 Then
                If value = 0 Then
                    Throw New ArgumentException("LastModifiedBy darf nicht Null sein.")
                End If
            End If

            _intLastModifiedBy = value
            RaiseEvent LastModifiedByChanged(Me, New EventArgs())
            OnPropertyChanged(NameOf(LastModifiedBy))
            ' The first modifier is also recorded as creator while CreatedBy is still zero.
            If CreatedBy = 0 Then
                CreatedBy = value
            End If
        End Set
    End Property

    Public ReadOnly Property LastModifiedByName() As String Implements IDataObjectBase.LastModifiedByName
        Get
            Dim strName As String = GlobalCache.Users.Where(Function(b) b.ID = LastModifiedBy).Select(Function(b) b.Name).FirstOrDefault()
            If Not String.IsNullOrEmpty(strName) Then
                Return strName
            Else
                Return $"Benutzer {LastModifiedBy}"
            End If
        End Get
    End Property

    Private _datLastModifiedDate As DateTime = DateTime.MinValue
    <Browsable(False), DataMember(EmitDefaultValue:=False, Name:="lmd")>
    Public Property LastModifiedDate() As DateTime Implements IDataObjectBase.LastModifiedDate
        Get
            Return _datLastModifiedDate
        End Get
        Set(value As DateTime)
            value = value.RoundToSQLDateTime
            If _datLastModifiedDate = value Then Exit Property

            ' Persisted objects (ID > 0) may not lose their modification date.
            If value = DateTime.MinValue And ID > 0 Then
                Throw New ArgumentException("LastModifiedDate darf nicht Null sein.")
            End If

            ' With a creation date present, the new date must not be earlier. Without one, this
            ' first modification date also becomes CreatedDate.
            If _datCreatedDate.HasValue Then
                If value.MIVETIADateCompare(_datCreatedDate.Value) < 0 Then
                    Throw New ArgumentException($"LastModifiedDate ({value.ToString("dd.MM.yyyy HH:mm:ss.fff")}) darf nicht vor CreatedDate ({_datCreatedDate.Value.ToString("dd.MM.yyyy HH:mm:ss.fff")}) liegen.")
                End If
            Else
                CreatedDate = value
            End If

            _datLastModifiedDate = value
            RaiseEvent LastModifiedDateChanged(Me, New EventArgs())
            OnPropertyChanged(NameOf(LastModifiedDate))
        End Set
    End Property
#End Region

    Public Event IDChanged As EventHandler(Of EventArgs) Implements IDataObjectBase.IDChanged
    Public Event TimestampGuidChanged As EventHandler(Of EventArgs) Implements ITimestampGuid.TimestampGuidChanged
    Public Event CreatedByChanged As EventHandler(Of EventArgs) Implements IDataObjectBase.CreatedByChanged
    Public Event CreatedDateChanged As EventHandler(Of EventArgs) Implements IDataObjectBase.CreatedDateChanged
    Public Event LastModifiedByChanged As EventHandler(Of EventArgs) Implements IDataObjectBase.LastModifiedByChanged
    Public Event LastModifiedDateChanged As EventHandler(Of EventArgs) Implements IDataObjectBase.LastModifiedDateChanged

#Region "AutoID"
    <Browsable(False)>
    Public Overridable ReadOnly Property AutoID() As Boolean Implements IDataObjectBase.AutoID
        Get
            ' Overridable so derived types can return False.
            Return True
        End Get
    End Property
#End Region

    Public Class PrimaryKeyNotChangeableException
        Inherits Exception
        Public Sub New()
            MyBase.New("Der Primärschlüssel kann nicht verändert werden.")
        End Sub
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>
    ''' The default returns an empty list, and the Result refresh below does nothing unless
    ''' overridden.
    ''' </summary>
    Public Overridable Function GetAdditionalObjectsForResult() As IEnumerable(Of IDataObjectBase) Implements IDataObjectBase.GetAdditionalObjectsForResult
        Return New List(Of IDataObjectBase)
    End Function
    Public Overridable Sub RefreshObjectByResult(Result As Result) Implements IDataObjectBase.RefreshObjectByResult
    End Sub

    ''' <summary>
    ''' Copies the base metadata from ObjectSource to ObjectDestination through the validating
    ''' setters, so a destination that already has a different nonzero ID or CreatedBy throws.
    ''' </summary>
    Public Shared Sub MapDataObjectBaseProperties(ObjectDestination As DataObjectBase, ObjectSource As DataObjectBase)
        ' The flag is set for the whole copy and reset in Finally even if a setter throws.
        ObjectDestination.MapDataObjectBasePropertiesInProgress = True
        Try

        ' ID comes first so the ID > 0 checks in the LastModified setters see the destination's
        ' final key.
        ObjectDestination.ID = ObjectSource.ID
        ObjectDestination.TimestampGuid = ObjectSource.TimestampGuid
        ' CreatedBy and CreatedDate are copied before the LastModified values, so those setters do
        ' not fill them from the modifier values, and LastModifiedDate is checked against the
        ' copied creation date.
        ObjectDestination.CreatedBy = ObjectSource.CreatedBy
        ObjectDestination.CreatedDate = ObjectSource.CreatedDate
        ObjectDestination.LastModifiedBy = ObjectSource.LastModifiedBy
        ObjectDestination.LastModifiedDate = ObjectSource.LastModifiedDate
        ObjectDestination._guid = ObjectSource.Guid

        Finally
            ObjectDestination.MapDataObjectBasePropertiesInProgress = False
        End Try
    End Sub

End Class
