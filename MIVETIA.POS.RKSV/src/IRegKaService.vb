' WCF contract for a signing host: create signatures or read certificate info through a named card
' reader, list the readers, and check liveness and version.
Imports System.ServiceModel
''' <summary>
''' The known types let the interface-typed Input deserialize into these concrete classes.
''' </summary>
<ServiceContract()>
<ServiceKnownType(GetType(Sicherheitsverordnung.SignaturParameter))>
<ServiceKnownType(GetType(Sicherheitsverordnung.Belegdaten))>
Public Interface IRegKaService
   <OperationContract()> Function CreateSignatur(ByVal KartenLeser As String, ByVal Input As ISignaturParameter) As ResultSignaturErstellung
   <OperationContract()> Function GetZertifikatInfo(ByVal KartenLeser As String) As ResultZertifikatInfo
   <OperationContract()> Function GetKartenleser() As ResultKartenLeser()
   <OperationContract()> Function CheckServiceRunning() As Boolean
   <OperationContract()> Function GetAssemblyVersion() As String
End Interface
