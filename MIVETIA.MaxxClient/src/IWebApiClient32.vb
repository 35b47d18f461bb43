' COM-visible client contract: choose an environment and initialize from Settings32_DTO, then
' check document existence, update or delete Kontakt and Produkt entries, check an address link,
' merge two Kontakt DTOs, and remove the connection.
Imports System.Runtime.InteropServices

<ComVisible(True)>
Public Interface IWebApiClient32
    Sub InitializeEnvironment(Environment As MaxxApiEnvironment)
    Sub Initialize(settings32 As MIVETIA.MaxxClient.Data.Settings32_DTO)
    Function GetKontaktDocumentsExists(kontaktId As Integer) As Boolean
    Sub UpdateOrDeleteKontaktInfo(kontaktId As Integer)
    Sub UpdateKontaktItem(kontaktInfo As AddressInfo32_DTO)
    Sub UpdateProduktItem(produktInfo As ProduktInfo32_DTO)
    Sub UpdateOrDeleteProduktInfo(produktID As Integer)
    Function GetProduktDocumentsExists(produktID As Integer) As Boolean
    Function GetAdressIDhasLink(faktAdressenID As Integer) As Boolean
    Sub MergeKontakt(sourceKontakt As AddressInfo32_DTO, targetKontakt As AddressInfo32_DTO)
    Sub RemoveMaxxConnection()
End Interface
