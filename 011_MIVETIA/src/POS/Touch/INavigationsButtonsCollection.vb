' Collection of INavigationsButton with two setup paths. Initialize takes till settings and kassa
' data items, while InitializeAdminModus takes data items plus Filiallager and Belegkreis
' sequences. AdminModus is settable and AktuellerBelegkreisID is read-only.
Imports System.Collections.Generic

Namespace POS.Touch
    Public Interface INavigationsButtonsCollection
        Inherits IObjectCollection(Of INavigationsButton)

        Property AdminModus As Boolean

        Sub AddNavigationsButton(ByVal Button As INavigationsButton)

        ReadOnly Property AktuellerBelegkreisID As Long

        Sub Initialize(ByVal EinstellungenKassa As IEinstellungenKassa,
                       ByVal KassaDataItems As IEnumerable(Of INavigationsButtonKassaDataItem))

        Sub InitializeAdminModus(ByVal KassaDataItems As IEnumerable(Of INavigationsButtonKassaDataItem),
                                 ByVal Filiallager As IEnumerable(Of IFiliallager),
                                 ByVal Belegkreise As IEnumerable(Of IKassaBelegkreis))

    End Interface
End Namespace
