''' <summary>
''' UpdateRequired compares TimestampGuid and DatenbankVersion with the cached object.
''' </summary>
Public Interface ITimestamp
    Property TimestampGuid As Guid
    ReadOnly Property DatenbankVersion As Integer  'Version der geladenen Objekte
    ReadOnly Property ObjectGuid As Guid
    Event TimestampChanged As EventHandler(Of EventArgs)
    Sub SetDatenbankVersion(NewVersion As Integer)  'Wenn Objekte aktualisiert wurden
End Interface
