' Serializable availability result for a signature unit, with both properties marked to cross the
' service boundary.
Imports System.Runtime.Serialization

<DataContract>
Public Class ResultCheckSignaturEinheit
   Implements IResultCheckSignaturEinheit

   <DataMember>
   Public Property Verfügbar() As Boolean Implements IResultCheckSignaturEinheit.Verfügbar

   <DataMember>
   Public Property SeriennummerZertifikat() As String Implements IResultCheckSignaturEinheit.SeriennummerZertifikat

End Class
