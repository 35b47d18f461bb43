' Read-only record holding a NavigationsEbeneType, Text, a navigation button, a product button and
' a SuchString.
Namespace POS.Touch
    ''' <summary>
    ''' Einzelne Navigationsebene beim Touch
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface INavigationsEbene
        Inherits IObjectBase
        ReadOnly Property Type As NavigationsEbeneType

        ReadOnly Property Text As String

        ReadOnly Property NavigationsButton As INavigationsButton

        ReadOnly Property ProduktButton As IProduktButton

        ReadOnly Property SuchString As String

    End Interface
End Namespace
