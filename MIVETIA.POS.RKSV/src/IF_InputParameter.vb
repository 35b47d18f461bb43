''' <summary>
''' Access mode for the signature unit, plus the credentials, server, port, card reader and logging
''' flag it needs.
''' </summary>
Public Enum ZugriffsArt
   Chip
   ChipImNetzwerk
   Mobile
End Enum

Public Interface IInputParameter
   Property Art As ZugriffsArt
   Property Benutzername As String
   Property Passwort As String
   Property ServerName As String
   Property Port As String
   Property KartenLeser As String
   Property Logging As Boolean
End Interface
