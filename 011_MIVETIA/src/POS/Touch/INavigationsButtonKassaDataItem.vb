Namespace POS.Touch
    ''' <summary>
    ''' Daten Item für Kassen - NavigationsButtons
    ''' </summary>
    Public Interface INavigationsButtonKassaDataItem

        Property ID As Long

        ''' <summary>
        ''' Links one navigation button to a receipt circle and a store by Long IDs.
        ''' </summary>
        Property NavigationsButtonID As Long

        Property BelegkreisID As Long

        Property FiliallagerID As Long

    End Interface
End Namespace
