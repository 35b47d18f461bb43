' Price settings reached through IEinstellungenKassa.EinstellungenPreise, with read-write scalars,
' a per-group dictionary and Clear.
Namespace POS.Touch
    Public Interface IEinstellungenPreise
        Inherits IObjectBase

        Property BruttoJaNein As Boolean
        Property VKPreislisteID As Integer
        Property StandardpreisVerwenden As Boolean
        Property Basisspalte As PreisBasisSpalte
        Property ProzentVeraenderung As Decimal
        Property RundenPreis As RundenWert
        Property PreiskorrekturErlaubt As Boolean
        Property ProzentGruppe As Prozentgruppe

        ''' <summary>
        ''' The dictionary has no setter, so its contents are changed in place, not replaced.
        ''' </summary>
        ReadOnly Property ProzentVeraenderungGruppen As Dictionary(Of Long, Decimal)

        Property FremdpreislistenVerwenden As Boolean

        Sub Clear()

    End Interface
End Namespace
