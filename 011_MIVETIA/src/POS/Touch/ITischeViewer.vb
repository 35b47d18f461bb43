' Shows tables page by page, with paging, previous/next button placement and button geometry like
' the other viewers.
Imports MIVETIA.POS.Touch

Namespace POS.Touch

    Public Interface ITischeViewer
        Inherits IObjectBase

        ''' <summary>
        ''' Unlike the tablet viewers, the tables to show are passed in here, together with the
        ''' PositionenAufnehmen flag.
        ''' </summary>
        Sub Initialize(Tische As IEnumerable(Of ITisch), PositionenAufnehmen As Boolean)

        Sub NextPage()
        Sub PreviousPage()

        ReadOnly Property NextPageEnabled As Boolean
        ReadOnly Property PreviousPageEnabled As Boolean

        ReadOnly Property PreviousNextButtonsVisible As Boolean

        ReadOnly Property PrevNextButtonPositionX As Integer
        ReadOnly Property PrevNextButtonPositionY As Integer

        ReadOnly Property ButtonHeight As Integer
        ReadOnly Property ButtonWidth As Integer

        ReadOnly Property PageNumber As Integer
        ReadOnly Property PageCount As Integer
        ReadOnly Property TischeCurrentPage As System.Collections.ObjectModel.ReadOnlyObservableCollection(Of ITisch)

        Sub SetButtonSize(ButtonSize As ButtonSizeType)

        Sub SetActualSize(Width As Integer, Height As Integer)


    End Interface

End Namespace
