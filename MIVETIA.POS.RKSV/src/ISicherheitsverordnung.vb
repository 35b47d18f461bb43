Public Interface ISicherheitsverordnung

   ''' <summary>
   ''' CreateSignatur
   ''' </summary>
   Function CreateSignatur(ByVal Input As ISignaturParameter) As IResultSignaturErstellung

   ''' <summary>
   ''' Takes no card reader, unlike IRegKaService.GetZertifikatInfo, so the reader is not chosen per
   ''' call.
   ''' </summary>
   Function GetZertifikatInfo() As IResultZertifikatInfo


   ''' <summary>
   '''  Zum Überprüfen des QRCode kann mit dieser Funktion das Inputstring Signaturstring und Klartext generiert werden. Der Klartext kann auch ausgegeben werden falls die Signatureinrichtung sich als ausgefallen deklariert hat.
   ''' </summary>
   Function GetQRCodeRepForUnitTest(ByVal Input As ISignaturParameter, ByVal SignatureinrichtungAusgefallen As Boolean) As String


End Interface
