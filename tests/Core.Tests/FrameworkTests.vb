''' <summary>
''' Checks, with xUnit facts, how the data-object framework behaves on a Kunde with a Kontakte list
''' and on a Beleg: change notification, change tracking through HasChanges, edit sessions with
''' BeginEdit, EndEdit and CancelEdit, and undo points. Further facts cover the German validation
''' messages, validation of an ObjectCollection, added and deleted list items, selection and
''' exclusion in MehrfachZuordnungCollection, and the set-once rules for the key and the creation
''' date. Each fact builds its own objects, most of them through NeuerKunde, so no state passes from
''' one fact to the next.
''' </summary>
Public Class FrameworkTests

    ''' <summary>
    ''' Gives a Kunde named Muster with one Kontakt named Anna; the CancelEdit and undo facts expect
    ''' to return to exactly this state.
    ''' </summary>
    Private Shared Function NeuerKunde() As Kunde
        Dim k As New Kunde With {.Name = "Muster"}
        k.Kontakte.Add(New Kontakt With {.Name = "Anna"})
        Return k
    End Function

    <Fact>
    Public Sub PropertyChange_RaisedOnlyWhenValueChanges()
        Dim k As New Kunde
        Dim names As New List(Of String)
        AddHandler k.PropertyChanged, Sub(s, e) names.Add(e.PropertyName)
        k.Name = "A"
        ' Setting the same value a second time must raise nothing, so the list holds Name only
        ' once.
        k.Name = "A"
        Assert.Equal({"Name"}, names)
    End Sub

    <Fact>
    Public Sub ChangeTracking_PropertyAndListItem_ShowInHasChanges()
        Dim k = NeuerKunde()
        ' HasChanges starts false although the object was filled before BeginTracking, so only
        ' later edits count.
        k.ChangeTracking.BeginTracking()
        Assert.False(k.HasChanges)
        ' A change inside a list element counts as a change of the Kunde that owns the list.
        k.Kontakte(0).Name = "Berta"
        Assert.True(k.HasChanges)
        ' ApplyChanges makes the current state the new baseline, so only the later change of
        ' Rabatt shows again.
        k.ChangeTracking.ApplyChanges()
        Assert.False(k.HasChanges)
        k.Rabatt = 5
        Assert.True(k.HasChanges)
    End Sub

    <Fact>
    Public Sub CancelEdit_UndoesValuesListsAndChildren()
        Dim k = NeuerKunde()
        k.BeginEdit()
        Assert.True(k.EditInProgress)
        k.Name = "Neu"
        k.Kontakte(0).Name = "Berta"
        ' The edit session covers a plain value, a child object and list membership, and
        ' CancelEdit must reverse all three.
        k.Kontakte.Add(New Kontakt With {.Name = "Carl"})
        Assert.True(k.HasChanges)
        k.CancelEdit()
        Assert.Equal("Muster", k.Name)
        Assert.Equal("Anna", k.Kontakte(0).Name)
        Assert.Equal(1, k.Kontakte.Count)
        Assert.False(k.HasChanges)
        Assert.False(k.EditInProgress)
    End Sub

    <Fact>
    Public Sub EndEdit_KeepsValuesAsChanges()
        Dim k = NeuerKunde()
        k.BeginEdit()
        k.Name = "Neu"
        ' EndEdit keeps the new value and leaves no undo point behind.
        k.EndEdit()
        Assert.Equal("Neu", k.Name)
        Assert.False(k.EditInProgress)
        Assert.Empty(k.UndoPoints)
    End Sub

    <Fact>
    Public Sub BeginEdit_Twice_Throws()
        Dim k As New Kunde
        k.BeginEdit()
        ' Edit sessions don't nest, so a second BeginEdit while one is open must throw.
        Assert.Throws(Of InvalidOperationException)(Sub() k.BeginEdit())
    End Sub

    <Fact>
    Public Sub UndoPoints_UndoToEarlierPoint()
        Dim k = NeuerKunde()
        Dim p1 = k.CreateUndoPoint("1")
        k.Name = "Zwei"
        Dim p2 = k.CreateUndoPoint("2")
        k.Name = "Drei"
        Assert.Equal(2, k.UndoPoints.Count)
        ' Undoing to p2 restores the value from when p2 was made, "Zwei". Going further back to p1
        ' gives "Muster" and drops p2, which was made after p1.
        k.UndoToPoint(p2)
        Assert.Equal("Zwei", k.Name)
        k.UndoToPoint(p1)
        Assert.Equal("Muster", k.Name)
        Assert.False(k.IsUndoPointAvailable(p2))
    End Sub

    <Fact>
    Public Sub GetChangedValues_ListsEachChangeOnce()
        Dim k = NeuerKunde()
        ' An unnamed undo point starts the recording. After it the Name change, the list's Count
        ' and its new element must each appear once.
        k.CreateUndoPoint()
        k.Name = "Neu"
        k.Kontakte.Add(New Kontakt With {.Name = "Carl"})
        Dim changes = k.GetChangedValues().ToList()
        Assert.Single(changes.Where(Function(c) c.PropertyPath.EndsWith("Name") AndAlso Equals(c.NewValue, "Neu")))
        ' The Name change is expected first, followed by the list's Count and its new element at
        ' index 1. Asked of the Kunde, those paths carry the prefix Kontakte; asked of the list
        ' itself, they don't.
        Assert.Equal({"Kontakte.ElementSource.Count", "Kontakte.ElementSource(1)"}, changes.Skip(1).Select(Function(c) c.PropertyPath))
        Assert.Equal({"ElementSource.Count", "ElementSource(1)"}, k.Kontakte.GetChangedValues().Select(Function(c) c.PropertyPath))
    End Sub

    <Fact>
    Public Sub Validation_GermanMessages()
        ' Name is unset and Rabatt 60 lies outside 0 to 50, so both messages must appear. The
        ' 19-character name set after that breaks the 10-character limit.
        Dim k As New Kunde With {.Rabatt = 60}
        Dim messages = k.GetValidationErrors().Select(Function(r) r.ErrorMessage).ToList()
        Assert.Contains("'Name' ist ein Pflichtfeld.", messages)
        Assert.Contains("In 'Rabatt' sind nur Werte von 0 bis 50 gültig.", messages)
        k.Name = "Viel zu langer Name"
        Assert.Contains("In 'Name' dürfen maximal 10 Zeichen eingegeben werden.", k.GetValidationErrors().Select(Function(r) r.ErrorMessage))
        ' The IDataErrorInfo indexer must give the same message for the single property Name.
        Assert.Equal("In 'Name' dürfen maximal 10 Zeichen eingegeben werden.", DirectCast(k, IDataErrorInfo).Item("Name"))
    End Sub

    <Fact>
    Public Sub ValidateObject_ThrowsForInvalidChild()
        Dim k = NeuerKunde()
        ' The filled Kunde passes, so the collection must throw the message of its unnamed second
        ' Kunde and then report validation errors.
        k.ValidateObject()
        Dim kunden As New ObjectCollection(Of Kunde)({k, New Kunde})
        Dim ex = Assert.Throws(Of ValidationException)(Sub() kunden.ValidateObject())
        Assert.Equal("'Name' ist ein Pflichtfeld.", ex.Message)
        Assert.True(kunden.HasValidationErrors)
    End Sub

    <Fact>
    Public Sub ObjectList_AddedAndDeletedItems()
        Dim k = NeuerKunde()
        Dim anna = k.Kontakte(0)
        k.ChangeTracking.BeginTracking()
        Dim carl As New Kontakt With {.Name = "Carl"}
        k.Kontakte.Add(carl)
        k.Kontakte.Remove(anna)
        ' After BeginTracking the list reports the added and the removed element separately, and
        ' either one makes the owner changed.
        Assert.Equal({carl}, k.Kontakte.AddedItems)
        Assert.Equal({anna}, k.Kontakte.DeletedItems)
        Assert.True(k.HasChanges)
    End Sub

    <Fact>
    Public Sub MehrfachZuordnung_SelectionChangesCollectionAndHeader()
        Dim a As New Kontakt With {.Name = "A"}, b As New Kontakt With {.Name = "B"}, c As New Kontakt With {.Name = "C"}
        Dim selected As New List(Of Kontakt) From {a}
        Dim auswahl As New MehrfachZuordnungCollection(Of Kontakt)({a, b, c}, selected)
        Dim events As New List(Of SelektionChangedEventArgs(Of Kontakt))
        AddHandler auswahl.SelektionChanged, Sub(s, e) events.Add(e)
        ' a starts selected because it is in the list passed in. Selecting c writes into that same
        ' list, builds the header "A, C" and raises one event for c.
        Assert.True(auswahl.Elements(0).Selektiert)
        auswahl.Elements(2).Selektiert = True
        Assert.Equal({a, c}, selected)
        Assert.Equal("A, C", auswahl.HeaderInfo)
        Assert.Same(c, events.Single().Item)
        Assert.True(events.Single().Selektiert)
        ' ClearSelektion empties the caller's list, and the header becomes an empty string.
        auswahl.ClearSelektion()
        Assert.Empty(selected)
        Assert.Equal(String.Empty, auswahl.HeaderInfo)
    End Sub

    <Fact>
    Public Sub MehrfachZuordnung_ExcludeAddsToExcludedItems()
        Dim a As New Kontakt With {.Name = "A"}
        Dim excluded As New List(Of Kontakt)
        Dim auswahl As New MehrfachZuordnungCollection(Of Kontakt)({a}, New List(Of Kontakt), excluded)
        ' Exkludiert writes into the third list passed in, and the element's text here is the
        ' Kontakt's name.
        auswahl.Elements(0).Exkludiert = True
        Assert.Equal({a}, excluded)
        Assert.Equal("A", auswahl.Elements(0).ToString())
    End Sub

    <Fact>
    Public Sub ChangeTrackingModeNone_PropertyLeavesHasChangesFalse()
        Dim k = NeuerKunde()
        k.ChangeTracking.BeginTracking()
        ' Notiz is expected to be left out of change tracking, so changing it keeps HasChanges
        ' false.
        k.Notiz = "nur Notiz"
        Assert.False(k.HasChanges)
    End Sub

    <Fact>
    Public Sub DataObjectBase_KeyAndCreatedDateAreSetOnce()
        Dim b As New Beleg With {.ID = 7}
        ' The ID can be set only once, so a different value must throw.
        Assert.Throws(Of DataObjectBase.PrimaryKeyNotChangeableException)(Sub() b.ID = 8)
        Dim d As New Date(2024, 3, 5, 10, 0, 0)
        b.CreatedDate = d
        ' A date 900 ms later, within the same second, is accepted but keeps the stored value. Two
        ' seconds off throws, and so does a LastModifiedDate two seconds before creation.
        b.CreatedDate = d.AddMilliseconds(900)
        Assert.Equal(d, b.CreatedDate)
        Assert.Throws(Of ArgumentException)(Sub() b.CreatedDate = d.AddSeconds(2))
        Assert.Throws(Of ArgumentException)(Sub() b.LastModifiedDate = d.AddSeconds(-2))
    End Sub

    <Fact>
    Public Sub UndoToPoint_AfterEndEdit_UndoesTheEditsListChanges()
        Dim k = NeuerKunde()
        Dim p1 = k.CreateUndoPoint("1")
        ' p1 is made before the edit session, so undoing to p1 after EndEdit must also remove
        ' Carl, who was added inside the session.
        k.BeginEdit()
        k.Kontakte.Add(New Kontakt With {.Name = "Carl"})
        k.EndEdit()
        k.UndoToPoint(p1)
        Assert.Equal({"Anna"}, k.Kontakte.Select(Function(c) c.Name))
    End Sub

    <Fact>
    Public Sub MapDataObjectBaseProperties_FailedMapping_KeepsChangeNotifications()
        Dim b As New Beleg With {.ID = 7}
        ' Mapping a Beleg with another ID onto b fails. b must still raise PropertyChanged
        ' afterwards, so the failed mapping must not leave notifications off.
        Assert.Throws(Of DataObjectBase.PrimaryKeyNotChangeableException)(Sub() DataObjectBase.MapDataObjectBaseProperties(b, New Beleg With {.ID = 8}))
        Dim names As New List(Of String)
        AddHandler b.PropertyChanged, Sub(s, e) names.Add(e.PropertyName)
        b.CreatedBy = 3
        Assert.Contains("CreatedBy", names)
    End Sub
End Class
