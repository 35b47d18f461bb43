''' <summary>
''' Output format choices; None is explicitly 0 and the rest follow consecutively from 1.
''' </summary>
Public Enum OutputFormatSetting
    None = 0
    ChangeProtected
    ZahlOhneKommaUndTrennzeichen
    ZahlOhneKommaUndTrennzeichenWithoutNull
    N2WithoutNull
    N2
    IntegerValue
    IntegerValueWithoutNull
    DateOnly
    DateAndTime
    DayAndMonth
End Enum
