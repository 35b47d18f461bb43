' Represents a security device whose Ausgefallen flag can change, signalled by StatusChanged. It
' can also ask the user through an info box or a yes/no box.
Imports MIVETIA.POS.Touch

Namespace POS.Touch

    Public Interface ISicherheitseinrichtung
        Inherits IObjectBase

        Property Ausgefallen As Boolean

        Sub ShowMessageBox(InfoText As String)
        Function ShowMessageBoxYesNo(InfoText As String) As Boolean

        Event StatusChanged As EventHandler(Of EventArgs)

    End Interface

End Namespace
