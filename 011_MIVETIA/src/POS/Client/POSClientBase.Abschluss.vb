Imports System.Collections.Specialized
Imports MIVETIA.POS.Touch
Imports MIVETIA.POS.WPFLib32.Theme

Namespace POS.Client
    Partial Public MustInherit Class POSClientBase

        ''' <summary>
        ''' Backing field for the payment line the closing view has selected.
        ''' </summary>
        Private _objSelectedZahlungsmittelposition As ZahlungsmittelPositionViewModel

        ''' <summary>
        ''' The closing views' display models (MIVETIA.POS.WPFLib32.Theme), made afresh from the receipt when read;
        ''' a change of the receipt, its lines or its payments tells the views to read them again.
        ''' </summary>
        Public ReadOnly Property ZahlungsmittelPositionen As IEnumerable(Of ZahlungsmittelPositionViewModel)
            Get
                ' With no receipt the views get an empty list, not Nothing.
                If Beleg Is Nothing Then Return New List(Of ZahlungsmittelPositionViewModel)
                ' Each read builds new view models, one per payment, holding its text and amount.
                Return Beleg.Zahlungsdaten.Select(Function(z) New ZahlungsmittelPositionViewModel(z.Text, z.Betrag)).ToList()
            End Get
        End Property

        Public Property SelectedZahlungsmittelposition As ZahlungsmittelPositionViewModel
            Get
                Return _objSelectedZahlungsmittelposition
            End Get
            Set(value As ZahlungsmittelPositionViewModel)
                SetProperty(_objSelectedZahlungsmittelposition, value)
            End Set
        End Property

        Public ReadOnly Property ZahlungsmittelSumme As ZahlungsmittelSummeViewModel
            Get
                If Beleg Is Nothing Then Return Nothing
                ' The sum row is labelled "Summe" and holds the receipt's total and its still open
                ' amount.
                Return New ZahlungsmittelSummeViewModel("Summe", Beleg.GesamtSumme, Beleg.OffenerBetrag)
            End Get
        End Property

        Public ReadOnly Property MeinBonkopf As BonKopfViewModel
            Get
                ' "Barverkauf" is used when no receipt type is chosen for the closing. The time is
                ' taken at each read, and the seller or customer name may be Nothing.
                Return New BonKopfViewModel(If(SelectedBelegArt_AbschlussAuswahl?.Text, "Barverkauf"), Date.Now, Verkaeufer?.Name, Kunde?.Name)
            End Get
        End Property

        ''' <summary>
        ''' The column heads above the receipt's lines in the completed closing.
        ''' </summary>
        Public ReadOnly Property SpaltenHeaderMitte As String
            Get
                Return "Menge Bezeichnung / Betrag"
            End Get
        End Property

        ''' <summary>
        ''' The receipt being closed; its number is the parked bon's while a bon is split, red while an amount is open.
        ''' </summary>
        Public ReadOnly Property AbschlussVorZurueck As BonSummeViewModel
            Get
                If Beleg Is Nothing Then Return Nothing
                ' "Red" means an open amount above zero. Zero or a negative open amount gives
                ' "Green". Each line reads quantity text, a space, then text, for example "2" and
                ' "Kaffee" become "2 Kaffee". The lines are projected only when the view
                ' enumerates them.
                Return New BonSummeViewModel(ParkFunktion.AktuellerBon?.AnzeigeText, If(Beleg.OffenerBetrag > 0, "Red", "Green"),
                    Beleg.Positionen.Select(Function(p) New ZahlungsmittelPositionViewModel(p.TextMenge & " " & p.Text, p.AnzeigeBetrag)), Beleg.GesamtSumme)
            End Get
        End Property

        ''' <summary>
        ''' The old receipt is unhooked first, so its later changes no longer refresh the views.
        ''' Both receipts and their two lists must implement the notification interfaces, or CType
        ''' throws.
        ''' </summary>
        Private Sub AbschlussAnzeigeVerbinden(Alt As IPOSBeleg, Neu As IPOSBeleg)
            If Alt IsNot Nothing Then
                RemoveHandler CType(Alt, INotifyPropertyChanged).PropertyChanged, AddressOf BelegGeaendert
                RemoveHandler CType(Alt.Zahlungsdaten, INotifyCollectionChanged).CollectionChanged, AddressOf BelegListeGeaendert
                RemoveHandler CType(Alt.Positionen, INotifyCollectionChanged).CollectionChanged, AddressOf BelegListeGeaendert
            End If
            If Neu IsNot Nothing Then
                AddHandler CType(Neu, INotifyPropertyChanged).PropertyChanged, AddressOf BelegGeaendert
                AddHandler CType(Neu.Zahlungsdaten, INotifyCollectionChanged).CollectionChanged, AddressOf BelegListeGeaendert
                AddHandler CType(Neu.Positionen, INotifyCollectionChanged).CollectionChanged, AddressOf BelegListeGeaendert
            End If
            ' Refreshes even when the new receipt is Nothing, so the views drop the old receipt's
            ' data.
            AbschlussAnzeigeAktualisieren()
        End Sub

        Private Sub BelegGeaendert(sender As Object, e As PropertyChangedEventArgs)
            ' Any property change, whatever its name, refreshes all four closing displays.
            AbschlussAnzeigeAktualisieren()
        End Sub

        Private Sub BelegListeGeaendert(sender As Object, e As NotifyCollectionChangedEventArgs)
            AbschlussAnzeigeAktualisieren()
        End Sub

        ''' <summary>
        ''' These properties are built when read, so these change notices are what make bindings
        ''' fetch freshly built models.
        ''' </summary>
        Private Sub AbschlussAnzeigeAktualisieren()
            OnPropertyChanged(NameOf(ZahlungsmittelPositionen))
            OnPropertyChanged(NameOf(ZahlungsmittelSumme))
            OnPropertyChanged(NameOf(MeinBonkopf))
            OnPropertyChanged(NameOf(AbschlussVorZurueck))
        End Sub

    End Class
End Namespace
