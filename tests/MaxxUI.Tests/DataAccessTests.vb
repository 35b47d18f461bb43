Imports MIVETIA.MaxxClient.DataGrid

''' <summary>
''' The rules the list's settings rest on: window settings and user settings stored per user in
''' MAXX_Benutzereinstellungen and read back, the Boxx notification flag, the cache clear.
''' </summary>
<Collection("Maxx")>
Public Class DataAccessTests
    ''' <summary>
    ''' xUnit creates a new class instance for each test, so this field reruns the MaxxDatabase
    ''' constructor every time: schema applied, settings tables truncated, data access pointed at
    ''' the test databases.
    ''' </summary>
    Private ReadOnly _database As New MaxxDatabase()

    <Fact>
    Public Sub WindowSettingsAreStoredAndReadBack()
        Dim initial = DataAccess32.GetMaxxWindowSettings(DocumentListUserControlKey)
        ' With no stored row, the read returns defaults of height 10440 and width 15165 rather
        ' than Nothing.
        Assert.Equal({10440, 15165}, {initial.Height, initial.Width})

        DataAccess32.StoreMaxxWindowSettings(DocumentListUserControlKey, New WindowSettings32_DTO With {.Left = 10, .Top = 20, .Height = 5000, .Width = 8000})
        ' Two stores under the same key. The read must return the second one's values, Maximized
        ' included.
        DataAccess32.StoreMaxxWindowSettings(DocumentListUserControlKey, New WindowSettings32_DTO With {.Left = 11, .Top = 21, .Height = 6000, .Width = 9000, .Maximized = True})

        Dim stored = DataAccess32.GetMaxxWindowSettings(DocumentListUserControlKey)
        Assert.Equal({11, 21, 6000, 9000}, {stored.Left, stored.Top, stored.Height, stored.Width})
        Assert.True(stored.Maximized)
        ' The count below filters on BenutzerID 7, the user id MaxxDatabase passes to
        ' InitialzeSQLDatabase.
        Assert.True(stored.ID > 0)
        ' One row per user and key: the second store updated the first row.
        Assert.Equal(1L, CLng(MaxxDatabase.Execute(MaxxDatabase.Name, "SELECT COUNT(*) FROM MAXX_Benutzereinstellungen WHERE BenutzerID = 7")))
    End Sub

    ''' <summary>The key DocumentListUserControl stores its window under.</summary>
    Private Const DocumentListUserControlKey As String = "WindowSettings32"

    <Fact>
    Public Sub UserSettingsKeepColumnsWidthsAndSizesAsJson()
        ' Nothing is stored yet for this key, and unlike the window settings the read gives
        ' Nothing instead of defaults.
        Assert.Null(DataAccess32.GetMaxxUserSettings("maxxDokumenteListe"))
        Dim settings As New UserSettings With {.FilterHeight = 120, .VorschauWidth = 300}
        settings.SelectedGridColumns.Add(New UserGridSetting With {.Name = "Name", .AcutalPixelWidth = 250})
        ' This column has no width; only the 250 set for Name is checked later.
        settings.SelectedGridColumns.Add(New UserGridSetting With {.Name = "State"})
        DataAccess32.StoreMaxxUserSetting("maxxDokumenteListe", settings)

        Dim stored = DataAccess32.GetMaxxUserSettings("maxxDokumenteListe")
        Assert.Equal(120.0, stored.FilterHeight.Value)
        Assert.Equal(300.0, stored.VorschauWidth.Value)

        ' The grid takes the stored columns and widths (DocumentListClientSettings.Initialize).
        Dim grid As New DataGridSetting(GetType(MIVETIA.MaxxClient.Document.IDocumentItem))
        ' The grid holds the columns of IDocumentItem, and SetSelectedColumns marks the stored
        ' names selected in the stored order, with Name keeping its 250 pixel width.
        grid.SetSelectedColumns(stored.SelectedGridColumns)
        Assert.Equal({"Name", "State"}, grid.Columns.Where(Function(c) c.IsSelected).Select(Function(c) c.Name))
        Assert.Equal(250.0, grid.Columns.First(Function(c) c.Name = "Name").AcutalPixelWidth.Value)
        ' The header text comes from the grid's column definition for DocumentDate, not from the
        ' stored settings.
        Assert.Equal("Datum", grid.Columns.First(Function(c) c.Name = "DocumentDate").ColumnHeaderText)
    End Sub

    <Fact>
    Public Sub BoxxNotificationFlagFollowsTheStoredBoxxSetting()
        Dim helper As New MaxxBoxxHelper32()
        ' With no Boxx setting stored, the flag reads False through the host settings from
        ' MaxxDatabase.Settings.
        Assert.False(helper.NotificationIsEnabled(MaxxDatabase.Settings()))

        ' The setting is stored as JSON. Switching it on and then off shows that the same helper
        ' instance rereads it on each call.
        DataAccess32.StoreMaxxBoxxUserSettings("maxxboxxSettings", New Boxx.MaxxBoxxSetting With {.NotificationIsEnabled = True}.ToJsonString())
        Assert.True(helper.NotificationIsEnabled(MaxxDatabase.Settings()))

        DataAccess32.StoreMaxxBoxxUserSettings("maxxboxxSettings", New Boxx.MaxxBoxxSetting With {.NotificationIsEnabled = False}.ToJsonString())
        Assert.False(helper.NotificationIsEnabled(MaxxDatabase.Settings()))
    End Sub

    <Fact>
    Public Sub CacheClearEmptiesTheDocumentTempFolder()
        ' A random subfolder with a file inside, so the clear has to remove a non-empty folder
        ' under rzamaxx/fakt.
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "rzamaxx", "fakt", Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        IO.File.WriteAllText(IO.Path.Combine(folder, "content.tmp"), "x")

        Call New MaxxCacheHelper().ClearMaxxCache()

        ' Waits up to ten seconds, checking every 100 ms, since the folder may vanish only after
        ' ClearMaxxCache has returned.
        Dim deadline = Date.Now.AddSeconds(10)
        While IO.Directory.Exists(folder) AndAlso Date.Now < deadline
            Threading.Thread.Sleep(100)
        End While
        Assert.False(IO.Directory.Exists(folder))
    End Sub
End Class
