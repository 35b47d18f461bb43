' Response structure for registering a customer account: login credentials, the signature
' certificate, the issuing authorities, the serial number in plain and hex form, and the
' algorithm.
Namespace RegistrierungKundenkonto

Public Interface IKundenKontoAntwortStruktur
  Property username() As String
  Property password() As String
  Property Signaturzertifikat() As String
  Property Zertifizierungsstellen() As List(Of String)
  Property Zertifikatsseriennummer() As String
  Property ZertifikatsseriennummerHex() As String
  Property alg() As String
End Interface

End Namespace
