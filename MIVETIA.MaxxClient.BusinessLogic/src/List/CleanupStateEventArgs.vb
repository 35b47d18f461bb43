' Carries a state message string for cleanup progress events.
Namespace List
Public Class CleanupStateEventArgs
    Inherits EventArgs

    Public ReadOnly StateMessage As String

    Friend Sub New(message As String)

        Me.StateMessage = message

    End Sub

End Class
End Namespace
