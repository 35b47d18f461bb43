' One search result with settable address fields and Laufkundschaft data. Anzeigename and
' LaufkundschaftZeilenValue are read-only, so only the implementation supplies them.
' LaufkundschaftZeilen is a replaceable List of ILaufkundschaftInfoZeile.
Namespace POS.Touch
    Public Interface IKundeSuchergebnis
        Inherits IObjectBase

        Property Nummer As Long

        Property Name As String

        Property Strasse As String

        Property PLZ As String

        Property Ort As String

        ReadOnly Property Anzeigename As String

        Property Notizen As String

        Property Liefersperre As Boolean

        Property Laufkundschaft As Boolean

        Property LaufkundschaftInfoArt As LaufkundschafInfoArt

        Property LaufkundschaftAnzahlLeerzeilen As Integer

        Property LaufkundschaftZeilen As List(Of ILaufkundschaftInfoZeile)

        ReadOnly Property LaufkundschaftZeilenValue As String

    End Interface
End Namespace
