' Keeps a list of option buttons, splits them into pages sized by how many buttons fit the
' available area, and exposes the current page as an observable collection with paging state for
' binding. In normal mode a page holds the buttons that match the client's current options
' position: buttons with no assignment, plus those whose assignment matches the position's group
' IDs. In admin mode every button is laid out by PositionIndex, and placeholder buttons fill the
' gaps and empty slots. Size changes, mode changes, paging, adding and clearing all lead into
' UpdateCurrentPage, which rebuilds the page, recalculates PageCount and raises change
' notifications. _intButtonsToSelectedPosition is shared state: the filter or the admin layout
' writes it, and SetPageCount reads it, so the page count is only current after a rebuild.
Imports System.Collections.ObjectModel
Imports MIVETIA.POS.Client
Imports System.Windows

Namespace POS.Touch
    Public Class OptionsButtonViewer
        Inherits ObjectBase
        Implements IOptionsButtonViewer

        ''' <summary>
        ''' Text given to ID-0 buttons and created placeholders in admin mode;
        ''' CheckUndefinierteButtons sets it back to empty when admin mode is left.
        ''' </summary>
        Const _strTextUndefiniert As String = "undefiniert"

        ''' <summary>
        ''' Set in Initialize before the first page build; while false, UpdateCurrentPage does
        ''' nothing and SetPageCount only enforces a minimum of 1.
        ''' </summary>
        Private _booInitialized As Boolean = False
        Private _objPOSClientBase As POSClientBase
        ''' <summary>
        ''' Number of entries the last page build worked from: the filtered count in normal mode, or
        ''' the count including gap placeholders in admin mode; SetPageCount divides it by PageSize.
        ''' </summary>
        Private _intButtonsToSelectedPosition As Integer = 0
        Private _booAdminModus As Boolean = False
        Private _intPageNumber As Integer = 1
        Private _intPageCount As Integer = 1
        ''' <summary>
        ''' Default button size until SetButtonSize stretches it to fill the area.
        ''' </summary>
        Private _intButtonHeight As Integer = 50
        Private _intButtonWidth As Integer = 70

        Private _objButtons As List(Of IOptionsButton) = New List(Of IOptionsButton)
        ''' <summary>
        ''' Read-only wrapper over _objButtons, so buttons added later show through Buttons without
        ''' rebuilding the wrapper.
        ''' </summary>
        Private _objButtonsReadOnly As ReadOnlyCollection(Of IOptionsButton) = New ReadOnlyCollection(Of IOptionsButton)(_objButtons)
        ''' <summary>
        ''' Cleared and refilled in place on every rebuild, so bound views keep the same collection
        ''' instance.
        ''' </summary>
        Private _objButtonsCurrentPage As ObservableCollection(Of IOptionsButton) = New ObservableCollection(Of IOptionsButton)
        Private _objButtonsCurrentPageReadonly As ReadOnlyObservableCollection(Of IOptionsButton) = New ReadOnlyObservableCollection(Of IOptionsButton)(_objButtonsCurrentPage)

        ''' <summary>
        ''' Available area in pixels, 0 until SetActualSize; while it is zero, PageSize is 0 and a
        ''' page build shows no buttons.
        ''' </summary>
        Private _intActualHeight As Integer = 0
        Private _intActualWidth As Integer = 0

        Public Sub New(ByVal POSClient As POSClientBase)
            _objPOSClientBase = POSClient
            Initialize()
        End Sub
        Private Sub Initialize()
            _booInitialized = True
            SetPageNumber(1)
            UpdateCurrentPage()
        End Sub

#Region "Public Properties"

        Public Property AdminModus As Boolean Implements IOptionsButtonViewer.AdminModus
            Get
                Return _booAdminModus
            End Get
            Set(value As Boolean)
                ' Leaving admin mode returns to page 1, so the normal view does not stay on a page
                ' that admin mode added beyond the filtered page count; ID-0 buttons are
                ' relabelled before the rebuild so they show the text for the new mode.
                If _booAdminModus <> value Then
                    _booAdminModus = value
                    OnPropertyChanged("AdminModus")
                    If Not value Then
                        SetPageNumber(1)
                    End If
                    CheckUndefinierteButtons()
                    UpdateCurrentPage()
                End If
            End Set
        End Property

        Public ReadOnly Property PageNumber As Integer Implements IOptionsButtonViewer.PageNumber
            Get
                Return _intPageNumber
            End Get
        End Property
        Public ReadOnly Property PageCount As Integer Implements IOptionsButtonViewer.PageCount
            Get
                Return _intPageCount
            End Get
        End Property
        Public ReadOnly Property ButtonHeight As Integer Implements IOptionsButtonViewer.ButtonHeight
            Get
                Return _intButtonHeight
            End Get
        End Property
        Public ReadOnly Property ButtonWidth As Integer Implements IOptionsButtonViewer.ButtonWidth
            Get
                Return _intButtonWidth
            End Get
        End Property
        Public ReadOnly Property NextPageEnabled As Boolean Implements IOptionsButtonViewer.NextPageEnabled
            Get
                'wenn im Admin-Modus alle Buttons der Seite Platzhalter sind,
                'dann darf nicht mehr weitergeblättert werden
                If AdminModus Then
                    ' In admin mode PageCount is not the limit: forward paging is allowed until
                    ' the current page consists only of placeholders, e.g. 20 Platzhalter buttons
                    ' on a 20-slot page stops it. An empty page with PageSize 0 also gives 0 = 0
                    ' and returns False.
                    If ButtonsCurrentPage.Where(Function(b) b.Type = FunktionsType.Platzhalter).Count = PageSize Then
                        Return False
                    End If
                    Return True
                End If
                Return PageNumber < PageCount
            End Get
        End Property
        Public ReadOnly Property PreviousPageEnabled As Boolean Implements IOptionsButtonViewer.PreviousPageEnabled
            Get
                Return Not (PageNumber = 1)
            End Get
        End Property

        Public ReadOnly Property PreviousNextButtonsVisible As Boolean Implements IOptionsButtonViewer.PreviousNextButtonsVisible
            Get
                Return PageCount > 1
            End Get
        End Property

        ''' <summary>
        ''' Left edge of the last column, each column taking ButtonWidth plus 1 pixel; e.g. width
        ''' 355 and button width 70 give 5 columns and (5-1)*71 = 284.
        ''' </summary>
        Public ReadOnly Property PrevNextButtonPositionX As Integer Implements IOptionsButtonViewer.PrevNextButtonPositionX
            Get
                If AnzahlSpalten = 0 Then
                    Return 0
                Else
                    Return (AnzahlSpalten - 1) * (ButtonWidth + 1)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Top of the last row; e.g. height 200 and button height 50 give 4 rows and 3*50 = 150.
        ''' </summary>
        Public ReadOnly Property PrevNextButtonPositionY As Integer Implements IOptionsButtonViewer.PrevNextButtonPositionY
            Get
                If AnzahlZeilen = 0 Then
                    Return 0
                Else
                    Return (AnzahlZeilen - 1) * ButtonHeight
                End If
            End Get
        End Property

        Public ReadOnly Property Buttons As ReadOnlyCollection(Of IOptionsButton) Implements IOptionsButtonViewer.Buttons
            Get
                Return _objButtonsReadOnly
            End Get
        End Property

        Public ReadOnly Property ButtonsCurrentPage As ReadOnlyObservableCollection(Of IOptionsButton) Implements IOptionsButtonViewer.ButtonsCurrentPage
            Get
                Return _objButtonsCurrentPageReadonly
            End Get
        End Property
#End Region

#Region "Private Properties"


        Private ReadOnly Property AnzahlSpalten As Integer
            Get
                ' Counts only whole columns (355/70 = 5.07 gives 5); a non-positive size gives 0
                ' instead of dividing by zero.
                If ActualWidth <= 0 Or ButtonWidth <= 0 Then
                    Return 0
                Else
                    Return CInt(Math.Truncate(ActualWidth / ButtonWidth))
                End If
            End Get
        End Property

        Private ReadOnly Property AnzahlZeilen As Integer
            Get
                If ActualHeight <= 0 Or ButtonHeight <= 0 Then
                    Return 0
                Else
                    Return CInt(Math.Truncate(ActualHeight / ButtonHeight))
                End If
            End Get
        End Property

        Private ReadOnly Property PageSize As Integer
            Get
                ' Slots per page, e.g. 5 columns by 4 rows gives 20; 0 whenever no size is known
                ' yet.
                Return AnzahlSpalten * AnzahlZeilen
            End Get
        End Property

        Private ReadOnly Property ActualHeight As Integer
            Get
                Return _intActualHeight
            End Get
        End Property
        Private ReadOnly Property ActualWidth As Integer
            Get
                Return _intActualWidth
            End Get
        End Property

        Public ReadOnly Property AktuelleOptionsPositionHasOptions As Boolean
            Get
                ' Runs the full filter, which also overwrites _intButtonsToSelectedPosition as a
                ' side effect.
                Return GetOptionsButtonsToSelectedPosition.Count > 0
            End Get
        End Property

#End Region

#Region "public Methods"

        Public Sub NextPage() Implements IOptionsButtonViewer.NextPage
            ' In admin mode this can move past PageCount; PreviousNextPage then raises the count
            ' to match.
            If NextPageEnabled Then
                _intPageNumber += 1
                PreviousNextPage()
            End If
        End Sub

        Public Sub PreviousPage() Implements IOptionsButtonViewer.PreviousPage
            ' The page number is lowered before the rebuild, so the rebuild takes the slice for
            ' the new page.
            If PageNumber > 1 Then
                _intPageNumber -= 1
                OnPropertyChanged("PageCount")
                PreviousNextPage()
            End If
        End Sub

        Public Sub SetActualSize(ByVal Width As Integer, ByVal Height As Integer) Implements IOptionsButtonViewer.SetActualSize
            ' Only a real change acts; any change returns to page 1 through OnSizeChanged.
            If (Not Width = ActualWidth) Or (Not Height = ActualHeight) Then
                _intActualHeight = Height
                _intActualWidth = Width
                OnPropertyChanged("ActualHeight")
                OnPropertyChanged("ActualWidth")
                OnSizeChanged()
            End If
        End Sub

#End Region

#Region "Private Methods"

        ''' <summary>
        ''' Ceiling of entries over page size, e.g. 45 buttons over 20 slots gives 3 pages. In admin
        ''' mode the count never drops below the current page, so pages reached by paging forward
        ''' stay reachable. This raises no notification; callers raise PageCount themselves.
        ''' </summary>
        Private Sub SetPageCount()
            If _booInitialized Then
                If PageSize > 0 AndAlso _intButtonsToSelectedPosition > 0 Then
                    _intPageCount = CInt(Math.Ceiling(_intButtonsToSelectedPosition / PageSize))
                Else
                    _intPageCount = 1
                End If
                If AdminModus AndAlso _intPageCount < _intPageNumber Then
                    _intPageCount = _intPageNumber
                End If
            End If
            ' Keeps PageCount at least 1 even before initialization.
            If _intPageCount = 0 Then
                _intPageCount = 1
            End If
        End Sub

        Private Sub SetPageNumber(ByVal NewValue As Integer)
            ' No range check; every caller in this class passes 1.
            _intPageNumber = NewValue
            OnPropertyChanged("PageNumber")
        End Sub

        Private Sub OnSizeChanged()
            ' Page boundaries move when PageSize changes, so the view returns to the first page
            ' before rebuilding.
            SetPageNumber(1)
            UpdateCurrentPage()
            OnPropertyChanged("PageCount")

            OnPropertyChanged("PrevNextButtonPositionX")
            OnPropertyChanged("PrevNextButtonPositionY")
        End Sub

        Private Function GetOptionsButtonsToSelectedPosition() As List(Of IOptionsButton)
            Dim lstButtons As New List(Of IOptionsButton)
            ' The null-conditional makes the result an empty list when there are no options or no
            ' current position.
            If Not _objPOSClientBase.Optionen?.AktuelleOptionsPosition Is Nothing Then
                Dim Position As IPOSPosition = _objPOSClientBase.Optionen?.AktuelleOptionsPosition
                ' Buttons with no assignment are offered for every position.
                lstButtons.AddRange(Buttons.Where(Function(b) b.ZuordnungenDataCollection.Count = 0))
                ' A position with a subgroup is matched on subgroup and article group together;
                ' with only an article group it is matched on both IDs as well; with both IDs 0,
                ' only unassigned buttons are returned.
                If Not Position.UntergruppenID = 0 Then
                    Dim zugeordneteButtons As IEnumerable(Of IOptionsButton) = (From b As IOptionsButton In Me.Buttons
                                                                               Where b.ZuordnungenDataCollection.Count > 0
                                                                               From z As IOptionButtonsZuordnungDataItem In b.ZuordnungenDataCollection
                                                                               Where z.UntergruppenID = Position.UntergruppenID AndAlso z.ArtikelgruppenID = Position.ArtikelgruppenID
                                                                               Select b)

                    For Each b As IOptionsButton In zugeordneteButtons
                        ' A button with several matching assignments comes out of the query once
                        ' per match, so Contains keeps it in the list only once.
                        If Not lstButtons.Contains(b) Then
                            lstButtons.Add(b)
                        End If
                    Next
                ElseIf Not Position.ArtikelgruppenID = 0 Then
                    Dim zugeordneteButtons As IEnumerable(Of IOptionsButton) = (From b As IOptionsButton In Me.Buttons
                                                                               Where b.ZuordnungenDataCollection.Count > 0
                                                                               From z As IOptionButtonsZuordnungDataItem In b.ZuordnungenDataCollection
                                                                               Where z.ArtikelgruppenID = Position.ArtikelgruppenID AndAlso z.UntergruppenID = Position.UntergruppenID
                                                                               Select b)

                    For Each b As IOptionsButton In zugeordneteButtons
                        If Not lstButtons.Contains(b) Then
                            lstButtons.Add(b)
                        End If
                    Next
                End If
            End If

            _intButtonsToSelectedPosition = lstButtons.Count
            Return lstButtons
        End Function

        Private Sub UpdateCurrentPage()
            If _booInitialized Then
                ' Rebuilds from scratch; entries appear in PositionIndex order in both modes.
                _objButtonsCurrentPage.Clear()
                Dim lstOptions As New List(Of IOptionsButton)
                If AdminModus Then
                    'wenn Adminmodus:
                    'von allen Buttons öffnen (Buttons ohne ID = undefiniert/Platzhalter)
                    'Buttons müssen anhand des Positionsindex angeordnet werden
                    Dim Index As Integer = 0
                    ' Gaps are filled with placeholders: PositionIndex values 0, 1, 4 give 0, 1,
                    ' P2, P3, 4. Index always equals the list length here, so the Insert appends.
                    For Each b As IOptionsButton In Buttons.OrderBy(Function(btn) btn.PositionIndex)
                        'Untersuchen ob vorher undefinierte Buttons vorhanden sind
                        While b.PositionIndex > Index
                            lstOptions.Insert(Index, CreateUndefiniertPlatzhalterButton(Index))
                            Index += 1
                        End While
                        lstOptions.Add(b)
                        Index += 1
                    Next
                    _intButtonsToSelectedPosition = lstOptions.Count
                Else
                    'wenn nicht Adminmodus:
                    'Alle anzuzeigenden Options-Buttons anhand des Positionsindex hinzufügen
                    lstOptions = GetOptionsButtonsToSelectedPosition.OrderBy(Function(x) x.PositionIndex).ToList
                End If

                ' Takes one page slice; e.g. page 2 with PageSize 20 takes entries 20 to 39.
                For Each b As IOptionsButton In lstOptions.Skip((PageNumber - 1) * PageSize).Take(PageSize)
                    _objButtonsCurrentPage.Add(b)
                Next

                'wenn Admin-Modus und weniger Button als Seitengröße,
                'dann undefinierte Platzhalterbuttons zufügen
                'Buttons müssen anhand des Positionsindex angeordnet werden
                If AdminModus AndAlso ButtonsCurrentPage.Count < PageSize Then
                    Dim Index As Integer = 0
                    If ButtonsCurrentPage.Count > 0 Then
                        Index = ButtonsCurrentPage.Max(Function(b) b.PositionIndex) + 1
                    Else
                        Index = ((PageNumber - 1) * PageSize)
                    End If
                    For x As Integer = 1 To PageSize - ButtonsCurrentPage.Count
                        _objButtonsCurrentPage.Add(CreateUndefiniertPlatzhalterButton(Index))
                        Index += 1
                    Next
                End If

                ' Must follow the slice, because the count depends on the
                ' _intButtonsToSelectedPosition value just written.
                SetPageCount()
                OnPropertyChanged("PreviousPageEnabled")
                OnPropertyChanged("NextPageEnabled")
                OnPropertyChanged("PreviousNextButtonsVisible")
            End If
        End Sub

        Private Sub PreviousNextPage()
            ' In admin mode paging past the last page adds one page, so NextPage can keep
            ' extending the layout.
            If AdminModus And PageNumber > PageCount Then
                _intPageCount += 1
                OnPropertyChanged("PageCount")
            End If
            OnPropertyChanged("PageCount")
            OnPropertyChanged("PageNumber")
            UpdateCurrentPage()
        End Sub

        ''' <summary>
        ''' The requested size acts as a minimum: buttons are stretched so whole columns and rows
        ''' fill the area. For example, 400x210 with a request of 70x50 gives 5 columns and 4 rows,
        ''' so the width is 80-1 = 79 and the height is 52. The -1 matches the 1-pixel spacing used
        ''' by PrevNextButtonPositionX. The method expects non-zero Width and Height, since a zero
        ''' divisor yields a non-finite Double that CInt cannot convert.
        ''' </summary>
        Public Sub SetButtonSize(ByVal Width As Integer, ByVal Height As Integer) Implements IOptionsButtonViewer.SetButtonSize
            Dim intSpalten As Integer = CInt(Math.Truncate(ActualWidth / Width))
            Dim intZeilen As Integer = CInt(Math.Truncate(ActualHeight / Height))
            If intSpalten > 0 And intZeilen > 0 Then
                _intButtonWidth = CInt(Math.Truncate(ActualWidth / intSpalten) - 1)
                _intButtonHeight = CInt(Math.Truncate(ActualHeight / intZeilen))
            Else
                ' With no known area, or an area too small for one button, the requested size is
                ' used as given.
                _intButtonHeight = Height
                _intButtonWidth = Width
            End If

            OnPropertyChanged("ButtonHeight")
            OnPropertyChanged("ButtonWidth")
            OnSizeChanged()
        End Sub

        ''' <summary>
        ''' Only buttons held in _objButtons with ID 0 are relabelled; placeholders made by
        ''' CreateUndefiniertPlatzhalterButton are not stored and are recreated on each rebuild.
        ''' </summary>
        Private Sub CheckUndefinierteButtons()
            If AdminModus Then
                For Each b As IOptionsButton In _objButtons.Where(Function(b2) b2.ID = 0)
                    b.Type = FunktionsType.Platzhalter
                    b.Text = _strTextUndefiniert
                Next
            Else
                For Each b As IOptionsButton In _objButtons.Where(Function(b2) b2.ID = 0)
                    b.Type = FunktionsType.None
                    b.Text = String.Empty
                Next
            End If
        End Sub

        Public Sub Clear() Implements IOptionsButtonViewer.Clear
            ' The rebuild afterwards resets the page contents and recalculates the count from the
            ' now empty list.
            _objButtons.Clear()
            UpdateCurrentPage()
        End Sub

        Public Sub AddOptionsButtons(ByVal Buttons As IEnumerable(Of IOptionsButton)) Implements IOptionsButtonViewer.AddOptionsButtons
            Dim index As Integer = GetNextPosIndex()
            ' Buttons keep their own PositionIndex; sorting only fixes the order in which they are
            ' appended.
            For Each b As IOptionsButton In Buttons.OrderBy(Function(x) x.PositionIndex)
                _objButtons.Add(b)
                index += 1
            Next
            SetPageCount()
            UpdateCurrentPage()
            OnPropertyChanged("PageCount")
        End Sub

        ''' <summary>
        ''' liefert den nächsten freien Positionsindex auf der Seite
        ''' </summary>
        Private Function GetNextPosIndex() As Integer
            ' Returns 0 for an empty list, otherwise one past the highest PositionIndex (0, 3, 7
            ' gives 8); gaps below the maximum are not reused.
            Dim intReturn As Integer = 0
            If _objButtons.Count > 0 Then
                intReturn = _objButtons.Max(Function(b) b.PositionIndex) + 1
            End If
            Return intReturn
        End Function


        Private Function CreateUndefiniertPlatzhalterButton(ByVal Index As Integer) As IOptionsButton
            ' Only PositionIndex is always set; outside admin mode the button keeps
            ' OptionsButton's default type and text.
            Dim btn As New OptionsButton
            If AdminModus Then
                btn.Type = FunktionsType.Platzhalter
                btn.Text = _strTextUndefiniert
            End If
            btn.PositionIndex = Index
            Return btn
        End Function

        Public Sub RefreshOptionenAuswahl(ByVal Position As IPOSPosition) Implements IOptionsButtonViewer.RefreshOptionenAuswahl
            ' Acts only when EinstellungenKassa.Optionen.Ausgeklappt is set; the rebuild reads the
            ' client's current options position itself.
            If _objPOSClientBase.EinstellungenKassa.Optionen.Ausgeklappt Then
                If Not AdminModus Then
                    ' The matching buttons change with the position, so normal mode starts again
                    ' at page 1, while admin mode keeps its page.
                    SetPageNumber(1)
                End If
                UpdateCurrentPage()
                OnPropertyChanged("PageCount")
            End If
        End Sub

#End Region

    End Class
End Namespace
