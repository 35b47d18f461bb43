Imports MIVETIA.MaxxClient.Document.Query

Namespace ViewModel.Document
    ''' <summary>
    ''' The host's settings of one document list: stored user settings, grid columns, search fields
    ''' and sizes. DocumentListClientSettings implements it.
    ''' </summary>
    Public Interface IClientSettings
        ReadOnly Property UserSettings As UserSettings
        ReadOnly Property DatabaseGuid As Guid
        ReadOnly Property GridSetting As DataGrid.DataGridSetting
        ReadOnly Property FilterSetting As Filter.FilterSetting
        ReadOnly Property ListType As DocumentListType
        Property VorschauWidth As Double?
        ReadOnly Property ShowMaxxAsWindow As Boolean
        ReadOnly Property DetachAtachCommandtext As String
        Property FilterHeight As Double?
        Sub StoreUserSettings()
        Sub SetColumnHitHighlightedSummaryVisibility(QueryDefinition As DocumentQueryDefinition)
    End Interface
End Namespace
