''' <summary>
''' Reports whether a signature unit is available, and its certificate serial number.
''' </summary>
Public Interface IResultCheckSignaturEinheit
  Property Verfügbar() As Boolean
  Property SeriennummerZertifikat() As String
End Interface
