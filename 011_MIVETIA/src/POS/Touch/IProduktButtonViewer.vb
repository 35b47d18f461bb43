' Shows product buttons page by page, sized by SetButtonSize and SetActualSize. It is filled
' through Clear and AddProduktButtons, and offers admin actions for taking over or deleting a
' button definition.
Imports MIVETIA.POS.Touch

Namespace POS.Touch

    Public Interface IProduktButtonViewer
        Inherits IObjectBase

        Property AdminModus As Boolean

        ReadOnly Property ActualHeight As Integer
        ReadOnly Property ActualWidth As Integer

        ReadOnly Property ButtonHeight As Integer
        ReadOnly Property ButtonWidth As Integer

        ReadOnly Property NavigationsButtonPositionX As Integer
        ReadOnly Property NavigationsButtonPositionY As Integer

        ReadOnly Property FontSize As Integer

        Sub SetButtonSize(ButtonSize As ButtonSizeType)
        Sub SetActualSize(Width As Integer, Height As Integer)

        ReadOnly Property PageSize As Integer
        ReadOnly Property PageNumber As Integer
        ReadOnly Property PageCount As Integer
        ''' <summary>
        ''' Unlike the read-only ProduktButtons, this current-page collection is writable through
        ''' the interface.
        ''' </summary>
        ReadOnly Property ProduktButtonsCurrentPage As System.Collections.ObjectModel.ObservableCollection(Of IProduktButton)

        Sub NextPage()
        Sub PreviousPage()

        ReadOnly Property NextPageEnabled As Boolean
        ReadOnly Property PreviousPageEnabled As Boolean


        Sub Clear()
        Sub AddProduktButtons(Buttons As IEnumerable(Of IProduktButton))

        Sub DefinitionUebernehmen(Button As IProduktButton)
        Sub ProduktButtonLoeschen(Button As IProduktButton)

        ReadOnly Property ProduktButtons As System.Collections.ObjectModel.ReadOnlyCollection(Of IProduktButton)

        ReadOnly Property PageNavigationItems As System.Collections.ObjectModel.ReadOnlyObservableCollection(Of IProduktButtonPageNavigation)
        ''' <summary>
        ''' Settable, so a page can be picked from PageNavigationItems as well as reached by
        ''' NextPage and PreviousPage.
        ''' </summary>
        Property SelectedPageNavigation As IProduktButtonPageNavigation

        Property IsBusy As Boolean
    End Interface

End Namespace
