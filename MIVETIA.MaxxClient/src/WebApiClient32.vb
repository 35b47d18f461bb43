' Lets a 32-bit COM host push product and contact changes to a remote web API and ask whether
' documents or links exist. Initialize must run first: it configures the database connection, then
' reads the database GUID that every later client is built with. Each operation rereads the Maxx
' settings, returns early when Maxx is not activated, and builds a fresh WebApiClient through
' CreateWebApiClient. Update, delete and merge calls start a background task and return without
' waiting, while the query methods and RemoveMaxxConnection block until their task ends.
' InitializeEnvironment sets a Shared property on WebApiClient rather than on any instance.
Imports MIVETIA.MaxxClient.Management
Imports MIVETIA.MaxxClient.DataContracts
Imports MIVETIA.MaxxClient.Data
Imports System.Runtime.InteropServices
Imports MIVETIA.MaxxClient.BusinessLogic

''' <summary>
''' The fixed Guid is the COM class ID, and with ClassInterfaceType.None, COM callers reach the
''' members only through IWebApiClient32.
''' </summary>
<Guid("29C5115A-2041-4B91-8665-50D6EF2AA9D3")> _
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class WebApiClient32
    Implements IWebApiClient32

#Region "Member"
    ''' <summary>
    ''' Created on first use and reused if Initialize is called again.
    ''' </summary>
    Dim _settings32 As Data.Settings32 = Nothing
    ''' <summary>
    ''' Holds Guid.Empty until Initialize runs, and methods called earlier pass that empty value on
    ''' to CreateWebApiClient.
    ''' </summary>
    Dim _databaseGuid As Guid = Nothing

#End Region

#Region "Interface IwebApiClient32"
    Public Sub Initialize(settings32 As Settings32_DTO) Implements IWebApiClient32.Initialize

        Me.InitializeDatabaseSettings(settings32)

        ' The GUID is read only after the connection settings are applied, then cached for all
        ' later calls.
        _databaseGuid = Data.DataAccess32.GetDatabaseGuid()

    End Sub

    Public Sub UpdateProduktItem(produktInfo As ProduktInfo32_DTO) Implements IWebApiClient32.UpdateProduktItem
        Try
            Dim settingsMAXX As Management.ConfigurationSettings = Data.DataAccess32.GetMaxxSettings()

            ' If GetMaxxSettings returns Nothing, this line throws and the empty Catch swallows
            ' it, so the call silently does nothing.
            If (settingsMAXX.MaxxIsActivated = False) Then Exit Sub

            Dim webApiClient As WebApiClient = CreateWebApiClient(settingsMAXX, _databaseGuid)
            ' The task is neither awaited nor kept, so the method returns at once. The DTO
            ' conversion and the API call both run inside the task, so their exceptions never
            ' reach this Catch.
            Task.Run(Async Function()
                         Await webApiClient.UpdateProduktInfoAsync(ProduktInfo32_DTO.ToMaxxProduktInfo(produktInfo))
                     End Function)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub UpdateOrDeleteProduktInfo(produktID As Integer) Implements IWebApiClient32.UpdateOrDeleteProduktInfo
        Try
            Dim settingsMAXX As Management.ConfigurationSettings = Data.DataAccess32.GetMaxxSettings()

            If (settingsMAXX.MaxxIsActivated = False) Then Exit Sub

            Dim webApiClient As WebApiClient = CreateWebApiClient(settingsMAXX, _databaseGuid)
            Task.Run(Async Function()
                         Await webApiClient.UpdateOrDeleteProduktInfoAsync(Nothing, produktID)
                     End Function)
        Catch ex As Exception

        End Try
    End Sub

    Public Function GetProduktDocumentsExists(produktID As Integer) As Boolean Implements IWebApiClient32.GetProduktDocumentsExists
        ' There is no Try here, so errors from the settings lookup reach the caller. Wait rethrows
        ' any failure from the task, wrapped in an AggregateException.
        Dim settingsMAXX As Management.ConfigurationSettings = Data.DataAccess32.GetMaxxSettings()

        If (settingsMAXX.MaxxIsActivated = False) Then Return False

        Dim webApiClient As WebApiClient = CreateWebApiClient(settingsMAXX, _databaseGuid)
        Dim exists As Boolean = False

        'Call with await to synchronise the method
        Task.Run(Async Function()
                     ' The lambda writes the captured local, and the Wait below ensures the value
                     ' is set before Return. If the call fails, Wait throws and Return is not
                     ' reached.
                     exists = Await webApiClient.GetProduktDocumentsExistsAsync(Nothing, produktID)
                 End Function).Wait()

        Return exists
    End Function

    Public Sub UpdateKontaktItem(kontaktInfo As AddressInfo32_DTO) Implements IWebApiClient32.UpdateKontaktItem
        Try
            Dim settingsMAXX As Management.ConfigurationSettings = Data.DataAccess32.GetMaxxSettings()

            If (settingsMAXX.MaxxIsActivated = False) Then Exit Sub

            Dim webApiClient As WebApiClient = CreateWebApiClient(settingsMAXX, _databaseGuid)

            Task.Run(Async Function()
                         Await webApiClient.UpdateKontaktInfoAsync(AddressInfo32_DTO.ToMaxxKontaktInfo(kontaktInfo))
                     End Function)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub UpdateOrDeleteKontaktInfo(kontaktId As Integer) Implements IWebApiClient32.UpdateOrDeleteKontaktInfo
        Try
            Dim settingsMAXX As Management.ConfigurationSettings = Data.DataAccess32.GetMaxxSettings()

            If (settingsMAXX.MaxxIsActivated = False) Then Exit Sub

            Dim webApiClient As WebApiClient = CreateWebApiClient(settingsMAXX, _databaseGuid)
            Task.Run(Async Function()
                         Await webApiClient.UpdateOrDeleteKontaktInfoAsync(Nothing, kontaktId)
                     End Function)
        Catch ex As Exception

        End Try
    End Sub

    Public Function GetKontaktDocumentsExists(kontaktId As Integer) As Boolean Implements IWebApiClient32.GetKontaktDocumentsExists
        Dim settingsMAXX As Management.ConfigurationSettings = Data.DataAccess32.GetMaxxSettings()

        If (settingsMAXX.MaxxIsActivated = False) Then Return False

        Dim webApiClient As WebApiClient = CreateWebApiClient(settingsMAXX, _databaseGuid)
        Dim exists As Boolean = False

        'Call with await to synchronise the method
        Task.Run(Async Function()
                     ' Same blocking pattern as GetProduktDocumentsExists: exists stays False only
                     ' when the call completes and reports False.
                     exists = Await webApiClient.GetKontaktDocumentsExistsAsync(Nothing, kontaktId)
                 End Function).Wait()

        Return exists
    End Function


    Public Sub MergeKontakt(sourceKontakt As AddressInfo32_DTO, targetKontakt As AddressInfo32_DTO) Implements IWebApiClient32.MergeKontakt
        Try
            Dim settingsMAXX As Management.ConfigurationSettings = Data.DataAccess32.GetMaxxSettings()

            If (settingsMAXX.MaxxIsActivated = False) Then Exit Sub

            Dim webApiClient As WebApiClient = CreateWebApiClient(settingsMAXX, _databaseGuid)
            Task.Run(Async Function()
                         ' Both DTOs are converted inside the background task, so a conversion
                         ' failure is lost with the task rather than caught below.
                         Await webApiClient.MergeKontaktAsync(AddressInfo32_DTO.ToMaxxKontaktInfo(sourceKontakt), AddressInfo32_DTO.ToMaxxKontaktInfo(targetKontakt))
                     End Function)

        Catch ex As Exception

        End Try
    End Sub

#End Region

    Public Function GetAdressIDhasLink(faktAdressenID As Integer) As Boolean Implements IWebApiClient32.GetAdressIDhasLink
        Dim settingsMAXX As Management.ConfigurationSettings = Data.DataAccess32.GetMaxxSettings()

        If (settingsMAXX.MaxxIsActivated = False) Then Return False

        Dim webApiClient As WebApiClient = CreateWebApiClient(settingsMAXX, _databaseGuid)
        Dim AdressIDhasLink As Boolean = False

        'Call with await to synchronise the method
        Task.Run(Async Function()
                     ' The result is True only when contact info comes back and its WorxxKontaktId
                     ' has a value. A Nothing result, or info whose WorxxKontaktId is empty,
                     ' leaves False.
                     Dim kontaktInfo As KontaktInfo = Await webApiClient.GetKontaktInfoAsync(Nothing, faktAdressenID)
                     If (kontaktInfo IsNot Nothing) Then
                         AdressIDhasLink = kontaktInfo.WorxxKontaktId.HasValue
                     End If
                 End Function).Wait()

        Return AdressIDhasLink
    End Function


#Region "Public Methods"

    Public Sub RemoveMaxxConnection() Implements IWebApiClient32.RemoveMaxxConnection
        Try

            Dim settingsMAXX As Management.ConfigurationSettings = Data.DataAccess32.GetMaxxSettings()
            Dim license As String = Data.DataAccess32.GetLicense()

            ' The license is checked first, and a Nothing or empty license ends the method before
            ' the settings are examined.
            If (String.IsNullOrEmpty(license) = True) Then Exit Sub

            ' Unlike the other methods, this one checks explicitly for Nothing settings, so a
            ' missing configuration ends quietly instead of throwing.
            If (settingsMAXX IsNot Nothing) Then
                If (settingsMAXX.MaxxIsActivated = True) Then
                    Dim webApiClient As WebApiClient = CreateWebApiClient(settingsMAXX, _databaseGuid)
                    ' Blocking makes the unregistration finish before the method returns. Its
                    ' failures surface from Wait and are swallowed by the empty Catch.
                    Task.Run(Async Function()
                                 Await webApiClient.UnregisterConnectionAsync(settingsMAXX.SharePointURL, license)
                             End Function).Wait()
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub

    Public Shared Function CreateWebApiClient(einstellungenMaxx As Management.ConfigurationSettings, databaseGuid As Guid) As WebApiClient
        ' Every client gets ProgramKey.ClientOutlook. Being Shared, this helper can be called
        ' without a WebApiClient32 instance.
        Return New WebApiClient(einstellungenMaxx, ProgramKey.ClientOutlook, databaseGuid)
    End Function

#End Region

#Region "Private Mehtods"

    Private Sub InitializeDatabaseSettings(settings32 As Settings32_DTO)

        If (_settings32 Is Nothing) Then
            _settings32 = New Data.Settings32()
        End If

        ' UseSQLServer picks the SQL Server path, which takes the server, credentials and two
        ' database names. Otherwise the JET file names are used. BenutzerID is passed on both
        ' paths.
        If (settings32.UseSQLServer = True) Then
            _settings32.InitialzeSQLDatabase(settings32.SQLServerName, settings32.SQLUserName, settings32.SQLUserPassword, settings32.SQLDatabaseName, settings32.SQLDatabaseNameBenutzer, settings32.BenutzerID)
        Else
            _settings32.InitialzeJETDatabase(settings32.JETFileName, settings32.BenutzerID, settings32.JETFileNameBenutzer)
        End If
    End Sub


#End Region

    Public Sub InitializeEnvironment(Environment As MaxxApiEnvironment) Implements IWebApiClient32.InitializeEnvironment
        ' An Environment value outside these three cases leaves WebApiClient.Environment
        ' unchanged.
        Select Case Environment

            Case MaxxApiEnvironment.Local
                WebApiClient.Environment = WebApiEnvironment.Local

            Case MaxxApiEnvironment.Test
                WebApiClient.Environment = WebApiEnvironment.Test

            Case MaxxApiEnvironment.Production
                WebApiClient.Environment = WebApiEnvironment.Production

        End Select
    End Sub

End Class
