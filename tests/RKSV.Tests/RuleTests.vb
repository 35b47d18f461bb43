''' <summary>The rules the signature jobs rest on, and the mended faults.</summary>
Public Class RuleTests

    <Fact>
    Sub Receipts_ChainToThePreviousSignature_AndTheCounterDecryptsToTheTotal()
        Dim aesKey = Sicherheitsverordnung.CreateAESKey()
        Dim results = SignChain(Facade(ZugriffsArt32.Chip), SerialHex(CardCertificate()), aesKey)
        ' The chain value is the first 8 bytes of SHA-256 over the text, in standard Base64. Eight
        ' bytes give 12 characters.
        Dim chainOf = Function(text As String) System.Convert.ToBase64String(MIVETIA.POS.RKSV.Convert.EncodeSHA256(text).Take(8).ToArray())
        ' The start receipt chains to the register ID. Each later receipt chains to the previous
        ' receipt's full JWS.
        Assert.Equal(chainOf(KassenID), Payload(results(0).Signatur)(12))
        Assert.Equal(chainOf(results(0).Signatur), Payload(results(1).Signatur)(12))
        Assert.Equal(chainOf(results(1).Signatur), Payload(results(2).Signatur)(12))
        ' Each pair holds a receipt index and the expected counter in cents. The turnover of 10.00
        ' gives 1000 and 15.50 gives 1550, while the start receipt stays 0.
        For Each expected In {(0, 0L), (1, 1000L), (2, 1550L)}
            Dim counter = System.Convert.FromBase64String(Payload(results(expected.Item1).Signatur)(10))
            ' Decryption needs the same key, the register ID and the receipt number (index + 1)
            ' that were used when signing.
            Assert.Equal(expected.Item2, Sicherheitsverordnung.Decrypt(counter, KassenID, CStr(expected.Item1 + 1), System.Convert.FromBase64String(aesKey)))
        Next
    End Sub

    <Fact>
    Sub CardRemoved_GivesAReceiptMarkedAsFailed()
        Dim serial = SerialHex(CardCertificate())
        Dim facade = Receipts.Facade(ZugriffsArt32.Chip)
        Dim cardFolder = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "rksv-tests-nocard")).FullName
        ' The marker file "removed" in the card folder makes the software card act as if no card
        ' is in the reader.
        IO.File.WriteAllText(IO.Path.Combine(cardFolder, "removed"), "")
        Dim previousFolder = Environment.GetEnvironmentVariable("SOFTCARD_DIR")
        ' The façade was already initialized with the card present, so only the signing step sees
        ' the removed card.
        Environment.SetEnvironmentVariable("SOFTCARD_DIR", cardFolder)
        Try
            Dim result = Sign(facade, Belegart32.Standardbeleg, "2", 1, 1, "previous", serial, Sicherheitsverordnung.CreateAESKey())
            Assert.True(result.SicherheitseinrichtungAusgefallen)
            Assert.Equal(Ausgefallen, SignaturePart(result.Signatur))
            Assert.Equal(serial, result.SeriennummerZertifikat)
            ' GetLastError holds the reason for the failed signature.
            Assert.Contains("NoSmartcard", facade.GetLastError())
        Finally
            ' The variable is process-wide, so it is restored even when an assertion fails. The
            ' assembly attribute keeps tests sequential so that no other test sees the change.
            Environment.SetEnvironmentVariable("SOFTCARD_DIR", previousFolder)
        End Try
    End Sub

    <Fact>
    Sub SerialOfAnotherCard_IsRefused_LowerCaseToo()
        Dim facade = Receipts.Facade(ZugriffsArt32.Chip)
        ' The first serial belongs to no card. The second is this card's own serial in lower case.
        ' Both must be refused, so the serial match is case-sensitive.
        For Each serial In {"0A1B2C3D", SerialHex(CardCertificate()).ToLowerInvariant()}
            Dim result = Sign(facade, Belegart32.Standardbeleg, "2", 1, 1, "previous", serial, Sicherheitsverordnung.CreateAESKey())
            Assert.True(result.SicherheitseinrichtungAusgefallen)
            Assert.Equal(Ausgefallen, SignaturePart(result.Signatur))
            Assert.Contains("nicht gültig", facade.GetLastError())
        Next
    End Sub

    <Fact>
    Sub Logging_FollowsTheInputParameter()
        Dim aesKey = Sicherheitsverordnung.CreateAESKey()
        Dim serial = SerialHex(CardCertificate())
        ' Emptying the log first means only this test's writes are counted.
        IO.File.WriteAllText(Log.FileName, "")
        Sign(Facade(ZugriffsArt32.Chip, logging:=False), Belegart32.Startbeleg, "1", 0, 0, Nothing, serial, aesKey)
        ' With logging off, signing writes nothing.
        Assert.Equal("", IO.File.ReadAllText(Log.FileName))
        Sign(Facade(ZugriffsArt32.Chip, logging:=True), Belegart32.Startbeleg, "1", 0, 0, Nothing, serial, aesKey)
        Assert.Contains($"Signatur mit Seriennummer {serial} durchgeführt", IO.File.ReadAllText(Log.FileName))
    End Sub

    <Fact>
    Sub QRCodeRep_WithFailedUnit_CarriesTheFailureTextInsteadOfASignature()
        ' The last argument, True, marks the unit as failed. The code must then end with the
        ' Base64 form of the failure text instead of a signature.
        Dim code = Facade(ZugriffsArt32.Chip).GetQRCodeRepForUnitTest(KassenID, "2", Date.Now, Belegart32.Standardbeleg, 1, 0, 0, 0, 0, 1, "previous",
                                                                     {SerialHex(CardCertificate())}, Sicherheitsverordnung.CreateAESKey(), True)
        Assert.EndsWith("_" & MIVETIA.POS.RKSV.Convert.ToBase64(Ausgefallen), code)
    End Sub

End Class
