Namespace POS.Touch
    ''' <summary>
    ''' Bestimmt die Bezeichnung (im  Gegensatz zur Nummer) einzelner Tische (SW - Interne Tabellen: tblTischbezeichnungen)
    ''' </summary>
    Public Interface IBezeichnungTischeData
        Inherits IObjectBase

        ''' <summary>
        ''' Display name used instead of the table number; ID is its key.
        ''' </summary>
        ReadOnly Property Bezeichnung As String

        ReadOnly Property ID As Long

    End Interface
End Namespace
