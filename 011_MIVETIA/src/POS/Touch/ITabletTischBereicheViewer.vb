' Shows table areas page by page for the tablet layout, with the same paging and button-geometry
' members as the other tablet viewers.
Imports MIVETIA.POS.Touch

Namespace POS.Touch

    Public Interface ITabletTischBereicheViewer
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
        ReadOnly Property TischBereicheCurrentPage As System.Collections.ObjectModel.ReadOnlyObservableCollection(Of ITischBereich)

        Sub SetButtonSize(ButtonSize As ButtonSizeType)

        ''' <summary>
        ''' Takes only a width, unlike the other viewers here, which also take a height.
        ''' </summary>
        Sub SetActualSize(Width As Integer)

    End Interface

End Namespace
