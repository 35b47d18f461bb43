' Pairs a command name with an event name, with collection types that group such pairs and
' behaviors.
Imports System.Collections.ObjectModel

Public Class EventCommand

    Public Property CommandName As String

    Public Property EventName As String

End Class

Public Class EventCommandCollection : Inherits Collection(Of EventCommand)

End Class

Public Class EventBehaviorCollection : Inherits List(Of EventBehavior)

End Class
