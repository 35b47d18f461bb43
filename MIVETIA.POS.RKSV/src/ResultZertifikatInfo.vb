' Data-contract certificate summary that GetZertifikatInfo returns, holding the name it was issued
' to and the serial number.
Imports System.Runtime.Serialization

<DataContract>
Public Class ResultZertifikatInfo
   Implements IResultZertifikatInfo

   <DataMember>
   Public Property AusgestelltFuer As String Implements IResultZertifikatInfo.AusgestelltFuer

   <DataMember>
   Public Property Seriennummer As String Implements IResultZertifikatInfo.Seriennummer

End Class
