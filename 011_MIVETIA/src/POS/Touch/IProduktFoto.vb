Imports MIVETIA.POS.Touch

Namespace POS.Touch

    ''' <summary>
    ''' Image for a product tile, keyed by Key.
    ''' </summary>
    Public Interface IProduktFoto
        Inherits IImageContent

        ReadOnly Property Key As String
        ReadOnly Property Dateipfad_Original As String

    End Interface

End Namespace
