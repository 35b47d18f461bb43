''' <summary>
''' Outcome of signing a receipt: QR code bytes, signature, machine-readable code, failure flag and
''' certificate serial.
''' </summary>
Public Interface IResultSignaturErstellung

   Property QRCode() As Byte()
   Property Signatur() As String
   Property SicherheitseinrichtungAusgefallen() As Boolean
   Property MaschinenlesbarerCode() As String
   Property SeriennummerZertifikat As String

End Interface
