Public Enum Sonderfunktion
    None
    MehrfachZuordnung
    PeriodenVergleich
    EditableCombobox
    ''' <summary>
    ''' CustomControl is fixed at 99, while the others count up from 0.
    ''' </summary>
    CustomControl = 99
End Enum
