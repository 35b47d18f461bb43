Imports MIVETIA.POS.Touch

Namespace POS.Touch

    Public Interface IProduktSuchErgebniss
        Inherits IObjectBase

        ''' <summary>
        ''' The result may be cut short; ErgebnissUnvollstaendig then tells the caller not all
        ''' matches are listed.
        ''' </summary>
        Property ProduktButtons As IEnumerable(Of IProduktButton)

        Property ErgebnissUnvollstaendig As Boolean

    End Interface

End Namespace
