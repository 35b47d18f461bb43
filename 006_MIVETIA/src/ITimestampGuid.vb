''' <summary>
''' Settable TimestampGuid plus an event raised when it changes.
''' </summary>
Public Interface ITimestampGuid
    Property TimestampGuid As Guid
    Event TimestampGuidChanged As EventHandler(Of EventArgs)

End Interface
