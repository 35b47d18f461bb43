' Pages a set of ITisch into a grid sized from the area given to SetActualSize and a
' ButtonSizeType preset. It publishes the current page as a read-only observable collection, plus
' paging flags, button dimensions and the previous/next offset. Tables arrive through Initialize,
' optionally limited to those with positions, and sizing may come before or after Initialize
' because page work waits until a list is present. In portrait mode, read from
' POSClient.EinstellungenKassa.TabletModusHochformat at each computation, overflowing pages give
' up one cell for previous/next; landscape pages use every cell. FertigstellenAnzeigenCanged from
' ParkFunktionSteuerung re-announces PreviousNextButtonsVisible.
Imports System.Collections.ObjectModel

Namespace POS.Touch
Public Class TischeViewer

#Region "Private Felder"

    Inherits ObjectBase
    Implements ITischeViewer
    ''' <summary>
    ''' Becomes True when Initialize receives a list and returns to False when it receives Nothing;
    ''' SetPageCount and UpdateCurrentPage do nothing while it is False.
    ''' </summary>
    Private _booInitialized As Boolean = False
    Private _objParkfunktionSteuerung As MIVETIA.POS.Client.POSClientBase.ParkFunktionSteuerung
    Private _intPageNumber As Integer = 1
    Private _intPageCount As Integer = 1

    Private _intActualHeight As Integer = 0
    Private _intActualWidth As Integer = 0
    Private _objTischeCurrentPage As New ObservableCollection(Of ITisch)
    Private _objTischeCurrentPageReadonly As New ReadOnlyObservableCollection(Of ITisch)(_objTischeCurrentPage)
    Private _intButtonHeight As Integer = 0
    Private _intButtonWidth As Integer = 0
    Private _ButtonSizeType As ButtonSizeType


#End Region

#Region "Konstruktor"
    Public Sub New(ParkFunktionSteuerung As MIVETIA.POS.Client.POSClientBase.ParkFunktionSteuerung)
        _objParkfunktionSteuerung = ParkFunktionSteuerung
        ' The handler takes no parameters; Visual Basic's relaxed delegate conversion still lets
        ' AddressOf bind it to the event.
        AddHandler _objParkfunktionSteuerung.FertigstellenAnzeigenCanged, AddressOf Me.RefreshPreviousNextButtonsVisibility
    End Sub
#End Region

#Region "Public Properties"
    Public ReadOnly Property PageNumber() As Integer Implements ITischeViewer.PageNumber
        Get
            Return _intPageNumber
        End Get
    End Property

    Public ReadOnly Property PageCount() As Integer Implements ITischeViewer.PageCount
        Get
            Return _intPageCount
        End Get
    End Property

#End Region

#Region "Private Properties"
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


#End Region

#Region "ITischeViewer"
    Public ReadOnly Property TischeCurrentPage() As ReadOnlyObservableCollection(Of ITisch) Implements ITischeViewer.TischeCurrentPage
        Get
            Return _objTischeCurrentPageReadonly
        End Get
    End Property

    Public ReadOnly Property NextPageEnabled() As Boolean Implements ITischeViewer.NextPageEnabled
        Get
            If PageNumber >= PageCount Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property PreviousPageEnabled() As Boolean Implements ITischeViewer.PreviousPageEnabled
        Get
            If PageNumber = 1 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property PreviousNextButtonsVisible() As Boolean Implements ITischeViewer.PreviousNextButtonsVisible
        Get
            Return PageCount > 1
        End Get
    End Property

    Public ReadOnly Property ButtonHeight() As Integer Implements ITischeViewer.ButtonHeight
        Get
            Return _intButtonHeight
        End Get
    End Property

    Public ReadOnly Property ButtonWidth() As Integer Implements ITischeViewer.ButtonWidth
        Get
            Return _intButtonWidth
        End Get
    End Property

    Private ReadOnly Property AnzahlSpalten() As Integer
        Get
            ' Unlike in the sizing code, an unknown area or button width counts as 1 column, so
            ' PageSize is 1 before the first SetActualSize. It can still be 0 once a button is
            ' wider than the area.
            If ActualWidth = 0 Or ButtonWidth = 0 Then
                Return 1
            End If
            Return ActualWidth \ ButtonWidth

        End Get
    End Property

    Private ReadOnly Property AnzahlZeilen() As Integer
        Get
            If ActualHeight = 0 Or ButtonHeight = 0 Then
                Return 1
            End If
            Return ActualHeight \ ButtonHeight
        End Get
    End Property

    Private ReadOnly Property PageSize() As Integer
        Get
            Return AnzahlSpalten * AnzahlZeilen
        End Get
    End Property

    Public ReadOnly Property PrevNextButtonPositionX() As Integer Implements ITischeViewer.PrevNextButtonPositionX
        Get
            If AnzahlSpalten = 0 Then Return 0
            ' No +1 spacing here, because this class's SetButtonSize does not shorten buttons.
            ' Example: 600 px wide with 120-px buttons gives 5 columns and X = 4 × 120 = 480.
            Return (AnzahlSpalten - 1) * (ButtonWidth)

        End Get
    End Property

    Public ReadOnly Property PrevNextButtonPositionY() As Integer Implements ITischeViewer.PrevNextButtonPositionY
        Get
            If AnzahlZeilen = 0 Then Return 0
            Return (AnzahlZeilen - 1) * ButtonHeight
        End Get
    End Property

#End Region

#Region "Private Properties"

    Private Property ButtonSizeType() As ButtonSizeType
        Get
            Return _ButtonSizeType
        End Get
        Set(value As ButtonSizeType)
            _ButtonSizeType = value
        End Set
    End Property

    ''' <summary>
    ''' Holds either the caller's sequence or a deferred filter over it, so each Count, Skip and
    ''' Take re-evaluates the filter.
    ''' </summary>
    Private Property Tische() As IEnumerable(Of ITisch)
#End Region

    Public Sub Initialize(Tische As IEnumerable(Of ITisch), PositionenAufnehmen As Boolean) Implements ITischeViewer.Initialize
        ' With PositionenAufnehmen, only tables whose AnzahlPositionen is above 0 are listed. The
        ' query is deferred, so a table whose count changes appears or disappears at the next page
        ' computation.
        If PositionenAufnehmen AndAlso Tische IsNot Nothing Then
            Me.Tische = From t In Tische Where t.AnzahlPositionen > 0
        Else
            Me.Tische = Tische
        End If
        ' Tische here is the parameter, which shadows the property. Nothing clears the page and
        ' sets PageCount to 0, so NextPageEnabled, PreviousPageEnabled and
        ' PreviousNextButtonsVisible all become False.
        If Tische Is Nothing Then
            _booInitialized = False
            _objTischeCurrentPage.Clear()
            _intPageCount = 0
            SetPageNumber(1)
            OnPropertyChanged("PreviousPageEnabled")
            OnPropertyChanged("NextPageEnabled")
            OnPropertyChanged("PreviousNextButtonsVisible")
        Else
            _booInitialized = True
            SetPageCount()
            SetPageNumber(1)
            UpdateCurrentPage()
        End If
    End Sub

    Public Sub NextPage() Implements ITischeViewer.NextPage
        If NextPageEnabled Then
            _intPageNumber += 1
            PreviousNextPage()
        End If
    End Sub

    Public Sub PreviousPage() Implements ITischeViewer.PreviousPage
        If PageNumber > 1 Then
            _intPageNumber -= 1
            ' Recounts from the current list before stepping back; this matters when Tische is the
            ' filtered query.
            SetPageCount()
            OnPropertyChanged("PageCount")
            PreviousNextPage()
        End If
    End Sub

    Private Sub PreviousNextPage()
        OnPropertyChanged("PageCount")
        OnPropertyChanged("PageNumber")
        UpdateCurrentPage()
    End Sub

    Private Sub OnSizeChanged()
        SetPageCount()
        OnPropertyChanged("PageCount")
        SetPageNumber(1)
        UpdateCurrentPage()
        OnPropertyChanged("PrevNextButtonPositionX")
        OnPropertyChanged("PrevNextButtonPositionY")

    End Sub

    Private Sub SetPageNumber(NewValue As Integer)
        _intPageNumber = NewValue
        OnPropertyChanged("PageNumber")
    End Sub

    Private Sub SetPageCount()
        If Not _booInitialized Then Exit Sub
        If PageSize > 0 Then
            ' Portrait reserves a cell only when tables overflow; tables that fit fall through to
            ' one page. Example: 30 tables with PageSize 20 give Ceiling(30 / 19) = 2 pages.
            If _objParkfunktionSteuerung.POSClient.EinstellungenKassa.TabletModusHochformat AndAlso PageSize > 1 Then
                If Tische.Count > PageSize Then
                    _intPageCount = CInt(Math.Ceiling(Tische.Count / (PageSize - 1)))
                    Exit Sub
                End If
            Else
                ' Landscape, or a single-cell grid, uses full pages. Example: 30 tables with
                ' PageSize 20 give 2 pages; an empty list gives 0 pages here, while portrait with
                ' more than one cell gives 1.
                _intPageCount = CInt(Math.Ceiling(Tische.Count / PageSize))
                Exit Sub
            End If
        End If
        ' Reached when PageSize is 0 or when portrait tables fit on one page.
        _intPageCount = 1
    End Sub

    Public Sub SetActualSize(Width As Integer, Height As Integer) Implements ITischeViewer.SetActualSize


        ' Non-positive sizes are ignored; there is no unchanged-size check, so every valid call
        ' recomputes and returns to page 1.
        If Width <= 0 Or Height <= 0 Then Exit Sub
        _intActualHeight = Height
        _intActualWidth = Width
        OnPropertyChanged("ActualHeight")
        OnPropertyChanged("ActualWidth")
        ' Reapplies the current preset to the new area; before any SetButtonSize call this is the
        ' field's default enum value.
        SetButtonSize(Me.ButtonSizeType)
        OnSizeChanged()
    End Sub

    Private Sub UpdateCurrentPage()
        If Not _booInitialized Then Exit Sub
        _objTischeCurrentPage.Clear()
        Dim PageSize1 As Integer
        ' Must apply the same rule as SetPageCount: one cell fewer only in portrait mode with more
        ' tables than cells and more than one cell.
        If Tische.Count > PageSize AndAlso PageSize > 1 AndAlso _objParkfunktionSteuerung.POSClient.EinstellungenKassa.TabletModusHochformat Then
            '-1 für Prev Next Buttons
            PageSize1 = PageSize - 1
        Else
            PageSize1 = PageSize
        End If

        ' Page p starts at (p-1)×PageSize1. Example with PageSize 20 and 30 tables: in portrait,
        ' page 2 skips 19 and shows 11; in landscape, it skips 20 and shows 10.
        For Each tisch In Tische.Skip((PageNumber - 1) * PageSize1).Take(PageSize1)
            _objTischeCurrentPage.Add(tisch)
        Next
        OnPropertyChanged("PreviousPageEnabled")
        OnPropertyChanged("NextPageEnabled")
        OnPropertyChanged("PreviousNextButtonsVisible")
    End Sub

    Public Sub SetButtonSize(ByVal ButtonSize As ButtonSizeType) Implements ITischeViewer.SetButtonSize
        If Not ButtonSizeType = ButtonSize Then
            ButtonSizeType = ButtonSize
        End If
        Select Case ButtonSize

            ' Each preset is a minimum button size; the private overload stretches it to fill the
            ' area.
            Case MIVETIA.POS.Touch.ButtonSizeType.Small
                SetButtonSize(100, 75)
            Case MIVETIA.POS.Touch.ButtonSizeType.Medium
                SetButtonSize(120, 90)
            Case MIVETIA.POS.Touch.ButtonSizeType.Large
                SetButtonSize(150, 110)
            Case MIVETIA.POS.Touch.ButtonSizeType.None
                ' With no preset, the minimum depends on orientation, which is read from the
                ' settings on every call.
                If _objParkfunktionSteuerung.POSClient.EinstellungenKassa.TabletModusHochformat Then
                    SetButtonSize(70, 60)
                Else
                    SetButtonSize(130, 80)
                End If
        End Select
    End Sub

    Private Sub SetButtonSize(Width As Integer, Height As Integer)

        ' Only preset constants reach here, so the divisors are non-zero. Example: 600×400 with
        ' Medium 120×90 gives 5 columns and 4 rows; buttons become 600 \ 5 = 120 by 400 \ 4 = 100,
        ' with no pixel held back.
        Dim AnzahlSpaltenNeu As Integer = ActualWidth \ Width
        Dim AnzahlZeilenNeu As Integer = ActualHeight \ Height


        If AnzahlSpaltenNeu > 0 And AnzahlZeilenNeu > 0 Then

            _intButtonWidth = ActualWidth \ AnzahlSpaltenNeu

            _intButtonHeight = ActualHeight \ AnzahlZeilenNeu

        Else
            ' If the area cannot hold one preset button in some direction, the preset size is kept
            ' and AnzahlSpalten or AnzahlZeilen becomes 0, so PageSize is 0, PageCount is 1 and
            ' the page is empty.
            _intButtonHeight = Height
            _intButtonWidth = Width
        End If
        OnPropertyChanged("ButtonHeight")
        OnPropertyChanged("ButtonWidth")
        OnSizeChanged()
    End Sub

    Private Sub RefreshPreviousNextButtonsVisibility()
        ' Only re-announces the property so bindings read it again; PageCount itself is not
        ' recomputed here.
        OnPropertyChanged("PreviousNextButtonsVisible")
    End Sub

End Class
End Namespace
