' Function codes for touch buttons, used as the Type of IFunktionsButton and IOptionsButton.
' Members are numbered implicitly from None = 0 in declaration order, so inserting or reordering
' changes the number of every later member; for example PositionsRabattBetrag is 11 and
' MobilerScanner is 17. Only some members carry a System.ComponentModel Description text. Code
' that reads descriptions must handle members that have none.
Imports System.ComponentModel

Namespace POS.Touch
    Public Enum FunktionsType
        <Description("nicht definiert")>
        None
        ProduktEingeben
        MengeEingeben
        PreisEingeben
        TextEingeben
        Zahlungsmittel
        KeyboardAnzeigen
        ZeichenLoeschen
        EingabeLoeschen
        EingabeBestaetigen
        EingabeAbbrechen
        ''' <summary>
        ''' The Betrag and Prozent pairs differ only in their Description suffix, the euro sign or
        ''' the percent sign.
        ''' </summary>
        <Description("Positionsrabatt €")>
        PositionsRabattBetrag
        <Description("Positionsrabatt %")>
        PositionsRabattProzent
        <Description("MwSt")>
        MWSt
        <Description("Kontoauswahl")>
        KontoWaehlen
        <Description("Gesamtrabatt €")>
        GesamtRabattBetrag
        <Description("Gesamtrabatt %")>
        GesamtRabattProzent
        <Description("Mobiler Scanner")>
        MobilerScanner
        <Description("Standard Abschluss")>
        StandardAbschluss
        Mengenberechnung
        BonAbschluss
        BonAbschlussAbbrechen
        BonAbschlussFertigstellen
        BonAbschlussZweitschrift
        BonAbbruch
        NeuerBarverkauf
        BonParken
        GeparktenBonAufnehmen
        BonWiederholen
        ZahlungenZuruecksetzen
        KassierWechsel
        SettingsDropDown
        KassenEinstellungen
        AdminSettings
        KeyboardAnzeigenAbschlussBereich
        PositionsAnzahlErhoehen
        PositionsAnzahlVerringern
        PositionLoeschen
        AktivePositionUp
        AktivePositionDown
        Kontaktsuche
        LieferscheineAuswaehlen
        KundenNotiz
        KassaDropDown
        FensterSchliessenDropDown
        FensterSchliessen
        FensterAusblenden
        ProgrammBeenden
        KassaSperre
        LadeOeffnen
        TABLETPositionenErfassen
        TABLETPositionenAbrechnen
        TABLETAllePosWaehlen
        TABLETKeinePosWaehlen
        TABLETPositionEdit
        TABLETKontoWaehlen
        BareinlageBarentnahme
        Wertgutschein
        Tagesabschluss
        Wechselgeld
        Nullbeleg
        Platzhalter
        Optionen

        ''' <summary>
        ''' The blank line above does not break numbering: Optionen is 62 and ProduktDetailSuche is
        ''' 63.
        ''' </summary>
        ProduktDetailSuche
        ZurueckBonSplitten
        TABLETOptionenEinblenden
        PositionBearbeiten
        PositionKopieren
        Preisabfrage
        Rabatt
        MegaPlusUmtauschWechselgeld
        MegaPlusUmtauschZahlung
        BelegrabattEingeben
        BelegrabattProzent
        BelegrabattBetrag
        BelegrabattAufheben
        ''' <summary>
        ''' This is the last member, with value 76; appending after it keeps every earlier number
        ''' unchanged.
        ''' </summary>
        NachDatumSuchen

    End Enum
End Namespace
