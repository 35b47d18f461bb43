Imports System.Security.Cryptography.X509Certificates
''' <summary>
''' Card access; the serial is offered both as decimal and as hex string, matching the two serial
''' fields in IZertifikatsinformationen.
''' </summary>
Public Interface ICashRegisterSmartCard

  ''' <summary>
  ''' ReadCertificateSerialDecimal
  ''' </summary>
  Function readCertificateSerialDecimal() As String

  ''' <summary>
  ''' ReadCertificateSerialHex
  ''' </summary>
  Function readCertificateSerialHex() As String

  ''' <summary>
  ''' ReadSignatureCertificate
  ''' </summary>
  Function readCertificate() As X509Certificate2

  ''' <summary>
  ''' PrepareSignature
  ''' </summary>
  Sub prepareSignature()

  ''' <summary>
  ''' Sign
  ''' </summary>
  Function sign(pin As String, ByVal SHA256HASH() As Byte) As Byte()
  
  ''' <summary>
  ''' Same parameters and result as sign.
  ''' </summary>
  Function signWithoutSelection(pin As String, ByVal SHA256HASH() As Byte) As Byte()

   ''' <summary>
   ''' Auslesen der CardInitNumber (Karten ID)
   ''' </summary>
  Function readCIN() As String

End Interface
