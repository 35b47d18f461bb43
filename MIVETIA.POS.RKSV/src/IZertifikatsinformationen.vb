''' <summary>
''' Signature certificate, list of issuing authorities, serial number in plain and hex form, and
''' algorithm name.
''' </summary>
Public Interface IZertifikatsinformationen
  Property Signaturzertifikat() As String
  Property Zertifizierungsstellen() As List(Of String)
  Property Zertifikatsseriennummer() As String
  Property ZertifikatsseriennummerHex() As String
  Property alg() As String
End Interface
