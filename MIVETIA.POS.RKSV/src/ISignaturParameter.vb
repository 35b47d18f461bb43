''' <summary>
''' Input for signing one receipt: receipt data, previous signature, certificate serials, AES key
''' and failure flag.
''' </summary>
Public Interface ISignaturParameter
  Property Belegdaten As IBelegdaten
  Property SignaturVorigerBeleg As String
  Property SeriennummernZertifikat As String()
  Property AESKey As String
  Property SicherheitseinrichtungAusgefallen As Boolean
End Interface
