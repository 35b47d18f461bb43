''' <summary>
''' Certificate serial number and the name it was issued to.
''' </summary>
Public Interface IResultZertifikatInfo
  Property Seriennummer() As String
  Property AusgestelltFuer() As String
End Interface
