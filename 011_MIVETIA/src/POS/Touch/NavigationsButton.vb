Namespace POS.Touch

    ''' <summary>
    ''' A key of the navigation bar: a favourites area or a product group (POSNavButtons).
    ''' </summary>
    Public Class NavigationsButton
        Inherits ObjectBase
        Implements INavigationsButton

        Private _lngID As Long
        Private _strText As String
        Private _strDefaultText As String
        Private _enmType As NavigationsButtonType
        Private _intIndex As Integer
        Private _lngDatensatzID As Long
        Private _booVisible As Boolean = True
        ''' <summary>
        ''' Created once and never replaced, so bindings to KassenAuswahl keep the same collection;
        ''' callers change its items, not the reference.
        ''' </summary>
        Private ReadOnly _objKassenAuswahl As New ObservableCollection(Of INavigationsButtonKassaItem)

        Public Property ID As Long Implements INavigationsButton.ID
            Get
                Return _lngID
            End Get
            Set(value As Long)
                SetProperty(_lngID, value)
            End Set
        End Property

        Public Property Text As String Implements INavigationsButton.Text
            Get
                Return _strText
            End Get
            Set(value As String)
                ' AnzeigeText depends on Text, so its change is raised too, but only when
                ' SetProperty reports that Text changed.
                If SetProperty(_strText, value) Then OnPropertyChanged(NameOf(AnzeigeText))
            End Set
        End Property

        Public Property DefaultText As String Implements INavigationsButton.DefaultText
            Get
                Return _strDefaultText
            End Get
            Set(value As String)
                ' DefaultText also feeds AnzeigeText, so AnzeigeText is notified here as well.
                If SetProperty(_strDefaultText, value) Then OnPropertyChanged(NameOf(AnzeigeText))
            End Set
        End Property

        Public Property Type As NavigationsButtonType Implements INavigationsButton.Type
            Get
                Return _enmType
            End Get
            Set(value As NavigationsButtonType)
                ' Both Auswahl flags are derived from Type, so the views bound to them are
                ' refreshed whenever the type changes.
                If SetProperty(_enmType, value) Then
                    OnPropertyChanged(NameOf(AuswahlWarengruppeEnabled))
                    OnPropertyChanged(NameOf(AuswahlFavoritEnabled))
                End If
            End Set
        End Property

        Public Property Index As Integer Implements INavigationsButton.Index
            Get
                Return _intIndex
            End Get
            Set(value As Integer)
                SetProperty(_intIndex, value)
            End Set
        End Property

        Public ReadOnly Property AnzeigeText As String Implements INavigationsButton.AnzeigeText
            Get
                ' Falls back to DefaultText when Text is Nothing or empty. Example: Text "" and
                ' DefaultText "Favoriten 1" gives "Favoriten 1", while Text "Getränke" gives
                ' "Getränke".
                Return If(String.IsNullOrEmpty(Text), DefaultText, Text)
            End Get
        End Property

        Public Property DatensatzID As Long Implements INavigationsButton.DatensatzID
            Get
                Return _lngDatensatzID
            End Get
            Set(value As Long)
                SetProperty(_lngDatensatzID, value)
            End Set
        End Property

        Public ReadOnly Property AuswahlWarengruppeEnabled As Boolean Implements INavigationsButton.AuswahlWarengruppeEnabled
            Get
                ' Example: a Favorit key disables the product-group choice. A Warengruppe key, or
                ' any other type, leaves it enabled.
                Return Type <> NavigationsButtonType.Favorit
            End Get
        End Property

        Public ReadOnly Property AuswahlFavoritEnabled As Boolean Implements INavigationsButton.AuswahlFavoritEnabled
            Get
                ' The mirror of AuswahlWarengruppeEnabled: only a Warengruppe key disables the
                ' favourites choice, so any type other than these two enables both.
                Return Type <> NavigationsButtonType.Warengruppe
            End Get
        End Property

        ''' <summary>
        ''' Has no setter; SetVisibility is the only way to change it.
        ''' </summary>
        Public ReadOnly Property Visible As Boolean Implements INavigationsButton.Visible
            Get
                Return _booVisible
            End Get
        End Property

        Public Sub SetVisibility(IsVisible As Boolean)
            ' Passes NameOf(Visible) because this method is not the property itself, so the
            ' notification names Visible.
            SetProperty(_booVisible, IsVisible, NameOf(Visible))
        End Sub

        Public ReadOnly Property KassenAuswahl As ObservableCollection(Of INavigationsButtonKassaItem) Implements INavigationsButton.KassenAuswahl
            Get
                Return _objKassenAuswahl
            End Get
        End Property

        Public ReadOnly Property KassenAuswahlText As String Implements INavigationsButton.KassenAuswahlText
            Get
                ' Shows only the first till's text, and gives Nothing when the collection is
                ' empty.
                Return _objKassenAuswahl.FirstOrDefault()?.KassenAuswahlText
            End Get
        End Property

    End Class

    ''' <summary>
    ''' One level of the product navigation: a navigation key, a product-group key or a search.
    ''' </summary>
    Public Class NavigationsEbene
        Inherits ObjectBase
        Implements INavigationsEbene

        ''' <summary>
        ''' Only the field that matches _enmType is filled; the other two stay Nothing.
        ''' </summary>
        Private ReadOnly _enmType As NavigationsEbeneType
        Private ReadOnly _objNavigationsButton As INavigationsButton
        Private ReadOnly _objProduktButton As IProduktButton
        Private ReadOnly _strSuchString As String

        ''' <summary>
        ''' Each constructor fixes the level's type and sets only its own source.
        ''' </summary>
        Public Sub New(NavigationsButton As INavigationsButton)
            _enmType = NavigationsEbeneType.NavigationsButton
            _objNavigationsButton = NavigationsButton
        End Sub

        Public Sub New(ProduktButton As IProduktButton)
            _enmType = NavigationsEbeneType.ProduktButton
            _objProduktButton = ProduktButton
        End Sub

        Public Sub New(SuchString As String)
            _enmType = NavigationsEbeneType.ProduktSuche
            _strSuchString = SuchString
        End Sub

        Public ReadOnly Property Type As NavigationsEbeneType Implements INavigationsEbene.Type
            Get
                Return _enmType
            End Get
        End Property

        Public ReadOnly Property Text As String Implements INavigationsEbene.Text
            Get
                Select Case _enmType
                    ' Uses AnzeigeText, so a navigation key without its own text shows its default
                    ' text.
                    Case NavigationsEbeneType.NavigationsButton : Return _objNavigationsButton.AnzeigeText
                    Case NavigationsEbeneType.ProduktButton : Return _objProduktButton.Text
                    ' Reached only for ProduktSuche levels, which return the search string given
                    ' to the constructor.
                    Case Else : Return _strSuchString
                End Select
            End Get
        End Property

        Public ReadOnly Property NavigationsButton As INavigationsButton Implements INavigationsEbene.NavigationsButton
            Get
                ' Nothing unless the level was built from a navigation key.
                Return _objNavigationsButton
            End Get
        End Property

        Public ReadOnly Property ProduktButton As IProduktButton Implements INavigationsEbene.ProduktButton
            Get
                ' Nothing unless the level was built from a product key.
                Return _objProduktButton
            End Get
        End Property

        Public ReadOnly Property SuchString As String Implements INavigationsEbene.SuchString
            Get
                ' Nothing unless the level was built from a search string.
                Return _strSuchString
            End Get
        End Property

    End Class

End Namespace
