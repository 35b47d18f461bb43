Namespace POS.Touch
    ''' <summary>
    ''' Text für Laufkundschaftinfo
    ''' </summary>
    Public Interface ILaufkundschaftInfoZeile
        Inherits IObjectBase

        ''' <summary>
        ''' One line's text; the lines are collected in IKundeSuchergebnis.LaufkundschaftZeilen.
        ''' </summary>
        Property Text As String

    End Interface
End Namespace
