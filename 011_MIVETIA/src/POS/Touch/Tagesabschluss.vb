' Models the day-end close for the touch POS. It exposes the settings, a cash journal, the target
' and counted cash amounts and button state, and it forwards user actions to the POS client
' through OnTagesabschluss with a matching ArtTagesabschluss value. Rows arrive through
' AddTagesabschlussItem, and the journal is cleared before each display, count and close request.
' The difference between counted and target cash is stored, and it is recalculated whenever the
' counted amount, the target amount or the cash-book flag changes. An older day that was left open
' (TagNichtAbgeschlossen) replaces the client's business date and hides the closing options.
Imports MIVETIA.POS.Client
Imports MIVETIA.Caching.Client

Namespace POS.Touch

    Public Class Tagesabschluss
        Inherits ObjectBase
        Implements ITagesabschluss

        Private _objPOSClient As POSClientBase = Nothing
        ''' <summary>
        ''' Set by SetIstKassastand and cleared after a normal close. In portrait tablet mode this
        ''' flag alone decides whether the cash count counts as entered.
        ''' </summary>
        Private _booIstKassastandErfasst As Boolean = False

        Public Sub New(POSClient As MIVETIA.POS.Client.POSClientBase)
            _objPOSClient = POSClient
        End Sub

#Region "Eigenschaften"

        Public ReadOnly Property EinstellungenTagesabschluss As IEinstellungenTagesabschluss Implements ITagesabschluss.EinstellungenTagesabschluss
            Get
                Return _objEinstellungenTagesabschluss
            End Get
        End Property
        Private _objEinstellungenTagesabschluss As New EinstellungenTagesabschluss
        Public ReadOnly Property JournalKassastand As ObjectModel.ObservableCollection(Of IJournalZeile) Implements ITagesabschluss.JournalKassastand
            Get
                Return _objJournalKassastand
            End Get
        End Property
        Private _objJournalKassastand As New ObjectModel.ObservableCollection(Of IJournalZeile)

        Public Property IstKassastand As Decimal Implements ITagesabschluss.IstKassastand
            Get
                Return _decIstKassastand
            End Get
            Set(value As Decimal)
                If SetProperty(_decIstKassastand, value) Then
                    ' Only a real change recalculates KassastandDifferenz; assigning the same
                    ' amount again leaves the difference and its notification untouched.
                    OnBetragChanged()
                End If
            End Set
        End Property
        Private _decIstKassastand As Decimal = 0

        Public Property Anzeigen As Boolean Implements ITagesabschluss.Anzeigen
            Get
                Return _booAnzeigen
            End Get
            Set(value As Boolean)
                If SetProperty(_booAnzeigen, value) Then
                    RaiseEvent AnzeigenChanged(Me, New EventArgs)
                    ' AbschlussOptionVisible is computed from the open-day state. It is
                    ' re-announced whenever the display flag toggles so that bindings pick up the
                    ' current value.
                    OnPropertyChanged("AbschlussOptionVisible")
                End If
            End Set
        End Property
        Private _booAnzeigen As Boolean = False

        Public Property ButtonText As String Implements ITagesabschluss.ButtonText
            Get
                Return _strButtonText
            End Get
            Set(value As String)
                SetProperty(_strButtonText, value)
            End Set
        End Property
        Private _strButtonText As String = "TAGESABSCHLUSS durchführen"

        Public Property ButtonBedienbar As Boolean Implements ITagesabschluss.ButtonBedienbar
            Get
                Return _booButtonBedienbar
            End Get
            Set(value As Boolean)
                SetProperty(_booButtonBedienbar, value)
            End Set
        End Property
        Private _booButtonBedienbar As Boolean = False

        Public Property TagNichtAbgeschlossen As Date? Implements ITagesabschluss.TagNichtAbgeschlossen
            Get
                Return _datTagNichtAbgeschlossen
            End Get
            Set(value As Date?)
                SetProperty(_datTagNichtAbgeschlossen, value)
            End Set
        End Property
        Public _datTagNichtAbgeschlossen As Nullable(Of Date) = Nothing

        ReadOnly Property AbschlussTagNichtAbgeschlossen As Boolean Implements ITagesabschluss.AbschlussTagNichtAbgeschlossen
            Get
                Return TagNichtAbgeschlossen.HasValue
            End Get
        End Property

        ReadOnly Property Tagesdatum As Date Implements ITagesabschluss.Tagesdatum
            Get
                ' An older day left open takes precedence: while TagNichtAbgeschlossen is set,
                ' closing applies to that date and not to the client's current Tagesdatum.
                If TagNichtAbgeschlossen.HasValue Then
                    Return TagNichtAbgeschlossen.Value
                Else
                    Return _objPOSClient.Tagesdatum
                End If
            End Get
        End Property

        Public Property SollKassastand As Decimal Implements ITagesabschluss.SollKassastand
            Get
                Return _decSollKassastand
            End Get
            Set(value As Decimal)
                If SetProperty(_decSollKassastand, value) Then
                    OnBetragChanged()
                End If
            End Set
        End Property
        Private _decSollKassastand As Decimal

        Public ReadOnly Property KassastandDifferenz As Decimal Implements ITagesabschluss.KassastandDifferenz
            Get
                Return _decKassastandDifferenz
            End Get
        End Property
        Private _decKassastandDifferenz As Decimal

        Public ReadOnly Property IstKassastandEnabled As Boolean Implements ITagesabschluss.IstKassastandEnabled
            Get
                ' Counted cash can be entered only while the button is usable, the cash book is
                ' active and the client has not closed the day.
                Return ButtonBedienbar And KassabuchAktiv And Not _objPOSClient.TagAbgeschlossen
            End Get
        End Property

        Public Property KassabuchAktiv As Boolean Implements ITagesabschluss.KassabuchAktiv
            Get
                Return _booKassabuchAktiv
            End Get
            Set(value As Boolean)
                If SetProperty(_booKassabuchAktiv, value) Then
                    OnBetragChanged()
                    ' IstKassastandEnabled depends on KassabuchAktiv, so its change is announced
                    ' here as well.
                    OnPropertyChanged("IstKassastandEnabled")
                End If
            End Set
        End Property
        Private _booKassabuchAktiv As Boolean = False

        Public ReadOnly Property AbschlussOptionVisible As Boolean Implements ITagesabschluss.AbschlussOptionVisible
            Get
                ' Closing options are hidden both for a left-open older day and for a day the
                ' client already reports as closed.
                If TagNichtAbgeschlossen.HasValue Or _objPOSClient.TagAbgeschlossen Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property

#End Region

#Region "Methoden"

        ''' <summary>
        ''' Only the Ist, Soll and KassabuchAktiv setters call this, and only on a real change;
        ''' KassastandDifferenz is a stored value, not computed on read.
        ''' </summary>
        Private Sub OnBetragChanged()
            ' When the cash book is in use but inactive, the difference is forced to Nothing,
            ' which for Decimal is 0. Otherwise it is counted minus target; for example, 480.50
            ' counted against a 500.00 target gives -19.50.
            If _objPOSClient.EinstellungenKassa.KassabuchVerwenden Then
                If Not KassabuchAktiv Then
                    _decKassastandDifferenz = Nothing
                Else
                    _decKassastandDifferenz = Decimal.Subtract(IstKassastand, SollKassastand)
                End If
            Else
                _decKassastandDifferenz = Decimal.Subtract(IstKassastand, SollKassastand)
            End If

            OnPropertyChanged("KassastandDifferenz")
        End Sub

        Public Sub TagesabschlussAnzeigen() Implements ITagesabschluss.TagesabschlussAnzeigen
            ' Cleared before the request so the journal holds only rows added after it.
            JournalKassastand.Clear()
            _objPOSClient.OnTagesabschluss(POSClientBase.ArtTagesabschluss.Anzeigen)
        End Sub

        ''' <summary>
        ''' Speichern des Druckoptionen für den Tagesabschluss
        ''' </summary>
        Public Sub DruckOptionenSpeichern() Implements ITagesabschluss.DruckOptionenSpeichern
            ' The client handles the print options first; only then are the edits to the settings
            ' committed with EndEdit.
            _objPOSClient.OnTagesabschluss(POSClientBase.ArtTagesabschluss.DruckOptionen)
            Me.EinstellungenTagesabschluss.EndEdit()
        End Sub
        Public Sub OptionenTagesabschlussDispose() Implements ITagesabschluss.OptionenTagesabschlussDispose
            ' Discards pending settings edits, but only while an edit is in progress.
            If Me.EinstellungenTagesabschluss.EditInProgress Then
                Me.EinstellungenTagesabschluss.CancelEdit()
            End If
        End Sub

        Public Sub TagesabschlussSchliessen() Implements ITagesabschluss.TagesabschlussSchliessen
            _objPOSClient.OnTagesabschluss(POSClientBase.ArtTagesabschluss.Schliessen)

            ' After the client handles the close, a left-open older day also shuts the register
            ' down with ExitMode.KassaSchliessen.
            If TagNichtAbgeschlossen.HasValue Then
                _objPOSClient.Schliessen(ExitMode.KassaSchliessen)
            End If
        End Sub

        Public Sub SetIstKassastand() Implements ITagesabschluss.SetIstKassastand
            ' Marks the count as entered before the client processes it; CheckIstKassastand relies
            ' on this flag in portrait tablet mode.
            _booIstKassastandErfasst = True
            JournalKassastand.Clear()
            _objPOSClient.OnTagesabschluss(POSClientBase.ArtTagesabschluss.IstKassastand)
        End Sub

        Private Function CheckIstKassastand() As Boolean
            ' In portrait tablet mode the count is taken as entered once SetIstKassastand has run,
            ' even for an amount of 0. Elsewhere only an amount above 0 counts, so a counted 0.00
            ' is treated like a missing count.
            If _objPOSClient.EinstellungenKassa.TabletModusHochformat Then
                Return _booIstKassastandErfasst
            Else
                Return IstKassastand > 0
            End If
        End Function

        Public Function TagesabschlussDurchfuehren() As Boolean Implements ITagesabschluss.TagesabschlussDurchfuehren
            ' Refuses a date that the client reports as already closed, unless the client itself
            ' is in the closed-day state. In that case the user sees an error and no request is
            ' sent.
            If _objPOSClient.GetTagBereitsAbgeschlossen(Tagesdatum) AndAlso Not _objPOSClient.TagAbgeschlossen Then
                CacheContainer.UIFunctions.ShowMessageBoxError("Dieser Tag wurde bereits abgeschlossen.")
                Return False
            End If

            ' The confirmation is needed only when the cash book is used and active, no count was
            ' entered and the day is still open. Confirming closes the day with the journal
            ' cleared; declining returns False without sending any request.
            If _objPOSClient.EinstellungenKassa.KassabuchVerwenden AndAlso KassabuchAktiv AndAlso Not CheckIstKassastand() AndAlso Not _objPOSClient.TagAbgeschlossen Then
                If CacheContainer.UIFunctions.ShowMessageBoxYesNo("Kassastand wurde nicht erfasst. Möchten Sie den Tag mit Kassastand 0,00 EUR abschließen?") Then
                    JournalKassastand.Clear()
                    _objPOSClient.OnTagesabschluss(POSClientBase.ArtTagesabschluss.Durchfuehren)
                    Return True
                Else
                    Return False
                End If
            Else
                ' Resets the count flag so the next day starts without an entered count.
                _booIstKassastandErfasst = False
                JournalKassastand.Clear()
                _objPOSClient.OnTagesabschluss(POSClientBase.ArtTagesabschluss.Durchfuehren)
                Return True
            End If
        End Function

        Public Sub TagesjournalDrucken() Implements ITagesabschluss.TagesjournalDrucken
            ' Journal printing leaves the journal untouched, unlike the display, count and close
            ' requests.
            _objPOSClient.OnTagesabschluss(POSClientBase.ArtTagesabschluss.JournalDrucken)
        End Sub

        Public Sub AddTagesabschlussItem(Text As String, Wert As Decimal) Implements ITagesabschluss.AddTagesabschlussItem
            ' Each call appends one JournalZeile; duplicates are kept as separate rows.
            JournalKassastand.Add(New JournalZeile(Text, Wert))
        End Sub

#End Region

#Region "Events"

        ''' <summary>
        ''' Raised from the Anzeigen setter only when the flag actually changes.
        ''' </summary>
        Public Event AnzeigenChanged(sender As Object, e As EventArgs) Implements ITagesabschluss.AnzeigenChanged

#End Region

    End Class
End Namespace
