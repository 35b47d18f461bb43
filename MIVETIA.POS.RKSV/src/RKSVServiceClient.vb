' Builds a typed WCF client proxy to the signing service over basic HTTP at a fixed path.
Imports System.ServiceModel

Public Class RKSVServiceClient

   ''' <summary> Erstellen des Channels zu dem Remoteobjekt
   ''' </summary>
   Public Shared Function CreateChannel(Of T)(ByVal Computername As String, ByVal Port As Integer) As T

      Dim BasicHttp As New BasicHttpBinding
      ' Opening and sending give up after 15 seconds instead of the binding's one-minute default.
      BasicHttp.OpenTimeout = TimeSpan.FromSeconds(15)
      BasicHttp.SendTimeout = TimeSpan.FromSeconds(15)

      Dim RemoteAddress As String = String.Format("http://{0}:{1}/RKSV/services/IRegKaService", Computername, Port)
      Dim Fac As New ChannelFactory(Of T)(BasicHttp, RemoteAddress)
      KnownTypesSerializerBehavior.Apply(Fac.Endpoint.Contract)
      Return Fac.CreateChannel
   End Function

End Class
