' Supplies the onboarding flow with the host program's configuration, licence, database identity
' and default folder names; the program key is always MaxxFiBu. ReadSettingsAsync loads the
' settings on a worker thread into the field that Settings returns, so Settings is Nothing until
' that task has finished. Both save methods write those same settings back through the data
' access: the disconnect variant passes an empty licence key and True, and the complete variant
' passes the new key and False. DatabaseGuid is fetched on first use and then cached.
Option Strict On
Option Explicit On

Imports MIVETIA.MaxxClient.DataContracts
Imports MIVETIA.MaxxClient.Data
Imports MIVETIA.MaxxClient.ViewModel

Public Class OnBoardingDataService : Implements IOnBoardingDataService

    Private _settings As Management.ConfigurationSettings = Nothing
    Private _databaseGuid As Guid = Nothing

    Public ReadOnly Property Settings As Management.ConfigurationSettings Implements IOnBoardingDataService.Settings
        Get
            Return Me._settings
        End Get
    End Property

    Public ReadOnly Property ProgramKey As DataContracts.ProgramKey Implements IOnBoardingDataService.ProgramKey
        Get
            Return DataContracts.ProgramKey.MaxxFiBu
        End Get
    End Property

    Public ReadOnly Property DatabaseGuid As Guid Implements IOnBoardingDataService.DatabaseGuid
        Get
            ' Comparing a Guid with Nothing tests for Guid.Empty, so a lookup that itself returns
            ' an empty GUID is repeated on every read.
            If Me._databaseGuid = Nothing Then
                Me._databaseGuid = DataAccess32.GetDatabaseGuid()
            End If
            Return Me._databaseGuid
        End Get
    End Property

    Public ReadOnly Property LicenseKey As String Implements IOnBoardingDataService.LicenseKey
        Get
            ' Not cached: each read queries the data access again.
            Return DataAccess32.GetLicense()
        End Get
    End Property

    Public ReadOnly Property DefaultRootFolder As IEnumerable(Of String) Implements IOnBoardingDataService.DefaultRootFolder
        Get
            Return {"Einkauf",
                    "Firstlineworker",
                    "Geschäftsführung",
                    "Marketing",
                    "Rechnungswesen",
                    "Verkauf"}
        End Get
    End Property

    Public Function ReadSettingsAsync() As Threading.Tasks.Task Implements IOnBoardingDataService.ReadSettingsAsync
        Return Threading.Tasks.Task.Run(Sub() Me.Initialize())
    End Function

    Public Function SaveSettingsDisconnectAsync() As Threading.Tasks.Task Implements IOnBoardingDataService.SaveSettingsDisconnectAsync
        Dim t As Threading.Tasks.Task = Threading.Tasks.Task.Run(Sub()
                                                                     DataAccess32.StoreMaxxSettings(Me.Settings, String.Empty, True, Me.DatabaseGuid)
                                                                 End Sub)
        ' Blocking here means the returned task has already finished, and any failure is thrown
        ' from this call wrapped in an AggregateException rather than being seen by an awaiting
        ' caller.
        t.Wait() 'Synchron
        Return t
    End Function

    Public Function SaveSettingsCompleteAsync(newLicenseKey As String) As Threading.Tasks.Task Implements IOnBoardingDataService.SaveSettingsCompleteAsync
        Dim t As Threading.Tasks.Task = Threading.Tasks.Task.Run(Sub()
                                                                     DataAccess32.StoreMaxxSettings(Me.Settings, newLicenseKey, False, Me.DatabaseGuid)
                                                                 End Sub)
        t.Wait() 'Synchron
        Return t
    End Function

    Public Function GetBelegkreisInfos() As IEnumerable(Of BelegkreisInfo) Implements IOnBoardingDataService.GetBelegkreisInfos
        Return Nothing
    End Function

    Public Function GetBelegartInfos() As IEnumerable(Of BelegartInfo) Implements IOnBoardingDataService.GetBelegartInfos
        Return Nothing
    End Function

    Private Sub Initialize()
        Me._settings = DataAccess32.GetMaxxSettings()
    End Sub
End Class
