''' <summary>One test a job of the façade in chip mode, with the software card in the simulated reader.</summary>
Public Class ChipJobTests

    <Fact>
    Sub CreateSignatur_SignsStartAndSalesReceiptsThatVerifyWithTheCardCertificate()
        ' The certificate comes from the software card now in the simulated reader. Each receipt
        ' must report its hex serial, and each signature must verify against its public key.
        Dim certificate = CardCertificate()
        ' SignChain makes three receipts under one fresh AES key: a start receipt, then sales of
        ' 10.00 and 5.50. Each receipt is chained to the signature before it.
        Dim results = SignChain(Facade(ZugriffsArt32.Chip), SerialHex(certificate), Sicherheitsverordnung.CreateAESKey())
        For Each result In results
            Assert.False(result.SicherheitseinrichtungAusgefallen)
            Assert.Equal(SerialHex(certificate), result.SeriennummerZertifikat)
            AssertVerifies(result.Signatur, certificate)
            ' The machine-readable code must end with "_" and the JWS's third part, turned from
            ' Base64URL back into standard Base64. The code therefore carries the same signature
            ' bytes as the compact form.
            Assert.EndsWith("_" & MIVETIA.POS.RKSV.Convert.Base64URLToBase64(result.Signatur.Split("."c)(2)), result.MaschinenlesbarerCode)
            ' The image must begin with the bytes FF D8, which is the JPEG start-of-image marker.
            Assert.Equal({&HFF, &HD8}, result.QRCode.Take(2).ToArray()) ' JPEG
        Next
    End Sub

    <Fact>
    Sub GetZertifikatInfo_GivesTheCardSerialAndTheSecondSubjectPart()
        Dim info = Facade(ZugriffsArt32.Chip).GetZertifikatInfo()
        ' The serial comes back from the card the façade was initialized on. It is checked against
        ' SerialHex of the same certificate, so its form (upper-case hex) must match.
        Assert.Equal(SerialHex(CardCertificate()), info.Seriennummer)
        Assert.Equal("MIVETIA Testkasse", info.AusgestelltFuer)
    End Sub

    <Fact>
    Sub GetQRCodeRepForUnitTest_GivesTheSignedMachineReadableCode()
        ' The last argument, False, leaves the unit unmarked as failed, so a real signature is
        ' appended. The amounts 12.3, 1, 2, 3 and 4.56 fill the five amount fields.
        Dim code = Facade(ZugriffsArt32.Chip).GetQRCodeRepForUnitTest(KassenID, "7", New Date(2026, 12, 15), Belegart32.Standardbeleg, 12.3D, 1, 2, 3, 4.56D, 100,
                                                                     "previous", {SerialHex(CardCertificate())}, Sicherheitsverordnung.CreateAESKey(), False)
        Dim fields = code.Split("_"c)
        Assert.Equal(14, fields.Length)
        ' The code starts with "_", so field 0 is empty and splitting gives 14 fields. The date
        ' has time 00:00:00. Amounts use a comma and two decimals: 12.3 becomes "12,30" and 1
        ' becomes "1,00".
        Assert.Equal({"", "R1-AT1", KassenID, "7", "2026-12-15T00:00:00", "12,30", "1,00", "2,00", "3,00", "4,56"}, fields.Take(10).ToArray())
        Assert.Equal(SerialHex(CardCertificate()), fields(11))
        ' Field 10 (counter) and field 12 (chain) are not checked here. Field 13 is the signature
        ' in standard Base64 and decodes to 64 bytes, 32 for R and 32 for S.
        Assert.Equal(64, System.Convert.FromBase64String(fields(13)).Length)
    End Sub

    <Fact>
    Sub GetKartenleser_ListsTheReaderWithTheCardSerial()
        ' Assert.Single fails unless chip mode lists exactly one reader.
        Dim reader = Assert.Single(New Sicherheitsverordnung32().GetKartenleser(New InputParameter32 With {.Art = ZugriffsArt32.Chip}))
        Assert.Equal(SoftwareCard.ReaderName, reader.Name)
        Assert.Equal(SerialHex(CardCertificate()), reader.Seriennumer)
    End Sub

    <Fact>
    Sub CheckSignaturerstellungsEinheit_FindsTheCardByReaderSerial()
        Dim serial As String = Nothing
        ' The card is picked by passing its certificate serial as KartenLeser instead of a reader
        ' name. The ByRef serial is filled with the serial that was found.
        Assert.True(New Sicherheitsverordnung32().CheckSignaturerstellungsEinheit(New InputParameter32 With {.Art = ZugriffsArt32.Chip, .KartenLeser = SerialHex(CardCertificate())}, serial))
        Assert.Equal(SerialHex(CardCertificate()), serial)
    End Sub

    <Fact>
    Sub FinanzOnlineFiles_HoldTheRegistrationsAndTheStartReceipt()
        Dim facade As New Sicherheitsverordnung32()
        ' The folder name under temp is fixed. CreateDirectory returns the existing folder when it
        ' is already there, so repeated runs write into the same place.
        Dim folder = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "rksv-tests-xml")).FullName
        Dim aesKey = facade.CreateAESKey()
        facade.CreateAnmeldungKassa(IO.Path.Combine(folder, "kasse.xml"), KassenID, aesKey, "123456789")
        facade.CreateAnmeldungSignaturerstellungseinheit(IO.Path.Combine(folder, "se.xml"), "1A2B", False, "123456789")
        facade.CreateStartJahresbeleg(IO.Path.Combine(folder, "beleg.xml"), "_R1-AT1_code", "123456789")
        ' All three files use this one namespace. Element lookups without it would find nothing,
        ' and Single would throw.
        Dim ns As Xml.Linq.XNamespace = "https://finanzonline.bmf.gv.at/rkdb"
        Dim kasse = Xml.Linq.XDocument.Load(IO.Path.Combine(folder, "kasse.xml")).Root
        Assert.Equal("123456789", kasse.Element(ns + "fastnr").Value)
        Assert.Equal(KassenID, kasse.Descendants(ns + "kassenidentifikationsnummer").Single().Value)
        Assert.Equal(aesKey, kasse.Descendants(ns + "benutzerschluessel").Single().Value)
        ' The registration is written as a single record, numbered 1.
        Assert.Equal("1", kasse.Descendants(ns + "satznr").Single().Value)
        Dim serial = Xml.Linq.XDocument.Load(IO.Path.Combine(folder, "se.xml")).Descendants(ns + "zertifikatsseriennummer").Single()
        Assert.Equal("1A2B", serial.Value)
        ' "1A2B" is written with the attribute hex="true". The signature-unit kind is read from
        ' the sibling element art_se.
        Assert.Equal("true", serial.Attribute("hex").Value)
        Assert.Equal("SIGNATURKARTE", serial.Parent.Element(ns + "art_se").Value)
        Assert.Equal("_R1-AT1_code", Xml.Linq.XDocument.Load(IO.Path.Combine(folder, "beleg.xml")).Descendants(ns + "beleg").Single().Value)
    End Sub

End Class
