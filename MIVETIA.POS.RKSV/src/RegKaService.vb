''' <summary>
''' The network signature service: signs with the card in a reader of the machine it runs on, for cash registers
''' in ChipImNetzwerk mode. Host opens it at http://{Host}:{Port}/RKSV/services/IRegKaService.
''' </summary>
Public Class RegKaService
    Implements IRegKaService

    Private Shared Function Chip(KartenLeser As String) As Sicherheitsverordnung
        Return New Sicherheitsverordnung(New Sicherheitsverordnung.InputParameter With {.Art = ZugriffsArt.Chip, .KartenLeser = KartenLeser, .Logging = True})
    End Function

    Public Function CreateSignatur(KartenLeser As String, Input As ISignaturParameter) As ResultSignaturErstellung Implements IRegKaService.CreateSignatur
        Return CType(Chip(KartenLeser).CreateSignatur(Input), ResultSignaturErstellung)
    End Function

    Public Function GetZertifikatInfo(KartenLeser As String) As ResultZertifikatInfo Implements IRegKaService.GetZertifikatInfo
        Return CType(Chip(KartenLeser).GetZertifikatInfo(), ResultZertifikatInfo)
    End Function

    Public Function GetKartenleser() As ResultKartenLeser() Implements IRegKaService.GetKartenleser
        Return CashRegisterUtil.GetReaderNames()
    End Function

    Public Function CheckServiceRunning() As Boolean Implements IRegKaService.CheckServiceRunning
        Return True
    End Function

    Public Function GetAssemblyVersion() As String Implements IRegKaService.GetAssemblyVersion
        Return Sicherheitsverordnung.GetAssemblyVersion()
    End Function

    ''' <summary>Opens the service on the given host name or address and port.</summary>
    Public Shared Function Host(HostName As String, Port As Integer) As ServiceHost
        Dim serviceHost As New ServiceHost(GetType(RegKaService))
        Dim endpoint = serviceHost.AddServiceEndpoint(GetType(IRegKaService), New BasicHttpBinding(), String.Format("http://{0}:{1}/RKSV/services/IRegKaService", HostName, Port))
        KnownTypesSerializerBehavior.Apply(endpoint.Contract)
        serviceHost.Open()
        Return serviceHost
    End Function

End Class
