' Contract for entering a Betrag with a Text and an ArtBetrag kind, shown or hidden through
' Anzeigen and signalled by AnzeigenChanged. Both Speichern methods return Task(Of Boolean), so
' callers await a success flag.
Imports System.Threading.Tasks

Namespace POS.Touch
    Public Interface IBarEinlageEntnahme
        Inherits IObjectBase

        Event AnzeigenChanged As EventHandler(Of EventArgs)

        Property Anzeigen As Boolean

        Property Text As String

        Property Betrag As Decimal

        Property ArtBetrag As ArtBetrag

        Property Bon_Wiederholung As Boolean

        Property PrivatEinlageEntnahmeVisible As Boolean

        Sub BarEinlageEntnahmeAnzeigen()

        Sub BarEinlageEntnahmeAbbrechen()

        Function BarEinlageEntnahmeSpeichern() As Task(Of Boolean)

        Function BarEinlageEntnahmeSpeichernDrucken() As Task(Of Boolean)

    End Interface
End Namespace
