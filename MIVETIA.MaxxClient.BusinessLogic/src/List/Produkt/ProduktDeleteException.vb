' Signals a refused product deletion because at least one document still links to the product.
Imports MIVETIA.MaxxClient.ErrorHandling

Namespace List.Produkt
    Public Class ProduktDeleteException
        Inherits MIVETIAException

        Public Sub New()
            MyBase.New("Löschen nicht möglich, da das Produkt mit zumindest einem Dokument verknüpft ist.")
        End Sub
    End Class
End Namespace
