''' <summary>
''' Format choices for output values: numeric, integer and date variants, plus None and
''' ChangeProtected.
''' </summary>
Public Enum OutputFormatSetting
    None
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
