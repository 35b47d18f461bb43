Namespace POS.Touch
    ''' <summary>
    ''' Einzelne Zeile im Tageskassabildschirm
    ''' </summary>
    Public Interface IJournalZeile
        Inherits IObjectBase

        ''' <summary>
        ''' Both values are read-only through this interface.
        ''' </summary>
        ReadOnly Property Text As String

        ReadOnly Property Betrag As Decimal

    End Interface
End Namespace
