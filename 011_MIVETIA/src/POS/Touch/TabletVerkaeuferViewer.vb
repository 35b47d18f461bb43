' Pages a read-only list of IVerkaeufer into a grid sized from the area passed to SetActualSize.
' It publishes the current page as a read-only observable collection, plus paging flags, button
' dimensions and the previous/next offset. Resizing derives the button size from a 140×70 minimum,
' recomputes the page count, returns to page 1 and refills. NextPage and PreviousPage step through
' pages, and GotoCurrentVerkaufer jumps to the page holding a given entry. When entries overflow,
' each page shows one entry fewer to free a cell for previous/next, and page counting, page
' filling and the jump all use that same reduced size.
Imports System.Collections.ObjectModel

Namespace POS.Touch
Public Class TabletVerkaeuferViewer
    Inherits ObjectBase
    Implements ITabletVerkaeuferViewer

#Region "Private Felder"

Private _booInitialized As Boolean = False
''' <summary>
''' Holds the caller's collection by reference, so Count and IndexOf read its current contents. This
''' class does not listen for its changes, so paging follows them only on the next resize, page step
''' or jump.
''' </summary>
Private _objVerkaeufer As ReadOnlyObservableCollection(Of IVerkaeufer) = Nothing
Private _intPageNumber As Integer = 1
Private _intPageCount As Integer = 1
Private _intButtonHeight As Integer = 0
Private _intButtonWidth As Integer = 0
''' <summary>
''' Only this class edits this list; ButtonsCurrentPage hands out the read-only wrapper built over
''' it on the next line.
''' </summary>
Private _objButtonsCurrentPage As New ObservableCollection(Of IVerkaeufer)
Private _objButtonsCurrentPageReadonly As New ReadOnlyObservableCollection(Of IVerkaeufer)(_objButtonsCurrentPage)
Private _intActualHeight  As Integer = 0
Private _intActualWidth  As Integer = 0
Private _ButtonSizeType As ButtonSizeType
#End Region

#Region "Konstruktor"
Sub New(Verkaeufer As ReadOnlyObservableCollection(Of IVerkaeufer))
    _objVerkaeufer = Verkaeufer
    ' No area is known yet, so PageSize is 0, PageCount is 1 and ButtonsCurrentPage stays empty
    ' until SetActualSize.
    Me.Initialize()
End Sub

Private Sub Initialize() Implements ITabletVerkaeuferViewer.Initialize

    _booInitialized = True
    SetPageCount()
    SetPageNumber(1)
    UpdateCurrentPage()
End Sub
#End Region

#Region "Public Properties"
Public ReadOnly Property PageNumber() As Integer Implements ITabletVerkaeuferViewer.PageNumber
    Get
        Return _intPageNumber
    End Get
End Property
Public ReadOnly Property PageCount() As Integer Implements ITabletVerkaeuferViewer.PageCount
    Get
        Return _intPageCount
    End Get
End Property
Public ReadOnly Property ButtonHeight() As Integer Implements ITabletVerkaeuferViewer.ButtonHeight
    Get
        Return _intButtonHeight
    End Get
End Property
Public ReadOnly Property ButtonWidth() As Integer Implements ITabletVerkaeuferViewer.ButtonWidth
    Get
        Return _intButtonWidth
    End Get
End Property
Public ReadOnly Property NextPageEnabled() As Boolean Implements ITabletVerkaeuferViewer.NextPageEnabled
    Get
        If PageNumber >= PageCount Then
            Return False
        Else
            Return True
        End If
    End Get
End Property
Public ReadOnly Property PreviousPageEnabled() As Boolean Implements ITabletVerkaeuferViewer.PreviousPageEnabled
    Get
        If PageNumber = 1 Then
            Return False
        Else
            Return True
        End If
    End Get
End Property

Public ReadOnly Property PreviousNextButtonsVisible() As Boolean Implements ITabletVerkaeuferViewer.PreviousNextButtonsVisible
    Get
        ' True only when the reduced page size spreads the entries over more than one page.
        Return PageCount > 1
    End Get
End Property

Public ReadOnly Property PrevNextButtonPositionX() As Integer Implements ITabletVerkaeuferViewer.PrevNextButtonPositionX
    Get
        If AnzahlSpalten = 0 Then Return 0
        ' Columns are ButtonWidth+1 apart to match the pixel that SetButtonSize removes. Example:
        ' 800 px wide with 159-px buttons gives 5 columns and X = 4 × 160 = 640.
        Return (AnzahlSpalten - 1) * (ButtonWidth + 1)
    End Get
End Property
Public ReadOnly Property PrevNextButtonPositionY() As Integer Implements ITabletVerkaeuferViewer.PrevNextButtonPositionY
    Get
        If AnzahlZeilen = 0 Then Return 0
        ' Example: 300 px high with 75-px buttons gives 4 rows and Y = 3 × 75 = 225.
        Return (AnzahlZeilen - 1) * ButtonHeight
    End Get
End Property
Public ReadOnly Property ButtonsCurrentPage() As ReadOnlyObservableCollection(Of IVerkaeufer) Implements ITabletVerkaeuferViewer.ButtonsCurrentPage
    Get
        Return _objButtonsCurrentPageReadonly
    End Get
End Property

#End Region

#Region "Private Properties"
Private ReadOnly Property AnzahlSpalten() As Integer
    Get
        ' Zero while the area or button width is unknown; this makes PageSize 0 and prevents
        ' division by zero below.
        If ActualWidth <= 0 Or ButtonWidth <= 0 Then
            Return 0
        End If
        Return ActualWidth \ ButtonWidth
    End Get
End Property
Private ReadOnly Property AnzahlZeilen() As Integer
    Get
        If ActualHeight <= 0 Or ButtonHeight <= 0 Then
            Return 0
        End If
        Return ActualHeight \ ButtonHeight
    End Get
End Property
Private ReadOnly Property PageSize() As Integer
    Get
        Return AnzahlSpalten * AnzahlZeilen
    End Get
End Property
Private ReadOnly Property ActualHeight() As Integer
    Get
        Return _intActualHeight
    End Get
End Property
Private ReadOnly Property ActualWidth() As Integer
    Get
        Return _intActualWidth
    End Get
End Property
Private Property ButtonSizeType() As ButtonSizeType
    Get
        Return _ButtonSizeType
    End Get
    Set(value As ButtonSizeType)
        _ButtonSizeType = value
    End Set
End Property
#End Region

#Region "Public Methoden"
''' <summary>
''' Declared Private, so it is reachable only through an ITabletVerkaeuferViewer reference.
''' </summary>
Private Sub GotoCurrentVerkaufer(Verkaeufer As IVerkaeufer) Implements ITabletVerkaeuferViewer.GotoCurrentVerkaufer
    If Not _booInitialized Then Exit Sub

    _objButtonsCurrentPage.Clear()

    Dim intPageSize As Integer
    ' Uses the same reduced size as UpdateCurrentPage, so the page chosen here matches the slice
    ' that will be shown.
    If _objVerkaeufer.Count > PageSize Then
        intPageSize = PageSize - 1
    Else
        intPageSize = PageSize
    End If

    Dim intVerkaeuferIndex As Integer = _objVerkaeufer.IndexOf(Verkaeufer)
    ' An entry not in the list (IndexOf returns -1) or an unsized grid leaves the page number
    ' unchanged; the current page is just refilled.
    If intVerkaeuferIndex >= 0 AndAlso intPageSize > 0 Then
        ' Gives the 1-based page of the entry. Example: 30 entries with PageSize 12 show 11 per
        ' page; index 22 gives Ceiling(23 / 11) = 3, and page 3 holds indices 22 to 29.
        Dim intPage As Integer = CInt(Math.Ceiling((intVerkaeuferIndex + 1) / intPageSize))
        If intPage <> PageNumber Then
            SetPageNumber(intPage)
        End If
    End If

    UpdateCurrentPage()

    OnPropertyChanged("PreviousPageEnabled")
    OnPropertyChanged("NextPageEnabled")
    OnPropertyChanged("PreviousNextButtonsVisible")
End Sub

Public Sub NextPage() Implements ITabletVerkaeuferViewer.NextPage
    If NextPageEnabled Then
        _intPageNumber += 1
        PreviousNextPage()
    End If
End Sub
Public Sub PreviousPage() Implements ITabletVerkaeuferViewer.PreviousPage
    If PageNumber > 1 Then
        _intPageNumber -= 1
        ' The page count is recomputed from the list's current size before the previous page is
        ' shown.
        SetPageCount()
        OnPropertyChanged("PageCount")
        PreviousNextPage()
    End If
End Sub
Public Sub SetActualSize(Width As Integer, Height As Integer) Implements ITabletVerkaeuferViewer.SetActualSize
    ' Only a real change in either dimension resets the layout, so the current page survives
    ' repeated calls at the same size.
    If Width <> ActualWidth Or Height <> ActualHeight Then
        _intActualHeight = Height
        _intActualWidth = Width
        OnPropertyChanged("ActualHeight")
        OnPropertyChanged("ActualWidth")
        ' Re-derives the button size from the 140×70 minimum, whatever ButtonSizeType was set
        ' before.
        SetButtonSize(ButtonSizeType.None)
        OnSizeChanged()
    End If
End Sub
Public Sub SetButtonSize(ByVal ButtonSize As ButtonSizeType) Implements ITabletVerkaeuferViewer.SetButtonSize
    ' Only None maps to a size; other values are remembered but change nothing.
    If Not ButtonSizeType = ButtonSize Then
        ButtonSizeType = ButtonSize
    End If
    Select Case ButtonSize
        Case ButtonSizeType.None
            SetButtonSize(140, 70)
    End Select
End Sub
#End Region

#Region "Private Methoden"
Private Sub SetPageCount()
    If Not _booInitialized Then Exit Sub

    If PageSize > 0 Then
        ' Example: 30 entries with PageSize 12 give Ceiling(30 / 11) = 3 pages; 12 or fewer
        ' entries fit on one page with no cell held back.
        If _objVerkaeufer.Count > PageSize AndAlso PageSize > 1 Then
            _intPageCount = CInt(Math.Ceiling(_objVerkaeufer.Count / (PageSize - 1)))
        Else
            _intPageCount = 1
        End If
    Else
        _intPageCount = 1
    End If
End Sub
Private Sub SetPageNumber(NewValue As Integer)
    _intPageNumber = NewValue
    OnPropertyChanged("PageNumber")
End Sub
Private Sub OnSizeChanged()
    SetPageCount()
    OnPropertyChanged("PageCount")
    ' Every resize returns to page 1, because the earlier page may no longer exist.
    SetPageNumber(1)
    UpdateCurrentPage()

    OnPropertyChanged("PrevNextButtonPositionX")
    OnPropertyChanged("PrevNextButtonPositionY")
End Sub
Private Sub UpdateCurrentPage()
    If Not _booInitialized Then Exit Sub
    _objButtonsCurrentPage.Clear()
    Dim intPageSize As Integer
    ' One entry fewer only when the entries overflow a page, as in SetPageCount.
    If _objVerkaeufer.Count > PageSize Then
        intPageSize = PageSize - 1
    Else
        intPageSize = PageSize
    End If
    ' Page p shows positions (p-1)×size up to p×size-1; Take stops early at the end of the list.
    For Each Verkaeufer In _objVerkaeufer.Skip((PageNumber - 1) * intPageSize).Take(intPageSize)
        _objButtonsCurrentPage.Add(Verkaeufer)
    Next
    OnPropertyChanged("PreviousPageEnabled")
    OnPropertyChanged("NextPageEnabled")
    OnPropertyChanged("PreviousNextButtonsVisible")
End Sub

Private Sub PreviousNextPage()
    OnPropertyChanged("PageCount")
    OnPropertyChanged("PageNumber")
    UpdateCurrentPage()
End Sub

Private Sub SetButtonSize(Width As Integer, Height As Integer)

    ' Width and Height are the constants from the public overload. Example: 800×300 gives 5
    ' columns and 4 rows, so buttons become Truncate(160) - 1 = 159 wide and 300 \ 4 = 75 high.
    Dim AnzahlSpaltenNeu As Integer = ActualWidth \ Width
    Dim AnzahlZeilenNeu As Integer = ActualHeight \ Height

    If AnzahlSpaltenNeu > 0 And AnzahlZeilenNeu > 0 Then

        _intButtonWidth = CInt(Math.Truncate(ActualWidth / AnzahlSpaltenNeu) - 1)

        _intButtonHeight = ActualHeight \ AnzahlZeilenNeu

    Else
        ' If the area cannot hold one minimum button in some direction, the minimum stays,
        ' AnzahlSpalten or AnzahlZeilen becomes 0 and no entries are shown.
        _intButtonHeight = Height
        _intButtonWidth = Width
    End If
    OnPropertyChanged("ButtonHeight")
    OnPropertyChanged("ButtonWidth")
    OnSizeChanged()
End Sub
#End Region

End Class
End Namespace
