' Kinds for IProduktButton.Type, with fixed values 0 to 3.
Namespace POS.Touch

    Public Enum ProduktButtonType
        None = 0
        Produkt = 1
        Warengruppe = 2
        Platzhalter = 3
    End Enum

End Namespace
