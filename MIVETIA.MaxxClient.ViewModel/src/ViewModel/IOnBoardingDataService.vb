Imports MIVETIA.MaxxClient.DataContracts
Imports MIVETIA.MaxxClient.Management

Namespace ViewModel
''' <summary>
''' Data service for onboarding and the licence setup. It does not inherit IDataService, but it
''' repeats Settings, ProgramKey and DatabaseGuid with the same names and types. A change to one of
''' these members must therefore be made in both interfaces.
''' </summary>
Public Interface IOnBoardingDataService

#Region "SettingsFileModel"

    ''' <summary>
    ''' Die aktuellen Einstellungen einlesen.
    ''' </summary>
    ''' <returns></returns>
    Function ReadSettingsAsync() As Task

    ''' <summary>
    ''' Diese Methode wird aufgerufen, wenn die Verbindung zu MAXXCOMM beendet werden soll. Einstellungen werden gespeichert.
    ''' </summary>
    ''' <returns></returns>
    Function SaveSettingsDisconnectAsync() As Task

    ''' <param name="newLicenseKey">Neuer LizenzKey um die Verbindung zum Server aufzubauen.</param>
    ''' <summary>
    ''' Diese Methode wird auf einem Hintergrund Thread aufgerufen, um einen neuen ConfigurationFile auf einem Disk Device zu schreiben.
    ''' Der Nutzer kann diese Scan Station nun direkt zur Optimierung Ihrer Scan Prozesse einsetzen.
    ''' </summary>
    ''' <returns></returns>
    Function SaveSettingsCompleteAsync(ByVal newLicenseKey As String) As Task

#End Region

#Region "Reference Datas from the Server"

    ''' <returns>Die Eurer Belegkreise</returns>
    Function GetBelegkreisInfos() As IEnumerable(Of BelegkreisInfo)

    ''' <returns>Einnahme, Ausnahme</returns>
    Function GetBelegartInfos() As IEnumerable(Of BelegartInfo)

#End Region

#Region "Convenience Properties"

    ''' <summary>
    ''' This has the same name and type as IDataService.Settings, so a class implementing both
    ''' interfaces can map both to one member.
    ''' </summary>
    ReadOnly Property Settings As ConfigurationSettings

    ''' <summary>
    ''' This Objekt includes all information of the server. It will be filled automatically by the setting "ServerRoot".
    ''' </summary>
    ReadOnly Property ProgramKey As ProgramKey

    ''' <summary>
    ''' This Guid is unique for every calling host user of MaxxAPI.
    ''' </summary>
    ReadOnly Property DatabaseGuid As Guid

    ''' <summary>
    ''' The license key for connecting to the MaxxBoxx Server.
    ''' </summary>
    ReadOnly Property LicenseKey As String

    ''' <summary>
    ''' The default root folder names. This values will be filled presenting the user with newly calculated directory structure.
    ''' </summary>
    ReadOnly Property DefaultRootFolder As IEnumerable(Of String)

#End Region

End Interface
End Namespace
