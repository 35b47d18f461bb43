' A collection of table areas whose table display can be refreshed from parked bons or reset.
Imports MIVETIA.POS.Touch

Namespace POS.Touch

    Public Interface ITischBereiche
        Inherits IObjectCollection(Of ITischBereich)

        Sub AnzeigeTischeAktualisieren(GeparkteBons As IEnumerable(Of IGeparkterBon), ResetSelected As Boolean)

        Sub ResetAnzeigeTische()
    End Interface

End Namespace
