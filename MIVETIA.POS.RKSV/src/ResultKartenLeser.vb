' Data-contract card reader entry that GetKartenleser returns in an array, carrying the name and
' serial number.
Imports System.Runtime.Serialization

<DataContract>
Public Class ResultKartenLeser
   Implements IResultKartenLeser

   <DataMember>
   Public Property Name As String Implements IResultKartenLeser.Name
   <DataMember>
   Public Property Seriennummer As String Implements IResultKartenLeser.Seriennummer

End Class
