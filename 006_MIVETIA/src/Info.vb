''' <summary>
''' Read-only holder for a message string, set when the object is created.
''' </summary>
Public Class Info
    Implements IInfo

    Friend Sub New(ByVal Message As String)
        _strMessage = Message
    End Sub

    Private _strMessage As String = Nothing

    Public ReadOnly Property Message As String Implements IInfo.Message
        Get
            Return _strMessage
        End Get
    End Property

End Class
