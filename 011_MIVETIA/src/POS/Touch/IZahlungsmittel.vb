' A selectable means of payment with its type, label and the name of an image resource.
Imports MIVETIA.POS.Touch

Namespace POS.Touch

    Public Interface IZahlungsmittel
        Inherits IObjectBase

        ReadOnly Property Type As ZahlungsmittelType

        ReadOnly Property Bezeichnung As String

        ReadOnly Property ImageResourceName As String

    End Interface

End Namespace
