' A collection of EventCommand entries that inherits Collection's behavior and adds no members.
Imports System.Collections.ObjectModel

Public Class EventCommandCollection
    Inherits Collection(Of EventCommand)
End Class
