' Holds the end-of-day closing dialog: the Soll and Ist cash balances with their difference, a
' cash journal and the closing settings. It also has commands to show, run, print, save print
' options and close the dialog.
Imports MIVETIA.POS.Touch

Namespace POS.Touch

    Public Interface ITagesabschluss
        Inherits IObjectBase

        Property Anzeigen As Boolean
        Property SollKassastand As Decimal
        Property IstKassastand As Decimal
        ReadOnly Property IstKassastandEnabled As Boolean
        Property KassabuchAktiv As Boolean
        ReadOnly Property KassastandDifferenz As Decimal
        ReadOnly Property JournalKassastand As System.Collections.ObjectModel.ObservableCollection(Of IJournalZeile)
        ReadOnly Property EinstellungenTagesabschluss As IEinstellungenTagesabschluss


        Property ButtonText As String
        Property ButtonBedienbar As Boolean

        Property TagNichtAbgeschlossen As Nullable(Of DateTime)
        ReadOnly Property Tagesdatum As DateTime
        ReadOnly Property AbschlussTagNichtAbgeschlossen As Boolean

        ReadOnly Property AbschlussOptionVisible As Boolean
        Sub TagesabschlussAnzeigen()
        ''' <summary>
        ''' The only command here that returns a result.
        ''' </summary>
        Function TagesabschlussDurchfuehren() As Boolean
        Sub TagesjournalDrucken()
        Sub DruckOptionenSpeichern()
        Sub TagesabschlussSchliessen()

        Sub SetIstKassastand()

        Sub AddTagesabschlussItem(Text As String, Wert As Decimal)

        ''' <summary>
        ''' Raised so that views can follow changes to Anzeigen.
        ''' </summary>
        Event AnzeigenChanged As EventHandler(Of EventArgs)

        Sub OptionenTagesabschlussDispose()

    End Interface

End Namespace
