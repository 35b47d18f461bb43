' Loads the configuration settings and database GUID from Data.DataAccess32 on a worker thread.
' Until the task from InitializeAsync completes, Settings stays Nothing and DatabaseGuid stays
' Guid.Empty.
Imports MIVETIA.MaxxClient.Management

Public Class DataService
	Implements ViewModel.IDataService
	Public ReadOnly Property Settings As ConfigurationSettings = Nothing Implements ViewModel.IDataService.Settings

	Public ReadOnly Property ProgramKey As DataContracts.ProgramKey Implements ViewModel.IDataService.ProgramKey
		Get
			Return Data.DataAccess32.ProgrammKey
		End Get
	End Property

	Public ReadOnly Property DatabaseGuid As Guid Implements ViewModel.IDataService.DatabaseGuid
	Public Overridable Function InitializeAsync() As Task Implements ViewModel.IDataService.InitializeAsync
		Return Task.Run(Sub() Me.Initialize)
	End Function

	Private Sub Initialize()
		' Assigns the backing fields of the two read-only auto-properties directly, since they
		' have no setters.
		_settings = Data.DataAccess32.GetMaxxSettings
		_databaseGuid = Data.DataAccess32.GetDatabaseGuid
	End Sub
End Class
