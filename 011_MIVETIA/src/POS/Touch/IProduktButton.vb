' Describes one button on the product grid whose kind is given by Type. The display text, bar text
' and colours are read-only. The two SetValues overloads take their values either from another
' button or from a product-group item.
Imports MIVETIA.POS.Touch

Namespace POS.Touch

    Public Interface IProduktButton
        Inherits IObjectBase

        Property ID As Long

        Property PositionIndex As Integer
        Property Nummer As String
        Property Bezeichnung As String
        Property TextOptional As String
        ReadOnly Property TextAnzeigen As Boolean

        Property Preis As Decimal
        Property PreisAnzeigen As Boolean
        ReadOnly Property Foto As IProduktFoto
        ReadOnly Property Text As String
        ReadOnly Property BalkenText As String
        ReadOnly Property BalkenFarbe As Integer
        ReadOnly Property BalkenFarbeHash As String
        Property BalkenAnzeigen As Boolean

        Property Type As ProduktButtonType

        Property DatensatzID As Long
        Property Warengruppe As IWarengruppenAuswahlItem

        Property FremdPreisListenID As Nullable(Of Long)

        Overloads Function ToString() As String

        Sub SetValues(ProduktButton As IProduktButton)

        Sub SetValues(Warengruppe As IWarengruppenAuswahlItem)

    End Interface

End Namespace
