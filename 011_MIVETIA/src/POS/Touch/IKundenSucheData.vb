' Result of KundenSucheStarten: a count and the sequence of IKundeSuchergebnis rows.
Namespace POS.Touch
    Public Interface IKundenSucheData
        Inherits IObjectBase

        Property KundenStammCountInfo As Integer

        Property KundeSuchergebnis As IEnumerable(Of IKundeSuchergebnis)

    End Interface
End Namespace
