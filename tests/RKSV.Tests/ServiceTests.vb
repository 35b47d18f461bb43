''' <summary>The network signature service and the mobile signature service, both on loopback.</summary>
Public Class ServiceTests

    <Fact>
    Sub NetworkMode_SignsThroughTheServiceWithItsCard()
        ' The service is hosted on loopback port 18085 and closed in Finally, so later runs can
        ' bind the port again.
        Dim serviceHost = RegKaService.Host("127.0.0.1", 18085)
        Try
            ' Logging is on so that the log shows whether signing went through the service without
            ' exceptions.
            Dim facade = Receipts.Facade(ZugriffsArt32.ChipImNetzwerk, serverName:="127.0.0.1", port:="18085", logging:=True)
            IO.File.WriteAllText(Log.FileName, "")
            Dim certificate = CardCertificate()
            For Each result In SignChain(facade, SerialHex(certificate), Sicherheitsverordnung.CreateAESKey())
                Assert.False(result.SicherheitseinrichtungAusgefallen)
                AssertVerifies(result.Signatur, certificate)
            Next
            ' An exception in the log would show that signing failed over the network yet still
            ' produced signatures. They verify with the card certificate because the service signs
            ' with the same software card.
            Assert.DoesNotContain("Exception", IO.File.ReadAllText(Log.FileName)) ' no silent local fallback
            Assert.Equal("MIVETIA Testkasse", facade.GetZertifikatInfo().AusgestelltFuer)
        Finally
            serviceHost.Close()
        End Try
    End Sub

    <Fact>
    Sub MobileMode_OpensAnAccountAndSignsWithItsCertificate()
        ' The local mobile service starts at the URL the Mobile client calls. It is stopped in
        ' Finally.
        Dim service As New MobileSignatureService.MobileSignatureService(Mobile.UrlRegMobile)
        service.Start()
        Try
            Dim benutzername As String = Nothing, passwort As String = Nothing
            ' Opening an account returns a new username and password through the ByRef arguments.
            Call New Sicherheitsverordnung32().KundenKontoAnlegen(ClassificationKeyType32.UID, "ATU12345678", "kasse@example.org", "partner", "geheim", 1,
                                                              benutzername, passwort)
            Dim serial As String = Nothing
            Assert.True(New Sicherheitsverordnung32().CheckSignaturerstellungsEinheit(
                New InputParameter32 With {.Art = ZugriffsArt32.Mobile, .Benutzername = benutzername, .Passwort = passwort}, serial))
            ' The certificate for the new account is fetched from the service in Base64. Its
            ' serial must equal the one CheckSignaturerstellungsEinheit found.
            Dim certificate = System.Convert.FromBase64String(New Mobile(benutzername, passwort).GetZertifikatsinfo().Signaturzertifikat)
            Assert.Equal(SerialHex(certificate), serial)
            Dim facade = Receipts.Facade(ZugriffsArt32.Mobile, benutzername:=benutzername, passwort:=passwort)
            For Each result In SignChain(facade, serial, Sicherheitsverordnung.CreateAESKey())
                Assert.False(result.SicherheitseinrichtungAusgefallen)
                Assert.Equal(serial, result.SeriennummerZertifikat)
                AssertVerifies(result.Signatur, certificate)
            Next
        Finally
            service.Stop()
        End Try
    End Sub

    <Fact>
    Sub MobileMode_WithTheServiceUnreachableAtStart_GivesAReceiptMarkedAsFailed()
        ' No mobile service is started here, so the façade cannot reach it when it is initialized.
        Dim facade = Receipts.Facade(ZugriffsArt32.Mobile, benutzername:="nobody", passwort:="none")
        Dim result = Sign(facade, Belegart32.Standardbeleg, "2", 1, 1, "previous", "1A2B", Sicherheitsverordnung.CreateAESKey())
        Assert.True(result.SicherheitseinrichtungAusgefallen)
        ' Even on failure, the receipt carries the serial the caller passed, "1A2B".
        Assert.Equal("1A2B", result.SeriennummerZertifikat)
        Assert.Equal(Ausgefallen, SignaturePart(result.Signatur))
    End Sub

End Class
