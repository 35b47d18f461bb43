Public Enum ProgramKey
    None = 0
    Worxx = 1
    Fakt = 2
    Lohn = 3
    FaktWPF = 4
    Maxx = 5
    MaxxFiBu = 6
    ClientOutlook = 7
    maxxAuftrag = 8
    worxxServer = 9
End Enum

''' <summary>
''' Tens digit groups actions by item kind: 1x contacts, 2x documents.
''' </summary>
Public Enum SyncAction
    None = 0
    UpdateKontaktItem = 11
    DeleteKontaktItem = 12
    UpdateDocumentItem = 21
End Enum

''' <summary>
''' State of a sync log entry; Deleted entries are no longer listed.
''' </summary>
Public Enum SyncLogState
    None = 0
    Deleted = 1
End Enum
