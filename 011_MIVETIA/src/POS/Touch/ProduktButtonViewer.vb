' Pages a list of product buttons into a grid whose cell size comes from the available area and a
' chosen button size, keeping one cell on each page for a navigation button. The full list lives
' in _objProduktButtons and is exposed read-only. UpdateCurrentPage rebuilds the visible slice
' into ProduktButtonsCurrentPage and ends by rebuilding the page selector items. SetActualSize and
' SetButtonSize recompute the cell size, then OnSizeChanged recomputes PageCount, returns to page
' 1 and refreshes the page. Gaps in PositionIndex are filled with placeholders: "undefiniert" None
' buttons in admin mode and empty Platzhalter buttons otherwise. In admin mode paging can go past
' the last stored button so new buttons can be defined there.
Imports MIVETIA.POS.Touch.EinstellungenKassa

Namespace POS.Touch
    Public Class ProduktButtonViewer
        Inherits ObjectBase
        Implements IProduktButtonViewer

        Const _strTextUndefiniert As String = "undefiniert"
        ''' <summary>
        ''' True only while the SelectedPageNavigation setter runs, so the page rebuild it triggers
        ''' does not replace the item the user picked.
        ''' </summary>
        Dim _onPageNavigationSelected As Boolean = False

        Dim _objEinstellungenKassa As IEinstellungenKassa = Nothing

        Dim _booAdminModus As Boolean = False
        Dim _intActualHeight As Integer = 0
        Dim _intActualWidth As Integer = 0
        Dim _intButtonHeight As Integer = 0
        Dim _intButtonWidth As Integer = 0
        Dim _intPageNumber As Integer = 1
        Dim _intPageCount As Integer = 1
        ''' <summary>
        ''' The full button list in list order, including stored placeholders; ProduktButtons wraps
        ''' this same list, so changes here show through it.
        ''' </summary>
        Dim _objProduktButtons As List(Of IProduktButton) = New List(Of IProduktButton)
        Dim _objProduktButtonsReadOnly As ObjectModel.ReadOnlyCollection(Of IProduktButton) = New ObjectModel.ReadOnlyCollection(Of IProduktButton)(_objProduktButtons)
        Dim _objProduktButtonsCurrentPage As ObjectModel.ObservableCollection(Of IProduktButton) = New ObjectModel.ObservableCollection(Of IProduktButton)
        Dim _objPageNavigationItems As ObjectModel.ObservableCollection(Of IProduktButtonPageNavigation) = New ObjectModel.ObservableCollection(Of IProduktButtonPageNavigation)
        Dim _objPageNavigationItemsReadonly As ObjectModel.ReadOnlyObservableCollection(Of IProduktButtonPageNavigation) = New ObjectModel.ReadOnlyObservableCollection(Of IProduktButtonPageNavigation)(_objPageNavigationItems)
        Dim _objSelectedPageNavigation As IProduktButtonPageNavigation = Nothing
        Dim _ButtonSizeType As ButtonSizeType
        Dim _intFontSize As Integer = 12
        ''' <summary>
        ''' Starts True and is cleared only at the end of SetActualSize, so the viewer reports busy
        ''' until it has been given its area once.
        ''' </summary>
        Dim _booIsBusy As Boolean = True

        ''' <summary>
        ''' SetButtonSize runs before any area is known, so with width and height still 0 it falls
        ''' back to the nominal pixel size of the chosen type. The settings object is stored
        ''' afterwards; only AddProduktButtons reads it.
        ''' </summary>
        Sub New(ButtonSize As ButtonSizeType, EinstellungenKassa As IEinstellungenKassa)
            SetButtonSize(ButtonSize)

            _objEinstellungenKassa = EinstellungenKassa
        End Sub

        Public Property AdminModus As Boolean Implements IProduktButtonViewer.AdminModus
            Get
                Return _booAdminModus
            End Get
            Set(value As Boolean)
                If _booAdminModus <> value Then
                    _booAdminModus = value
                    OnPropertyChanged(NameOf(AdminModus))
                    ' Stored placeholders are switched to the new mode first, then the page is
                    ' rebuilt so the unstored padding slots are created again in the matching
                    ' form.
                    CheckUndefinierteButtons()
                    UpdateCurrentPage()
                End If
            End Set
        End Property

        Public ReadOnly Property ActualHeight As Integer Implements IProduktButtonViewer.ActualHeight
            Get
                Return _intActualHeight
            End Get
        End Property

        Public ReadOnly Property ActualWidth As Integer Implements IProduktButtonViewer.ActualWidth
            Get
                Return _intActualWidth
            End Get
        End Property

        Public ReadOnly Property ButtonHeight As Integer Implements IProduktButtonViewer.ButtonHeight
            Get
                Return _intButtonHeight
            End Get
        End Property

        Public ReadOnly Property ButtonWidth As Integer Implements IProduktButtonViewer.ButtonWidth
            Get
                Return _intButtonWidth
            End Get
        End Property

        Public ReadOnly Property NextPageEnabled As Boolean Implements IProduktButtonViewer.NextPageEnabled
            Get
                If AdminModus Then
                    ' In admin mode paging forward is blocked only when every button on the
                    ' current page is a None button, so an admin can open an empty page past the
                    ' end but stops once a page holds nothing but undefined slots.
                    If ProduktButtonsCurrentPage.Where(Function(b As IProduktButton) b.Type = ProduktButtonType.None).Count = PageSize Then
                        Return False
                    Else
                        Return True
                    End If
                Else
                    ' With 25 buttons and PageSize 11, page 2 gives 22 < 25 (enabled) and page 3
                    ' gives 33, which is not below 25 (disabled).
                    Return ((PageNumber * PageSize) < ProduktButtons.Count)
                End If

            End Get
        End Property

        Public ReadOnly Property PageNumber As Integer Implements IProduktButtonViewer.PageNumber
            Get
                Return _intPageNumber
            End Get
        End Property

        Public ReadOnly Property PageCount As Integer Implements IProduktButtonViewer.PageCount
            Get
                Return _intPageCount
            End Get
        End Property

        Private ReadOnly Property AnzahlSpalten As Integer
            Get
                ' Whole columns only: an area 650 wide with buttons 130 wide gives 5. Both this
                ' and AnzahlZeilen are 0 while the area is smaller than one button.
                Return CInt(Math.Truncate(ActualWidth / ButtonWidth))
            End Get
        End Property

        Private ReadOnly Property AnzahlZeilen As Integer
            Get
                Return CInt(Math.Truncate(ActualHeight / ButtonHeight))
            End Get
        End Property

        Public ReadOnly Property PageSize As Integer Implements IProduktButtonViewer.PageSize
            Get
                ' One cell is kept for the navigation button: a 5 by 4 grid holds 20 cells and
                ' gives 19 product buttons per page. A single cell is used for a product, and with
                ' no room the size is 0.
                Dim p As Integer = AnzahlSpalten * AnzahlZeilen
                If p > 1 Then
                    Return p - 1
                Else
                    Return p
                End If
            End Get
        End Property

        Public ReadOnly Property NavigationsButtonPositionX As Integer Implements IProduktButtonViewer.NavigationsButtonPositionX
            Get
                If AnzahlSpalten = 0 Then
                    Return 0
                Else
                    ' Places the navigation button in the bottom-right cell: with 5 columns of
                    ' width 130 it sits at X 520, and with 4 rows of height 100 the Y getter below
                    ' gives 300.
                    Return (AnzahlSpalten - 1) * ButtonWidth
                End If

            End Get
        End Property

        Public ReadOnly Property NavigationsButtonPositionY As Integer Implements IProduktButtonViewer.NavigationsButtonPositionY
            Get
                If AnzahlZeilen = 0 Then
                    Return 0
                Else
                    Return (AnzahlZeilen - 1) * ButtonHeight
                End If
            End Get
        End Property

        Public ReadOnly Property PreviousPageEnabled As Boolean Implements IProduktButtonViewer.PreviousPageEnabled
            Get
                Return PageNumber <> 1
            End Get
        End Property

        Public ReadOnly Property ProduktButtons As ObjectModel.ReadOnlyCollection(Of IProduktButton) Implements IProduktButtonViewer.ProduktButtons
            Get
                Return _objProduktButtonsReadOnly
            End Get
        End Property

        Public ReadOnly Property ProduktButtonsCurrentPage As ObjectModel.ObservableCollection(Of IProduktButton) Implements IProduktButtonViewer.ProduktButtonsCurrentPage
            Get
                Return _objProduktButtonsCurrentPage
            End Get
        End Property

        Public ReadOnly Property PageNavigationItems As ObjectModel.ReadOnlyObservableCollection(Of IProduktButtonPageNavigation) Implements IProduktButtonViewer.PageNavigationItems
            Get
                Return _objPageNavigationItemsReadonly
            End Get
        End Property

        Public Property SelectedPageNavigation As IProduktButtonPageNavigation Implements IProduktButtonViewer.SelectedPageNavigation
            Get
                Return _objSelectedPageNavigation
            End Get
            Set(value As IProduktButtonPageNavigation)
                _onPageNavigationSelected = True
                _objSelectedPageNavigation = value
                OnPropertyChanged(NameOf(SelectedPageNavigation))
                ' A Dummy item has no page number and only changes the selection. An item with a
                ' number moves to that page and rebuilds it while the flag above is set.
                If value IsNot Nothing Then
                    If value.PageNumber.HasValue Then
                        SetPageNumber(value.PageNumber.Value)
                        UpdateCurrentPage()
                    End If
                End If
                _onPageNavigationSelected = False
            End Set
        End Property

        ''' <summary>
        ''' Any size change goes back to page 1 because the old page number may not exist with the
        ''' new PageSize.
        ''' </summary>
        Private Sub OnSizeChanged()
            OnPropertyChanged(NameOf(PageSize))
            SetPageCount()
            OnPropertyChanged(NameOf(PageCount))
            OnPropertyChanged(NameOf(NavigationsButtonPositionX))
            OnPropertyChanged(NameOf(NavigationsButtonPositionY))
            SetPageNumber(1)
            UpdateCurrentPage()
        End Sub

        Private Sub UpdateCurrentPage()
            ProduktButtonsCurrentPage.Clear()

            ' With PageSize 19, page 2 skips 19 buttons and takes the 20th to 38th entries of the
            ' list.
            For Each Button As IProduktButton In ProduktButtons.Skip((PageNumber - 1) * PageSize).Take(PageSize)
                ProduktButtonsCurrentPage.Add(Button)
            Next

            ' Only the last page is padded up to a full grid, and the padding buttons are created
            ' afresh on each call without being added to _objProduktButtons. Example: 25 stored
            ' buttons with indexes 0 to 24 and PageSize 19 give 2 pages; page 2 holds 6 buttons,
            ' so 13 placeholders with indexes 25 to 37 are added. An empty last page, as after an
            ' admin pages past the end, starts at (PageNumber - 1) * PageSize.
            If PageNumber = PageCount AndAlso ProduktButtonsCurrentPage.Count < PageSize Then
                Dim PosIndex As Integer = 0
                If ProduktButtonsCurrentPage.Count > 0 Then
                    PosIndex = ProduktButtonsCurrentPage.Max(Function(b) b.PositionIndex) + 1
                Else
                    PosIndex = (PageNumber - 1) * PageSize
                End If

                For i As Integer = 1 To PageSize - ProduktButtonsCurrentPage.Count
                    ProduktButtonsCurrentPage.Add(CreateUndefiniertPlatzhalterButton(PosIndex))
                    PosIndex = PosIndex + 1
                Next
            End If

            Update_PageNavigationItems()

            OnPropertyChanged(NameOf(PreviousPageEnabled))
            OnPropertyChanged(NameOf(NextPageEnabled))
        End Sub

        Private Sub Update_PageNavigationItems()
            _objPageNavigationItems.Clear()

            ' Up to five pages each get an item. From six pages on, five items are shown, with the
            ' Dummy standing for skipped pages. With 10 pages, page 2 gives 1, 2, 3, Dummy, 10;
            ' page 9 gives 1, Dummy, 8, 9, 10; page 5 gives 1, Dummy, 5, Dummy, 10, with the same
            ' Dummy instance twice.
            If PageCount < 6 Then
                Dim I As Integer = 1
                For X As Integer = 1 To PageCount
                    _objPageNavigationItems.Add(New ProduktButtonPageNavigation(I))
                    I = I + 1
                Next
            Else
                Dim Dummy As New ProduktButtonPageNavigation(Nothing)
                If PageNumber < 4 Then
                    _objPageNavigationItems.Add(New ProduktButtonPageNavigation(1))
                    _objPageNavigationItems.Add(New ProduktButtonPageNavigation(2))
                    _objPageNavigationItems.Add(New ProduktButtonPageNavigation(3))
                    _objPageNavigationItems.Add(Dummy)
                    _objPageNavigationItems.Add(New ProduktButtonPageNavigation(PageCount))

                ElseIf PageNumber > (PageCount - 3) Then
                    _objPageNavigationItems.Add(New ProduktButtonPageNavigation(1))
                    _objPageNavigationItems.Add(Dummy)
                    _objPageNavigationItems.Add(New ProduktButtonPageNavigation(PageCount - 2))
                    _objPageNavigationItems.Add(New ProduktButtonPageNavigation(PageCount - 1))
                    _objPageNavigationItems.Add(New ProduktButtonPageNavigation(PageCount))
                Else
                    _objPageNavigationItems.Add(New ProduktButtonPageNavigation(1))
                    _objPageNavigationItems.Add(Dummy)
                    _objPageNavigationItems.Add(New ProduktButtonPageNavigation(PageNumber))
                    _objPageNavigationItems.Add(Dummy)
                    _objPageNavigationItems.Add(New ProduktButtonPageNavigation(PageCount))
                End If
            End If

            ' After a page change made in code, the item for the current page is selected again
            ' among the freshly created items.
            If Not _onPageNavigationSelected Then
                If PageNavigationItems.Count > 0 Then
                    _objSelectedPageNavigation = PageNavigationItems.Where(Function(i) i.PageNumber = PageNumber).First
                    OnPropertyChanged(NameOf(SelectedPageNavigation))
                End If
            End If
        End Sub

        ''' <summary>
        ''' The type depends on AdminModus when the button is created; CheckUndefinierteButtons
        ''' converts stored placeholders if the mode changes later.
        ''' </summary>
        Private Function CreateUndefiniertPlatzhalterButton(Index As Integer) As IProduktButton
            Dim NewButton As New ProduktButton

            If AdminModus Then
                NewButton.Type = ProduktButtonType.None
                NewButton.Bezeichnung = _strTextUndefiniert
            Else
                NewButton.Type = ProduktButtonType.Platzhalter
            End If
            NewButton.PositionIndex = Index

            Return NewButton
        End Function

        Private Sub CheckUndefinierteButtons()
            If AdminModus Then
                ' Converts every stored button of the matching type, whether it began as a
                ' placeholder or not.
                For Each Button As IProduktButton In _objProduktButtons.Where(Function(b) b.Type = ProduktButtonType.Platzhalter)
                    Button.Type = ProduktButtonType.None
                    Button.Bezeichnung = _strTextUndefiniert
                Next
            Else
                For Each Button As IProduktButton In _objProduktButtons.Where(Function(b) b.Type = ProduktButtonType.None)
                    Button.Type = ProduktButtonType.Platzhalter
                    Button.Bezeichnung = String.Empty
                Next
            End If
        End Sub

        Public Sub PreviousPage() Implements IProduktButtonViewer.PreviousPage
            If PageNumber > 1 Then
                _intPageNumber -= 1
                ' Recomputing PageCount drops an extra page an admin opened past the end: with 19
                ' stored buttons and PageSize 19, going back from page 2 gives ceiling(19 / 19) =
                ' 1 page again.
                SetPageCount()
                OnPropertyChanged(NameOf(PageCount))
                PreviousNextPage()
            End If
        End Sub

        Public Sub Clear() Implements IProduktButtonViewer.Clear
            _objProduktButtons.Clear()
            SetPageNumber(1)
            UpdateCurrentPage()
        End Sub

        Public Sub NextPage() Implements IProduktButtonViewer.NextPage
            If NextPageEnabled Then
                _intPageNumber += 1
                PreviousNextPage()
            End If
        End Sub

        Private Sub PreviousNextPage()
            ' In admin mode NextPage can move past the last page (see NextPageEnabled). PageCount
            ' is raised to match, so UpdateCurrentPage treats the new page as the last one and
            ' pads it with None placeholders.
            If AdminModus And PageNumber > PageCount Then
                _intPageCount += 1
                OnPropertyChanged(NameOf(PageCount))
            End If

            OnPropertyChanged(NameOf(PageNumber))
            UpdateCurrentPage()
        End Sub

        Public Sub SetButtonSize(ButtonSize As ButtonSizeType) Implements IProduktButtonViewer.SetButtonSize
            ' The type is stored so SetActualSize can apply it again to a new area.
            If Me.ButtonSizeType <> ButtonSize Then Me.ButtonSizeType = ButtonSize

            Select Case ButtonSize
                Case ButtonSizeType.Small
                    SetButtonSize(100, 75)
                    SetFontSize(9)

                Case ButtonSizeType.Medium
                    SetButtonSize(120, 90)
                    SetFontSize(12)

                Case ButtonSizeType.Large
                    SetButtonSize(150, 110)
                    SetFontSize(15)

                Case ButtonSizeType.None
                    SetButtonSize(100, 60)
                    SetFontSize(9)

            End Select
        End Sub

        Private Property ButtonSizeType As ButtonSizeType
            Get
                Return _ButtonSizeType
            End Get
            Set(value As ButtonSizeType)
                _ButtonSizeType = value
            End Set
        End Property

        Public ReadOnly Property FontSize As Integer Implements IProduktButtonViewer.FontSize
            Get
                Return _intFontSize
            End Get
        End Property

        Private Sub SetFontSize(value As Integer)
            If _intFontSize <> value Then
                _intFontSize = value
                OnPropertyChanged(NameOf(FontSize))
            End If
        End Sub

        Private Sub SetButtonSize(Width As Integer, Height As Integer)
            ' BW and BH count how many nominal buttons fit across and down. The cell is then
            ' stretched so that many fill the area exactly. Example: area 650 by 400 with Medium
            ' (120 by 90) gives BW 5, BH 4 and buttons 130 by 100. If not even one fits, as before
            ' SetActualSize, the nominal size is used.
            Dim BW As Integer = CInt(Math.Truncate(ActualWidth / Width))
            Dim BH As Integer = CInt(Math.Truncate(ActualHeight / Height))

            If BW > 0 And BH > 0 Then
                _intButtonWidth = CInt(Math.Truncate(ActualWidth / BW))
                _intButtonHeight = CInt(Math.Truncate(ActualHeight / BH))
            Else
                _intButtonHeight = Height
                _intButtonWidth = Width
            End If


            OnPropertyChanged(NameOf(ButtonHeight))
            OnPropertyChanged(NameOf(ButtonWidth))

            OnSizeChanged()
        End Sub

        Public Sub SetActualSize(Width As Integer, Height As Integer) Implements IProduktButtonViewer.SetActualSize
            IsBusy = True
            _intActualHeight = Height
            _intActualWidth = Width

            OnPropertyChanged(NameOf(ActualHeight))
            OnPropertyChanged(NameOf(ActualWidth))

            SetButtonSize(ButtonSizeType)
            OnSizeChanged()
            IsBusy = False
        End Sub


        Public Property IsBusy As Boolean Implements IProduktButtonViewer.IsBusy
            Get
                Return _booIsBusy
            End Get
            Set(value As Boolean)
                SetProperty(_booIsBusy, value, NameOf(IsBusy))
            End Set
        End Property

        Public Sub AddProduktButtons(Buttons As IEnumerable(Of IProduktButton)) Implements IProduktButtonViewer.AddProduktButtons
            ' In portrait tablet mode buttons are appended in the given order and PositionIndex is
            ' not used to fill gaps. Otherwise they are sorted by PositionIndex and each gap after
            ' the next free index gets a placeholder. With stored indexes up to 4 and new buttons
            ' at 5 and 8, the list gets 5, placeholders 6 and 7, then 8. A button whose index is
            ' not above the running counter is appended without filling.
            If _objEinstellungenKassa.TabletModusHochformat Then
                _objProduktButtons.AddRange(Buttons)
            Else
                Dim PosIndex As Integer = GetNextPosIndex()

                For Each Button As IProduktButton In Buttons.OrderBy(Function(b) b.PositionIndex)
                    While Button.PositionIndex > PosIndex
                        _objProduktButtons.Add(CreateUndefiniertPlatzhalterButton(PosIndex))
                        PosIndex = PosIndex + 1
                    End While

                    _objProduktButtons.Add(Button)
                    PosIndex = PosIndex + 1
                Next
            End If

            ' The page number is kept, so adding buttons does not leave the current page.
            SetPageCount()
            UpdateCurrentPage()

            OnPropertyChanged(NameOf(PageCount))
        End Sub

        Private Sub SetPageNumber(NewValue As Integer)
            _intPageNumber = NewValue
            OnPropertyChanged(NameOf(PageNumber))
        End Sub

        Private Sub SetPageCount()
            If PageSize > 0 Then
                ' Math.Ceiling gives a Double that is converted to Integer: 25 buttons with
                ' PageSize 19 give 2 pages. An empty list gives 0, which the next line raises to
                ' 1.
                _intPageCount = Math.Ceiling(ProduktButtons.Count / PageSize)
            Else
                _intPageCount = 1
            End If

            If _intPageCount = 0 Then _intPageCount = 1
        End Sub


        Private Function GetNextPosIndex() As Integer
            Dim PosIndex As Integer = 0
            If _objProduktButtons.Count > 0 Then
                ' Uses the highest PositionIndex rather than the count, so the next index follows
                ' the last stored position.
                PosIndex = _objProduktButtons.Max(Function(x) x.PositionIndex) + 1
            End If
            Return PosIndex
        End Function

        Public Sub DefinitionUebernehmen(Button As IProduktButton) Implements IProduktButtonViewer.DefinitionUebernehmen
            Dim PosIndex As Integer = 0

            ' A padding slot from UpdateCurrentPage is not in the list, so defining one appends it
            ' here, after placeholders for any indexes between the end of the list and its
            ' PositionIndex. A button already stored only needs the page rebuilt.
            If Not ProduktButtons.Contains(Button) Then
                PosIndex = GetNextPosIndex()
                While Button.PositionIndex > PosIndex
                    _objProduktButtons.Add(CreateUndefiniertPlatzhalterButton(PosIndex))
                    PosIndex = PosIndex + 1
                End While

                _objProduktButtons.Add(Button)
            End If

            UpdateCurrentPage()

        End Sub

        Public Sub ProduktButtonLoeschen(Button As IProduktButton) Implements IProduktButtonViewer.ProduktButtonLoeschen

            ' Removing the final button also drops trailing None placeholders. A padded slot that is
            ' not stored (even with an empty list) goes to the Else branch.
            If ProduktButtons.LastOrDefault Is Button Then
                _objProduktButtons.Remove(Button)

                ' Example: in a list A, None, None, B, removing B also removes both None buttons
                ' and leaves A; Platzhalter buttons at the end stay.
                While _objProduktButtons.Count > 0 AndAlso _objProduktButtons.Last.Type = ProduktButtonType.None
                    _objProduktButtons.Remove(_objProduktButtons.Last)
                End While
            Else
                ' The placeholder takes the button's list slot (in portrait tablet mode the list is
                ' not padded); a padded slot that is not stored stays as it is.
                Dim Index As Integer = _objProduktButtons.IndexOf(Button)

                _objProduktButtons.Remove(Button)
                CreateUndefiniertPlatzhalterButton(Index)
                ' The placeholder keeps the removed button's PositionIndex, so the positions after
                ' it do not shift.
                If Index >= 0 Then _objProduktButtons.Insert(Index, CreateUndefiniertPlatzhalterButton(Button.PositionIndex))
            End If

            UpdateCurrentPage()
        End Sub

    End Class
End Namespace
