''' <summary>
''' Signs a header-payload string in mobile mode and exposes certificate information, a ZDA info
''' string and the user credentials.
''' </summary>
Public Interface IMobile

   Function ErstelleSignaturMobile(ByVal HeaderPayload As String) As String

   Function GetZertifikatsinfo() As IZertifikatsinformationen

   Function GetZDAInfo() As String

   ReadOnly Property BenutzerName() As String
   ReadOnly Property Passwort() As String

End Interface
