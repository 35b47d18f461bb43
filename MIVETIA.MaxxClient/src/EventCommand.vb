''' <summary>
''' Pairs an event name with a command name as two settable strings; the class itself performs no
''' lookup, validation or wiring between the two.
''' </summary>
Public Class EventCommand

    Public Property CommandName() As String
        Get
            Return _CommandName
        End Get
        Set(ByVal value As String)
            _CommandName = value
        End Set
    End Property
    Private _CommandName As String


    Public Property EventName() As String
        Set(ByVal value As String)
            _EventName = value
        End Set
        Get
            Return _EventName
        End Get
    End Property
    Private _EventName As String

End Class
