' Shows navigation buttons one page at a time for the tablet layout. Geometry is set through
' SetButtonSize and SetActualSize, and paging is done through NextPage and PreviousPage. Separate
' properties give the position and visibility of the previous/next buttons.
Imports MIVETIA.POS.Touch

Namespace POS.Touch

    Public Interface ITabletNavigationButtonsViewer
        Inherits IObjectBase

        Sub Initialize()


        Sub NextPage()
        Sub PreviousPage()

        ReadOnly Property NextPageEnabled As Boolean
        ReadOnly Property PreviousPageEnabled As Boolean

        ReadOnly Property PreviousNextButtonsVisible As Boolean

        ReadOnly Property ButtonHeight As Integer
        ReadOnly Property ButtonWidth As Integer

        ReadOnly Property PrevNextButtonPositionX As Integer
        ReadOnly Property PrevNextButtonPositionY As Integer

        ReadOnly Property PageNumber As Integer
        ReadOnly Property PageCount As Integer
        ReadOnly Property NavigationButtonsCurrentPage As System.Collections.ObjectModel.ReadOnlyObservableCollection(Of INavigationsButton)

        Sub SetButtonSize(ButtonSize As ButtonSizeType)

        Sub SetActualSize(Width As Integer, Height As Integer)
    End Interface

End Namespace
