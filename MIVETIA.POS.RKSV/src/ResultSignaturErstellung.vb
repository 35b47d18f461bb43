' Data-contract result that CreateSignatur returns over the service: QR code bytes, signature,
' machine-readable code, certificate serial and whether the security device failed.
Imports System.Runtime.Serialization

<DataContract>
Public Class ResultSignaturErstellung
   Implements IResultSignaturErstellung

   ''' <summary>
   ''' The byte array travels as base64 text in the XML message.
   ''' </summary>
   <DataMember>
   Public Property QRCode As Byte() Implements IResultSignaturErstellung.QRCode

   <DataMember>
   Public Property Signatur As String Implements IResultSignaturErstellung.Signatur

   <DataMember>
   Public Property SicherheitseinrichtungAusgefallen As Boolean Implements IResultSignaturErstellung.SicherheitseinrichtungAusgefallen

   <DataMember>
   Public Property MaschinenlesbarerCode As String Implements IResultSignaturErstellung.MaschinenlesbarerCode

   <DataMember>
   Public Property SeriennummerZertifikat As String Implements IResultSignaturErstellung.SeriennummerZertifikat

End Class
