''' <summary>
''' Per-object timestamp with a TimestampGuid, an ObjectGuid, and a DatenbankVersion settable
''' through SetDatenbankVersion.
''' </summary>
Public Interface ITimestamp
    Property TimestampGuid As System.Guid

    ReadOnly Property DatenbankVersion As Integer

    ReadOnly Property ObjectGuid As System.Guid

    Event TimestampChanged As EventHandler(Of EventArgs)

    Sub SetDatenbankVersion(NewVersion As Integer)
End Interface
