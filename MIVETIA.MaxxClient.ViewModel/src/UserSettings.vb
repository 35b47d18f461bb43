' Holds per-user layout and option settings and converts them to and from JSON with
' Newtonsoft.Json. Nullable values stay unset until a value has been chosen, and each conversion
' direction has its own lock.
Imports Newtonsoft.Json
Imports MIVETIA.MaxxClient.DataGrid
Imports MIVETIA.MaxxClient.Filter

Public Class UserSettings
    Public Property VorschauWidth As Nullable(Of Double)

    Public Property FilterHeight As Nullable(Of Double)

    ''' <summary>
    ''' Lists start empty, so a freshly constructed instance never has Nothing lists.
    ''' </summary>
    Public Property SelectedGridColumns As List(Of UserGridSetting) = New List(Of UserGridSetting)()

    Public Property SelectedFilterSettings As List(Of UserFilterSetting) = New List(Of UserFilterSetting)()
    Public Property EmailAddOption As Nullable(Of Integer)
    Public Property DeleteSourceFileIsChecked As Nullable(Of Boolean)

    ''' <summary>
    ''' The two locks are separate, so serializing and deserializing can still run at the same time.
    ''' </summary>
    Private Shared _syncLockToJson As Object = New Object()
    Public Shared Function ToJson(userSetting As UserSettings) As String
        SyncLock _syncLockToJson
            Return JsonConvert.SerializeObject(userSetting)
        End SyncLock
    End Function

    Private Shared _syncLockFromJson As Object = New Object()
    Public Shared Function FromJson(json As String) As UserSettings
        SyncLock _syncLockFromJson
            Dim settings As UserSettings = New UserSettings()
            settings = JsonConvert.DeserializeObject(Of UserSettings)(json)
            Return settings
        End SyncLock
    End Function
End Class
