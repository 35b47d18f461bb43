' Read-write Boolean flags grouped as Enabled, Visible and Erlaubt switches, plus an
' EinstellungChanged event. The contract does not state which property changes raise the event.
Namespace POS.Touch
    Public Interface IEinstellungenVerkaeufer
        Inherits IObjectBase

        Event EinstellungChanged As EventHandler(Of EventArgs)

        Property NotizblockEinblenden As Boolean

        Property EinstellungenEnabled As Boolean
        Property KonfigmodusEnabled As Boolean

        Property LieferscheineEnabled As Boolean
        Property GeparkteBonsLoeschenEnabled As Boolean
        Property KassenladeEnabled As Boolean

        Property DeckungsbeitragVisible As Boolean

        Property TagesjournalErlaubt As Boolean

        Property WechselgeldEingabeErlaubt As Boolean

        Property BarEinlagenAusgaben As Boolean

        Property AusgabeWertgutscheinErlaubt As Boolean

    End Interface
End Namespace
