' Two tablet view models for the daily closing. TABLETTagesabschlussViewModel forwards closing,
' journal printing and cancel to Client.Tagesabschluss, and opens the cash-deposit, actual-balance
' and options screens. It listens to client events to refresh its bound title and
' AusgabenBedienbar flag, and to reopen the daily closing after the cash-deposit screen closes in
' portrait mode. TABLETTagesabschlussOptionenViewModel edits EinstellungenTagesabschluss: Anzeigen
' begins the edit, then Speichern or Abbrechen ends it and returns to the daily-closing screen.
Imports System.ComponentModel
Imports MIVETIA.Caching.Client

Namespace POS.Touch
    Public Class TABLETTagesabschlussViewModel
        Inherits TagesabschlussBaseViewModel

        Public Sub New(CurrentClient As MIVETIA.POS.Client.POSClientBase)
            MyBase.New(CurrentClient)
            ' These subscriptions feed the AnzeigeTitel and AusgabenBedienbar notifications and
            ' the return from the cash-deposit screen.
            AddHandler Me.Client.Tagesabschluss.AnzeigenChanged, AddressOf Tagesabschluss_AnzeigenChanged
            AddHandler Me.Client.PropertyChanged, AddressOf Client_PropertyChanged
            AddHandler Me.Client.BarEinlageEntnahme.AnzeigenChanged, AddressOf BarEinlageEntnahme_AnzeigenChanged
        End Sub

        Public Property BareinlageCommand As New Command(AddressOf BareinlageViewAnzeigen)
        Public Property TagesabschlussOptionenCommand As New Command(AddressOf TagesabschlussOptionen)
        Public ReadOnly Property AnzeigeTitel As String
            Get
                ' Formats Tagesdatum as the full weekday name followed by two-digit day, two-digit
                ' month and four-digit year, separated by dots.
                Return $"Tagesabschluss {Me.Client.Tagesabschluss.Tagesdatum:dddd, dd.MM.yyyy}"
            End Get
        End Property

        Public Property ISTKassenstandCommand As New Command(AddressOf ISTKassenstand)

        Public ReadOnly Property AusgabenBedienbar As Boolean
            Get
                Dim Bedienbar As Boolean = False
                ' True only when the day is not closed and TagNichtAbgeschlossen has no value. And
                ' evaluates both operands.
                If Not Me.Client.TagAbgeschlossen And Not Me.Client.Tagesabschluss.TagNichtAbgeschlossen.HasValue Then
                    Bedienbar = True
                End If
                Return Bedienbar
            End Get
        End Property


        Public Shared Sub Anzeigen()
            If Not TABLETMainViewModel.Current.SelectViewModel(GetType(TABLETTagesabschlussViewModel)) Then
                TABLETMainViewModel.Current.ActiveViewModel = New TABLETTagesabschlussViewModel(TABLETMainViewModel.Current.Client)
            End If
        End Sub

        Private Sub TagesabschlussOptionen()
            TABLETTagesabschlussOptionenViewModel.Anzeigen()
        End Sub

        Public Overrides Sub Abbrechen()
            Me.Client.Tagesabschluss.TagesabschlussSchliessen()
        End Sub

        Private Sub ISTKassenstand()
            ' Hides the daily-closing display before showing the actual-balance screen, whose
            ' Abbrechen sets Anzeigen back to True.
            Me.Client.Tagesabschluss.Anzeigen = False
            TABLETISTKassaStandViewModel.Anzeigen()
        End Sub

        Private Sub BareinlageViewAnzeigen()
            Me.Client.BarEinlageEntnahme.BarEinlageEntnahmeAnzeigen()

        End Sub

        Public Overrides Sub TagesabschlussDurchfuehren()
            Me.Client.Tagesabschluss.TagesabschlussDurchfuehren()
        End Sub

        Public Overrides Sub TagesjournalDrucken()
            Me.Client.Tagesabschluss.TagesjournalDrucken()
        End Sub

        Private Sub Tagesabschluss_AnzeigenChanged(sender As Object, e As EventArgs)
            OnPropertyChanged(NameOf(Me.AnzeigeTitel))
        End Sub

        Private Sub Client_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            Dim objSender As MIVETIA.POS.Client.POSClientBase = sender
            ' NameOf yields the constant "TagAbgeschlossen", so only a change of that client
            ' property refreshes AusgabenBedienbar.
            If e.PropertyName.Equals(NameOf(objSender.TagAbgeschlossen)) Then
                OnPropertyChanged(NameOf(Me.AusgabenBedienbar))
            End If
        End Sub

        Private Sub BarEinlageEntnahme_AnzeigenChanged(sender As Object, e As EventArgs)
            ' In portrait tablet mode, the daily closing is shown again once the cash-deposit
            ' screen's Anzeigen becomes False.
            If Me.Client.EinstellungenKassa.TabletModusHochformat And Not Me.Client.BarEinlageEntnahme.Anzeigen Then
                Me.Client.Tagesabschluss.TagesabschlussAnzeigen()
            End If
        End Sub


    End Class

    Public Class TABLETTagesabschlussOptionenViewModel
        Inherits POSViewModelBase

        Public Sub New(CurrentClient As MIVETIA.POS.Client.POSClientBase)
            MyBase.New(CurrentClient)

            Me.Titel = "Optionen"
        End Sub

        Public Property SpeichernCommand As New Command(AddressOf Speichern)
        Public Property AbbrechenCommand As New Command(AddressOf Abbrechen)

        Public Shared Sub Anzeigen()
            If Not TABLETMainViewModel.Current.SelectViewModel(GetType(TABLETTagesabschlussOptionenViewModel)) Then
                TABLETMainViewModel.Current.ActiveViewModel = New TABLETTagesabschlussOptionenViewModel(TABLETMainViewModel.Current.Client)
            End If
            ' BeginEdit runs on every call, including when an existing instance is only
            ' reselected.
            TABLETMainViewModel.Current.Client.Tagesabschluss.EinstellungenTagesabschluss.BeginEdit()
        End Sub

        Private Sub Speichern()
            Try
                ' If saving throws, Schliessen is skipped, so the options screen stays open and
                ' the exception is shown.
                Me.Client.Tagesabschluss.DruckOptionenSpeichern()
                Me.Schliessen()

            Catch ex As Exception
                CacheContainer.UIFunctions.ShowException(ex)
            End Try
        End Sub

        Private Sub Abbrechen()
            Try
                ' Same pattern as Speichern: Schliessen is reached only when
                ' OptionenTagesabschlussDispose completes without an exception.
                Me.Client.Tagesabschluss.OptionenTagesabschlussDispose()
                Me.Schliessen()
            Catch ex As Exception
                CacheContainer.UIFunctions.ShowException(ex)
            End Try
        End Sub

        Private Sub Schliessen()
            TABLETTagesabschlussViewModel.Anzeigen()
        End Sub

    End Class
End Namespace
