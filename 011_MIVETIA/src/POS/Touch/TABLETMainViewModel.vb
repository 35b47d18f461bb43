' Tablet main view model that decides which page is shown and switches pages in response to client
' and parking state. Every view model that has ever been made active is kept in a list, so
' SelectViewModel can return to it by type. Activating the entry page starts the parking
' notification, and activating any other page stops it. Property-change handlers on the client and
' its parking function open the finish, rebooking or billing pages. These handlers are attached
' only once the client has finished initializing. The most recently constructed instance is
' exposed through Current.
Imports MIVETIA.POS.Client

Namespace POS.Touch
Public Class TABLETMainViewModel
    Inherits POSViewModelBase


    ''' <summary>
    ''' Einzige Instanz des Models
    ''' </summary>
    Private Shared _objCurrent As TABLETMainViewModel = Nothing

    ''' <summary>
    ''' Zugriff auf die Einzige Instanz des TABLETMainViewModels
    ''' </summary>
    Public Shared ReadOnly Property Current() As TABLETMainViewModel
        Get
            Return _objCurrent
        End Get
    End Property

    Public Sub New(CurrentClient As POSClientBase)
        MyBase.New(CurrentClient)

        ' If initialization has already finished, InitializeComplete will not fire again, so the
        ' handlers are attached right away. Otherwise attachment waits for that event.
        If Client.InitializeCompleted Then
            SetHandlerTABLETViewSteuerung()
        Else
            AddHandler Client.InitializeComplete, AddressOf SetHandlerTABLETViewSteuerung
        End If

        AddHandler Client.AutoStartBenutzerLogOn, AddressOf TABLETKassierAuswahlViewModel.Anzeigen

        ' Each construction overwrites the shared instance, so Current refers to the most recently
        ' created model.
        _objCurrent = Me

        ' Einstiegsparkbereich anzeigen
        ActiveViewModel = New TABLETEinstiegViewModel(Me.Client)

        BonAbschlussFertigstellenBereich = New BonAbschlussFertigstellenViewModel(Me.Client)

    End Sub

    Private _objActiveViewModel As ViewModelBase = Nothing
    Public Property ActiveViewModel As ViewModelBase
        Get
            Return _objActiveViewModel
        End Get
        Set(value As ViewModelBase)
            ' Only a real change is processed. _objViewModels is initialized before the
            ' constructor body runs, so the first assignment in New already registers the entry
            ' page and starts the notification.
            If MyBase.SetProperty(_objActiveViewModel, value, "ActiveViewModel") Then
                If _objViewModels.Contains(value) = False Then
                    _objViewModels.Add(value)
                End If
                ' IsAssignableFrom also matches subclasses of the entry view model.
                If GetType(TABLETEinstiegViewModel).IsAssignableFrom(value.GetType) Then
                    Client.ParkFunktion.ParkfunktionNotification.Start()
                Else
                    Client.ParkFunktion.ParkfunktionNotification.Stop()
                End If
            End If
        End Set
    End Property


    Private _BonAbschlussFertigstellenBereich As BonAbschlussFertigstellenViewModel
    Public Property BonAbschlussFertigstellenBereich() As BonAbschlussFertigstellenViewModel
        Get
            Return _BonAbschlussFertigstellenBereich
        End Get
        Set(ByVal value As BonAbschlussFertigstellenViewModel)
            _BonAbschlussFertigstellenBereich = value
        End Set
    End Property

    Public Function SelectViewModel(ViewModelType As Type) As Boolean
        ' Matches the exact runtime type only. It returns False if no instance of that type was
        ' activated before.
        Dim objViewModel As ViewModelBase = _objViewModels.Where(Function(x) x.GetType() Is ViewModelType).FirstOrDefault
        If objViewModel IsNot Nothing Then
            ActiveViewModel = objViewModel
            Return True
        End If
        Return False
    End Function

    Private _objViewModels As New List(Of ViewModelBase)

#Region "Tablet-Spezifische Einträge"

    Private Sub SetHandlerTABLETViewSteuerung()
        AddHandler Client.PropertyChanged, AddressOf OnClientPropertyChanged
        AddHandler Client.ParkFunktion.PropertyChanged, AddressOf OnParkbereichPropertyChanged
    End Sub

    Private Sub OnClientPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        ' Reacts only when Abschluss becomes True. A change to False opens nothing.
        If e.PropertyName.Equals("Abschluss") Then
            If Client.Abschluss Then
                TABLETFertigstellenViewModel.Anzeigen()
            End If
        End If
    End Sub

    Private Sub OnParkbereichPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName.Equals("UmparkenAnzeigen") Then
            ' True opens the rebooking page and False opens the billing page.
            If Client.ParkFunktion.UmparkenAnzeigen Then
                TABLETUmparkenViewModel.Anzeigen()
            Else
                TABLETAbrechnenViewModel.Anzeigen()
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Mit dieser Funktion wird der Bediener auf die Hauptmaske (Einstieg) verwiesen. Es werden Anpassungen für Tablet-Modus vorgenommen.
    ''' </summary>
    Public Async Sub ZurueckZuEinstieg()
        SelectViewModel(GetType(TABLETEinstiegViewModel))

        ' iIndex stays 0 unless portrait mode is on and an area is selected. It captures the
        ' area's position before the viewers and parking are reinitialized. For example, a third
        ' area gives 2, and TischBereiche(2) is selected again afterwards. With no selection in
        ' portrait mode, the first area is selected.
        Dim iIndex As Integer
        If Client.EinstellungenKassa.TabletModusHochformat And Client.ParkFunktion.AktuellerTischBereich IsNot Nothing Then
            iIndex = Client.ParkFunktion.TischBereiche.IndexOf(Client.ParkFunktion.AktuellerTischBereich)
        End If

        Client.ParkFunktion.TabletTischBereicheViewer.Initialize()
        If Client.EinstellungenKassa.TabletModusHochformat = True Then
            Await Client.ParkFunktion.ParkenAktivieren(False)
        End If
        Client.ParkFunktion.TabletUmparkenTischBereicheViewer.Initialize()

        If Client.EinstellungenKassa.TabletModusHochformat = True Then
            Client.ParkFunktion.AktuellerTischBereich = Client.ParkFunktion.TischBereiche(iIndex)
        End If

        Client.TABLETViewSteuerung.SetButtonsEnabled()
    End Sub

End Class
End Namespace
