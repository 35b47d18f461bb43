' Read-only account entry with ID, Text, a Decimal Steuersatz and a separate display string,
' SteuersatzAnzeige. ToString is redeclared on the interface.
Imports MIVETIA.[Global].Images

Namespace POS.Touch
    ''' <summary>
    ''' Einzelner Eintrag für Kontoauswahl beim Barverkauf
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface IKontoAuswahlItem
        Inherits IObjectBase

        ReadOnly Property ID As Long

        ReadOnly Property Text As String

        ReadOnly Property Steuersatz As Decimal

        ReadOnly Property SteuersatzAnzeige As String

        ReadOnly Property KontoNummer As Integer

        Function ToString() As String

    End Interface
End Namespace
