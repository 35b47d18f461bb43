''' <summary>
''' Holds a settable TimestampGuid and declares a change event for it.
''' </summary>
Public Interface ITimestampGuid
    Property TimestampGuid As System.Guid

    Event TimestampGuidChanged As EventHandler(Of EventArgs)
End Interface
