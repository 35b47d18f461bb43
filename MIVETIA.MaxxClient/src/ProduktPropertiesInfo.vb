''' <summary>
''' Holds a product's title, its Kurztext, two nullable identifiers that start as Nothing, and the
''' Double values VKNetto, VKBrutto, EKNetto, DB and StandardRabatt.
''' </summary>
Public Class ProduktPropertiesInfo
    Public Property Title As String
    Public Property WorxxProduktId As Integer? = Nothing
    Public Property FaktArtikelId As Integer? = Nothing
    Public Property Kurztext As String
    Public Property VKNetto As Double
    Public Property VKBrutto As Double
    Public Property EKNetto As Double
    Public Property DB As Double
    Public Property StandardRabatt As Double
End Class
