' Contract with settable Anzahl and Wert, a read-only Betrag and ButtonVisibility, an
' AnzeigenChanged event, and reset and visibility-check methods.
Imports System.Windows

Namespace POS.Touch
    Public Interface IAusgabeWertgutschein
        Inherits IObjectBase

        Event AnzeigenChanged As EventHandler(Of EventArgs)

        Property Anzeigen As Boolean

        Property Anzahl As Integer
        Property Wert As Decimal

        Property Bon_Wiederholung As Boolean

        ReadOnly Property Betrag As Decimal

        ReadOnly Property ButtonVisibility As Visibility
        Sub CheckButtonVisibillity()

        Sub ResetWerte()

    End Interface
End Namespace
