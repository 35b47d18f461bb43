' Holds the state of the change-float dialog: amount, hint text and flags, with commands to show,
' cancel and save. System.Windows is imported for the Visibility type of ButtonVisibility.
Imports System.Windows
Imports MIVETIA.POS.Touch

Namespace POS.Touch

    Public Interface IWechselgeld
        Inherits IObjectBase

        Property Anzeigen As Boolean
        Property AbfrageMoeglich As Boolean
        Property Initialisierung As Boolean
        Property Betrag As Decimal

        Property HinweisTextAnzeigen As Boolean

        Property HinweisText As String
        ReadOnly Property ButtonVisibility As Visibility
        Property KassabuchAktiv As Boolean

        Sub WechselgeldAnzeigen()
        Sub WechselgeldAbbrechen()
        Sub WechselgeldSpeichern()

        Event AnzeigenChanged As EventHandler(Of EventArgs)

        Sub CheckButtonVisibillity()

    End Interface

End Namespace
