<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Calls the COM façade as the host does, and checks receipts with the signer's certificate.</summary>
Public Module Receipts

    ''' <summary>
    ''' Every receipt uses this register ID. RuleTests also expects the start receipt's chain value
    ''' to be derived from it.
    ''' </summary>
    Public Const KassenID As String = "KASSE-1"

    ''' <summary>
    ''' The façade is initialized the way the host passes parameters. By default it uses the
    ''' software card's reader, so chip tests need no further arguments.
    ''' </summary>
    Public Function Facade(art As ZugriffsArt32, Optional kartenLeser As String = SoftwareCard.ReaderName, Optional serverName As String = Nothing,
                           Optional port As String = Nothing, Optional benutzername As String = Nothing, Optional passwort As String = Nothing,
                           Optional logging As Boolean = False) As Sicherheitsverordnung32
        Dim result As New Sicherheitsverordnung32()
        result.Initialize(New InputParameter32 With {.Art = art, .KartenLeser = kartenLeser, .ServerName = serverName, .Port = port,
                                                     .Benutzername = benutzername, .Passwort = passwort, .Logging = logging})
        Return result
    End Function

    Public Function CardCertificate() As Byte()
        Return SoftwareCard.InReader().Certificate
    End Function

    Public Function SerialHex(certificate As Byte()) As String
        ' Upper-case hex from BigInteger.ToString(16), with no leading zeros. RuleTests shows that
        ' the lower-case form of the same serial is refused.
        Return New X509CertificateParser().ReadCertificate(certificate).SerialNumber.ToString(16).ToUpperInvariant()
    End Function

    ''' <summary>A start receipt and sales of 10.00 and 5.50, each chained to the one before.</summary>
    Public Function SignChain(facade As Sicherheitsverordnung32, serial As String, aesKey As String) As ResultSignaturErstellung32()
        Dim results As New List(Of ResultSignaturErstellung32)
        Dim previous As String = Nothing
        ' Each tuple holds a receipt type, an amount and a running turnover. The turnover is
        ' cumulative, so it goes 0, 10, 15.5.
        For Each sale In {(Belegart32.Startbeleg, 0D, 0D), (Belegart32.Standardbeleg, 10D, 10D), (Belegart32.Standardbeleg, 5.5D, 15.5D)}
            ' Receipt numbers "1", "2" and "3" come from the list count before each Add.
            Dim result = Sign(facade, sale.Item1, CStr(results.Count + 1), sale.Item2, sale.Item3, previous, serial, aesKey)
            results.Add(result)
            ' The next receipt chains to this one's full compact signature. The start receipt
            ' receives Nothing.
            previous = result.Signatur
        Next
        Return results.ToArray()
    End Function

    Public Function Sign(facade As Sicherheitsverordnung32, art As Belegart32, belegnummer As String, betrag As Decimal, umsatz As Decimal,
                         previous As String, serial As String, aesKey As String) As ResultSignaturErstellung32
        ' Date and time are fixed. The amount goes into the first of five amount slots and the
        ' other four stay zero. Only one serial is passed, and False leaves the unit unmarked as
        ' failed.
        Return facade.CreateSignatur(KassenID, belegnummer, New Date(2026, 12, 15, 4, 0, 0), art, betrag, 0, 0, 0, 0, umsatz, previous, {serial}, aesKey, False)
    End Function

    ''' <summary>The compact receipt's fields: "", R1-AT1, KassenID, Belegnummer, date, 5 amounts, counter, serial, chain.</summary>
    Public Function Payload(jws As String) As String()
        ' The middle JWS part is Base64URL. Converting it to Base64 and decoding it as UTF-8 gives
        ' the "_"-separated text. The leading "_" leaves index 0 empty, which puts the counter at
        ' 10, the serial at 11 and the chain value at 12.
        Return Text.Encoding.UTF8.GetString(System.Convert.FromBase64String(MIVETIA.POS.RKSV.Convert.Base64URLToBase64(jws.Split("."c)(1)))).Split("_"c)
    End Function

    ''' <summary>ES256: P-256 ECDSA over SHA-256 of "header.payload", signature R||S.</summary>
    Public Sub AssertVerifies(jws As String, certificate As Byte())
        Dim parts = jws.Split("."c)
        ' The header must decode to exactly {"alg":"ES256"}, with no other fields and no
        ' whitespace.
        Assert.Equal("{""alg"":""ES256""}", Text.Encoding.UTF8.GetString(System.Convert.FromBase64String(MIVETIA.POS.RKSV.Convert.Base64URLToBase64(parts(0)))))
        Dim signature = System.Convert.FromBase64String(MIVETIA.POS.RKSV.Convert.Base64URLToBase64(parts(2)))
        ' The two 32-byte halves are read as unsigned big-endian numbers (sign 1): R from offset 0
        ' and S from offset 32.
        Assert.Equal(64, signature.Length)
        Dim verifier As New ECDsaSigner()
        verifier.Init(False, New X509CertificateParser().ReadCertificate(certificate).GetPublicKey())
        ' The hash covers the still-encoded header and payload text joined by "."; hashing the
        ' decoded text would not verify.
        Dim hash = MIVETIA.POS.RKSV.Convert.EncodeSHA256(parts(0) & "." & parts(1))
        Assert.True(verifier.VerifySignature(hash, New BigInteger(1, signature, 0, 32), New BigInteger(1, signature, 32, 32)))
    End Sub

    ''' <summary>
    ''' On a failed unit, this text stands in the signature part.
    ''' </summary>
    Public Const Ausgefallen As String = "Sicherheitseinrichtung ausgefallen"

    Public Function SignaturePart(jws As String) As String
        ' Only meaningful for failed receipts, whose third part decodes to readable text rather
        ' than signature bytes.
        Return Text.Encoding.UTF8.GetString(System.Convert.FromBase64String(MIVETIA.POS.RKSV.Convert.Base64URLToBase64(jws.Split("."c)(2))))
    End Function

End Module
