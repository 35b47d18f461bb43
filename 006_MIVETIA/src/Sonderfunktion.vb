''' <summary>
''' Sonderfunktion values: None through MonatJahrAuswahl run from 0 to 6, and CustomControl is
''' pinned at 99.
''' </summary>
Public Enum Sonderfunktion
    None
    MehrfachZuordnung
    PeriodenVergleich
    EditableCombobox
    Abfrage
    MehrfachauswahlListe
    MonatJahrAuswahl
    CustomControl = 99
End Enum
