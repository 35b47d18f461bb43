''' <summary>
''' Holds a contact's title, postal address fields and the two nullable identifiers WorxxKontaktId
''' and FaktAdressenId, which start as Nothing.
''' </summary>
Public Class KontaktPropertiesInfo
    Public Property Title As String
    Public Property WorxxKontaktId As Integer? = Nothing
    Public Property FaktAdressenId As Integer? = Nothing
    Public Property Street As String
    Public Property PostCode As String
    Public Property City As String
    Public Property Country As String
End Class
