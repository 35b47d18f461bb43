' The host's receipt-signature jobs (MIVETIA.POS.RKSV.Sicherheitsverordnung32), run as the host runs them: the
' classes by their ProgIds, late bound. The access comes first: chip | network | mobile, then name=value settings:
' reader= (name or serial; default the first reader), server= port= (network service), user= password= (mobile),
' serial= (certificate serial of the unit; default from the unit check), logging=true.
'   RksvReaders chip                      RksvCheck mobile user=… password=…
'   RksvCertificate network server=127.0.0.1 port=8085
'   RksvSign chip [receipts=3]            a start receipt, then sales receipts, each chained to the one before
'   RksvQRCode chip                       RksvAccount partner partnerPassword email UID-number
'   RksvXml folder kassenId aesKey serial machineReadableCode [FASTNR]
Partial Public Module HostCommands

    Private Function RksvInput(args As String()) As Object
        ' CreateObject here is the host module's own function, not COM activation. It loads the
        ' DLLs beside the executable and returns a new instance of the first type whose full name
        ' or ProgIdAttribute matches the name, ignoring case. VB6 CreateObject instead looks the
        ' ProgId up in the registry. For an unknown name this stub throws TypeLoadException, where
        ' VB6 raises error 429.
        Dim input = CreateObject("MIVETIA.POS.RKSV.InputParameter32")
        input.Art = Array.IndexOf({"chip", "network", "mobile"}, args(0).ToLowerInvariant())
        input.ServerName = RksvSetting(args, "server", Nothing)
        input.Port = RksvSetting(args, "port", Nothing)
        input.Benutzername = RksvSetting(args, "user", Nothing)
        input.Passwort = RksvSetting(args, "password", Nothing)
        input.Logging = RksvSetting(args, "logging", "false") = "true"
        input.KartenLeser = RksvSetting(args, "reader", Nothing)
        If input.KartenLeser Is Nothing AndAlso input.Art <> MIVETIA.POS.RKSV.ZugriffsArt32.Mobile Then
            Dim readers = CreateObject("MIVETIA.POS.RKSV.Sicherheitsverordnung32").GetKartenleser(input)
            If readers.Length > 0 Then input.KartenLeser = readers(0).Name
        End If
        Return input
    End Function

    Private Function RksvSetting(args As String(), name As String, defaultValue As String) As String
        Dim pair = args.FirstOrDefault(Function(a) a.StartsWith(name & "=", StringComparison.OrdinalIgnoreCase))
        Return If(pair Is Nothing, defaultValue, pair.Substring(name.Length + 1))
    End Function

    Private Function RksvFacade(input As Object) As Object
        Dim facade = CreateObject("MIVETIA.POS.RKSV.Sicherheitsverordnung32")
        facade.Initialize(input)
        Return facade
    End Function

    Private Function RksvSerial(args As String(), input As Object) As String
        Dim serial As String = RksvSetting(args, "serial", Nothing)
        If serial Is Nothing Then CreateObject("MIVETIA.POS.RKSV.Sicherheitsverordnung32").CheckSignaturerstellungsEinheit(input, serial)
        Return serial
    End Function

    Public Sub RksvReaders(args As String())
        For Each reader In CreateObject("MIVETIA.POS.RKSV.Sicherheitsverordnung32").GetKartenleser(RksvInput(args))
            Console.WriteLine($"{reader.Name}  serial {reader.Seriennumer}")
        Next
    End Sub

    Public Sub RksvCheck(args As String())
        Dim serial As String = Nothing
        Dim available = CreateObject("MIVETIA.POS.RKSV.Sicherheitsverordnung32").CheckSignaturerstellungsEinheit(RksvInput(args), serial)
        Console.WriteLine($"available {available}  certificate serial {serial}")
    End Sub

    Public Sub RksvCertificate(args As String())
        Dim info = RksvFacade(RksvInput(args)).GetZertifikatInfo()
        Console.WriteLine($"serial {info.Seriennummer}  issued for {info.AusgestelltFuer}")
    End Sub

    Public Sub RksvSign(args As String())
        Dim input = RksvInput(args)
        Dim serial = RksvSerial(args, input)
        Dim facade = RksvFacade(input)
        Dim aesKey As String = facade.CreateAESKey()
        Console.WriteLine($"AES key {aesKey}")
        Dim previous As String = Nothing
        For number = 1 To CInt(RksvSetting(args, "receipts", "3"))
            Dim art = If(number = 1, 2, 1) ' Startbeleg, then Standardbeleg
            Dim result = facade.CreateSignatur("KASSE-1", CStr(number), Date.Now, art, If(number = 1, 0D, 10D), 0D, 0D, 0D, 0D,
                                               (number - 1) * 10D, previous, {serial}, aesKey, False)
            previous = result.Signatur
            Console.WriteLine($"receipt {number}: failed unit {result.SicherheitseinrichtungAusgefallen}, serial {result.SeriennummerZertifikat}, QR JPEG {result.QRCode.Length} bytes")
            Console.WriteLine($"  code {result.MaschinenlesbarerCode}")
            Console.WriteLine($"  JWS  {result.Signatur}")
        Next
        Console.WriteLine("GetLastError = " & facade.GetLastError())
    End Sub

    Public Sub RksvQRCode(args As String())
        Dim input = RksvInput(args)
        Dim facade = RksvFacade(input)
        Console.WriteLine(facade.GetQRCodeRepForUnitTest("KASSE-1", "1", Date.Now, 2, 0D, 0D, 0D, 0D, 0D, 0D, Nothing,
                                                         {RksvSerial(args, input)}, facade.CreateAESKey(), False))
    End Sub

    Public Sub RksvAccount(args As String())
        Dim user As String = Nothing, password As String = Nothing
        CreateObject("MIVETIA.POS.RKSV.Sicherheitsverordnung32").KundenKontoAnlegen(0, args(3), args(2), args(0), args(1), 1, user, password)
        Console.WriteLine($"user={user} password={password}")
    End Sub

    Public Sub RksvXml(args As String())
        Dim facade = CreateObject("MIVETIA.POS.RKSV.Sicherheitsverordnung32")
        Dim fastnr = If(args.Length > 5, args(5), Nothing)
        facade.CreateAnmeldungKassa(IO.Path.Combine(args(0), "registrierung_kasse.xml"), args(1), args(2), fastnr)
        facade.CreateAnmeldungSignaturerstellungseinheit(IO.Path.Combine(args(0), "registrierung_se.xml"), args(3), False, fastnr)
        facade.CreateStartJahresbeleg(IO.Path.Combine(args(0), "belegpruefung.xml"), args(4), fastnr)
        For Each file In {"registrierung_kasse.xml", "registrierung_se.xml", "belegpruefung.xml"}
            Console.WriteLine(IO.File.ReadAllText(IO.Path.Combine(args(0), file)))
        Next
    End Sub

End Module
