' Per-till settings contract that combines flat switches with nested settings objects. Scalar
' flags and numbers are read-write. The nested IEinstellungenPreise, IEinstellungenWaagenArtikel,
' IEinstellungenKellnerSchluessel, IEinstellungenDrucker, IOptionen and IModule are read-only
' properties, so callers change their members rather than replacing them. Several
' IPOSDataServiceClient calls receive an instance as context when saving buttons and product
' groups.
Imports MIVETIA.[Global].Images

Namespace POS.Touch
    ''' <summary>
    ''' Einstellungen welcher Kassa
    ''' </summary>
    Public Interface IEinstellungenKassa
        Inherits IObjectBase

        Property ButtonSize As ButtonSizeType

        Property FarbenVerwenden As Boolean

        Property FotosVerwenden As Boolean

        Property PreiseAnzeigen As Boolean

        Property PositionsRabattErlaubt As Boolean

        Property GesamtRabattErlaubt As Boolean

        Property AnzahlKommaMenge As Integer
        Property AnzahlKommaPreis As Integer

        Property TischeVerwenden As Boolean

        Property StammkundenKarte As StammkundenKarte

        ''' <summary>
        ''' Read-only reference; price settings are changed through its own members and its Clear
        ''' method.
        ''' </summary>
        ReadOnly Property EinstellungenPreise As IEinstellungenPreise
        Property RundenBetrag As RundenWert
        Property SchnellAbschluss As Boolean

        Property KassaGutscheine As Integer
        Property KassaWertGutscheine As Integer

        Property ADMOfflineModus As Boolean

        Property ADMOnlineModus As Boolean

        Property ADMInVerwendung As Boolean

        Property ShopVerwenden As Boolean

        ''' <summary>
        ''' BelegkreisID and FiliallagerID are Integer here, while IKassaBelegkreis and
        ''' INavigationsButtonKassaItem hold them as Long.
        ''' </summary>
        Property BelegkreisID As Integer

        Property FiliallagerID As Integer

        Property AußendienstMitarbeiterID As Integer

        Property TextMehrzeilig As Boolean

        Property LagerstandEinblenden As Boolean

        Property DBAnzeigen As Boolean

        ''' <summary>
        ''' Tagesende nach der Einstellung in der Kassa (TagesendeKassa) + 1 Tag (Für TagesBeginn - Datum - Vorzeichen => Differenznachfolger)
        ''' </summary>
        Property TagesendeStunde As Integer

        ReadOnly Property EinstellungenWaagenArtikel As IEinstellungenWaagenArtikel

        ''' <summary>
        ''' Holds a whole IKontoAuswahlItem rather than an account ID.
        ''' </summary>
        Property KontoVorschlag As IKontoAuswahlItem

        Property TabletModusHochformat As Boolean

        Property KassabuchVerwenden As Boolean

        Property POSDeviceSettings As Integer

        Property TouchSchnellparken As Boolean

        Property KellnerSchluesselVerwenden As Boolean

        Property Trainingsbuchungen As Boolean

        Property GutschriftenVerwenden As Boolean

        Property FixesWechselgeld As Boolean

        Property KartenzahlungenVerwenden As Boolean


        ReadOnly Property EinstellungenKellnerSchluessel As IEinstellungenKellnerSchluessel

        Property ErloesekontoKorrigierbar As Boolean

        ' Einstellungen Eigenverbrauch und Werbungskosten
        Property Eigenverbrauch As Boolean

        Property Werbungskosten As Boolean

        ReadOnly Property EinstellungenDrucker As IEinstellungenDrucker

        ReadOnly Property Optionen As IOptionen

        Property Artikelsuche As Integer

        ''' <summary>
        ''' Exposes the BasicKassa and ErweitertesModul flags through IModule; the reference itself
        ''' is read-only at this level.
        ''' </summary>
        ReadOnly Property FaktModul As IModule

    End Interface
End Namespace
