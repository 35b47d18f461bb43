Public Enum ProgramKey
    None = 0
    Worxx = 1
    Fakt = 2
    Lohn = 3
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
