Namespace POS.Client
    Partial Public MustInherit Class POSClientBase

        Public Enum ArtAbschluss
            StandardAbschluss
            SchnellAbschluss
            WertgutscheinAbschluss
        End Enum

        Public Enum ArtTagesabschluss
            Anzeigen
            DruckOptionen
            Schliessen
            IstKassastand
            Durchfuehren
            JournalDrucken
        End Enum

        ''' <summary>
        ''' Parking receipts on tables (or as free bons), taking them up again, moving and
        ''' splitting them. The host writes the parked bons (PositionenParken); they are read back
        ''' through the client's data hooks.
        ''' </summary>
        Public Class ParkFunktionSteuerung
            Inherits ObjectBase

            ''' <summary>
            ''' The owning client. Every load (LoadTischBereiche, LoadGeparkteBons, ProduktSuchen)
            ''' and every send (OnSendEventData) goes through it, so this class keeps no data source
            ''' of its own.
            ''' </summary>
            Private ReadOnly _objPOSClient As POSClientBase
            ''' <summary>
            ''' These three collections are readonly and are refilled in place with Clear and Add
            ''' rather than replaced. Bindings and the views built on _objVorhandenePositionen
            ''' therefore keep pointing at the same instance.
            ''' </summary>
            Private ReadOnly _objTischBereiche As New ObservableCollection(Of ITischBereich)
            Private ReadOnly _objSelectedBons As New ObservableCollection(Of IGeparkterBon)
            Private ReadOnly _objVorhandenePositionen As New ObservableCollection(Of IGeparktePosition)
            ''' <summary>
            ''' Unlike the observable collections, this list is replaced as a whole by each
            ''' BonsLaden. A caller that kept the result of GeparkteBons holds the earlier list
            ''' until it reads the property again after the change notification.
            ''' </summary>
            Private _objGeparkteBons As New List(Of IGeparkterBon)
            Private _objAktuellerTischBereich As ITischBereich
            Private _objAktuellerBon As IGeparkterBon
            Private _objUmparkenSelectedBon As IGeparkterBon
            Private _booFensterAnzeigen, _booUmparkenAnzeigen, _booAusBonSplitten, _booMehrfachAuswahl, _booPositionenAufnehmen As Boolean
            ''' <summary>
            ''' These are declared As Object and cast back on each read by their lazy properties, so
            ''' each field stays Nothing until its property is first read.
            ''' </summary>
            Private _objTischeViewer, _objUmparkenTischeViewer As Object
            Private _objTabletTischBereicheViewer, _objTabletUmparkenTischBereicheViewer As Object
            Private _objTabletViewVorhanden, _objTabletViewUebernahme As Object
            ''' <summary>
            ''' Created on first read of ParkfunktionNotification. This class only creates it and
            ''' attaches the handler; it never starts or stops it.
            ''' </summary>
            Private _objNotification As Timers.Timer

            Public Event PosUebernehmenChanged As EventHandler
            ''' <summary>
            ''' Subscribers must use this exact spelling. The event is raised only when
            ''' FensterAnzeigen actually changes value.
            ''' </summary>
            Public Event FertigstellenAnzeigenCanged As EventHandler

            Public Sub New(POSClient As POSClientBase)
                _objPOSClient = POSClient
            End Sub

            Public ReadOnly Property POSClient As POSClientBase
                Get
                    Return _objPOSClient
                End Get
            End Property

            Public ReadOnly Property TischBereiche As ObservableCollection(Of ITischBereich)
                Get
                    Return _objTischBereiche
                End Get
            End Property

            Public ReadOnly Property SelectedBons As ObservableCollection(Of IGeparkterBon)
                Get
                    Return _objSelectedBons
                End Get
            End Property

            Public ReadOnly Property VorhandenePositionen As ObservableCollection(Of IGeparktePosition)
                Get
                    Return _objVorhandenePositionen
                End Get
            End Property

            Public ReadOnly Property GeparkteBons As IEnumerable(Of IGeparkterBon)
                Get
                    Return _objGeparkteBons
                End Get
            End Property

            ''' <summary>
            ''' Example: two selected bons with display texts "T1" and "T2" give "T1, T2", and an
            ''' empty selection gives an empty string. Its change notification is raised only in
            ''' GeparkterBonGewaehlt.
            ''' </summary>
            Public ReadOnly Property AnzeigeSelectedBons As String
                Get
                    Return String.Join(", ", _objSelectedBons.Select(Function(b) b.AnzeigeText))
                End Get
            End Property

            ''' <summary>
            ''' The chosen area shows its tables, each with the bon parked on it.
            ''' </summary>
            Public Property AktuellerTischBereich As ITischBereich
                Get
                    Return _objAktuellerTischBereich
                End Get
                Set(value As ITischBereich)
                    ' SetProperty returns True only on a real change, so assigning the same area
                    ' does not reset the pagers. ParkenAktivieren clears the backing field first
                    ' to force that reset.
                    If SetProperty(_objAktuellerTischBereich, value) Then TischeViewerInitialisieren()
                End Set
            End Property

            Public Property AktuellerBon As IGeparkterBon
                Get
                    Return _objAktuellerBon
                End Get
                Set(value As IGeparkterBon)
                    SetProperty(_objAktuellerBon, value)
                End Set
            End Property

            Public Property UmparkenSelectedBon As IGeparkterBon
                Get
                    Return _objUmparkenSelectedBon
                End Get
                Set(value As IGeparkterBon)
                    SetProperty(_objUmparkenSelectedBon, value)
                End Set
            End Property

            Public Property FensterAnzeigen As Boolean
                Get
                    Return _booFensterAnzeigen
                End Get
                Set(value As Boolean)
                    ' The window flag and FertigstellenAnzeigenCanged move together. Reassigning
                    ' the current value raises nothing.
                    If SetProperty(_booFensterAnzeigen, value) Then RaiseEvent FertigstellenAnzeigenCanged(Me, EventArgs.Empty)
                End Set
            End Property

            Public Property UmparkenAnzeigen As Boolean
                Get
                    Return _booUmparkenAnzeigen
                End Get
                Set(value As Boolean)
                    SetProperty(_booUmparkenAnzeigen, value)
                End Set
            End Property

            Public Property AusBonSplitten As Boolean
                Get
                    Return _booAusBonSplitten
                End Get
                Set(value As Boolean)
                    SetProperty(_booAusBonSplitten, value)
                End Set
            End Property

            Public Property MehrfachAuswahl As Boolean
                Get
                    Return _booMehrfachAuswahl
                End Get
                Set(value As Boolean)
                    SetProperty(_booMehrfachAuswahl, value)
                End Set
            End Property

            Public Property PositionenAufnehmen As Boolean
                Get
                    Return _booPositionenAufnehmen
                End Get
                Set(value As Boolean)
                    ' In ParkenAktivieren this can run against the previous area, because the
                    ' areas are reloaded afterwards. The area is then reassigned, which
                    ' initialises the pagers again with the new tables.
                    If SetProperty(_booPositionenAufnehmen, value) Then TischeViewerInitialisieren()
                End Set
            End Property

            ''' <summary>
            ''' The screens' pagers are made when a screen first asks for them and start again at page 1
            ''' when the area or PositionenAufnehmen changes (moving offers every table of the area).
            ''' </summary>
            Public ReadOnly Property TischeViewer As TischeViewer
                Get
                    ' Built on first access with this controller as owner. Later reads return the
                    ' same pager, which Initialize resets.
                    If _objTischeViewer Is Nothing Then _objTischeViewer = New TischeViewer(Me)
                    Return CType(_objTischeViewer, TischeViewer)
                End Get
            End Property

            Private Sub TischeViewerInitialisieren()
                ' With no areas loaded there is nothing to page, and both pagers keep whatever
                ' they showed before.
                If AktuellerTischBereich Is Nothing Then Exit Sub
                TischeViewer.Initialize(AktuellerTischBereich.Tische, PositionenAufnehmen)
                ' The move target pager always gets False, whatever mode the window is in.
                UmparkenTischeViewer.Initialize(AktuellerTischBereich.Tische, False)
            End Sub

            Public ReadOnly Property UmparkenTischeViewer As TischeViewer
                Get
                    If _objUmparkenTischeViewer Is Nothing Then _objUmparkenTischeViewer = New TischeViewer(Me)
                    Return CType(_objUmparkenTischeViewer, TischeViewer)
                End Get
            End Property

            Public ReadOnly Property TabletTischBereicheViewer As TabletTischBereicheViewer
                Get
                    If _objTabletTischBereicheViewer Is Nothing Then _objTabletTischBereicheViewer = New TabletTischBereicheViewer(Me)
                    Return CType(_objTabletTischBereicheViewer, TabletTischBereicheViewer)
                End Get
            End Property

            Public ReadOnly Property TabletUmparkenTischBereicheViewer As TabletTischBereicheViewer
                Get
                    If _objTabletUmparkenTischBereicheViewer Is Nothing Then _objTabletUmparkenTischBereicheViewer = New TabletTischBereicheViewer(Me)
                    Return CType(_objTabletUmparkenTischBereicheViewer, TabletTischBereicheViewer)
                End Get
            End Property

            Public ReadOnly Property TabletViewVorhandenePositionen As CollectionViewSource(Of IGeparktePosition)
                Get
                    ' The view's source is the same collection that the selection methods refill,
                    ' so it follows every refill without being recreated.
                    If _objTabletViewVorhanden Is Nothing Then _objTabletViewVorhanden = New CollectionViewSource(Of IGeparktePosition) With {.Source = _objVorhandenePositionen}
                    Return CType(_objTabletViewVorhanden, CollectionViewSource(Of IGeparktePosition))
                End Get
            End Property

            Public ReadOnly Property TabletViewUebernahmePositionen As CollectionViewSource(Of IGeparktePosition)
                Get
                    If _objTabletViewUebernahme Is Nothing Then
                        Dim View = New CollectionViewSource(Of IGeparktePosition) With {.Source = _objVorhandenePositionen}
                        ' Shows only positions whose Uebernehmen flag is True.
                        ' GeparkterBonGewaehlt sets that flag and ChangeAuswahlAlle toggles it.
                        View.View.Filter = Function(p) CType(p, IGeparktePosition).Uebernehmen
                        _objTabletViewUebernahme = View
                    End If
                    Return CType(_objTabletViewUebernahme, CollectionViewSource(Of IGeparktePosition))
                End Get
            End Property

            ''' <summary>
            ''' Reloads the parked bons every 30 seconds while the tablet entry view shows them.
            ''' </summary>
            Public ReadOnly Property ParkfunktionNotification As Timers.Timer
                Get
                    If _objNotification Is Nothing Then
                        _objNotification = New Timers.Timer(30000)
                        ' The handler ignores the timer's arguments, so each tick simply reloads
                        ' through the client hook.
                        AddHandler _objNotification.Elapsed, Sub() BonsLaden()
                    End If
                    Return _objNotification
                End Get
            End Property

            ''' <summary>
            ''' Each table shows the bon parked on it; an empty table gets a new bon to park on.
            ''' </summary>
            Private Sub BonsLaden()
                ' ToList takes a snapshot, so the hook is called once per load and not on every
                ' enumeration.
                _objGeparkteBons = _objPOSClient.LoadGeparkteBons().ToList()
                ' The temporary list holds the same area objects as TischBereiche, so
                ' AnzeigeTischeAktualisieren updates their tables in place. The list itself is
                ' discarded afterwards.
                Dim Bereiche As New Touch.TischBereiche
                Bereiche.AddRange(TischBereiche)
                Bereiche.AnzeigeTischeAktualisieren(_objGeparkteBons, True)
                OnPropertyChanged(NameOf(GeparkteBons))
            End Sub

            ''' <summary>
            ''' Opens the park window: to park the receipt, or (Aufnehmen) to take a parked bon up.
            ''' </summary>
            Public Function ParkenAktivieren(Aufnehmen As Boolean) As Task
                ' Only the parking path calls PositionAbschliessen on the client before the window
                ' opens. Taking up does not.
                If Not Aufnehmen Then _objPOSClient.PositionAbschliessen()
                PositionenAufnehmen = Aufnehmen
                SelectedBons.Clear()
                VorhandenePositionen.Clear()
                AktuellerBon = Nothing
                ' Areas must be loaded before BonsLaden, which matches bons onto the tables of
                ' these areas.
                TischBereiche.Clear()
                For Each b In _objPOSClient.LoadTischBereiche()
                    TischBereiche.Add(b)
                Next
                BonsLaden()
                ' Clearing the field directly bypasses the setter. The next assignment then counts
                ' as a change even when the first area is the same object, so the pagers restart
                ' at page 1.
                _objAktuellerTischBereich = Nothing
                AktuellerTischBereich = TischBereiche.FirstOrDefault()
                ' Set last, so FertigstellenAnzeigenCanged fires only after areas, bons and pagers
                ' are ready.
                FensterAnzeigen = True
                ' All the work is synchronous. The returned task is already completed, so the
                ' Await in BonSplittenDelegate finishes at once.
                Return Task.FromResult(0)
            End Function

            ''' <summary>
            ''' A table's bon (or a free bon) was chosen: when taking up, its positions are offered.
            ''' </summary>
            Public Sub GeparkterBonGewaehlt(Bon As IGeparkterBon)
                ' A Nothing choice is ignored and leaves the current bon unchanged.
                If Bon Is Nothing Then Exit Sub
                AktuellerBon = Bon
                ' In parking mode the choice only records the target bon for ParkenFertigstellen.
                If Not PositionenAufnehmen Then Exit Sub
                ' Without multi-select each choice replaces the selection. With it, bons
                ' accumulate, and Contains keeps the same bon from being added twice.
                If Not MehrfachAuswahl Then SelectedBons.Clear()
                If Not SelectedBons.Contains(Bon) Then SelectedBons.Add(Bon)
                ' The list is rebuilt from all selected bons, and every position is ticked again.
                ' Example: bon A has 2 positions and bon B has 3; with multi-select, choosing B
                ' after A lists 5 ticked positions, including any that were unticked in A.
                VorhandenePositionen.Clear()
                For Each p In SelectedBons.SelectMany(Function(b) b.Positionen)
                    p.Uebernehmen = True
                    VorhandenePositionen.Add(p)
                Next
                OnPropertyChanged(NameOf(AnzeigeSelectedBons))
                RaiseEvent PosUebernehmenChanged(Me, EventArgs.Empty)
            End Sub

            ''' <summary>
            ''' Parks the receipt on the chosen bon (the host writes it), or takes the chosen
            ''' positions up into the receipt (the host deletes them from the park). Splitten (the
            ''' split overlay, the tablet's settling) takes the marked quantities: the host gets
            ''' those positions and keeps the rest of the bons.
            ''' </summary>
            Public Sub ParkenFertigstellen(Splitten As Boolean)
                If PositionenAufnehmen Then
                    Dim Positionen = VorhandenePositionen.Where(Function(p) p.Uebernehmen).ToList()
                    ' With nothing ticked the method returns early and the window stays open.
                    If Positionen.Count = 0 Then Exit Sub
                    For Each p In Positionen
                        ' A marked quantity of zero means the whole position. Example: with Menge
                        ' 3 and MengeUebernehmen 0, 3 are taken; with MengeUebernehmen 1, only 1
                        ' is taken.
                        Dim Menge = If(p.MengeUebernehmen <> 0D, p.MengeUebernehmen, p.Menge)
                        ' Parked numbers read "group/subgroup/number"; the price is the article's.
                        Dim Nummer = If(p.ProduktNummer, String.Empty).Split("/"c).Last()
                        ' Example: "A/B/123" gives "123". A missing number gives an empty string
                        ' and skips the search. A product counts only if one of its buttons has
                        ' exactly that number; otherwise ProduktID and Preis stay 0 while
                        ' PreisVorhanden is still True.
                        Dim Produkt = If(Nummer = String.Empty, Nothing, _objPOSClient.ProduktSuchen(Nummer)?.ProduktButtons?.FirstOrDefault(Function(b) b.Nummer = Nummer))
                        Dim Neu As New POSPosition With {.ProduktNummer = p.ProduktNummer, .Text = p.Text, .Menge = Menge, .GeparktePosition = True,
                            .ProduktID = If(Produkt Is Nothing, 0, Produkt.DatensatzID), .Preis = If(Produkt Is Nothing, 0D, Produkt.Preis), .PreisVorhanden = True}
                        ' A non-zero parked discount becomes an amount discount, with RabattSatz
                        ' carrying the amount.
                        If p.RabattBetrag <> 0D Then
                            Neu.RabattArt = RabattArt.Betrag
                            Neu.RabattSatz = p.RabattBetrag
                        End If
                        _objPOSClient.Beleg.AddPosition(Neu)
                    Next
                    _objPOSClient.Wiederaufnahme = True
                    _objPOSClient.AktuellePosition = _objPOSClient.Platzhalter()
                    ' CObj gives both branches of If a common type. With Splitten the ticked
                    ' position objects are sent; otherwise only the IDs of the selected bons are
                    ' sent, without saying which positions were ticked.
                    _objPOSClient.OnSendEventData(Fakt32.Client.EventDataType.GeparktePositionenLoeschen, If(Splitten, CObj(Positionen.ToArray()), SelectedBons.Select(Function(b) b.ID).ToArray()))
                Else
                    ' An empty receipt is not parked, and the window stays open.
                    If _objPOSClient.Beleg.AnzahlPositionen = 0 Then Exit Sub
                    ' With no table bon chosen, a new free bon is created, named after the
                    ' customer, or Nothing when there is no customer.
                    If AktuellerBon Is Nothing Then AktuellerBon = GeparkterBon.CreateNeuenFreiDefinierbarenBon(_objPOSClient.Kunde?.Name)
                    _objPOSClient.OnSendEventData(Fakt32.Client.EventDataType.PositionenParken, New ParkDaten With {
                        .Beleg = _objPOSClient.Beleg, .Bon = AktuellerBon, .Verkaeufer = _objPOSClient.Verkaeufer, .Kunde = _objPOSClient.Kunde})
                    ' A new sale starts only after the park data has been handed to the host.
                    _objPOSClient.NeuerBarverkauf()
                End If
                ' Reached only when something was sent. The early exits above leave the window
                ' open and the buttons untouched.
                FensterAnzeigen = False
                _objPOSClient.SetButtonsEnabled()
            End Sub

            ''' <summary>
            ''' Closes both overlays and drops the selection. AktuellerBon and AusBonSplitten are
            ''' kept.
            ''' </summary>
            Public Sub ParkenAbbrechen()
                FensterAnzeigen = False
                UmparkenAnzeigen = False
                SelectedBons.Clear()
                VorhandenePositionen.Clear()
            End Sub

            Public Sub ParkenZurueck()
                ' Back works in two steps: the first press clears a selection, and a second press
                ' with nothing selected closes the window.
                If SelectedBons.Count > 0 Then
                    SelectedBons.Clear()
                    VorhandenePositionen.Clear()
                Else
                    ParkenAbbrechen()
                End If
            End Sub

            Public Sub Umparken()
                ' Clearing the previous target means UmparkenFertigstellen cannot send a target
                ' chosen during an earlier move.
                UmparkenSelectedBon = Nothing
                UmparkenAnzeigen = True
            End Sub

            ''' <summary>
            ''' Moves the current bon to the chosen table (the host rewrites it); Erfolgreich tells
            ''' the screen whether it was sent.
            ''' </summary>
            Public Sub UmparkenFertigstellen(ByRef Erfolgreich As Boolean)
                ' Both bons are required. If either is missing, nothing is sent and Erfolgreich is
                ' False; the overlay closes in either case.
                Erfolgreich = AktuellerBon IsNot Nothing AndAlso UmparkenSelectedBon IsNot Nothing
                If Erfolgreich Then
                    ' A move reuses the parking event type, but sets UmparkenNach and sends no
                    ' Beleg.
                    _objPOSClient.OnSendEventData(Fakt32.Client.EventDataType.PositionenParken, New ParkDaten With {.Bon = AktuellerBon, .UmparkenNach = UmparkenSelectedBon, .Verkaeufer = _objPOSClient.Verkaeufer})
                End If
                UmparkenAnzeigen = False
            End Sub

            Public Sub UmparkenZurueck()
                UmparkenAnzeigen = False
            End Sub

            Public Sub ChangeAuswahlAlle(Alle As Boolean)
                ' Ticks or unticks every listed position. PosUebernehmenChanged is raised once
                ' after the loop, not once per position.
                For Each p In VorhandenePositionen
                    p.Uebernehmen = Alle
                Next
                RaiseEvent PosUebernehmenChanged(Me, EventArgs.Empty)
            End Sub

            Public Sub CheckTABLETPositionenErfassen_MehrfachAuswahlState()
                ' Multi-select can only be switched off here, never on. It stays on only in
                ' take-up mode.
                MehrfachAuswahl = MehrfachAuswahl AndAlso PositionenAufnehmen
            End Sub

            ''' <summary>
            ''' Splits a table's bon: its positions are taken up in parts and paid apart.
            ''' </summary>
            Public Async Function BonSplittenDelegate() As Task
                ' Set before the window opens, so anything reading the flag during
                ' ParkenAktivieren already sees the split flow.
                AusBonSplitten = True
                Await ParkenAktivieren(True)
            End Function

            Public Sub ResetBonSplitten()
                ' Only clears the flag. The window and the selection stay as they are.
                AusBonSplitten = False
            End Sub

            Public Sub ZurueckZuBonSplitten()
                ' In the split flow this reopens the take-up window, reloading areas and bons.
                ' Otherwise it does nothing. The returned task is already complete when it is
                ' dropped.
                If AusBonSplitten Then ParkenAktivieren(True)
            End Sub

        End Class

    End Class
End Namespace
