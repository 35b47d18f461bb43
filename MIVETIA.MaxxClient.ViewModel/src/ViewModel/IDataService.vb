Imports System.Threading.Tasks
Imports MIVETIA.MaxxClient.DataContracts
Imports MIVETIA.MaxxClient.Management

Namespace ViewModel
''' <summary>
''' Datadienst für einen Assistenten.
''' </summary>
Public Interface IDataService

    ''' <returns>Initialize MaxxBoxx System (queue folders).</returns>
    Function InitializeAsync() As Task

    ''' <summary>
    ''' ConfigurationSettings of the user installation. The settings will be initialized at the startup of the application by calling the method Initialize().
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

End Interface
End Namespace
