' Shows sellers page by page for the tablet layout, with paging, button geometry and previous/next
' button placement. GotoCurrentVerkaufer is given the seller to move to.
Imports MIVETIA.POS.Touch

Namespace POS.Touch

    Public Interface ITabletVerkaeuferViewer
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
        ReadOnly Property ButtonsCurrentPage As System.Collections.ObjectModel.ReadOnlyObservableCollection(Of IVerkaeufer)



        Sub SetButtonSize(ButtonSize As ButtonSizeType)

        Sub SetActualSize(Width As Integer, Height As Integer)

        Sub GotoCurrentVerkaufer(Verkaeufer As IVerkaeufer)
    End Interface

End Namespace
