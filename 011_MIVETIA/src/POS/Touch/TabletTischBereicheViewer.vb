Imports System.Collections.ObjectModel

Namespace POS.Touch
''' <summary>
''' Pages the table areas of the tablet entry screen: one row of area buttons across the width
''' that SetActualSize gives. Initialize reads the areas from the park control.
''' </summary>
Public Class TabletTischBereicheViewer
    Inherits ObjectBase
    Implements ITabletTischBereicheViewer

    ''' <summary>
    ''' True only after Initialize found a non-Nothing area list. While it is False, PageCount is 0
    ''' and the current page stays empty.
    ''' </summary>
    Private _booInitialized As Boolean = False
    Private ReadOnly _objParkfunktionSteuerung As MIVETIA.POS.Client.POSClientBase.ParkFunktionSteuerung
    Private _objTischBereiche As IEnumerable(Of ITischBereich)
    ''' <summary>
    ''' Page numbers count from 1.
    ''' </summary>
    Private _intPageNumber As Integer = 1
    Private _intPageCount As Integer = 1
    Private _intActualWidth As Integer = 0
    Private _intButtonHeight As Integer = 0
    Private _intButtonWidth As Integer = 0
    Private ReadOnly _objCurrentPage As New ObservableCollection(Of ITischBereich)
    ''' <summary>
    ''' The views get this read-only wrapper, which reflects every Clear and Add made on
    ''' _objCurrentPage.
    ''' </summary>
    Private ReadOnly _objCurrentPageReadonly As New ReadOnlyObservableCollection(Of ITischBereich)(_objCurrentPage)

    Public Sub New(ParkFunktionSteuerung As MIVETIA.POS.Client.POSClientBase.ParkFunktionSteuerung)
        _objParkfunktionSteuerung = ParkFunktionSteuerung
        ' Until a size type is chosen, buttons are 136 wide and 146 high.
        SetButtonSize(ButtonSizeType.None)
    End Sub

    ''' <summary>
    ''' Can be called again. The old list's handler is removed before the new list is hooked, so a
    ''' replaced list no longer repages this viewer and the same list is never hooked twice.
    ''' </summary>
    Public Sub Initialize() Implements ITabletTischBereicheViewer.Initialize
        Dim objAlt = TryCast(_objTischBereiche, Specialized.INotifyCollectionChanged)
        If objAlt IsNot Nothing Then RemoveHandler objAlt.CollectionChanged, AddressOf OnTischBereicheChanged
        _objTischBereiche = _objParkfunktionSteuerung.TischBereiche
        _booInitialized = _objTischBereiche IsNot Nothing
        Dim objNeu = TryCast(_objTischBereiche, Specialized.INotifyCollectionChanged)
        If objNeu IsNot Nothing Then AddHandler objNeu.CollectionChanged, AddressOf OnTischBereicheChanged
        ' Pages the newly read list at once, even when it raises no change events.
        OnTischBereicheChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Areas loaded or changed later are paged from the first page again.
    ''' </summary>
    Private Sub OnTischBereicheChanged(sender As Object, e As EventArgs)
        ' The page count is set before the page is filled, so the enabled flags announced by
        ' UpdateCurrentPage already use the new count.
        SetPageCount()
        _intPageNumber = 1
        UpdateCurrentPage()
    End Sub

    Public ReadOnly Property PageNumber As Integer Implements ITabletTischBereicheViewer.PageNumber
        Get
            Return _intPageNumber
        End Get
    End Property

    Public ReadOnly Property PageCount As Integer Implements ITabletTischBereicheViewer.PageCount
        Get
            Return _intPageCount
        End Get
    End Property

    Public ReadOnly Property NextPageEnabled As Boolean Implements ITabletTischBereicheViewer.NextPageEnabled
        Get
            Return PageNumber < PageCount
        End Get
    End Property

    Public ReadOnly Property PreviousPageEnabled As Boolean Implements ITabletTischBereicheViewer.PreviousPageEnabled
        Get
            Return PageNumber > 1
        End Get
    End Property

    Public ReadOnly Property PreviousNextButtonsVisible As Boolean Implements ITabletTischBereicheViewer.PreviousNextButtonsVisible
        Get
            Return PageCount > 1
        End Get
    End Property

    Public ReadOnly Property ButtonHeight As Integer Implements ITabletTischBereicheViewer.ButtonHeight
        Get
            Return _intButtonHeight
        End Get
    End Property

    Public ReadOnly Property ButtonWidth As Integer Implements ITabletTischBereicheViewer.ButtonWidth
        Get
            Return _intButtonWidth
        End Get
    End Property

    ''' <summary>
    ''' The previous/next buttons sit right of the row.
    ''' </summary>
    Public ReadOnly Property PrevNextButtonPositionX As Integer Implements ITabletTischBereicheViewer.PrevNextButtonPositionX
        Get
            ' For example, width 500 with button width 136 gives 3 buttons per page, so the arrows
            ' sit at x 408.
            Return PageSize * ButtonWidth
        End Get
    End Property

    Public ReadOnly Property PrevNextButtonPositionY As Integer Implements ITabletTischBereicheViewer.PrevNextButtonPositionY
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property TischBereicheCurrentPage As ReadOnlyObservableCollection(Of ITischBereich) Implements ITabletTischBereicheViewer.TischBereicheCurrentPage
        Get
            Return _objCurrentPageReadonly
        End Get
    End Property

    ''' <summary>
    ''' Buttons in one row: at least one while no width is known.
    ''' </summary>
    Private ReadOnly Property PageSize As Integer
        Get
            If _intActualWidth = 0 OrElse ButtonWidth = 0 Then Return 1
            ' For example, 500 \ 136 = 3. A width of 100 gives 0, which is raised to 1.
            Return Math.Max(1, _intActualWidth \ ButtonWidth)
        End Get
    End Property

    Public Sub NextPage() Implements ITabletTischBereicheViewer.NextPage
        If NextPageEnabled Then
            _intPageNumber += 1
            UpdateCurrentPage()
        End If
    End Sub

    Public Sub PreviousPage() Implements ITabletTischBereicheViewer.PreviousPage
        If PreviousPageEnabled Then
            _intPageNumber -= 1
            UpdateCurrentPage()
        End If
    End Sub

    ''' <summary>
    ''' This changes only the button size. The page count and page contents follow on the next
    ''' SetActualSize or area change.
    ''' </summary>
    Public Sub SetButtonSize(ButtonSize As ButtonSizeType) Implements ITabletTischBereicheViewer.SetButtonSize
        Select Case ButtonSize
            Case ButtonSizeType.Small
                SetButtonSize(100, 75)
            Case ButtonSizeType.Medium
                SetButtonSize(120, 90)
            Case ButtonSizeType.Large
                SetButtonSize(150, 110)
            Case Else
                SetButtonSize(136, 146)
        End Select
    End Sub

    Public Sub SetActualSize(Width As Integer) Implements ITabletTischBereicheViewer.SetActualSize
        ' A zero or negative width, such as from a collapsed element, is ignored and the last
        ' known width is kept.
        If Width <= 0 Then Exit Sub
        _intActualWidth = Width
        SetPageCount()
        _intPageNumber = 1
        UpdateCurrentPage()
        ' The arrow position depends on the width through PageSize.
        OnPropertyChanged("PrevNextButtonPositionX")
    End Sub

    Private Sub SetButtonSize(Width As Integer, Height As Integer)
        _intButtonWidth = Width
        _intButtonHeight = Height
        OnPropertyChanged("ButtonHeight")
        OnPropertyChanged("ButtonWidth")
    End Sub

    Private Sub SetPageCount()
        If Not _booInitialized Then
            _intPageCount = 0
        Else
            ' For example, 7 areas with 3 per page gives Ceiling(2.33) = 3 pages. An empty list
            ' still gives 1 page.
            _intPageCount = Math.Max(1, CInt(Math.Ceiling(_objTischBereiche.Count / PageSize)))
        End If
        OnPropertyChanged("PageCount")
    End Sub

    Private Sub UpdateCurrentPage()
        _objCurrentPage.Clear()
        If _booInitialized Then
            ' For example, page 2 with 3 per page skips 3 areas and takes areas 4 to 6.
            For Each objBereich In _objTischBereiche.Skip((PageNumber - 1) * PageSize).Take(PageSize)
                _objCurrentPage.Add(objBereich)
            Next
        End If
        OnPropertyChanged("PageNumber")
        OnPropertyChanged("PreviousPageEnabled")
        OnPropertyChanged("NextPageEnabled")
        OnPropertyChanged("PreviousNextButtonsVisible")
    End Sub

End Class
End Namespace
