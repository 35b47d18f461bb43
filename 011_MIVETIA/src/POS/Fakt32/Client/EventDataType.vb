' Enumerates event kinds as integer codes; members without an explicit value count up from None =
' 0.
Namespace POS.Fakt32.Client
    Public Enum EventDataType
        None
        ProduktAuswaehlen
        PositionChanged
        PositionAbschliessen
        BelegAbschlussChanged
        BelegAbschliessen
        MengePlusMinus
        PositionLoeschen
        ZweitschriftDrucken
        NeuerBarverkauf
        PositionenParken
        KellnerAusdruck
        SummeAnzeigen
        KassaSperren
        LadeOffnen
        ButtonBankomatTerminal
        ButtonBankomatZahlungStarten
        KontoGewaehlt
        BelegWiederholen
        LieferscheineAbrechnen
        BelegStornieren
        ScannerDatenAbrufen
        MengenBerechnungAnzeigen
        GeparktePositionenLoeschen
        FremdpreisListeProduktAuswaehlen
        ButtonBankomatStornoStarten

        AbschlussAnzeigen
        Schnellparken

        Tagesabschluss
        WechselGeld
        BarEinlageEntnahme
        Automonatsbeleg
        AusgabeWertgutschein
        AusgabeWertgutscheinWiederholen
        BarEinlageEntnahmeWiederholen
        AusgabeWertgutscheinNachdruck
        BarEinlageEntnahmeNachdruck
        LogonDialogClosed
        ''' <summary>
        ''' The explicit value leaves a gap: LogonDialogClosed is 37, so 38 to 50 are unused.
        ''' Inserting a member above LogonDialogClosed shifts every implicit code after it.
        ''' </summary>
        VerkaueferChanged = 51

        ''' <summary>
        ''' ShowSettings = 98 and FensterSchliessen = 99 are fixed and do not move when implicit
        ''' members change.
        ''' </summary>
        ShowSettings = 98

        FensterSchliessen = 99
    End Enum
End Namespace
