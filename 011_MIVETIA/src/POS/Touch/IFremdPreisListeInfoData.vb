' PreislisteID, Gruppe and Bezeichnung, plus a Warengruppen string sequence and a Boolean
' WarengruppeBereitsAusgelesen, all settable.
Imports MIVETIA.[Global]

Namespace POS.Touch
    Public Interface IFremdPreisListeInfoData
        Inherits IObjectBase

        Property PreislisteID As Long
        Property Gruppe As String
        Property Bezeichnung As String

        Property WarengruppeBereitsAusgelesen As Boolean

        Property Warengruppen As IEnumerable(Of String)

    End Interface
End Namespace
