' A seller whose ID, name, Kennwort, settings and display text are read-only. Only
' SchnellparkenEnabled and KeyCode can be changed.
Imports MIVETIA.POS.Touch

Namespace POS.Touch

    Public Interface IVerkaeufer
        Inherits IObjectBase

        ReadOnly Property ID As Long
        ReadOnly Property Name As String
        ReadOnly Property Kennwort As String

        ReadOnly Property Einstellungen As IEinstellungenVerkaeufer

        ReadOnly Property Anzeige As String

        Property SchnellparkenEnabled As Boolean

        Property KeyCode As String

    End Interface

End Namespace
