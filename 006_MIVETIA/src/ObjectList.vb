Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Runtime.Serialization
Imports System.Collections.Specialized

''' <summary>
''' Generische Collection mit Änderungsverfolgung und Undo-Historie
''' </summary>
<CollectionDataContract()>
Public NotInheritable Class ObjectList(Of T As IObjectBase)
    Inherits ObservableCollection(Of T)
    Implements IObjectList(Of T)

#Region "Constructors"
    ''' <summary>
    ''' Erstellt eine zustandsüberwachte ObjectList
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
        ' The wrappers view the live lists, so AddedItems and DeletedItems always show the
        ' current content.
        _lisDeletedItemsReadOnly = New ReadOnlyCollection(Of T)(_lisDeletedItems)
        _lisAddedItemsReadOnly = New ReadOnlyCollection(Of T)(_lisAddedItems)
        ' The handler is attached before the other constructor's AddRange runs, so initial
        ' elements are recorded in the added undo list.
        AddHandler Me.CollectionChanged, AddressOf ObjectList_CollectionChanged
    End Sub

    ''' <summary>
    ''' Erstellt eine zustandsüberwachte ObjectList
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal elements As IEnumerable(Of T))
        Me.New()
        Me.AddRange(elements)
    End Sub
#End Region

    ''' <summary>
    ''' Wird vor der Änderung der Sortierung ausgelöst
    ''' </summary>
    ''' <remarks></remarks>
    Public Event CollectionSorting As EventHandler(Of EventArgs)

    ''' <summary>
    ''' Wird nach der Änderung der Sortierung ausgelöst
    ''' </summary>
    ''' <remarks></remarks>
    Public Event CollectionSorted As EventHandler(Of EventArgs)

    ''' <summary>
    ''' Sortiert die Liste.
    ''' </summary>
    ''' <param name="comparer">Der IComparer zum Vergleichen der Listenelemente</param>
    ''' <remarks></remarks>
    Public Overloads Sub Sort(ByVal comparer As IComparer(Of T)) Implements IObjectList(Of T).Sort
        'BeforeSortEvent auslösen
        RaiseEvent CollectionSorting(Me, New EventArgs)

        'Liste sortieren
        Dim _play As New List(Of T)(Me)
        ' List(Of T).Sort is not stable, so elements the comparer rates equal may change order
        ' and produce moves.
        _play.Sort(comparer)

        'Parallel durchlaufen und feststellen, welches Element vor welches bewegt werden muss
        'Hinweis: Wenn die Liste nach dem Sortieren genau so aussehen würde 
        'wie vorher, werden keine OnCollectionChanged-Events ausgelöst.
        'Hinweis: Schneller Algorithmus geht nicht, da durch Move eines Elements alle
        'Verhältnisse vor und hinter diesem Element zum Rest verändert werden. Gegebenenfalls
        'Move-Events verheiraten.

        Dim i As Integer
        ' Each mismatch is handled as RemoveAt followed by Insert at the same index, which
        ' acts as a replace. The removed element still appears at a later index, and _play(i)
        ' briefly exists twice until a later pass overwrites that slot. Count never changes,
        ' and after the loop the list equals _play. Example: [b, a] becomes [a, a] at i = 0
        ' and [a, b] at i = 1. Every step raises Remove and Add events, so handlers see these
        ' intermediate states and each step is logged for undo. Every element is removed as
        ' often as it is added, so AddItem cancels the entries in the added and deleted lists.
        For i = 0 To _play.Count - 1
            'Prüfen, ob an der aktuellen Position ein anderes Element steht als in der Sortierung
            If Not Object.ReferenceEquals(Me.Items(i), _play.Item(i)) Then
                'Objekt entfernen, dieses hat in der Sortierung einen anderen Index
                Me.RemoveAt(i)
                'Objekt neu einfügen
                MyBase.Insert(i, _play(i))
            End If
        Next

        'AfterSortEvent auslösen
        RaiseEvent CollectionSorted(Me, New EventArgs)
    End Sub

    ''' <summary>
    ''' Hinzugefügte Elemente seit der Zustandsänderung
    ''' </summary>
    ''' <remarks></remarks>
    Private _lisAddedItems As New List(Of T)

    ''' <summary>
    ''' Hinzugefügte Elemente beim Undo betrachtet
    ''' </summary>
    ''' <remarks></remarks>
    Private _lisAddedItemsUndo As New List(Of T)

    Private _lisAddedItemsReadOnly As ReadOnlyCollection(Of T)

    ''' <summary>
    ''' Hinzugefügte Elemente seit der Zustandsänderung
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property AddedItems As ReadOnlyCollection(Of T) Implements IChangeTrackingList(Of T).AddedItems
        Get
            Return _lisAddedItemsReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Setzt die passende Liste mit hinzugefügten Elementen konsistent
    ''' </summary>
    ''' <param name="Items">Elemente</param>
    Private Sub AddToAddedItems(ByVal Items As IList)
        For Each _item As T In Items
            ' The undo lists are always kept current because undo points snapshot them. The
            ' tracking lists change only while tracking runs or deleted items are managed.
            AddItem(_item, _lisDeletedItemsUndo, _lisAddedItemsUndo)
            If ChangeTracking.IsTrackingInProgress OrElse _booManageDeletedItems Then
                AddItem(_item, _lisDeletedItems, _lisAddedItems)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Keeps an item in at most one of the two lists. If the item is found in RemoveFromItems,
    ''' it is taken out instead of being recorded in AddToItems. The search compares by
    ''' reference, runs from the end and removes one occurrence only. Example: removing x and
    ''' adding it back leaves x in neither the deleted list nor the added list.
    ''' </summary>
    Private Shared Sub AddItem(ByVal Item As T, ByVal RemoveFromItems As List(Of T), ByVal AddToItems As List(Of T))
        Dim _itemRemoved As Boolean = False
        For i As Integer = RemoveFromItems.Count - 1 To 0 Step -1
            'Enfernt das Element aus der Liste sofern vorhanden
            If Object.ReferenceEquals(Item, RemoveFromItems.Item(i)) Then
                RemoveFromItems.RemoveAt(i)
                _itemRemoved = True
                Exit For
            End If
        Next
        If Not _itemRemoved Then
            AddToItems.Add(Item)
        End If
    End Sub

    ''' <summary>
    ''' Gelöschte Elemente
    ''' </summary>
    ''' <remarks></remarks>
    Private _lisDeletedItems As New List(Of T)
    Private _lisDeletedItemsUndo As New List(Of T)
    Private _lisDeletedItemsReadOnly As ReadOnlyCollection(Of T)

    ''' <summary>
    ''' Appends without checking for duplicates and leaves the undo lists untouched.
    ''' </summary>
    Friend Sub SetDeletedItems(ByVal items As IEnumerable(Of T))
        _lisDeletedItems.AddRange(items)
    End Sub

    ''' <summary>
    ''' Gelöschte Elemente
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property DeletedItems As ReadOnlyCollection(Of T) Implements IChangeTrackingList(Of T).DeletedItems
        Get
            Return _lisDeletedItemsReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Setzt die passende Liste mit gelöschten Elementen konsistent
    ''' </summary>
    ''' <param name="Items">Elemente</param>
    Private Sub AddToDeletedItems(ByVal Items As IList)
        For Each _item As T In Items
            AddItem(_item, _lisAddedItemsUndo, _lisDeletedItemsUndo)
            If ChangeTracking.IsTrackingInProgress OrElse _booManageDeletedItems Then
                AddItem(_item, _lisAddedItems, _lisDeletedItems)
            End If
        Next
    End Sub

    Private _booManageDeletedItems As Boolean = False

    Public Sub BeginManageDeletedItems() Implements IChangeTrackingList(Of T).BeginManageDeletedItems
        _booManageDeletedItems = True
    End Sub

    Public Sub EndManageDeletedItems() Implements IChangeTrackingList(Of T).EndManageDeletedItems
        _booManageDeletedItems = False
        ' Ending the mode discards recorded deletions; AddedItems are kept.
        _lisDeletedItems.Clear()
    End Sub


#Region "IUndoableDataObjectBase"

    Private _booEditInProgress As Boolean = False

    ''' <summary>
    ''' Gibt an ob ein Edit-Block verwendet wurde und dieser noch
    ''' aktiv ist.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EditInProgress() As Boolean Implements IRZAEditableObject.EditInProgress
        Return _booEditInProgress
    End Function

    ''' <summary>
    ''' Leitet einen Edit-Block ein und erstellt dafür einen UndoPoint.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub BeginEdit() Implements IEditableObject.BeginEdit
        If _booEditInProgress Then
            Throw New InvalidOperationException("Edit-Vorgang bereits gestartet")
        End If

        _booEditInProgress = True
        ' CStr(Nothing) selects the String overload; a bare Nothing would also match the
        ' IUndoPoint overload.
        CreateUndoPoint(CStr(Nothing))

        ' Tracking starts after the point is created, so the snapshot holds the state before
        ' the edit.
        ChangeTracking.BeginTracking()
    End Sub

    ''' <summary>
    ''' Setzt auf den zuletzt erstellten Zustand der Undo-Historie zurück.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CancelEdit() Implements IEditableObject.CancelEdit
        If _objUndoStack.Count = 0 Then
            Throw New InvalidOperationException("Kein UndoPoint verfügbar")
        End If

        ' Rolls back to the topmost point, which is BeginEdit's point only if no point was
        ' created since. UndoToPoint also pops that point.
        UndoToPoint(_objUndoStack.Peek)
        ChangeTracking.EndTracking(False)
        _booEditInProgress = False
    End Sub

    ''' <summary>
    ''' Setzt den Edit-Status zurück und übergibt die Änderungen
    ''' wieder in die Undo-Historie.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EndEdit() Implements IEditableObject.EndEdit
        If _objUndoStack.Count = 0 Then
            Throw New InvalidOperationException("Kein UndoPoint verfügbar")
        End If

        ' Removes the topmost point and keeps the current state.
        ClearUndoToPoint(_objUndoStack.Peek)
        ChangeTracking.EndTracking(True)
        _booEditInProgress = False
    End Sub

#End Region

#Region "IUndoableObject"

    ''' <summary>
    ''' Wird ausgelöst, wenn ein Undo-Befehl ausgeführt wurde. Dieser
    ''' Event wird im Gegensatz zu PropertyChanged nur für das Root-Element
    ''' ausgelöst und nicht für interne Objekte.
    ''' </summary>
    ''' <remarks></remarks>
    Public Event UndoOperationCalled As EventHandler(Of UndoOperationEventArgs) Implements IUndoableObject.UndoOperationCalled

    Private _objUndoPointManager As UndoPointManager = Nothing
    Private ReadOnly Property UndoPointManager As UndoPointManager
        Get
            If _objUndoPointManager Is Nothing Then
                _objUndoPointManager = New UndoPointManager(Me)
            End If
            Return _objUndoPointManager
        End Get
    End Property

    ''' <summary>
    ''' Stack für die UndoAktionen
    ''' </summary>
    ''' <remarks></remarks>
    Private _objUndoStack As New Stack(Of UndoPoint)
    Private _objUndoStackReadOnly As ReadOnlyCollection(Of IUndoableObject.IUndoPoint) = Nothing
    Private _objCollectionChangelog As Stack(Of NotifyCollectionChangedEventArgs)

    ''' <summary>
    ''' Gibt die Liste aller UndoPoints zurück
    ''' </summary>
    ''' <remarks></remarks>
    <Browsable(False)>
    Public ReadOnly Property UndoPoints As ReadOnlyCollection(Of IUndoableObject.IUndoPoint) Implements IUndoableObject.UndoPoints
        Get
            If _objUndoStackReadOnly Is Nothing Then
                ' Stack.ToArray lists the newest point first. The copy is cached and only
                ' rebuilt after OnPropertyChanged("UndoPoints") clears it, so every change to
                ' _objUndoStack must be followed by that call.
                _objUndoStackReadOnly = New ReadOnlyCollection(Of IUndoableObject.IUndoPoint)(_objUndoStack.ToArray)
            End If
            Return _objUndoStackReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Searches newest first and returns Nothing for an unknown Guid.
    ''' </summary>
    Private Function getUndoPointByGuid(ByVal Key As Guid) As UndoPoint
        For Each _item As UndoPoint In _objUndoStack
            If _item.Guid = Key Then
                Return _item
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Erzeugt eine neuen Wiederherstellungspunkt.
    ''' Beim Setzen auf diesen Punkt werden alle Änderungen seit der
    ''' Erzeugung verworfen.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function CreateUndoPoint() As IUndoableObject.IUndoPoint Implements IUndoableObject.CreateUndoPoint
        ' Uses an empty name, while BeginEdit passes Nothing.
        Return CreateUndoPoint("")
    End Function

    Public Function CreateUndoPoint(ByVal Name As String) As IUndoableObject.IUndoPoint Implements IUndoableObject.CreateUndoPoint
        ' A point created by name has no linked point and always cascades to the items.
        Return CreateUndoPoint(Name, Nothing, True)
    End Function

    Public Function CreateUndoPoint(ByVal UndoPoint As IUndoableObject.IUndoPoint) As IUndoableObject.IUndoPoint Implements IUndoableObject.CreateUndoPoint
        Return CreateUndoPoint(UndoPoint, True)
    End Function

    Public Function CreateUndoPoint(ByVal UndoPoint As IUndoableObject.IUndoPoint, ByVal Rekursiv As Boolean) As IUndoableObject.IUndoPoint Implements IUndoableObject.CreateUndoPoint
        If UndoPoint Is Nothing Then
            Throw New ArgumentException("Um einen verketteten UndoPoint zu erstellen darf dieser nicht null sein")
        End If

        'Sicherheitstest. Stellt sicher dass ein UndoPoint nicht erneut erzeugt wird. Dies könnte im Rahmen
        'eines Casades geschehen und würde dann im StackOverflow enden
        Dim _clsExisting As UndoPoint = Me.getUndoPointByGuid(UndoPoint.Guid)
        ' A point whose Guid is already on this list's stack means the cascade to the items
        ' has come back here; throwing stops endless recursion.
        If _clsExisting IsNot Nothing Then
            Throw New ArgumentException("Kann keinen UndoPoint erstellen der bereits existiert. Um vor einem StackOverflow zu schützen wird abgebrochen.", "UndoPoint")
        End If

        Return CreateUndoPoint(Nothing, UndoPoint, Rekursiv)
    End Function

    Private Function CreateUndoPoint(ByVal Name As String, ByVal UndoPoint As IUndoableObject.IUndoPoint, ByVal Rekursiv As Boolean) As IUndoableObject.IUndoPoint
        ' A fresh changelog stack is started before the point is built, and this same stack
        ' instance becomes the point's History at 349. Each point therefore holds exactly the
        ' events raised while it was the topmost point, and UndoToPoint replays them in
        ' reverse.
        _objCollectionChangelog = New Stack(Of NotifyCollectionChangedEventArgs)
        Dim _clsPoint As IUndoableObject.IUndoPoint = Me.UndoPointManager.createUndoPoint(Name, UndoPoint, Rekursiv)

        'UndoPoint an die Elemente weitergeben
        If Rekursiv Then
            ' Instances the manager already handled receive nothing more, and an item listed
            ' more than once receives the point only once.
            Dim _lisHandledInstances As New HashSet(Of IUndoableObject)(Me.UndoPointManager.findHandledInstances)
            For Each _item As T In Me
                ' CType throws InvalidCastException for an item that does not implement
                ' IUndoableObject.
                Dim _objUndoable As IUndoableObject = CType(_item, IUndoableObject)
                If Not _lisHandledInstances.Contains(_objUndoable) Then
                    _objUndoable.CreateUndoPoint(_clsPoint)
                    _lisHandledInstances.Add(_objUndoable)
                End If
            Next
        End If

        ' The item lists are copied so later changes do not alter the snapshot. The changelog
        ' stack is passed by reference so that following events land in this point's History.
        Dim _clsObjectListPoint As New UndoPoint(_clsPoint, _objCollectionChangelog, New List(Of T)(Me), New List(Of T)(_lisAddedItems), New List(Of T)(_lisAddedItemsUndo), New List(Of T)(Me._lisDeletedItems), New List(Of T)(Me._lisDeletedItemsUndo))
        'UndoPoint erstellen und zur Liste hinzufügen
        _objUndoStack.Push(_clsObjectListPoint)

        'Event auslösen umd Undo-Status bekanntzugeben
        RaiseEvent UndoOperationCalled(Me, New UndoOperationEventArgs(UndoOperationEventArgs.UndoOperationAction.CreateUndoPoint))

        'Undo-Stack aktualisieren
        OnPropertyChanged("UndoPoints")

        Return _clsObjectListPoint
    End Function

    Public Function IsUndoPointAvailable(ByVal UndoPoint As IUndoableObject.IUndoPoint) As Boolean Implements IUndoableObject.IsUndoPointAvailable
        Dim _clsPoint As UndoPoint = Me.getUndoPointByGuid(UndoPoint.Guid)

        'Gibt es den uebergebenen UndoPoint?
        If _clsPoint Is Nothing Then
            Return False
        End If

        'Ist die UndoPoint-Operation unterbrochen worden?
        If Not UndoPointManager.isUndoPointValid(_clsPoint) Then
            Return False
        End If

        'Laufen wir entlang der Historie, ob es dort ein Element gibt für dass UndoPoint als
        'Wiederherstellungspunkt für ein rekursives Verhalten nicht gegeben ist Dies kann der Fall
        'sein wenn ein Element mit eigener Historie, z.B. ein Dataset nachtraeglich hinzugefügt wird
        'oder unterhalb des gewünschten Punktes verworfen wird.
        For Each _point As UndoPoint In _objUndoStack
            ' Every recursive point from the newest down to the requested one is checked, the
            ' requested one included, because undoing to it also undoes all newer points. The
            ' check fails when any item in such a point's ListBackup no longer knows that
            ' point.
            If _point.Rekursiv Then
                'Die Hostorie enthält ein Element auf dass nicht zugegriffen werden kann da es nicht mehr in der Liste existiert.
                'Dies ist der Fall wenn:
                '  - es von alteren Standpunkten unterhalb des gewünschten Punktes erstellt oder verworfen wurde
                '  - alle Elemente der Liste UndoPoint auf einen Punkt zurückgesetzt wurden
                If Not _point.CallIsUndoPointAvailableForBackupItems Then
                    Return False
                End If
            End If
            If _point Is _clsPoint Then
                Exit For
            End If
        Next

        'Alles OK. UndoPoint ist bekannt
        Return True
    End Function

    ''' <summary>
    ''' Setzt den aktuellen Eintrag als Undo-Operation zurück
    ''' </summary>
    ''' <param name="Event">Änderungs-Event</param>
    ''' <remarks></remarks>
    Private Sub UndoChangeEventOnListItems(ByVal [Event] As NotifyCollectionChangedEventArgs)
        Select [Event].Action
            ' These cases rely on being applied newest first. Each index refers to the list
            ' state right after its event, and that state exists again only once all later
            ' events have been undone. Only OldItems(0) is used because ObservableCollection
            ' raises these actions for single items.
            Case NotifyCollectionChangedAction.Add
                Me.RemoveAt([Event].NewStartingIndex)
            Case NotifyCollectionChangedAction.Move
                Me.Move([Event].NewStartingIndex, [Event].OldStartingIndex)
            Case NotifyCollectionChangedAction.Remove
                Me.Insert([Event].OldStartingIndex, DirectCast([Event].OldItems(0), T))
            Case NotifyCollectionChangedAction.Replace
                Me.SetItem([Event].OldStartingIndex, DirectCast([Event].OldItems(0), T))
            Case NotifyCollectionChangedAction.Reset
                ' A Reset cannot be reversed from its event; UndoToPoint avoids this path by
                ' restoring from ListBackup whenever the replayed history holds a Reset.
                Throw (New ArgumentException("Ein Reset ist irreversibel"))
        End Select
    End Sub

    ''' <summary>
    ''' Setzt die Werte des Objekts auf den Punkt <paramref name="UndoPoint"/> zurück
    ''' </summary>
    ''' <param name="UndoPoint">Wiederherstellungspunkt</param>
    ''' <remarks></remarks>
    Public Sub UndoToPoint(ByVal UndoPoint As IUndoableObject.IUndoPoint) Implements IUndoableObject.UndoToPoint
        'Prüfen ob der UndoPoint sicher existiert
        Dim _clsPoint As UndoPoint = Me.getUndoPointByGuid(UndoPoint.Guid)
        If _clsPoint Is Nothing Then
            Throw New ArgumentException("Ungültiger UndoPoint")
        End If

        'Prüfen, ob ein Rückgängigmachen möglich ist
        If Not Me.IsUndoPointAvailable(_clsPoint) Then
            Throw New ArgumentException("Das Zurücksetzen auf den angegebenen UndoPoint ist nicht möglich")
        End If

        'Iterator für das Ermitteln der Werte
        Me.UndoPointManager.undoToPoint(_clsPoint)

        '#### ShadowMember UndoToPoint ####
        'Per Default liefert die Methode UndoToPoint die gelöschten Elemente. Dies ist auch notwendig im
        'Einsatz mit der BLLBase. Bei der UndoHistory soll aber bei Reset() alles verloren sein. Daher
        'wird hier auch ein entsprechendes Ergebnis erwartet
        Dim _lisHandledInstances As New HashSet(Of IUndoableObject)(Me.UndoPointManager.findHandledInstances)
        ' Undoing raises collection events itself. With the changelog set to Nothing, these
        ' events are not recorded as new history. The skip flag keeps them out of the added
        ' and deleted lists, which are restored from the snapshot below instead. Both must be
        ' set before the first replay and before the Reset at 483, whose handler would
        ' otherwise throw because _lisClearBackup is Nothing.
        Me._objCollectionChangelog = Nothing
        Me._booSkipAddedDeletedItemsLogging = True

        'Vorkommen eines Reset() in der Historie feststellen
        Dim _booCheckResetEvent As Boolean = False
        ' Walks from the newest point down to the target, the target included. A single Reset
        ' in that range makes event replay impossible because a Reset event carries no items,
        ' so the list is then rebuilt from the target's ListBackup.
        For Each _item As UndoPoint In Me._objUndoStack
            If _item.IsResetEventInHistory Then
                _booCheckResetEvent = True
            End If
            If _item Is _clsPoint Then
                Exit For
            End If
        Next

        'Prüfen, ob eine Historie mit ResetEvent vorliegt
        If _booCheckResetEvent Then
            'Der Check nach Reset() und die rücksetzung zum Original
            'kann nur für den ersten Durchlauf erfolgen, da erst danach die Liste wieder in den
            'Status vor dem Reset() versetzt wird.

            'Wiederherstellen des Objekts
            Dim _objPoint As UndoPoint
            ' Points are popped without replaying their events because the whole list is
            ' rebuilt below; items still receive the undo of each recursive point.
            Do While Me._objUndoStack.Count > 0
                'Undo Eintrag vom Stack abholen
                _objPoint = Me._objUndoStack.Pop
                'ListBackup wiederherstellen
                If _objPoint.Rekursiv Then
                    _objPoint.CallUndoToPointForBackupItems(_lisHandledInstances)
                End If
                'Wenn Originalzustand erreicht, Schleife verlassen
                If _objPoint Is _clsPoint Then
                    Exit Do
                End If
            Loop
            'Referenzen der Liste auf eigene Items entfernen
            Me.Items.Clear()
            ' Filling Items directly raises no per-item events; the single Reset at 483
            ' reports the whole rebuild.
            For Each _item As T In _clsPoint.ListBackup
                Me.Items.Add(_item)
            Next

            Me.OnCollectionChanged(New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
        Else
            'Wiederherstellen des Objekts
            Dim _clsPointOrg As UndoPoint
            ' Points are popped newest first and each History stack enumerates newest first,
            ' so events are undone in the reverse order of their occurrence.
            Do While Me._objUndoStack.Count > 0

                'Undo Eintrag vom Stack abholen
                _clsPointOrg = Me._objUndoStack.Pop

                'Änderungen im Original Zustand setzen
                For Each _cE As NotifyCollectionChangedEventArgs In _clsPointOrg.History
                    'Event auf Listenelemente anwenden
                    Me.UndoChangeEventOnListItems(_cE)
                Next

                'Information über UndoToPoint an Kinder weiterleiten
                If _clsPointOrg.Rekursiv Then
                    _clsPointOrg.CallUndoToPointForBackupItems(_lisHandledInstances)
                End If

                'Wenn Originalzustand erreicht, Schleife verlassen
                If _clsPointOrg Is _clsPoint Then
                    Exit Do
                End If
            Loop
        End If
        '#### /ShadowMember UndoToPoint ####

        'AddedItems herstellen
        Me._lisAddedItems.Clear()
        ' The tracking and undo lists are set to the target's snapshot instead of being
        ' derived from the replay.
        Me._lisAddedItems.AddRange(_clsPoint.AddedItems)
        Me._lisAddedItemsUndo.Clear()
        Me._lisAddedItemsUndo.AddRange(_clsPoint.AddedItemsUndo)

        'DeletedItems herstellen
        Me._lisDeletedItems.Clear()
        Me._lisDeletedItems.AddRange(_clsPoint.DeletedItems)
        Me._lisDeletedItemsUndo.Clear()
        Me._lisDeletedItemsUndo.AddRange(_clsPoint.DeletedItemsUndo)

        'Liste mit Änderungen erzeugen
        If Me._objUndoStack.Count > 0 Then
            ' The target point has been popped, so the next lower point is topmost again and
            ' its History resumes receiving events. With an empty stack, nothing is logged
            ' until a new point is created.
            Me._objCollectionChangelog = Me._objUndoStack.Peek.History
        End If
        Me._booSkipAddedDeletedItemsLogging = False

        'Positionsnummern neu durchnummerieren
        If Me.AutoManagePositionNumber Then
            ' Replay ran with the skip flag set, so no numbers were kept during it; all items
            ' are renumbered from index 0.
            Me.LaufendeNummerNeuZuweisen(0, 0, False)
        End If

        'Event für Abschluss der Zustandsrücksetzung auslösen
        RaiseEvent UndoOperationCalled(Me, New UndoOperationEventArgs(UndoOperationEventArgs.UndoOperationAction.UndoToPoint))
        Me.OnPropertyChanged("UndoPoints")
    End Sub

    ''' <summary>
    ''' Löscht den Zustände ab <paramref name="UndoPoint"/>
    ''' </summary>
    ''' <param name="UndoPoint">Wiederherstellungspunkt ab dem gelöscht werden soll</param>
    ''' <remarks></remarks>
    Public Sub ClearUndoToPoint(ByVal UndoPoint As IUndoableObject.IUndoPoint) Implements IUndoableObject.ClearUndoToPoint
        Dim _clsPoint As UndoPoint = Me.getUndoPointByGuid(UndoPoint.Guid)
        If _clsPoint Is Nothing Then
            Throw New ArgumentException("Der angegebene UndoPoint ist ungültig")
        End If

        Me.UndoPointManager.clearUndoToPoint(_clsPoint)

        ' Only items that still know the point are asked to clear it, so items added after it
        ' was created do not throw.
        If _clsPoint.Rekursiv Then
            For Each _item As T In Me
                If _item.IsUndoPointAvailable(_clsPoint) Then
                    _item.ClearUndoToPoint(_clsPoint)
                End If
            Next
        End If

        'Alle Punkte entfernen, die vor _clsPoint stehen
        Dim _objPopped As UndoPoint
        Do While Me._objUndoStack.Count > 0
            ' Pops down to and including the given point; points below it stay. The events of
            ' each popped point are carried over in their original order into the point below.
            _objPopped = Me._objUndoStack.Pop
            If Me._objUndoStack.Count > 0 Then
                For Each _cE As NotifyCollectionChangedEventArgs In _objPopped.History.Reverse()
                    Me._objUndoStack.Peek.History.Push(_cE)
                Next
            End If
            If Object.ReferenceEquals(_objPopped, _clsPoint) Then
                Exit Do
            End If
        Loop

        ' Logging resumes into the History of the point now on top.
        If Me._objUndoStack.Count > 0 Then
            Me._objCollectionChangelog = Me._objUndoStack.Peek.History
        End If

        'Event auslösen umd Undo-Status bekanntzugeben
        RaiseEvent UndoOperationCalled(Me, New UndoOperationEventArgs(UndoOperationEventArgs.UndoOperationAction.ClearUndoToPoint))

        'Undo-Stack aktualisieren
        OnPropertyChanged("UndoPoints")
    End Sub

    Public Sub ClearUndoPoints() Implements IUndoableObject.ClearUndoPoints
        If Me._objUndoStack.Count = 0 Then
            Return
        End If

        Me._objUndoStack.Clear()
        Me.UndoPointManager.clearUndoPoints()
        For Each _item As T In Me
            _item.ClearUndoPoints()
        Next

        ' Only the undo lists are reset; AddedItems and DeletedItems keep their content.
        Me._lisAddedItemsUndo.Clear()
        Me._lisDeletedItemsUndo.Clear()

        ' With no point left, nothing is logged until the next CreateUndoPoint.
        Me._objCollectionChangelog = Nothing

        'Event auslösen umd Undo-Status bekanntzugeben
        RaiseEvent UndoOperationCalled(Me, New UndoOperationEventArgs(UndoOperationEventArgs.UndoOperationAction.ClearUndoToFirstPoint))

        'Undo-Stack aktualisieren
        OnPropertyChanged("UndoPoints")
    End Sub

#Region "GetChangedValues"

    ''' <summary>
    ''' Gibt die geaenderten Werte seit dem zuletzt erstellten UndoPoint zurück
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetChangedValues() As IEnumerable(Of IChangedValue) Implements IUndoableObject.GetChangedValues
        If Me._objUndoStack.Count = 0 Then
            Throw New InvalidOperationException("Kein UndoPoint verfügbar")
        End If

        Dim _lisResult As New List(Of IChangedValue)
        ' Compares with the topmost point, that is the changes since the latest
        ' CreateUndoPoint or BeginEdit.
        AddChangedValues(Me._objUndoStack.Peek, _lisResult, Nothing)

        Return _lisResult
    End Function

    ''' <summary>
    ''' Fügt die geaenderten Werte seit <paramref name="UndoPoint"/> in die Liste <paramref name="ChangedValues"/> ein.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AddChangedValues(ByVal UndoPoint As IUndoableObject.IUndoPoint, ByVal ChangedValues As List(Of IChangedValue), ByVal PropertyPath As String) Implements IUndoableObject.AddChangedValues
        AddChangedValues(UndoPoint, ChangedValues, PropertyPath, Nothing)
    End Sub

    ''' <summary>
    ''' Fügt die geaenderten Werte seit <paramref name="UndoPoint"/> in die Liste <paramref name="ChangedValues"/> ein.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AddChangedValues(ByVal UndoPoint As IUndoableObject.IUndoPoint, ByVal ChangedValues As List(Of IChangedValue), ByVal PropertyPath As String, ByVal PropertyName As String) Implements IUndoableObject.AddChangedValues
        'Prüfen ob der UndoPoint sicher existiert
        Dim _clsPoint As UndoPoint = Me.getUndoPointByGuid(UndoPoint.Guid)
        If _clsPoint Is Nothing Then
            Throw New ArgumentException("Ungültiger UndoPoint")
        End If

        'Prüfen, ob ein Zurückgehen bis zu diesem UndoPoint möglich ist
        If Not IsUndoPointAvailable(_clsPoint) Then
            Throw New ArgumentException("Die Werte des angegebenen UndoPoint können nicht ermittelt werden.")
        End If

        'Property-Pfad bestimmen
        Dim _strPath As String = ChangedValue.Combine(PropertyPath, PropertyName)

        'Iterator für das Ermitteln der Werte
        Me.UndoPointManager.addChangedValues(_clsPoint, ChangedValues, _strPath)

        'Änderungen an der Anzahl der Elemente bestimmen
        Dim _intNewCount As Integer = _clsPoint.ListBackup.Count
        ' Count is reported on the list path itself. Example: 3 items at the point and 5 now
        ' give old value 3 and new value 5.
        Dim _intCountNow As Integer = Me.Count
        If _intNewCount <> _intCountNow Then
            ChangedValues.Add(New ChangedValue(_strPath, "Count", _intNewCount, _intCountNow))
        End If

        'Elemente, die bereits beim Erstellen des UndoPoints vorhanden waren
        Dim _lisExisting As IEnumerable(Of T) = Me.Where(Function(e) _clsPoint.ListBackup.Contains(e))

        'Indizes bestimmen, die sich verändert haben und verlängerte Pfade hinzufügen
        ChangedValues.AddRange(_lisExisting.
            Select(Function(e) New With {.Element = e, .intOldIndex = _clsPoint.ListBackup.IndexOf(e)}).
            Select(Function(e) New With {.Entry = e, .intNewIndex = Me.IndexOf(e.Element)}).
            Where(Function(b) b.Entry.intOldIndex <> b.intNewIndex).
            Select(Function(b) New ChangedValue(GetElementPath(_strPath, b.intNewIndex), "Index", b.Entry.intOldIndex, b.intNewIndex)))

        'Prüfen, ob eine Rekursion durchgeführt werden soll
        If _clsPoint.Rekursiv Then
            'Elemente iterieren
            For Each _lst As T In _lisExisting.Where(Function(e) e Is Nothing = False)
                ' Recursion reaches only items present both then and now, and their paths use
                ' the current index. _lisExisting is a deferred query that runs again at each
                ' use, and its membership test uses the default equality of T, unlike the
                ' reference comparisons in AddItem and Sort.
                _lst.AddChangedValues(_clsPoint, ChangedValues, GetElementPath(_strPath, Me.IndexOf(_lst)))
            Next
        End If

        'Hinzugefügte Werte einfügen
        ChangedValues.AddRange(Me.Where(Function(e) _clsPoint.ListBackup.Contains(e) = False).
            Select(Function(e) New ChangedValue(GetElementPath(_strPath, Me.IndexOf(e)), Nothing, e)))

        'Entfernte Werte einfügen
        ChangedValues.AddRange(_clsPoint.ListBackup.Where(Function(e) Me.Contains(e) = False).
            Select(Function(e) New ChangedValue(GetElementPath(_strPath, _clsPoint.ListBackup.IndexOf(e)), e, Nothing)))

        'Event auslösen umd Undo-Status bekanntzugeben
        RaiseEvent UndoOperationCalled(Me, New UndoOperationEventArgs(UndoOperationEventArgs.UndoOperationAction.GetChangedValues))
    End Sub

    ''' <summary>
    ''' Fügt zum Property-Pfad <paramref name="Path"/> der als Teil der Liste erkannten Eigenschaft eine zusätzlichen Pfad
    ''' mit dem Index der zugewiesenen Position in der Liste hinzu
    ''' </summary>
    ''' <param name="Path">Natürlicher Pfad, üblicherweise mit dem LogicalName initiiert</param>
    ''' <param name="Index">Index des Elements</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetElementPath(ByVal Path As String, ByVal Index As Integer) As String
        ' Example: Path "Orders" and Index 3 give "Orders(3)".
        Return [String].Format("{0}({1})", Path, Index)
    End Function

#End Region
#End Region

#Region "SkipAddedDeletedItems logging"
    Private _booSkipAddedDeletedItemsLogging As Boolean = False

    Private _lisClearBackup As List(Of T) = Nothing

    Private Sub ObjectList_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        If Not _booSkipAddedDeletedItemsLogging Then
            ' A Reset is only accepted directly after the shadowed Clear, which fills
            ' _lisClearBackup, because the Reset event carries no removed items. Shadows hides
            ' Clear only for calls made through the ObjectList type. A Clear through a
            ' base-typed reference arrives here with Nothing and throws.
            If e.Action = NotifyCollectionChangedAction.Reset And _lisClearBackup Is Nothing Then
                Throw New InvalidOperationException("Auslösen eines Reset-Events nur durch Shadowed Member Clear möglich")
            End If

            'Listen für Added- bzw. DeletedItems aktualisieren
            Select Case e.Action
                Case NotifyCollectionChangedAction.Add
                    Me.AddToAddedItems(e.NewItems)
                    If Me.AutoManagePositionNumber Then
                        ' Items from the inserted index onward shift down by one and need new
                        ' numbers.
                        LaufendeNummerNeuZuweisen(e.NewStartingIndex, 0, False)
                    End If
                Case NotifyCollectionChangedAction.Remove
                    Me.AddToDeletedItems(e.OldItems)
                    If Me.AutoManagePositionNumber Then
                        ' Items after the removed index moved up by one.
                        LaufendeNummerNeuZuweisen(e.OldStartingIndex, 0, False)
                    End If
                Case NotifyCollectionChangedAction.Replace
                    ' A replace keeps the index; the inserted item needs its number.
                    Me.AddToDeletedItems(e.OldItems)
                    Me.AddToAddedItems(e.NewItems)
                    If Me.AutoManagePositionNumber Then
                        LaufendeNummerNeuZuweisen(e.NewStartingIndex, 0, False)
                    End If
                Case NotifyCollectionChangedAction.Move
                    If Me.AutoManagePositionNumber Then
                        LaufendeNummerNeuZuweisen(e.NewStartingIndex, e.OldStartingIndex, True)
                    End If
                Case NotifyCollectionChangedAction.Reset
                    'Reset() auf List<T> wird durch Hiding gesetzt und hier abgefangen
                    Me.AddToDeletedItems(_lisClearBackup)
            End Select
        End If

        'Stack mit Änderungen an die Historie auslösen
        If Me._objCollectionChangelog IsNot Nothing Then
            ' This runs regardless of the skip flag; during undo the changelog itself is
            ' Nothing, so nothing is logged then.
            Me._objCollectionChangelog.Push(e)
        End If

        ' The backup is dropped after every event, so it only ever covers the Reset raised by
        ' the Clear that created it.
        _lisClearBackup = Nothing
    End Sub
#End Region

#Region "Event raised when Collection is cleard"
    Public Shadows Sub Clear() Implements IObjectList(Of T).Clear
        ' The items must be copied before MyBase.Clear, because afterwards neither the list
        ' nor the Reset event holds them; the handler records this copy as deleted.
        _lisClearBackup = New List(Of T)(Me)
        MyBase.Clear()
    End Sub
#End Region

#Region "Helpers"
    Private _objChangeTrackingNodeTemp As ChangeTrackingNode = Nothing
    Public Overloads Sub OnPropertyChanged(ByVal PropertyName As String)
        If PropertyName.Equals("UndoPoints") Then
            ' Drops the cached UndoPoints copy so the next read reflects the current stack.
            _objUndoStackReadOnly = Nothing
        End If
        MyBase.OnPropertyChanged(New PropertyChangedEventArgs(PropertyName))
    End Sub

#End Region

#Region "IChangeTrackingNode"

    Public ReadOnly Property ChangeTracking As IChangeTrackingNode Implements IChangeTracking.ChangeTracking
        Get
            ' Handlers are attached on first access only. AddToAddedItems reads ChangeTracking
            ' for every added or removed item, so the node exists after the first collection
            ' change.
            If _objChangeTrackingNodeTemp Is Nothing Then
                _objChangeTrackingNodeTemp = New ChangeTrackingNode(Me, DirectCast(Me, IEnumerable),
                                                                    DirectCast(Me, INotifyCollectionChanged))
                AddHandler Me.PropertyChanged, AddressOf IChangeTracking_HasPropertyChanged
                AddHandler _objChangeTrackingNodeTemp.InvokeChange, AddressOf ChangeTrackingNode_InvokeChange
                AddHandler _objChangeTrackingNodeTemp.InvokeClear, AddressOf ChangeTrackingNode_InvokeClear
            End If
            Return _objChangeTrackingNodeTemp
        End Get
    End Property

    ''' <summary>
    ''' Löst sich ein Change-Event im IChangeTrackingNode aus, wird die Änderung in die Instanz projiziert
    ''' </summary>
    ''' <param name="sender">Absender</param>
    ''' <param name="e">Event-Parameter</param>
    ''' <remarks></remarks>
    Private Sub ChangeTrackingNode_InvokeChange(sender As Object, e As InvokeChangeEventArgs)
        SetHasChanges(e.NewStatus)
    End Sub

#End Region

#Region "IChangeTracking"

    Public Event HasChangesChanged As EventHandler(Of EventArgs) Implements IChangeTracking.HasChangesChanged
    Private _booHasChanges As Boolean = False
    Public ReadOnly Property HasChanges As Boolean Implements IChangeTracking.HasChanges
        Get
            Return _booHasChanges
        End Get
    End Property

    Private Sub SetHasChanges(ByVal newValue As Boolean)
        ' Raising only on a real change, together with the HasChanges filter in
        ' IChangeTracking_HasPropertyChanged, stops the handler from re-entering itself.
        If _booHasChanges <> newValue Then
            _booHasChanges = newValue
            OnPropertyChanged("HasChanges")
            RaiseEvent HasChangesChanged(Me, New EventArgs)
        End If
    End Sub

    Private Sub IChangeTracking_HasPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' ObservableCollection also reports additions and removals as PropertyChanged for
        ' Count and Item[], so collection changes during tracking set HasChanges too.
        If ChangeTracking.IsTrackingInProgress Then
            'Nur auslösen, wenn es keine intern ausgelösten Events sind
            'wie z.B. "HasChanges" (stellt instanzweise sicher, dass das Event nur genau einmal ausgelöst wird,
            '                       um Endlosschleifen pro Instanz zu vermeiden)
            '      "UndoPoints" (wird bei der internen Listenpflege zurückgesetzt)
            If Not e.PropertyName.Equals("HasChanges") AndAlso Not e.PropertyName.Equals("UndoPoints") Then
                SetHasChanges(True)
            End If
        End If
    End Sub

    Private Sub ChangeTrackingNode_InvokeClear(sender As Object, e As EventArgs)
        'Nachverfolgung löschen
        _lisAddedItems.Clear()
        _lisDeletedItems.Clear()
    End Sub

#End Region

#Region "IObjectList(Of T)"
    Private Overloads Sub Add(ByVal item As T) Implements IObjectList(Of T).Add
        MyBase.Add(item)
    End Sub
    Public Overloads Sub AddRange(ByVal elements As IEnumerable(Of T)) Implements IObjectList(Of T).AddRange
        ' Each element is added separately with its own event, log entry and renumbering;
        ' passing Nothing for elements throws.
        For Each itm As T In elements
            Me.Add(itm)
        Next
    End Sub
    Private Overloads Function Contains(ByVal item As T) As Boolean Implements IObjectList(Of T).Contains
        Return MyBase.Contains(item)
    End Function
    Private Overloads Sub CopyTo(ByVal array() As T, ByVal arrayIndex As Integer) Implements IObjectList(Of T).CopyTo
        MyBase.CopyTo(array, arrayIndex)
    End Sub
    Private Overloads Function Remove(ByVal item As T) As Boolean Implements IObjectList(Of T).Remove
        Return MyBase.Remove(item)
    End Function
    Private Overloads Function IndexOf(ByVal item As T) As Integer Implements IObjectList(Of T).IndexOf
        Return MyBase.IndexOf(item)
    End Function
    Private Overloads Sub Insert(ByVal index As Integer, ByVal item As T) Implements IObjectList(Of T).Insert
        MyBase.Insert(index, item)
    End Sub
    Private Overloads Sub Move(ByVal oldIndex As Integer, ByVal newIndex As Integer) Implements IObjectList(Of T).Move
        MyBase.Move(oldIndex, newIndex)
    End Sub
    Private Overloads Sub RemoveAt(ByVal index As Integer) Implements IObjectList(Of T).RemoveAt
        MyBase.RemoveAt(index)
    End Sub
#End Region

#Region "IValidation"
    Public Overloads Function GetValidationErrors() As IEnumerable(Of ValidationResult) Implements IValidation.GetValidationErrors
        Dim _result As New List(Of ValidationResult)
        For Each itm As IObjectBase In Me
            _result.AddRange(itm.GetValidationErrors)
        Next

        Return _result
    End Function

    Public Overloads Function HasValidationErrors() As Boolean Implements IValidation.HasValidationErrors
        ' Builds the full error list of all items just to test whether it is empty.
        Return Me.GetValidationErrors.Count > 0
    End Function

    Public Overloads Sub ValidateObject() Implements IValidation.ValidateObject
        For Each itm As IObjectBase In Me
            itm.ValidateObject()
        Next

    End Sub
#End Region

#Region "IObjectBase"
    Private _objValidationContext As Object = Nothing
    <Browsable(False)>
    <ChangeTracking(Mode.None)>
    <Undoable(Mode.None)>
    Public Property ValidationContext As Object Implements IValidation.ValidationContext
        Get
            Return _objValidationContext
        End Get
        Set(value As Object)
            _objValidationContext = value
            OnPropertyChanged("ValidationContext")
        End Set
    End Property
#End Region

#Region "PositionsNummern"

    ''' <summary>
    ''' Verschiebt <paramref name="item"/> hinter <paramref name="afterItem"/>.
    ''' </summary>
    ''' <param name="item">Das zu verschiebende Element</param>
    ''' <param name="afterItem">Das Element, hinter welches die Position verschoben werden soll</param>
    ''' <remarks></remarks>
    Public Sub MoveAfter(ByVal item As T, ByVal afterItem As T) Implements IMoveMethods(Of T).MoveAfter
        VerschiebePosition(item, afterItem, False)
    End Sub

    ''' <summary>
    ''' Verschiebt <paramref name="item"/> vor <paramref name="beforeItem"/>.
    ''' </summary>
    ''' <param name="item">Das zu verschiebende Element</param>
    ''' <param name="beforeItem">Das Element, vor welches die Position verschoben werden soll</param>
    ''' <remarks></remarks>
    Public Sub MoveBefore(ByVal item As T, ByVal beforeItem As T) Implements IMoveMethods(Of T).MoveBefore
        VerschiebePosition(item, beforeItem, True)
    End Sub

    ''' <summary>
    ''' Verschiebt <paramref name="item"/> eine Position nach unten.
    ''' </summary>
    ''' <param name="item">Das zu verschiebende Element</param>
    ''' <remarks>Ist <paramref name="item"/> bereits das letzte Element der Liste passiert nichts.</remarks>
    Public Sub MoveDown(ByVal item As T) Implements IMoveMethods(Of T).MoveDown
        ' Last throws on an empty list.
        If Me.IndexOf(item) <> Me.IndexOf(Me.Last) Then
            ' The neighbour is found by index, so the move always passes exactly one element.
            Dim _clsPlatzhalter As T = Me.First(Function(p) Me.IndexOf(p) = Me.IndexOf(item) + 1)
            MoveAfter(item, _clsPlatzhalter)
        End If
    End Sub

    ''' <summary>
    ''' Verschiebt <paramref name="item"/> eine Position nach oben.
    ''' </summary>
    ''' <param name="item">Das zu verschiebende Element</param>
    ''' <remarks>Ist <paramref name="item"/> bereits das erste Element der Liste passiert nichts.</remarks>
    Public Sub MoveUp(ByVal item As T) Implements IMoveMethods(Of T).MoveUp
        If Me.IndexOf(item) <> Me.IndexOf(Me.First) Then
            Dim _clsPlatzhalter As T = Me.First(Function(p) Me.IndexOf(p) = Me.IndexOf(item) - 1)
            MoveBefore(item, _clsPlatzhalter)
        End If
    End Sub

    ''' <summary>
    ''' Gibt an ob eine Liste von PositionsObjekten zwingend
    ''' Positionsnummern beinhalten muss
    ''' </summary>
    ''' <remarks></remarks>
    Private _booAutoManagePositionNumber As Boolean = False
    Public Property AutoManagePositionNumber As Boolean
        Get
            Return _booAutoManagePositionNumber
        End Get
        Set(value As Boolean)
            ' Only types implementing IPositionDataObjectBase may enable this; enabling does
            ' not renumber the current items.
            If value AndAlso Not GetType(IPositionDataObjectBase).IsAssignableFrom(GetType(T)) Then
                Throw New ArgumentException([String].Format("AutoManagePositionNumber kann für Typ {0} nicht aktiviert werden.", GetType(T).FullName))
            End If

            If _booAutoManagePositionNumber <> value Then
                _booAutoManagePositionNumber = value
                OnPropertyChanged("AutoManagePositionNumber")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Verschiebt ein PositionsObjekt
    ''' </summary>
    ''' <param name="MovePosition">Das zu verschiebende PositionsObjekt</param>
    ''' <param name="TargetPosition">Die Zielposition des PositionsObjekts</param>
    ''' <param name="Before">Gibt an, ob die PositionsObjekts vor der Zielposition eingefügt werden soll, TRUE = Vor der Zielposition
    ''' FALSE = Verschiebe hinter die Zielposition.</param>
    ''' <remarks></remarks>
    Private Sub VerschiebePosition(ByVal MovePosition As T, ByVal TargetPosition As T, ByVal Before As Boolean)
        ' Both indexes are taken before the move. Example with [A, B, C, D]: MoveBefore(A, C)
        ' moves index 0 to 1 and gives [B, A, C, D]. MoveAfter(D, A) moves index 3 to 1 and
        ' gives [A, D, B, C].
        Dim _intAlt As Integer = Me.IndexOf(MovePosition)
        Dim _intNeu As Integer = Me.IndexOf(TargetPosition)

        'TargetPosition vor Move-Position, Inhalt soll aber vor Target-Position werden
        If _intAlt < _intNeu And Before Then
            ' When moving down, removing the item shifts the target up by one, so the slot
            ' before the target is one less.
            _intNeu = Me.IndexOf(TargetPosition) - 1
        End If

        'TargetPosition unter Move-Position, Inhalt soll aber unter Target-Position werden
        If _intAlt > _intNeu And Not Before Then
            ' When moving up, the item would land on the target's index, so one more places it
            ' after the target.
            _intNeu = Me.IndexOf(TargetPosition) + 1
        End If

        Me.Move(_intAlt, _intNeu)
    End Sub

    ''' <summary>
    ''' Ordnet den Elementen ab <paramref name="StartIndex"/> eine neue fortlaufende Nummer zu
    ''' </summary>
    ''' <param name="StartIndex">Listen-Index des ersten zu bearbeitenden Elements</param>
    ''' <param name="SecondIndex">-</param>
    ''' <param name="MoveAction">Gibt an, ob die Positionsnummern für die Aktionen Add / Remove (-> False) oder für Move (-> True) gepflegt werden sollen.
    ''' Je nach Aktion sind die Beteiligten Elemente an der Positionsänderung unterschiedlich.</param>
    ''' <remarks></remarks>
    Private Sub LaufendeNummerNeuZuweisen(ByVal StartIndex As Integer, ByVal SecondIndex As Integer, ByVal MoveAction As Boolean)
        Dim _objPositionElements As New List(Of T)
        ' Add and Remove renumber everything from StartIndex on; SecondIndex is only used for
        ' moves. Example: after removing index 1 from five items, the items now at indexes 1
        ' to 3 get 2, 3 and 4.
        If Not MoveAction Then
            'Für alle Elemente ab StartIndex PositionsNummer neu zuweisen
            _objPositionElements.AddRange(Me.Where(Function([obj]) Me.IndexOf([obj]) >= StartIndex))
        Else
            Dim _intIndexFrom As Integer = 0
            Dim _intIndexTo As Integer = 0

            'Prüfen, ob das Element vor oder hinter die Ausgangsposition verschoben wird
            If StartIndex > SecondIndex Then
                'Das Element wird nach oben verschoben
                _intIndexFrom = SecondIndex
                ' Example: Move(4, 1) reports new index 1 and old index 4, so indexes 1 to 4
                ' get numbers 2 to 5.
                _intIndexTo = StartIndex
            ElseIf StartIndex < SecondIndex Then
                'Das Element wird nach unten verschoben
                _intIndexFrom = StartIndex
                _intIndexTo = SecondIndex
            Else
                ' Equal indexes throw while position numbers are managed. MoveBefore or
                ' MoveAfter can produce this: in [A, B], MoveBefore(A, B) computes Move(0, 0),
                ' and so does using an item as its own target.
                Throw New ObjektVerschiebenNichtMoeglichException
            End If
            'Für alle Elemente zwischen Ausgangs- und Zielposition PositionsNummer neu zuweisen
            _objPositionElements.AddRange(Me.Where(Function([obj]) Me.IndexOf([obj]) >= _intIndexFrom AndAlso
                                                                    Not Me.IndexOf([obj]) > _intIndexTo))

        End If

        For Each item As T In _objPositionElements
            ' Numbers are the index plus 1. The cast requires T to derive from
            ' PositionDataObjectBase.
            CType(CObj(item), PositionDataObjectBase).PositionNumberZuweisen(Me.IndexOf(item) + 1)
        Next
    End Sub

    ''' <summary>
    ''' Raised when a move reports the same old and new index while position numbers are
    ''' managed.
    ''' </summary>
    Public Class ObjektVerschiebenNichtMoeglichException
        Inherits System.Exception

        Public Sub New()
            MyBase.New("Verschieben nicht möglich.")
        End Sub

    End Class
#End Region

#Region "UndoPoint"
    ''' <summary>
    ''' Zustandsinformationen
    ''' </summary>
    ''' <remarks></remarks>
    Private Class UndoPoint
        Implements IUndoableObject.IUndoPoint

        Private _objLinkedPoint As IUndoableObject.IUndoPoint
        Private _objGuid As Guid
        Private _objHistory As Stack(Of NotifyCollectionChangedEventArgs)
        Private _objListBackup As ReadOnlyCollection(Of T)
        Private _objListAddedItems As ReadOnlyCollection(Of T)
        Private _objListAddedItemsUndo As ReadOnlyCollection(Of T)
        Private _objListDeletedItems As ReadOnlyCollection(Of T)
        Private _objListDeletedItemsUndo As ReadOnlyCollection(Of T)

        Public Sub New(ByVal LinkedPoint As IUndoableObject.IUndoPoint, ByVal History As Stack(Of NotifyCollectionChangedEventArgs), ByVal ListBackup As IList(Of T), ByVal ListAddedItems As IList(Of T), ByVal ListAddedItemsUndo As IList(Of T), ByVal ListDeletedItems As IList(Of T), ByVal ListDeletedItemsUndo As IList(Of T))
            Me._objLinkedPoint = LinkedPoint
            ' The Guid is taken from the linked point, so getUndoPointByGuid finds this
            ' wrapper when given the point the manager or another object created.
            Me._objGuid = Me._objLinkedPoint.Guid
            ' History is the live changelog stack, not a copy; it keeps growing while this
            ' point is topmost.
            Me._objHistory = History
            ' ReadOnlyCollection wraps the passed lists without copying; the caller passes
            ' fresh copies, so the snapshots stay fixed.
            Me._objListBackup = New ReadOnlyCollection(Of T)(ListBackup)
            Me._objListAddedItems = New ReadOnlyCollection(Of T)(ListAddedItems)
            Me._objListAddedItemsUndo = New ReadOnlyCollection(Of T)(ListAddedItemsUndo)
            Me._objListDeletedItems = New ReadOnlyCollection(Of T)(ListDeletedItems)
            Me._objListDeletedItemsUndo = New ReadOnlyCollection(Of T)(ListDeletedItemsUndo)
        End Sub

        ''' <summary>
        ''' Eindeutige ID des Wiederherstellungspunkts
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Guid As Guid Implements IUndoableObject.IUndoPoint.Guid
            Get
                Return Me._objGuid
            End Get
        End Property

        ''' <summary>
        ''' Name des Wiederherstellungspunkts. Kann der ID entsprechen.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Name As String Implements IUndoableObject.IUndoPoint.Name
            Get
                Return Me._objLinkedPoint.Name
            End Get
        End Property

        ''' <summary>
        ''' Gibt an ob der Wiederherstellungspunkt das rekursive Verhalten enthält
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Rekursiv As Boolean Implements IUndoableObject.IUndoPoint.Rekursiv
            Get
                Return Me._objLinkedPoint.Rekursiv
            End Get
        End Property

        ''' <summary>
        ''' Gibt die Liste der Objekte an, die auf diesen UndoPoint reagieren
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property UndoableObjects As ReadOnlyCollection(Of IUndoableObject) Implements IUndoableObject.IUndoPoint.UndoableObjects
            Get
                Return Me._objLinkedPoint.UndoableObjects
            End Get
        End Property

        ''' <summary>
        ''' Liste mit den seither vorgenommenen Änderungen
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property History() As Stack(Of NotifyCollectionChangedEventArgs)
            Get
                Return Me._objHistory
            End Get
        End Property

        ''' <summary>
        ''' ListBackup mit Elementen seit der Erstellung des UndoPoints
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property ListBackup() As ReadOnlyCollection(Of T)
            Get
                Return Me._objListBackup
            End Get
        End Property

        ''' <summary>
        ''' Hinzugefügte Elemente seit der Zustandsänderung
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property AddedItems() As ReadOnlyCollection(Of T)
            Get
                Return Me._objListAddedItems
            End Get
        End Property

        ''' <summary>
        ''' Hinzugefügte Elemente seit der Zustandsänderung
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property AddedItemsUndo() As ReadOnlyCollection(Of T)
            Get
                Return Me._objListAddedItemsUndo
            End Get
        End Property

        ''' <summary>
        ''' Gelöschte Elemente
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property DeletedItems As ReadOnlyCollection(Of T)
            Get
                Return Me._objListDeletedItems
            End Get
        End Property

        ''' <summary>
        ''' Gelöschte Elemente
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property DeletedItemsUndo As ReadOnlyCollection(Of T)
            Get
                Return Me._objListDeletedItemsUndo
            End Get
        End Property

        ''' <summary>
        ''' Gibt an ob ein UndoReset-Event in der Historie enthalten ist
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function IsResetEventInHistory() As Boolean
            ' A Reset anywhere in this History rules out event replay down to this point.
            For Each _item In _objHistory
                If _item.Action = NotifyCollectionChangedAction.Reset Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Ruft für alle Elemente die UndoToPoint-Methode auf um auch für die darunter liegenden Objekte
        ''' die Undo-Funktionalität sicherzustellen
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub CallUndoToPointForBackupItems(ByVal exclude As HashSet(Of IUndoableObject))
            ' The HashSet uses the default equality of T and drops duplicates, so each item is
            ' reset once. Items removed since the point are included because they come from
            ' ListBackup; items added since are not reached.
            Dim _lis As New HashSet(Of T)(Me._objListBackup)

            For Each _obj As T In _lis
                If Not exclude.Contains(CType(_obj, IUndoableObject)) Then
                    _obj.UndoToPoint(_objLinkedPoint)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Ruft für alle Elemente die IsUndoPointAvailable-Methode auf.
        ''' </summary>
        ''' <remarks></remarks>
        Public Function CallIsUndoPointAvailableForBackupItems() As Boolean
            Dim _lis As New HashSet(Of T)(Me._objListBackup)
            For Each _obj As T In _lis
                ' An empty ListBackup yields True.
                If Not _obj.IsUndoPointAvailable(Me._objLinkedPoint) Then
                    Return False
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' Fügt bei Benötigung einen Wert dem UndoPoint hinzu. Wird von dieser Liste nicht unterstützt.
        ''' </summary>
        ''' <param name="Key">ID des Werts (eindeutig)</param>
        ''' <param name="Value">Wert</param>
        ''' <remarks></remarks>
        Public Sub AddValue(ByVal Key As String, ByVal Value As Object) Implements IUndoableObject.IUndoPoint.AddValue
            ' This point stores no per-key values; all value members throw
            ' NotSupportedException.
            Throw New NotSupportedException
        End Sub

        ''' <summary>
        ''' Gibt einen zum UndoPoint hinzugefügten Wert zurück. Wird von dieser Liste nicht unterstützt.
        ''' </summary>
        ''' <typeparam name="Ty">Generischer Typ der sicherzustellen ist</typeparam>
        ''' <param name="Key">ID des Werts (eindeutig)</param>
        ''' <remarks></remarks>
        Public Function GetValue(Of Ty)(ByVal Key As String) As Ty Implements IUndoableObject.IUndoPoint.GetValue
            Throw New NotSupportedException
        End Function

        Public Sub AddChangedValue(Of Ty)(ByVal Key As String, ByVal Value As Ty, ByVal ChangedValues As List(Of IChangedValue), ByVal PropertyPath As String, ByVal PropertyName As String) Implements IUndoableObject.IUndoPoint.AddChangedValue
            Throw New NotSupportedException
        End Sub


        Public Function GetPropertyValue(Of Ty)(PropertyName As String) As Ty Implements IUndoableObject.IUndoPoint.GetPropertyValue
            Throw New NotSupportedException()
        End Function

    End Class


#End Region

End Class
