' Combines undo points, IEditableObject edit transactions, change tracking, DataAnnotations
' validation that walks into sub-objects, and IDataErrorInfo messages in one abstract base for
' data objects. Every undo operation goes through a lazily created UndoPointManager, then raises
' UndoOperationCalled so listeners can follow it or veto it, and then raises
' PropertyChanged("UndoPoints"), which drops the cached UndoPoints list. BeginEdit creates an undo
' point and starts tracking if tracking is not already running; CancelEdit rolls back to the
' previous point, and EndEdit discards that point and keeps the changes. Change tracking listens
' to the object's own PropertyChanged only after ChangeTracking has been read once. While
' MapDataObjectBasePropertiesInProgress is True, OnPropertyChanged forwards nothing.
Imports System.Runtime.Serialization
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Runtime.CompilerServices
Imports System.Reflection

''' <summary>
''' Reflection in the validation and change-tracking code reads the public properties of the
''' concrete derived type, not of this class.
''' </summary>
<DataContract()>
Public MustInherit Class ObjectBase
    Inherits BindingObjectBase
    Implements IObjectBase, IUndoableObject, IInfosObject, IChangeTracking, IValidatableObject, IDataErrorInfo

#Region "Konstruktor"

    ''' <summary>
    ''' Nothing is set up here; the undo manager, the tracking node and the cached undo list are all
    ''' created on first use.
    ''' </summary>
    Protected Sub New()
    End Sub

#End Region


#Region "MapDataObjectBaseProperties"

    ''' <summary>
    ''' While True, OnPropertyChanged drops every notification, so HasChanges is not set and the
    ''' UndoPoints cache is not reset either.
    ''' </summary>
    Private _MapDataObjectBasePropertiesInProgress As Boolean
    <Browsable(False)>
    <NavigationProperty(Mode.None)>
    Protected Property MapDataObjectBasePropertiesInProgress As Boolean
        Get
            Return _MapDataObjectBasePropertiesInProgress
        End Get
        Set(value As Boolean)
            _MapDataObjectBasePropertiesInProgress = value
        End Set
    End Property

#End Region


#Region "Undo"

    ''' <summary>
    ''' Raised after each undo operation, and also as a query: for the IsUndoPointAvailable action,
    ''' handlers report through the args object's IsUndoPointAvailable flag.
    ''' </summary>
    Public Event UndoOperationCalled As EventHandler(Of UndoOperationEventArgs) Implements IUndoableObject.UndoOperationCalled

    Private _objUndoPointManager As UndoPointManager = Nothing
    ''' <summary>
    ''' Created on the first access with this object as owner; every later undo call shares the same
    ''' manager.
    ''' </summary>
    Private ReadOnly Property UndoPointManager As UndoPointManager
        Get
            If _objUndoPointManager Is Nothing Then
                _objUndoPointManager = New UndoPointManager(Me)
            End If
            Return _objUndoPointManager
        End Get
    End Property

    ''' <summary>
    ''' Cache of UndoPointManager.findUndoPoints; OnPropertyChanged("UndoPoints") sets it back to
    ''' Nothing so the next read rebuilds it.
    ''' </summary>
    Private _objUndoStackReadOnly As ReadOnlyCollection(Of IUndoableObject.IUndoPoint) = Nothing
    <Browsable(False)>
    Public ReadOnly Property UndoPoints As ReadOnlyCollection(Of IUndoableObject.IUndoPoint) Implements IUndoableObject.UndoPoints
        Get
            If _objUndoStackReadOnly Is Nothing Then
                _objUndoStackReadOnly = UndoPointManager.findUndoPoints
            End If
            Return _objUndoStackReadOnly
        End Get
    End Property

    ''' <summary>
    ''' A non-recursive point is reported as available without asking the manager or any listener.
    ''' For a recursive point, both the manager's check and the listeners' answer must be True.
    ''' Because of And, the query event is raised even when the manager already says no.
    ''' </summary>
    Public Function IsUndoPointAvailable(UndoPoint As IUndoableObject.IUndoPoint) As Boolean Implements IUndoableObject.IsUndoPointAvailable
        If UndoPoint.Rekursiv Then
            Return UndoPointManager.isUndoPointValid(UndoPoint) And IsUndoPointAvailableAfterUndoOperationCalled(UndoPoint)
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Unnamed, unchained, recursive point.
    ''' </summary>
    Public Function CreateUndoPoint() As IUndoableObject.IUndoPoint Implements IUndoableObject.CreateUndoPoint
        Return CreateUndoPoint("")
    End Function

    ''' <summary>
    ''' A named point has no predecessor and is always recursive.
    ''' </summary>
    Public Function CreateUndoPoint(Name As String) As IUndoableObject.IUndoPoint Implements IUndoableObject.CreateUndoPoint
        Return CreateUndoPoint(Name, Nothing, True)
    End Function

    Public Function CreateUndoPoint(UndoPoint As IUndoableObject.IUndoPoint) As IUndoableObject.IUndoPoint Implements IUndoableObject.CreateUndoPoint
        Return CreateUndoPoint(UndoPoint, True)
    End Function

    ''' <summary>
    ''' Chains a new point to an existing one, so the predecessor is required; the name stays
    ''' Nothing.
    ''' </summary>
    Public Function CreateUndoPoint(UndoPoint As IUndoableObject.IUndoPoint, Rekursiv As Boolean) As IUndoableObject.IUndoPoint Implements IUndoableObject.CreateUndoPoint
        If UndoPoint Is Nothing Then Throw New ArgumentException("Um einen verketteten UndoPoint zu erstellen darf dieser nicht null sein")
        Return CreateUndoPoint(Nothing, UndoPoint, Rekursiv)
    End Function

    ''' <summary>
    ''' Shared path for all public overloads. The manager creates the point first, listeners receive
    ''' it, and only then is the UndoPoints cache invalidated through the property notification.
    ''' </summary>
    Private Function CreateUndoPoint(Name As String, UndoPoint As IUndoableObject.IUndoPoint, Rekursiv As Boolean) As IUndoableObject.IUndoPoint
        Dim objUndoPoint As IUndoableObject.IUndoPoint = UndoPointManager.createUndoPoint(Name, UndoPoint, Rekursiv)
        RaiseEvent UndoOperationCalled(Me, New UndoOperationEventArgs(UndoOperationEventArgs.UndoOperationAction.CreateUndoPoint, objUndoPoint))
        OnPropertyChanged("UndoPoints")
        Return objUndoPoint
    End Function

    Public Sub UndoToPoint(UndoPoint As IUndoableObject.IUndoPoint) Implements IUndoableObject.UndoToPoint
        ' Saves HandlePropertyChanges and switches it off, so the property writes made by the
        ' restore run with it off; the Finally block restores the saved value even if the veto
        ' check throws.
        Dim booDisablePropertyChanges As Boolean = HandlePropertyChanges
        HandlePropertyChanges = False
        Try
            ' Only the listeners' answer is checked here; unlike IsUndoPointAvailable, the
            ' manager's isUndoPointValid is not consulted.
            If Not IsUndoPointAvailableAfterUndoOperationCalled(UndoPoint) Then Throw New ArgumentException("Das Zurücksetzen auf den angegebenen UndoPoint ist nicht möglich")
            Dim objUndoPoint As IUndoableObject.IUndoPoint = UndoPointManager.undoToPoint(UndoPoint)
            RaiseEvent UndoOperationCalled(Me, New UndoOperationEventArgs(UndoOperationEventArgs.UndoOperationAction.UndoToPoint, objUndoPoint))
            OnPropertyChanged("UndoPoints")
        Finally
            HandlePropertyChanges = booDisablePropertyChanges
        End Try
    End Sub

    ''' <summary>
    ''' The listeners receive the point returned by the manager, not the argument.
    ''' </summary>
    Public Sub ClearUndoToPoint(UndoPoint As IUndoableObject.IUndoPoint) Implements IUndoableObject.ClearUndoToPoint
        Dim objUndoPoint As IUndoableObject.IUndoPoint = UndoPointManager.clearUndoToPoint(UndoPoint)
        RaiseEvent UndoOperationCalled(Me, New UndoOperationEventArgs(UndoOperationEventArgs.UndoOperationAction.ClearUndoToPoint, objUndoPoint))
        OnPropertyChanged("UndoPoints")
    End Sub

    Public Sub ClearUndoPoints() Implements IUndoableObject.ClearUndoPoints
        UndoPointManager.clearUndoPoints()
        ' No point is passed with this action, because every point is removed.
        RaiseEvent UndoOperationCalled(Me, New UndoOperationEventArgs(UndoOperationEventArgs.UndoOperationAction.ClearUndoToFirstPoint))
        OnPropertyChanged("UndoPoints")
    End Sub

    ''' <summary>
    ''' Raises the query event with a fresh args object and returns whatever flag the handlers left
    ''' on it. With no handlers, the result is the flag's initial value.
    ''' </summary>
    Private Function IsUndoPointAvailableAfterUndoOperationCalled(UndoPoint As IUndoableObject.IUndoPoint) As Boolean
        Dim objUndoOperationEventArgs As New UndoOperationEventArgs(UndoOperationEventArgs.UndoOperationAction.IsUndoPointAvailable, UndoPoint)
        RaiseEvent UndoOperationCalled(Me, objUndoOperationEventArgs)
        Return objUndoOperationEventArgs.IsUndoPointAvailable
    End Function

    ''' <summary>
    ''' Uses the manager's previous point as the start, collects the values with no property path,
    ''' and then raises GetChangedValues with the same list so listeners can append their own
    ''' entries before it is returned.
    ''' </summary>
    Public Function GetChangedValues() As IEnumerable(Of IChangedValue) Implements IUndoableObject.GetChangedValues
        Dim UndoPoint As IUndoableObject.IUndoPoint = Me.UndoPointManager.getPreviousPoint()
        If Not IsUndoPointAvailableAfterUndoOperationCalled(UndoPoint) Then Throw New ArgumentException("Die Werte des angegebenen UndoPoint können nicht ermittelt werden.")
        Dim ChangedValues As New List(Of IChangedValue)
        UndoPointManager.addChangedValues(UndoPoint, ChangedValues, Nothing)
        RaiseEvent UndoOperationCalled(Me, New UndoOperationEventArgs(UndoOperationEventArgs.UndoOperationAction.GetChangedValues, UndoPoint, ChangedValues, Nothing))
        Return ChangedValues
    End Function

    ''' <summary>
    ''' Fügt die Geänderten Werte zwischen dem angegebene UndoPoint und der aktuellen Veränderung zu ChangedValues hinzu.
    ''' </summary>
    ''' <param name="UndoPoint">Lände der Objektkette.</param>
    ''' <param name="ChangedValues">Liste der geänderten Werte.</param>
    ''' <remarks>Bei der Objektkette wird immer vom letzten Untermodell zu den Eltern aufgebaut.</remarks>
    Public Sub AddChangedValues(UndoPoint As IUndoableObject.IUndoPoint, ChangedValues As List(Of IChangedValue), PropertyPath As String) Implements IUndoableObject.AddChangedValues
        ' Passing Nothing as the property name means the path is built from PropertyPath alone.
        AddChangedValues(UndoPoint, ChangedValues, PropertyPath, Nothing)
    End Sub

    ''' <summary>
    ''' Fügt die Geänderten Werte zwischen dem angegebene UndoPoint und der aktuellen Veränderung zu ChangedValues hinzu.
    ''' </summary>
    ''' <param name="UndoPoint">Lände der Objektkette.</param>
    ''' <param name="ChangedValues">Liste der geänderten Werte.</param>
    ''' <remarks>Bei der Objektkette wird immer vom letzten Untermodell zu den Eltern aufgebaut.</remarks>
    Public Sub AddChangedValues(UndoPoint As IUndoableObject.IUndoPoint, ChangedValues As List(Of IChangedValue), PropertyPath As String, PropertyName As String) Implements IUndoableObject.AddChangedValues
        ' Throws when a listener reports the point unavailable. The path is PropertyPath combined
        ' with PropertyName, and listeners receive the point returned by the manager together with
        ' the same list and path, so chained objects continue from that point.
        If Not IsUndoPointAvailableAfterUndoOperationCalled(UndoPoint) Then Throw New ArgumentException("Die Werte des angegebenen UndoPoint können nicht ermittelt werden.")
        Dim path = ChangedValue.Combine(PropertyPath, PropertyName)
        Dim newUndoPoint As IUndoableObject.IUndoPoint =
            UndoPointManager.addChangedValues(UndoPoint, ChangedValues, path)
        RaiseEvent UndoOperationCalled(Me, New UndoOperationEventArgs(UndoOperationEventArgs.UndoOperationAction.GetChangedValues, newUndoPoint, ChangedValues, path))
    End Sub

#End Region


#Region "Edit"

    ''' <summary>
    ''' Zeigt ob beim Edit-Vorgang ein Fehler aufgetreten ist und ein Rollback durchgeführt wurde.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Wichtig, z.B. wenn im Repository auf Seiten der Deletion.IDependentitem Save() geplant ist.</remarks>
    Private _DisableEdit As Boolean
    ''' <summary>
    ''' When True, BeginEdit, CancelEdit and EndEdit do nothing at all, not even the undo or
    ''' tracking steps.
    ''' </summary>
    <Browsable(False)>
    <NavigationProperty(Mode.None)>
    Protected Property DisableEdit() As Boolean
        Get
            Return _DisableEdit
        End Get
        Set(ByVal value As Boolean)
            _DisableEdit = value
        End Set
    End Property


    ''' <summary>
    ''' Zeigt an ob ein Editiervorgang läuft.
    ''' </summary>
    ''' <remarks></remarks>
    Private _booEditInProgress As Boolean = False
    ''' <summary>
    ''' True from BeginEdit until CancelEdit or EndEdit completes.
    ''' </summary>
    Public Function EditInProgress() As Boolean Implements IRZAEditableObject.EditInProgress
        Return _booEditInProgress
    End Function

    ''' <summary>
    ''' Snapshots taken by BeginEdit so that CancelEdit and EndEdit only undo what BeginEdit itself
    ''' started.
    ''' </summary>
    Private _booIsTrackingInProgressBeforeEdit As Boolean = False
    Private _booHasChangesBeforeEdit As Boolean = False
    ''' <summary>
    ''' Nested edits are not allowed and throw. Reading ChangeTracking here also wires up change
    ''' tracking on first use. If tracking was already running, the current HasChanges is remembered
    ''' instead of starting tracking again.
    ''' </summary>
    Public Sub BeginEdit() Implements IEditableObject.BeginEdit
        If Not DisableEdit Then
            If _booEditInProgress Then Throw New InvalidOperationException("Edit-Vorgang bereits gestartet")
            _booEditInProgress = True
            _booIsTrackingInProgressBeforeEdit = ChangeTracking.IsTrackingInProgress
            ' Same as CreateUndoPoint(Nothing, Nothing, True), done inline. CancelEdit later rolls
            ' back to the manager's previous point, and EndEdit clears to it.
            Dim objUndoPoint As IUndoableObject.IUndoPoint = UndoPointManager.createUndoPoint(Nothing, Nothing, True)
            RaiseEvent UndoOperationCalled(Me, New UndoOperationEventArgs(UndoOperationEventArgs.UndoOperationAction.CreateUndoPoint, objUndoPoint))
            OnPropertyChanged("UndoPoints")
            If Not _booIsTrackingInProgressBeforeEdit Then
                ChangeTracking.BeginTracking()
            Else
                _booHasChangesBeforeEdit = HasChanges
            End If
        End If
    End Sub

    ''' <summary>
    ''' Macht alle Änderungen seit BeginEdit rückgängig.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CancelEdit() Implements IEditableObject.CancelEdit
        ' Restores values first and settles tracking afterwards. Example: tracking was running and
        ' HasChanges was False at BeginEdit; a property change sets it True; CancelEdit rolls back
        ' and then calls ApplyChanges.
        If Not DisableEdit Then
            Dim booDisablePropertyChanges As Boolean = HandlePropertyChanges
            HandlePropertyChanges = False
            Try
                ' Assumes the point created by BeginEdit is the manager's previous point.
                Dim objUndoPoint As IUndoableObject.IUndoPoint = Me.UndoPointManager.getPreviousPoint
                If Not IsUndoPointAvailableAfterUndoOperationCalled(objUndoPoint) Then Throw New ArgumentException("Das Zurücksetzen auf den angegebenen UndoPoint ist nicht möglich")
                UndoPointManager().undoToPoint(objUndoPoint)
                RaiseEvent UndoOperationCalled(Me, New UndoOperationEventArgs(UndoOperationEventArgs.UndoOperationAction.UndoToPoint, objUndoPoint))
                OnPropertyChanged("UndoPoints")
            Finally
                HandlePropertyChanges = booDisablePropertyChanges
            End Try

            ' If BeginEdit started tracking, it is ended with False. If tracking ran before and
            ' had no changes, ApplyChanges is called. If it already had changes, nothing is
            ' called.
            If Not _booIsTrackingInProgressBeforeEdit Then
                ChangeTracking.EndTracking(False)
            ElseIf Not _booHasChangesBeforeEdit Then
                ChangeTracking.ApplyChanges()
            End If

            ' Reached only when the rollback did not throw.
            _booEditInProgress = False
        End If
    End Sub

    Public Sub EndEdit() Implements IEditableObject.EndEdit
        If Not DisableEdit Then
            ' Keeps the current values and removes the undo history back to the previous point,
            ' which is the one from BeginEdit.
            Dim objUndoPoint As IUndoableObject.IUndoPoint = UndoPointManager.clearUndoToPreviousPoint()
            RaiseEvent UndoOperationCalled(Me, New UndoOperationEventArgs(UndoOperationEventArgs.UndoOperationAction.ClearUndoToPoint, objUndoPoint))
            OnPropertyChanged("UndoPoints")

            ' Tracking is ended with True only if BeginEdit started it; otherwise the caller's
            ' tracking keeps running.
            If Not _booIsTrackingInProgressBeforeEdit Then ChangeTracking.EndTracking(True)
            _booEditInProgress = False
        End If
    End Sub

#End Region


#Region "ChangeTracking"

    ''' <summary>
    ''' Created on the first read. That read also subscribes to this object's PropertyChanged and to
    ''' the node's InvokeChange, so property changes made before any read never reach HasChanges.
    ''' </summary>
    Private _objChangeTrackingNode As ChangeTrackingNode = Nothing
    <Browsable(False)>
    Public ReadOnly Property ChangeTracking As IChangeTrackingNode Implements IChangeTracking.ChangeTracking
        Get
            If _objChangeTrackingNode Is Nothing Then
                _objChangeTrackingNode = New ChangeTrackingNode(Me)

                AddHandler Me.PropertyChanged, AddressOf IChangeTracking_HasPropertyChanged
                AddHandler _objChangeTrackingNode.InvokeChange, AddressOf ChangeTrackingNode_InvokeChange
            End If
            Return _objChangeTrackingNode
        End Get
    End Property

    Public Event HasChangesChanged As EventHandler(Of EventArgs) Implements IChangeTracking.HasChangesChanged

    ''' <summary>
    ''' Lets the node set HasChanges in either direction.
    ''' </summary>
    Private Sub ChangeTrackingNode_InvokeChange(sender As Object, e As InvokeChangeEventArgs)
        SetHasChanges(e.NewStatus)
    End Sub


    Private _booHasChanges As Boolean = False
    <Browsable(False)>
    Public ReadOnly Property HasChanges As Boolean Implements IChangeTracking.HasChanges
        Get
            Return _booHasChanges
        End Get
    End Property

    ''' <summary>
    ''' Does nothing when the value is unchanged. Otherwise it raises PropertyChanged("HasChanges")
    ''' and then HasChangesChanged. That notification comes back into
    ''' IChangeTracking_HasPropertyChanged, which ignores the HasChanges name, so it cannot loop.
    ''' </summary>
    Private Sub SetHasChanges(newValue As Boolean)
        If _booHasChanges <> newValue Then
            _booHasChanges = newValue
            OnPropertyChanged("HasChanges")
            RaiseEvent HasChangesChanged(Me, New EventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Acts only while tracking is running. The names HasChanges, UndoPoints, AutoValidate and
    ''' HandlePropertyChanges are skipped, so bookkeeping notifications do not mark the object as
    ''' changed.
    ''' </summary>
    Private Sub IChangeTracking_HasPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If ChangeTracking.IsTrackingInProgress AndAlso
           Not e.PropertyName.Equals("HasChanges") AndAlso
           Not e.PropertyName.Equals("UndoPoints") AndAlso
           Not e.PropertyName.Equals("AutoValidate") AndAlso
           Not e.PropertyName.Equals("HandlePropertyChanges") Then

            ' Looks the name up among the type's public properties; if several share the name,
            ' only the first is checked.
            Dim pf = From p In Me.GetType().GetProperties
                     Where p.Name = e.PropertyName
            If pf.Count > 0 Then
                Dim attr As Object() = pf.First.GetCustomAttributes(GetType(IChangeTrackingAttr), True)
                ' Only the first IChangeTrackingAttr is read. Mode.None leaves HasChanges
                ' unchanged; any other mode, no attribute, or a name with no matching property
                ' sets it to True.
                If attr.Count > 0 Then
                    Select Case CType(attr(0), IChangeTrackingAttr).Mode
                        Case Mode.None
                            Exit Sub
                    End Select
                End If
            End If
            SetHasChanges(True)

        End If
    End Sub

#End Region


#Region "Validation"

    ''' <summary>
    ''' Starts a new walk with an empty visited list.
    ''' </summary>
    Public Function GetValidationErrors() As IEnumerable(Of System.ComponentModel.DataAnnotations.ValidationResult) Implements IValidatableObject.GetValidationErrors
        Dim x As New List(Of Object)
        Return GetValidationErrors(x)
    End Function

    ''' <summary>
    ''' Visited stops cycles: an object already seen adds nothing. Otherwise all properties are
    ''' checked with validateAllProperties True, the object is marked as visited, and the walk
    ''' continues into sub-objects.
    ''' </summary>
    Friend Overridable Function GetValidationErrors(Visited As List(Of Object)) As IEnumerable(Of System.ComponentModel.DataAnnotations.ValidationResult)
        Dim result As New List(Of System.ComponentModel.DataAnnotations.ValidationResult)
        If Visited.Contains(Me) Then Return result

        Validator.TryValidateObject(Me, GetValidationContext(Nothing), result, True)
        Visited.Add(Me)
        ValidationSubObjects(Visited, result)
        Return result
    End Function

    Public Function HasValidationErrors() As Boolean Implements IValidatableObject.HasValidationErrors
        ' Builds the full result list, including sub-objects, just to count it.
        Return GetValidationErrors.Count > 0
    End Function

    ''' <summary>
    ''' The argument takes precedence over the ValidationContext property, but only for this object;
    ''' sub-objects are validated with Nothing and use their own property.
    ''' </summary>
    Public Sub ValidateObject(ValidationContext As Object)
        Dim x As New List(Of Object)
        ValidateObject(x, ValidationContext)
    End Sub

    Public Sub ValidateObject() Implements IValidation.ValidateObject
        Dim x As New List(Of Object)
        ValidateObject(x, Nothing)
    End Sub

    ''' <summary>
    ''' Throwing variant. Validator.ValidateObject throws a ValidationException on the first
    ''' failure, which ends the whole walk.
    ''' </summary>
    Friend Overridable Sub ValidateObject(Visited As List(Of Object), ValidationContextObject As Object)
        If Visited.Contains(Me) Then Exit Sub
        Validator.ValidateObject(Me, GetValidationContext(ValidationContextObject), True)
        Visited.Add(Me)
        ValidationSubObjects(Visited, Nothing)
    End Sub

    ''' <summary>
    ''' The Items key "Context" holds the explicit argument if one is given, otherwise this object's
    ''' ValidationContext; if both are Nothing the key is left out. GetValidationContext(Of T) reads
    ''' the key back.
    ''' </summary>
    Protected Function GetValidationContext(ValidationContextObject As Object) As ValidationContext
        Dim objItems As New Dictionary(Of Object, Object)
        If ValidationContextObject IsNot Nothing Then
            objItems.Add("Context", ValidationContextObject)
        ElseIf ValidationContext IsNot Nothing Then
            objItems.Add("Context", ValidationContext)
        End If
        Return New ValidationContext(Me, Nothing, objItems)
    End Function

    ''' <summary>
    ''' A Nothing Result selects the throwing mode, and a list selects the collecting mode. Only
    ''' public, non-indexed properties whose type is a reference type other than String are walked,
    ''' and an IValidateableAttr with IsValidateable False excludes a property.
    ''' </summary>
    Private Sub ValidationSubObjects(Visited As List(Of Object), Result As List(Of System.ComponentModel.DataAnnotations.ValidationResult))
        For Each objPropertyInfo In Me.GetType.GetProperties
            If Not objPropertyInfo.PropertyType.IsValueType AndAlso Not objPropertyInfo.PropertyType Is GetType(String) AndAlso objPropertyInfo.GetIndexParameters.Count <= 0 Then
                Dim objValidateableAttr = objPropertyInfo.GetCustomAttributes(GetType(IValidateableAttr), True).FirstOrDefault
                If objValidateableAttr IsNot Nothing AndAlso Not CType(objValidateableAttr, IValidateableAttr).IsValidateable Then Continue For

                Dim objValue As Object = Nothing
                objValue = objPropertyInfo.GetValue(Me)

                If objValue IsNot Nothing Then
                    ' A single sub-object is handled by the same recursion, which shares Visited.
                    If GetType(ObjectBase).IsAssignableFrom(objValue.GetType) Then
                        Dim objObjectBase As ObjectBase = CType(objValue, ObjectBase)
                        If Not Visited.Contains(objObjectBase) Then
                            If Result Is Nothing Then
                                objObjectBase.ValidateObject(Visited, Nothing)
                            Else
                                Result.AddRange(objObjectBase.GetValidationErrors(Visited))
                            End If
                        End If

                    ElseIf GetType(System.Collections.IEnumerable).IsAssignableFrom(objValue.GetType) Then
                        Dim objEnumerable As System.Collections.IEnumerable = CType(objValue, System.Collections.IEnumerable)
                        ' The same collection reached through a second property is walked only
                        ' once.
                        If Visited.Contains(objEnumerable) Then Continue For

                        For Each iitem In objEnumerable
                            If iitem IsNot Nothing AndAlso GetType(ObjectBase).IsAssignableFrom(iitem.GetType) Then
                                Dim objObjectBase As ObjectBase = CType(iitem, ObjectBase)

                                If Not Visited.Contains(objObjectBase) Then
                                    If Result Is Nothing Then
                                        objObjectBase.ValidateObject(Visited, Nothing)
                                    Else
                                        Result.AddRange(objObjectBase.GetValidationErrors(Visited))
                                    End If
                                End If
                            End If
                        Next
                        ' The collection is marked only after all its items have been handled.
                        Visited.Add(objEnumerable)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the "Context" item if it can be assigned to T. Otherwise it returns the instance's
    ''' ValidationContext property if assignable, and otherwise Nothing. The null check is not
    ''' needed for the item, because GetValidationContext only adds the key with a non-null value.
    ''' </summary>
    Protected Shared Function GetValidationContext(Of T)(context As ValidationContext) As T
        If context.Items.ContainsKey("Context") Then
            Dim objContext As Object = context.Items.Item("Context")
            If GetType(T).IsAssignableFrom(objContext.GetType) Then
                Return CType(objContext, T)
            End If
        End If
        If GetType(ObjectBase).IsAssignableFrom(context.ObjectInstance.GetType) Then
            Dim objObjectBase As ObjectBase = CType(context.ObjectInstance, ObjectBase)
            If objObjectBase.ValidationContext IsNot Nothing AndAlso GetType(T).IsAssignableFrom(objObjectBase.ValidationContext.GetType) Then
                Return CType(objObjectBase.ValidationContext, T)
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Any object to pass into validation code; it is excluded from change tracking and undo by its
    ''' attributes.
    ''' </summary>
    Private _objValidationContext As Object = Nothing
    <Browsable(False), ChangeTracking(Mode.None), Undoable(Mode.None)>
    Public Property ValidationContext As Object Implements MIVETIA.IValidatableObject.ValidationContext
        Get
            Return _objValidationContext
        End Get
        Set(value As Object)
            _objValidationContext = value
            OnPropertyChanged("ValidationContext")
        End Set
    End Property

    ''' <summary>
    ''' Text einer allgemeinen Fehlermeldung, 
    ''' wird immer vom GUI abgefragt
    ''' </summary>
    Public ReadOnly Property [Error] As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            ' Always empty, so only the per-property messages from Item are shown.
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Fehlermeldung des ValidationAttributes einer Property,
    ''' wird vom GUI regelmäßig abgefragt
    ''' </summary>
    Private ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            ' Uses this object's ValidationContext property as the context.
            Return GetDataErrorInfo(Me, GetValidationContext(Nothing), columnName)
        End Get
    End Property

    Public Shared Function GetDataErrorInfo(ObjectInstance As Object, PropertyName As String) As String
        ' For any object, with an empty Items dictionary, so no context object is available to
        ' validation code.
        Return GetDataErrorInfo(ObjectInstance, New ValidationContext(ObjectInstance, Nothing, New Dictionary(Of Object, Object)), PropertyName)
    End Function

    ''' <summary>
    ''' Returns Nothing when the name is Nothing or is not a public property of the instance, and an
    ''' empty string for indexers or when no error is found. Otherwise it returns the first message
    ''' from the property's own attributes, or else the first object-level message whose MemberNames
    ''' contain the property.
    ''' </summary>
    Public Shared Function GetDataErrorInfo(ObjectInstance As Object, Context As ValidationContext, PropertyName As String) As String
        If PropertyName Is Nothing Then Return Nothing

        Dim objPropertyInfo As PropertyInfo = ObjectInstance.GetType.GetProperty(PropertyName)
        If objPropertyInfo Is Nothing Then Return Nothing ' nicht unsere Property
        If objPropertyInfo.GetIndexParameters.Count <> 0 Then Return String.Empty

        ' Über die Property itself prüfen
        Dim objNewContext = Context
        ' The passed context object itself gets this MemberName, so a caller that reuses the
        ' context sees the change.
        objNewContext.MemberName = objPropertyInfo.Name
        Try
            Dim objResultList As New List(Of ValidationResult)
            If Not Validator.TryValidateProperty(objPropertyInfo.GetValue(ObjectInstance, Nothing), objNewContext, objResultList) Then
                Return objResultList.First.ErrorMessage
            ElseIf Not Validator.TryValidateObject(ObjectInstance, objNewContext, objResultList) Then ' Über das Objekt prüfen, nur die evtl. hier enthaltenen Feldfehler anzeigen
                Dim objResults = From r In objResultList Where r.MemberNames.Contains(PropertyName)
                If objResults.Count > 0 Then
                    Return objResults.First.ErrorMessage
                End If
            End If
        Catch ex As ValidationException
            ' Validation code that throws instead of returning results shows its message as the
            ' field error.
            Return ex.Message
        End Try

        Return String.Empty
    End Function


#End Region


#Region "Info"

    ''' <summary>
    ''' Defaults to an empty list; derived classes override it to report infos.
    ''' </summary>
    Public Overridable Function GetInfos() As IEnumerable(Of IInfo) Implements IInfosObject.GetInfos
        Return New List(Of IInfo)
    End Function
    Public Function HasInfos() As Boolean Implements IInfosObject.HasInfos
        ' GetInfos can run twice, once for the null check and once for the count, so an override
        ' that builds a new list computes it twice.
        If GetInfos() Is Nothing Then Return False
        Return GetInfos.Count > 0
    End Function
    Public Shared Function CreateInfo(Message As String) As IInfo
        Return New Info(Message)
    End Function

#End Region


#Region "AutoSetProperties"

    ''' <summary>
    ''' Excluded from change tracking by name and from undo by attribute. UndoToPoint and CancelEdit
    ''' switch it off for the time of a restore.
    ''' </summary>
    Private _booHandlePropertyChanges As Boolean = False
    <Browsable(False), ChangeTracking(Mode.None), Undoable(Mode.None)>
    Protected Property HandlePropertyChanges As Boolean
        Get
            Return _booHandlePropertyChanges
        End Get
        Set(ByVal value As Boolean)
            _booHandlePropertyChanges = value
            OnPropertyChanged("HandlePropertyChanges")
        End Set
    End Property

#End Region


#Region "PropertyChanged"

    ''' <summary>
    ''' When PropertyName is UndoPoints, the cache is cleared before base handlers run, so a handler
    ''' that reads UndoPoints gets a rebuilt list. While mapping is in progress, nothing is
    ''' forwarded and the cache is kept.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(<CallerMemberName> Optional PropertyName As String = Nothing)
        If Not MapDataObjectBasePropertiesInProgress Then
            If PropertyName.Equals("UndoPoints") Then _objUndoStackReadOnly = Nothing
            MyBase.OnPropertyChanged(PropertyName)
        End If
    End Sub

#End Region


End Class
