' Builds and persists the per-user settings of one document list: the storage key, grid column
' selection, filter parameter selection, pane sizes and window-docking state. InitializeAsync runs
' Initialize on a worker thread. Initialize derives the key from the list type and loads the
' stored user settings. It builds the grid and filter settings from those or from per-type
' defaults, then hides the columns and parameters that type disables. StoreUserSettings writes the
' current selections and sizes back under the same key, so it needs Initialize to have run.
' RefreshAtachDetachState re-reads the docking flag and updates the command text.
Imports MIVETIA.MaxxClient.DataContracts
Imports MIVETIA.MaxxClient.Document
Imports MIVETIA.MaxxClient.Document.Query

Public Class DocumentListClientSettings
	Inherits ObjectBase
	Implements ViewModel.Document.IClientSettings

	Public Const ProgrammKey As DataContracts.ProgramKey = Data.DataAccess32.ProgrammKey
	Private Const KeyMaxxDokumente As String = "maxxDokumente"

	Private Const DatabaseGuidMarioA As String = "730BEA51-B19A-4B86-9FCE-29D64DAB5EDF"
	Private Const DatabaseGuidMarioF As String = "D227C31C-36BA-4C99-A26B-BC3BCE8746C6"
	Private Const DatabaseGuidPatrick As String = "07240625-32E3-4C42-84B2-459C3DFAFF77"

	'MaxxBoxx übernommen
	Public Function InitializeAsync(documentListType As DocumentListType, programmeinstiegpunkt As ProgrammEinstiegsPunkt) As Task
		' Callers must await the returned task before reading GridSetting, FilterSetting or
		' KeyUserSettings, which stay Nothing until Initialize has set them.
		Return Task.Run(New Action(Sub() Me.Initialize(documentListType, programmeinstiegpunkt)))
	End Function
#Region "IClientSettings"

	''' <summary>
	''' Entry point passed to the data layer when reading the show-as-window flag; it is Liste until
	''' Initialize replaces it.
	''' </summary>
	Private _programmEinstiegspunkt As ProgrammEinstiegsPunkt = ProgrammEinstiegsPunkt.Liste

	''' <summary>
	''' Used unchanged as the user-settings key for the MaxxBoxx type, whereas the other types
	''' append a suffix to KeyMaxxDokumente.
	''' </summary>
	Public Const KeyMaxxBoxx = "maxxboxx"
	Public Const ValueNameMaxxBoxxOptionen = "Settings"

#End Region

	Private Sub Initialize(documentListType As DocumentListType, programmeinstiegpunkt As ProgrammEinstiegsPunkt)
		SetProperty(_listType, documentListType, NameOf(ListType))
		_programmEinstiegspunkt = programmeinstiegpunkt
		' Each list type keeps its user settings under its own key, e.g. Adressen gives
		' "maxxDokumenteAdressen"; None matches no case, so the key stays Nothing and is passed
		' that way to GetMaxxUserSettings.
		Select Case Me.ListType

			Case DocumentListType.Liste
				SetProperty(_keyUserSettings, $"{KeyMaxxDokumente}Liste", NameOf(Me.KeyUserSettings))
			Case DocumentListType.Adressen
				SetProperty(_keyUserSettings, $"{KeyMaxxDokumente}Adressen", NameOf(Me.KeyUserSettings))
			Case DocumentListType.Produkte
				SetProperty(_keyUserSettings, $"{KeyMaxxDokumente}Produkte", NameOf(Me.KeyUserSettings))
			Case DocumentListType.MaxxBoxx
				SetProperty(_keyUserSettings, DocumentListClientSettings.KeyMaxxBoxx, NameOf(Me.KeyUserSettings))
		End Select
		' May be Nothing; every later read of UserSettings checks for that and falls back to
		' defaults.
		_usersettings = Data.DataAccess32.GetMaxxUserSettings(Me.KeyUserSettings)

		Dim grideinstellungen As New DataGrid.DataGridSetting(GetType(Document.IDocumentItem))
		' Stored columns are used only when at least one was saved, so saving zero selected
		' columns yields the type's defaults on the next load.
		If Me.UserSettings IsNot Nothing AndAlso Me.UserSettings.SelectedGridColumns.Count > 0 Then
			grideinstellungen.SetSelectedColumns(Me.UserSettings.SelectedGridColumns)
		Else
			grideinstellungen.SetSelectedColumns(GetDefaultColumns)
		End If

		'loeschdatum als default deaktivieren
		For Each column As String In Me.GetDisabledColumns
			grideinstellungen.SetColumnVisibility(column, False)
		Next

		' The hit-highlight column starts hidden; SetColumnHitHighlightedSummaryVisibility shows
		' it only while a content search is active.
		DisableColumnHitHighlightedSummary(grideinstellungen)

		SetProperty(_gridSetting, grideinstellungen, NameOf(GridSetting))

		Dim suchparameter As New Filter.FilterSetting(GetType(Document.Query.IDocumentQueryDefinition))

		'FilterSetting setzen
		If Me.UserSettings IsNot Nothing AndAlso Me.UserSettings.SelectedFilterSettings.Count > 0 Then
			suchparameter.SetSelectedParameter(Me.UserSettings.SelectedFilterSettings)
		Else
			suchparameter.SetSelectedParameter(GetDefaultFilterParameters())
		End If

		For Each parameter In Me.GetDisabledSearchParameters
			suchparameter.SetParameterVisibility(parameter, False)
		Next

		SetProperty(_filterSetting, suchparameter, NameOf(FilterSetting))

		' Without stored settings both sizes keep their Nothing defaults.
		If Me.UserSettings IsNot Nothing Then
			Me.FilterHeight = Me.UserSettings.FilterHeight
			Me.VorschauWidth = Me.UserSettings.VorschauWidth
		End If

		' When the flag is False the command text keeps its field default "Fenster abdocken", so
		' only the True case needs setting here.
		SetProperty(_showMaxxAsWindow, Data.DataAccess32.GetMaxxUserSettingShowMaxxAsWindow(_programmEinstiegspunkt), NameOf(Me.ShowMaxxAsWindow))

		If Me.ShowMaxxAsWindow = True Then
			SetProperty(_detachAtachCommandtext, "Fenster andocken", NameOf(Me.DetachAtachCommandtext))
		End If

	End Sub

	''' <summary>
	''' Unlike Initialize, this sets both texts, because the flag may have switched from True to
	''' False since the last read.
	''' </summary>
	Public Sub RefreshAtachDetachState()
		SetProperty(_showMaxxAsWindow, Data.DataAccess32.GetMaxxUserSettingShowMaxxAsWindow(_programmEinstiegspunkt), NameOf(Me.ShowMaxxAsWindow))

		If Me.ShowMaxxAsWindow = True Then
			SetProperty(_detachAtachCommandtext, "Fenster andocken", NameOf(Me.DetachAtachCommandtext))
		Else
			SetProperty(_detachAtachCommandtext, "Fenster abdocken", NameOf(Me.DetachAtachCommandtext))
		End If
	End Sub

	''' <summary>
	''' Reuses the loaded settings object when there is one, so any of its other values are kept;
	''' otherwise it starts from a new one. GridSetting, FilterSetting and KeyUserSettings are
	''' dereferenced, so Initialize must have completed.
	''' </summary>
	Public Sub StoreUserSettings() Implements ViewModel.Document.IClientSettings.StoreUserSettings
		Dim ussetting As UserSettings = _usersettings

		If ussetting Is Nothing Then

			ussetting = New UserSettings
		End If

		' Cleared first so the stored lists mirror the current selection instead of growing. Only
		' selected columns are saved, by name and pixel width, in the grid's column order.
		ussetting.SelectedGridColumns.Clear()
		For Each column In Me.GridSetting.Columns.Where(Function(x) x.IsSelected)
			ussetting.SelectedGridColumns.Add(New DataGrid.UserGridSetting With {.Name = column.Name, .AcutalPixelWidth = column.AcutalPixelWidth})
		Next

		ussetting.SelectedFilterSettings.Clear()
		For Each column In Me.FilterSetting.Parameters.Where(Function(x) x.IsSelected)
			ussetting.SelectedFilterSettings.Add(New MIVETIA.MaxxClient.Filter.UserFilterSetting With {.Name = column.Name})
		Next

		ussetting.FilterHeight = Me.FilterHeight
		ussetting.VorschauWidth = Me.VorschauWidth

		Data.DataAccess32.StoreMaxxUserSetting(Me.KeyUserSettings, ussetting)

	End Sub

	''' <summary>
	''' Shows the column only when content search is enabled with non-blank text; e.g. Content "   "
	''' counts as blank and hides it. A Nothing QueryDefinition throws on the first property access.
	''' </summary>
	Public Sub SetColumnHitHighlightedSummaryVisibility(QueryDefinition As DocumentQueryDefinition) Implements ViewModel.Document.IClientSettings.SetColumnHitHighlightedSummaryVisibility
		If QueryDefinition.ContentIsEnabled AndAlso Not String.IsNullOrWhiteSpace(QueryDefinition.Content) Then
			Me.GridSetting.SetColumnVisibility("HitHighlightedSummary", True)

			'Spalte auf angehaekelt setzen
			Dim sp = Me.GridSetting.Columns.Where(Function(c) c.BindingPath.Equals("HitHighlightedSummary")).FirstOrDefault

			If sp IsNot Nothing Then
				sp.IsSelected = True
				Me.GridSetting.RefreshGridSetting()
			End If
		Else
			DisableColumnHitHighlightedSummary(Me.GridSetting)
		End If
	End Sub

	''' <summary>
	''' Shared so Initialize can apply it to the new grid setting before that setting is stored in
	''' _gridSetting.
	''' </summary>
	Private Shared Sub DisableColumnHitHighlightedSummary(SpaltenOptionen As DataGrid.DataGridSetting)
		SpaltenOptionen.SetColumnVisibility("HitHighlightedSummary", False)
		SpaltenOptionen.RefreshGridSetting()
	End Sub

#Region "Properties"
	Private _usersettings As UserSettings = Nothing
	''' <summary>
	''' Nullable so that DatabaseGuid can tell "not loaded yet" apart from a loaded value.
	''' </summary>
	Private _databaseGuid As Guid?
	Private _gridSetting As DataGrid.DataGridSetting = Nothing
	Private _filterSetting As Filter.FilterSetting = Nothing
	Private _listType As DocumentListType = DocumentListType.None
	Private _keyUserSettings As String

	Private _vorschauWidth As Double? = Nothing
	Private _showMaxxAsWindow As Boolean
	Private _detachAtachCommandtext As String = "Fenster abdocken"
	Private _filterHeight As Double?


	Public ReadOnly Property UserSettings As UserSettings Implements ViewModel.Document.IClientSettings.UserSettings
		Get
			Return _usersettings
		End Get
	End Property

	Public ReadOnly Property DatabaseGuid As Guid Implements ViewModel.Document.IClientSettings.DatabaseGuid
		Get
			' The first read fetches the GUID from the data layer and caches it; later reads
			' return the cached value without another call.
			If _databaseGuid Is Nothing Then
				_databaseGuid = Data.DataAccess32.GetDatabaseGuid
			End If
			Return _databaseGuid.Value
		End Get
	End Property

	Public ReadOnly Property GridSetting As DataGrid.DataGridSetting Implements ViewModel.Document.IClientSettings.GridSetting
		Get
			Return _gridSetting
		End Get
	End Property

	Public ReadOnly Property FilterSetting As Filter.FilterSetting Implements ViewModel.Document.IClientSettings.FilterSetting
		Get
			Return _filterSetting
		End Get
	End Property

	Public ReadOnly Property ListType As DocumentListType Implements ViewModel.Document.IClientSettings.ListType
		Get
			Return _listType
		End Get
	End Property

	Public ReadOnly Property KeyUserSettings As String
		Get
			Return _keyUserSettings
		End Get
	End Property

	Public Property VorschauWidth As Double? Implements ViewModel.Document.IClientSettings.VorschauWidth
		Get
			Return _vorschauWidth
		End Get
		Set(value As Double?)
			_vorschauWidth = value
		End Set
	End Property

	Public ReadOnly Property ShowMaxxAsWindow As Boolean Implements ViewModel.Document.IClientSettings.ShowMaxxAsWindow
		Get
			Return _showMaxxAsWindow
		End Get
	End Property

	Public ReadOnly Property DetachAtachCommandtext As String Implements ViewModel.Document.IClientSettings.DetachAtachCommandtext
		Get
			Return _detachAtachCommandtext
		End Get
	End Property

	Public Property FilterHeight As Double? Implements ViewModel.Document.IClientSettings.FilterHeight
		Get
			Return _filterHeight
		End Get
		Set(value As Double?)
			_filterHeight = value
		End Set
	End Property
#End Region

	''' <summary>
	''' Used when no stored column selection exists. Adressen and Produkte share one set, and
	''' MaxxBoxx adds reminder, priority and contact columns. Liste, None and any other type get the
	''' folder-based set.
	''' </summary>
	Private Function GetDefaultColumns() As IEnumerable(Of String)
		Dim cols As IEnumerable(Of String)

		Select Case Me.ListType

			Case DocumentListType.Adressen
				cols = {"Name", "DocumentDate", "State", "AssignedTo"}
			Case DocumentListType.Produkte
				cols = {"Name", "DocumentDate", "State", "AssignedTo"}
			Case DocumentListType.MaxxBoxx
				cols = {"Name", "DocumentDate", "State", "AssignedTo", "ReminderDate", "Priority", "KontaktReferenceValues"}
			Case Else
				cols = {"Name", "DocumentDate", "Folder", "State", "Priority", "KontaktReferenceValues"}
		End Select
		Return cols
	End Function

	''' <summary>
	''' Adressen and Produkte leave out the Kontakt, AssignedTo and State parameters; every other
	''' type gets all eight.
	''' </summary>
	Private Function GetDefaultFilterParameters() As IEnumerable(Of String)
		Dim cols As IEnumerable(Of String)

		Select Case Me.ListType

			Case DocumentListType.Adressen, DocumentListType.Produkte
				cols = {"DocumentDateFrom", "FileName", "Folder", "Keywords", "Content"}
			Case Else
				cols = {"DocumentDateFrom", "FileName", "Folder", "Keywords", "Kontakt", "AssignedTo", "State", "Content"}
		End Select
		Return cols
	End Function

	''' <summary>
	''' The iterator runs anew on each enumeration. It yields a reference column for Adressen or
	''' Produkte, then six columns for every type; e.g. Adressen gives seven names and Liste six.
	''' </summary>
	Private Iterator Function GetDisabledColumns() As IEnumerable(Of String)
		Select Case Me.ListType
			Case DocumentListType.Adressen
				Yield "KontaktReferenceValues"

			Case DocumentListType.Produkte
				Yield "ProduktReferenceValues"

		End Select

		Yield "Belegart"
		Yield "Belegkreis"
		Yield "RWAnzeigeInMonatJahr"
		Yield "BelegeBuchungsMonatJahr"
		Yield "BelegeBelegkreis"
		Yield "BelegReferenceValues"

	End Function

	''' <summary>
	''' Adressen and Produkte also hide Kontakt and Produkt. Every type hides the six Beleg, RW and
	''' BuchungsMonatJahr parameters, so e.g. Produkte yields eight names.
	''' </summary>
	Private Iterator Function GetDisabledSearchParameters() As IEnumerable(Of String)
		Select Case Me.ListType
			Case DocumentListType.Adressen
				Yield "Kontakt"
				Yield "Produkt"
			Case DocumentListType.Produkte
				Yield "Kontakt"
				Yield "Produkt"
			Case Else
		End Select

		Yield "Belegart"

		Yield "RWErledigt"
		Yield "Belegkreis"
		Yield "RWAnzeigeInMonatJahr"

		Yield "BelegeBelegkreis"
		Yield "BuchungsMonatJahr"
	End Function

	''' <summary>
	''' Builds a ConfigurationSettings entirely from literals, with Maxx activated and the
	''' SharePoint site, application ID, library, redirect and tenant fixed in code. Nothing is read
	''' from the data layer.
	''' </summary>
	Public Shared Function CreateSettingsMarioA() As Management.ConfigurationSettings
		Dim settings As New Management.ConfigurationSettings()

		settings.MaxxIsActivated = True
		settings.SharePointURL = "https://demo-tenant.example/sites/DokLib-DevTest5"
		settings.ApplicationID = "YOUR-APPLICATION-ID"
		settings.DocumentLibraryName = "Dokumente"

		settings.RediretURL = "https://app.example/auth"

		settings.TenantName = "demotenant"

		Return settings
	End Function

	''' <summary>
	''' Differs from the previous builder in site, application ID and tenant, and redirects to the
	''' Microsoft identity platform's native-client endpoint.
	''' </summary>
	Public Shared Function CreateSettingsMarioF() As Management.ConfigurationSettings
		Dim settings As New Management.ConfigurationSettings()

		settings.MaxxIsActivated = True
		settings.SharePointURL = "https://dev-tenant.example/sites/dev-test1"
		settings.ApplicationID = "YOUR-CLIENT-APPLICATION-ID" ' MaxxClient
		settings.DocumentLibraryName = "Dokumente"

		settings.RediretURL = "https://login.microsoftonline.com/common/oauth2/nativeclient"

		settings.TenantName = "devtenant"

		Return settings
	End Function

	''' <summary>
	''' Matches the first builder in every value except the SharePoint site.
	''' </summary>
	Public Shared Function CreateSettingsPatrick() As Management.ConfigurationSettings
		Dim settings As New Management.ConfigurationSettings()

		settings.MaxxIsActivated = True
		settings.SharePointURL = "https://demo-tenant.example/sites/DevTest1"
		settings.ApplicationID = "YOUR-APPLICATION-ID"
		settings.DocumentLibraryName = "Dokumente"

		settings.RediretURL = "https://app.example/auth"

		settings.TenantName = "demotenant"

		Return settings
	End Function
End Class
