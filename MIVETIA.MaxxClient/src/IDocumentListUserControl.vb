' COM-visible contract for the document list control: initialize with host object, address,
' product and entry point, then handle window settings, user settings, messages and disposal.
Imports System.Runtime.InteropServices

<ComVisible(True)>
Public Interface IDocumentListUserControl
    Sub Initialize(Maxx32 As Object, KontaktInfo As IAddressInfo32_DTO, ProduktInfo As IProduktInfo32_DTO, ProgrammEinstiegsPunkt As ProgrammEinstiegsPunkt)
    Sub OnDisposing()
    Sub ForceWindowResponce()
    Sub StoreWindowSettings(windowSettings As WindowSettings32_DTO)
    Sub StoreUserSettings()
    Function GetWindowSettings() As WindowSettings32_DTO
    Sub ShowMessageBox(message As String, flag As Integer)
End Interface
