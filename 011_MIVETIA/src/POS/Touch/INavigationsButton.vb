Namespace POS.Touch
    Public Interface INavigationsButton
        Inherits IObjectBase

        Property ID As Long
        Property Text As String
        ''' <summary>
        ''' Defaulttext geht verloren bei Reset auf Original - Button - Layout
        ''' </summary>
        ''' <remarks></remarks>
        Property DefaultText As String
        Property Type As NavigationsButtonType
        ''' <summary>
        ''' Position among the buttons; the whole order is saved through
        ''' NavigationsButtonReihenfolgeSpeichern on the collection.
        ''' </summary>
        Property Index As Integer

        ReadOnly Property AnzeigeText As String

        Property DatensatzID As Long

        ReadOnly Property AuswahlWarengruppeEnabled As Boolean

        ReadOnly Property AuswahlFavoritEnabled As Boolean 'Favoriten bestehen aus Produkten und Warengruppen!

        ReadOnly Property Visible As Boolean

        ''' <summary>
        ''' Top-level tree items; the levels are linked through Parent and Children on
        ''' INavigationsButtonKassaItem.
        ''' </summary>
        ReadOnly Property KassenAuswahl As Collections.ObjectModel.ObservableCollection(Of INavigationsButtonKassaItem)
        ReadOnly Property KassenAuswahlText As String

    End Interface
End Namespace
