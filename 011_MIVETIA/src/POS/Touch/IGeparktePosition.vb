Namespace POS.Touch
    ''' <summary>
    ''' Only declares members; implementers must also satisfy the inherited IObjectBase contract.
    ''' </summary>
    Public Interface IGeparktePosition
        Inherits IObjectBase

        Event UebernehmenChanged As EventHandler(Of EventArgs)

        ReadOnly Property ID As Long
        ReadOnly Property ProduktNummer As String

        ReadOnly Property Text As String

        ReadOnly Property Menge As Decimal

        ''' <summary>
        ''' ReadOnly stops the list reference being replaced, but callers can still change the
        ''' list's contents.
        ''' </summary>
        ReadOnly Property MengeListe As List(Of Decimal)

        Property Uebernehmen As Boolean

        ''' <summary>
        ''' Settable, unlike the parked Menge above, which cannot change through this interface.
        ''' </summary>
        Property MengeUebernehmen As Decimal

        ReadOnly Property TabletViewAnzeigeMenge As Decimal

        ReadOnly Property RabattBetrag As Decimal

        ''' <summary>
        ''' Takes no argument and returns nothing, so the step size and any bounds come from the
        ''' implementer.
        ''' </summary>
        Sub MengeUebernahmeErhoehen()

        Sub MengeUebernahmeVerringern()

    End Interface
End Namespace
