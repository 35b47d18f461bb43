' Five settable string filters, Name to VollText; KundenSucheStarten takes the FilterKundeSuchen
' type.
Namespace POS.Touch
    Public Interface IFilterKundeSuchen
        Inherits IObjectBase

        Property Name As String
        Property Nummer As String
        Property PLZ As String
        Property Ort As String
        Property VollText As String

    End Interface
End Namespace
