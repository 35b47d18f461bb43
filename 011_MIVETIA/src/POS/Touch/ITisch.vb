' One table of a table area. Unlike most interfaces here it does not inherit IObjectBase, and
' Clone returns a copy typed as ITisch.
Imports MIVETIA.POS.Touch

Namespace POS.Touch

    Public Interface ITisch

        ReadOnly Property Nummer As Integer

        ReadOnly Property Bezeichnung As String
        ReadOnly Property FreiDefinierbar As Boolean
        Property GeparkterBon As IGeparkterBon
        ReadOnly Property AnzahlPositionen As Integer

        ReadOnly Property TischBezeichnungID As Long

        Function Clone() As ITisch

    End Interface

End Namespace
