' Pages the Visible navigation buttons into a grid that fits the area passed to SetActualSize. It
' publishes the current page as a read-only observable collection, along with paging flags, button
' dimensions and the offset of the previous/next control. A resize stores the area, derives the
' button size from a 108×60 minimum, recomputes the page count, returns to page 1 and refills the
' page. NextPage and PreviousPage then move within that count. When the buttons overflow one page,
' each page holds one button fewer so a cell stays free for previous/next, and page counting and
' page filling both apply that rule.
Imports System.Collections.ObjectModel

Namespace POS.Touch
Public Class TabletNavigationButtonsViewer
    Inherits ObjectBase
    Implements ITabletNavigationButtonsViewer

#Region "Private Felder"

''' <summary>
''' Set by Initialize during construction; SetPageCount and UpdateCurrentPage do nothing while it is
''' False.
''' </summary>
Private _booInitialized As Boolean = False
''' <summary>
''' Deferred LINQ query, so every Count, Skip and Take re-enumerates the source and sees each
''' button's Visible state at that moment, not at construction.
''' </summary>
Private _objNavigationsButtons As IEnumerable(Of INavigationsButton) = Nothing
Private _intPageNumber As Integer = 1
Private _intPageCount As Integer = 1
Private _intButtonHeight As Integer = 0
Private _intButtonWidth As Integer = 0
''' <summary>
''' Backing list that only this class edits; callers receive the read-only wrapper below, which
''' reflects each Clear and Add made here.
''' </summary>
Private _objNavigationButtonsCurrentPage As New ObservableCollection(Of INavigationsButton)
Private _objNavigationButtonsCurrentPageReadonly As New ReadOnlyObservableCollection(Of INavigationsButton)(_objNavigationButtonsCurrentPage)
Private _intActualHeight As Integer = 0
Private _intActualWidth As Integer = 0
Private _ButtonSizeType As ButtonSizeType
#End Region

#Region "Konstruktor"
Public Sub New(NavigationsButtons As INavigationsButtonsCollection)
    _objNavigationsButtons = From n As INavigationsButton In NavigationsButtons Where n.Visible
    ' The area is still 0×0, so PageSize is 0, PageCount becomes 1 and the current page stays
    ' empty until SetActualSize supplies a size.
    Me.Initialize()
End Sub

Private Sub Initialize() Implements ITabletNavigationButtonsViewer.Initialize

    _booInitialized = True
    SetPageCount()
    SetPageNumber(1)
    UpdateCurrentPage()

End Sub
#End Region

#Region "Public Properties"
Public ReadOnly Property PageNumber() As Integer Implements ITabletNavigationButtonsViewer.PageNumber
    Get
        Return _intPageNumber
    End Get
End Property
Public ReadOnly Property PageCount() As Integer Implements ITabletNavigationButtonsViewer.PageCount
    Get
        Return _intPageCount
    End Get
End Property
Public ReadOnly Property ButtonHeight() As Integer Implements ITabletNavigationButtonsViewer.ButtonHeight
    Get
        Return _intButtonHeight
    End Get
End Property
Public ReadOnly Property ButtonWidth() As Integer Implements ITabletNavigationButtonsViewer.ButtonWidth
    Get
        Return _intButtonWidth
    End Get
End Property
Public ReadOnly Property NextPageEnabled() As Boolean Implements ITabletNavigationButtonsViewer.NextPageEnabled
    Get
        ' Both a single page and a page number at or past the end disable forward paging.
        If PageNumber >= PageCount Then
            Return False
        Else
            Return True
        End If
    End Get
End Property
Public ReadOnly Property PreviousPageEnabled() As Boolean Implements ITabletNavigationButtonsViewer.PreviousPageEnabled
    Get
        If PageNumber = 1 Then
            Return False
        Else
            Return True
        End If
    End Get
End Property

Public ReadOnly Property PreviousNextButtonsVisible() As Boolean Implements ITabletNavigationButtonsViewer.PreviousNextButtonsVisible
    Get
        Return PageCount > 1
    End Get
End Property

Public ReadOnly Property PrevNextButtonPositionX() As Integer Implements ITabletNavigationButtonsViewer.PrevNextButtonPositionX
    Get
        ' Columns are ButtonWidth+1 apart because SetButtonSize takes one pixel off each button.
        ' Example: 500 px wide with 124-px buttons gives 4 columns and X = 3 × 125 = 375.
        If AnzahlSpalten = 0 Then Return 0
        Return (AnzahlSpalten - 1) * (ButtonWidth + 1)
    End Get
End Property
Public ReadOnly Property PrevNextButtonPositionY() As Integer Implements ITabletNavigationButtonsViewer.PrevNextButtonPositionY
    Get
        ' Example: 250 px high with 62-px buttons gives 4 rows and Y = 3 × 62 = 186.
        If AnzahlZeilen = 0 Then Return 0
        Return (AnzahlZeilen - 1) * ButtonHeight
    End Get
End Property
Public ReadOnly Property NavigationButtonsCurrentPage() As ReadOnlyObservableCollection(Of INavigationsButton) Implements ITabletNavigationButtonsViewer.NavigationButtonsCurrentPage
    Get
        Return _objNavigationButtonsCurrentPageReadonly
    End Get
End Property

#End Region

#Region "Private Properties"
Private ReadOnly Property AnzahlSpalten() As Integer
    Get
        ' An unknown area or button width gives 0 columns, which makes PageSize 0 and also keeps
        ' the division below from dividing by zero.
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

''' <summary>
''' Total cells, including the one that may be left free for previous/next.
''' </summary>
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

#Region "Public methoden"

Public Sub NextPage() Implements ITabletNavigationButtonsViewer.NextPage
    If NextPageEnabled Then
        _intPageNumber += 1
        PreviousNextPage()
    End If
End Sub
Public Sub PreviousPage() Implements ITabletNavigationButtonsViewer.PreviousPage
    If PageNumber > 1 Then
        _intPageNumber -= 1
        ' The page count is recomputed from the current button list before the page is refilled.
        SetPageCount()
        OnPropertyChanged("PageCount")
        PreviousNextPage()
    End If
End Sub
Public Sub SetActualSize(Width As Integer, Height As Integer) Implements ITabletNavigationButtonsViewer.SetActualSize
    ' Unchanged dimensions return early, so repeated layout passes at the same size do not jump
    ' back to page 1.
    If Not Width = ActualWidth Or Not Height = ActualHeight Then
        _intActualHeight = Height
        _intActualWidth = Width
        OnPropertyChanged("ActualHeight")
        OnPropertyChanged("ActualWidth")
        ' Always re-derives from the 108×60 minimum, replacing any earlier ButtonSizeType.
        SetButtonSize(ButtonSizeType.None)
        OnSizeChanged()
    End If
End Sub
Public Sub SetButtonSize(ByVal ButtonSize As ButtonSizeType) Implements ITabletNavigationButtonsViewer.SetButtonSize
    ' Only None maps to a size; any other value is stored but leaves button size and paging as
    ' they were.
    If Not ButtonSizeType = ButtonSize Then
        ButtonSizeType = ButtonSize
    End If
    Select Case ButtonSize
        Case ButtonSizeType.None
            SetButtonSize(108, 60)
    End Select
End Sub
#End Region

#Region "Interne Methoden"

Private Sub SetPageCount()
    If Not _booInitialized Then Exit Sub

    If PageSize > 0 Then
        ' If everything fits, there is one page; otherwise each page gives one cell to
        ' previous/next. Example: 40 buttons and PageSize 16 give Ceiling(40 / 15) = 3 pages.
        If _objNavigationsButtons.Count > PageSize AndAlso PageSize > 1 Then
            _intPageCount = CInt(Math.Ceiling(_objNavigationsButtons.Count / (PageSize - 1)))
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
    ' Every resize returns to page 1, since the old page number may exceed the new count.
    SetPageNumber(1)
    UpdateCurrentPage()

    OnPropertyChanged("PrevNextButtonPositionX")
    OnPropertyChanged("PrevNextButtonPositionY")
End Sub
Private Sub UpdateCurrentPage()

    If Not _booInitialized Then Exit Sub

    _objNavigationButtonsCurrentPage.Clear()
    Dim PageSize1 As Integer
    ' Must follow the same rule as SetPageCount. Example: 40 buttons, PageSize 16, page 3 means
    ' Skip 30 and Take 15, which leaves the last 10 buttons.
    If _objNavigationsButtons.Count > PageSize Then
        '-1 für Prev Next Buttons
        PageSize1 = PageSize - 1
    Else
        PageSize1 = PageSize
    End If

    For Each kasseButton In _objNavigationsButtons.Skip((PageNumber - 1) * PageSize1).Take(PageSize1)
        _objNavigationButtonsCurrentPage.Add(kasseButton)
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

    ' Fits as many minimum-size buttons as the area allows, then stretches them to fill it.
    ' Example: 500×250 gives 4 columns and 4 rows, so width becomes Truncate(125) - 1 = 124 and
    ' height 250 \ 4 = 62.
    Dim AnzahlSpaltenNeu As Integer = ActualWidth \ Width
    Dim AnzahlZeilenNeu As Integer = ActualHeight \ Height

    If AnzahlSpaltenNeu > 0 And AnzahlZeilenNeu > 0 Then

        _intButtonWidth = CInt(Math.Truncate(ActualWidth / AnzahlSpaltenNeu) - 1)
        _intButtonHeight = ActualHeight \ AnzahlZeilenNeu

    Else
        ' If the area cannot hold one minimum button in some direction, the minimum is kept,
        ' AnzahlSpalten or AnzahlZeilen becomes 0 and the page is empty.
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
