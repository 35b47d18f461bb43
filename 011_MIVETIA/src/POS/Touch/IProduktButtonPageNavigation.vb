' One entry of the page selector. PageNumber is nullable, so an entry may carry no page.
Imports MIVETIA.POS.Touch

Namespace POS.Touch

    Public Interface IProduktButtonPageNavigation
        Inherits IObjectBase

        ReadOnly Property PageNumber As Nullable(Of Integer)

        ReadOnly Property AnzeigePageNummer As String

    End Interface


End Namespace
