Namespace POS.Client

    ''' <summary>
    ''' Base of the admin dialogs that define a key: the till, the text length and the store.
    ''' </summary>
    Public MustInherit Class ButtonDefinitionClientBase
        Inherits ClientBase

        Private ReadOnly _objPOSClient As POSClientBase

        Protected Sub New(POSClient As POSClientBase)
            _objPOSClient = POSClient
        End Sub

        Public ReadOnly Property POSClient As POSClientBase
            Get
                Return _objPOSClient
            End Get
        End Property

        Public ReadOnly Property String_Max_Length As Integer
            Get
                Return _objPOSClient.String_Max_Length
            End Get
        End Property

        Protected ReadOnly Property DataService As POS.Client.IPOSDataServiceClient
            Get
                Return _objPOSClient.DataServiceClient
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Defines a navigation key (favourites area or product group) and where it shows.
    ''' </summary>
    Public Class NavigationsButtonDefinitionClient
        Inherits ButtonDefinitionClientBase

        Public Sub New(NavigationsButton As INavigationsButton, NavigationsButtons As INavigationsButtonsCollection, WarengruppenAuswahl As IWarengruppenAuswahl, POSClient As POSClientBase)
            MyBase.New(POSClient)
            Me.NavigationsButton = NavigationsButton
            Me.NavigationsButtons = NavigationsButtons
            Me.WarengruppenAuswahl = WarengruppenAuswahl
            ' A new key offers the tills and branches it may show on.
            If NavigationsButton.KassenAuswahl.Count = 0 Then
                Dim Kassen As New List(Of INavigationsButtonKassaDataItem), Filiallager As New List(Of IFiliallager), Belegkreise As New List(Of IKassaBelegkreis)
                POSClient.OnNavigationsButtonsAdminModus(Kassen, Filiallager, Belegkreise)
                NavigationsButton.KassenAuswahl.Add(New NavigationsButtonKassaItem(Kassen, Filiallager, Belegkreise, NavigationsButton.ID))
            End If
        End Sub

        Public ReadOnly Property NavigationsButton As INavigationsButton
        Public ReadOnly Property NavigationsButtons As INavigationsButtonsCollection
        Public ReadOnly Property WarengruppenAuswahl As IWarengruppenAuswahl

        ''' <summary>
        ''' The product group a group key shows, chosen in the dialog's group tree: the key keeps its ID.
        ''' </summary>
        Public Property Warengruppe As IWarengruppenAuswahlItem
            Get
                Return WarengruppenAuswahl.GetItem(NavigationsButton.DatensatzID)
            End Get
            Set(value As IWarengruppenAuswahlItem)
                If value IsNot Nothing Then NavigationsButton.DatensatzID = value.ID
                OnPropertyChanged(NameOf(Warengruppe))
            End Set
        End Property

        ''' <summary>
        ''' Stores the key (and where it shows); a new key joins the navigation bar.
        ''' </summary>
        Public Async Function Speichern() As Task
            Await DataService.NavigationsButtonSpeichern(NavigationsButton, POSClient.EinstellungenKassa)
            If Not NavigationsButtons.Contains(NavigationsButton) Then
                NavigationsButton.KassenAuswahl.Clear()
                NavigationsButtons.AddNavigationsButton(NavigationsButton)
            End If
        End Function

        Public Async Function Loeschen() As Task
            Await DataService.NavigationsButtonLoeschen(NavigationsButton, POSClient.EinstellungenKassa)
            NavigationsButtons.Remove(NavigationsButton)
        End Function

    End Class

    ''' <summary>
    ''' Defines a product or group key of the current favourites area.
    ''' </summary>
    Public Class ProduktButtonDefinitionClient
        Inherits ButtonDefinitionClientBase

        ''' <summary>
        ''' The kind and group of the key defined last, offered again for the next one.
        ''' </summary>
        Public Shared Property LastProduktButtonType As ProduktButtonType
        Public Shared Property LastProduktButtonWarengruppe As IWarengruppenAuswahlItem

        Public Sub New(ProduktButton As IProduktButton, POSClient As POSClientBase)
            MyBase.New(POSClient)
            Me.ProduktButton = ProduktButton
        End Sub

        Public ReadOnly Property ProduktButton As IProduktButton

        Public Async Function Speichern() As Task
            Await DataService.ProduktButtonSpeichern(ProduktButton, POSClient.AktuellerNavigationsButton)
            LastProduktButtonType = ProduktButton.Type
            LastProduktButtonWarengruppe = ProduktButton.Warengruppe
            POSClient.ProduktButtonViewer.DefinitionUebernehmen(ProduktButton)
        End Function

        Public Async Function Loeschen() As Task
            Await DataService.ProduktButtonLoeschen(ProduktButton, POSClient.EinstellungenKassa)
            POSClient.ProduktButtonViewer.ProduktButtonLoeschen(ProduktButton)
        End Function

    End Class

    ''' <summary>
    ''' Defines a user function key (POSUserButtons).
    ''' </summary>
    Public Class FunktionsButtonDefinitionClient
        Inherits ButtonDefinitionClientBase

        Private _objFunktionsButton As IFunktionsButton

        Public Sub New(FunktionsButton As IFunktionsButton, POSClient As POSClientBase)
            MyBase.New(POSClient)
            _objFunktionsButton = FunktionsButton
        End Sub

        Public ReadOnly Property FunktionsButton As IFunktionsButton
            Get
                Return _objFunktionsButton
            End Get
        End Property

        Public Sub SetButton(Button As IFunktionsButton)
            If SetProperty(_objFunktionsButton, Button, NameOf(FunktionsButton)) Then OnPropertyChanged(NameOf(FunktionsButton))
        End Sub

        Public Function Speichern() As Task
            Return DataService.FunktionsButtonSpeichern(FunktionsButton)
        End Function

        ''' <summary>
        ''' The tablet dialog edits all user keys at once and stores them together.
        ''' </summary>
        Public Function TABLETSpeichern() As Task
            Return DataService.FunktionsButtonsSpeichern(POSClient.BenutzerFunktionsButtons)
        End Function

        Public Sub TABLETAbbrechen()
            SetButton(Nothing)
        End Sub

    End Class

    ''' <summary>
    ''' Defines the text and colour of a product group key.
    ''' </summary>
    Public Class WarengruppeDefinitionClient
        Inherits ButtonDefinitionClientBase

        Private ReadOnly _objProduktButton As IProduktButton
        Private ReadOnly _objEinstellungen As IEinstellungenKassa

        Public Sub New(ProduktButton As IProduktButton, Einstellungen As IEinstellungenKassa, POSClient As POSClientBase)
            MyBase.New(POSClient)
            _objProduktButton = ProduktButton
            _objEinstellungen = Einstellungen
            Warengruppe = If(ProduktButton.Warengruppe, POSClient.WarengruppenAuswahl.GetItem(ProduktButton.DatensatzID))
        End Sub

        Public ReadOnly Property Warengruppe As IWarengruppenAuswahlItem

        Public Async Function Speichern() As Task
            Await DataService.WarengruppeSpeichern(Warengruppe, _objEinstellungen)
            _objProduktButton.SetValues(Warengruppe)
        End Function

    End Class

    ''' <summary>
    ''' Defines an option key and the groups it is offered for.
    ''' </summary>
    Public Class OptionButtonDefinitionClient
        Inherits ButtonDefinitionClientBase

        Public Sub New(OptionsButton As IOptionsButton, POSClient As POSClientBase)
            MyBase.New(POSClient)
            Me.OptionsButton = OptionsButton
        End Sub

        Public ReadOnly Property OptionsButton As IOptionsButton

        Public Function Speichern() As Task
            Return DataService.OptionsButtonSpeichern(OptionsButton, POSClient.EinstellungenKassa)
        End Function

        Public Function Loeschen() As Task
            Return DataService.OptionsButtonLoeschen(OptionsButton, POSClient.EinstellungenKassa)
        End Function

    End Class

End Namespace
