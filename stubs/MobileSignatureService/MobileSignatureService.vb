' Stand-in for the mobile signature service (a server, not rebuilt), on loopback over plain HTTP. Each account it
' opens gets a software card (P-256 key and self-signed certificate, in memory) and signs with ES256 for real.
'   POST {base}/{partner}/Account      {partner_password, classification_key_type, classification_key, email, product_version}
'   POST {base}/{user}/Sign/Plain      {password, to_be_signed}  -> {"signature": base64url(R||S)}
'   GET  {base}/{user}/Certificate     -> certificate, its serial (decimal and hex), alg
'   GET  {base}/{user}/ZDA             -> {"zdaid"}
' Usage: mono MobileSignatureService.exe [base URL, default http://127.0.0.1:8090/asignrkonline/v2]
Public Class MobileSignatureService

    Private Class Account
        Public Password As String
        Public Card As SoftwareCard
    End Class

    Private ReadOnly _listener As New HttpListener()
    Private ReadOnly _accounts As New Concurrent.ConcurrentDictionary(Of String, Account)

    Private ReadOnly _basePath As String

    Public Sub New(baseUrl As String)
        _listener.Prefixes.Add(baseUrl.TrimEnd("/"c) & "/")
        _basePath = New Uri(baseUrl).AbsolutePath.TrimEnd("/"c)
    End Sub

    Public Sub Start()
        _listener.Start()
        Dim loopThread As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        loopThread.Start()
    End Sub

    Public Sub [Stop]()
        _listener.Close()
    End Sub

    Private Sub Serve()
        Do While _listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = _listener.GetContext()
            Catch ex As Exception When Not _listener.IsListening
                Return
            End Try
            Dim status = 200, reply As JObject = Nothing
            Try
                reply = Answer(context.Request)
                If reply Is Nothing Then status = 404
            Catch ex As UnauthorizedAccessException
                status = 401
            Catch ex As Exception
                status = 400
            End Try
            Dim bytes = Text.Encoding.UTF8.GetBytes(If(reply, New JObject()).ToString(Newtonsoft.Json.Formatting.None))
            context.Response.StatusCode = status
            context.Response.ContentType = "application/json; charset=utf-8"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Function Answer(request As HttpListenerRequest) As JObject
        Dim path = request.Url.AbsolutePath.Substring(_basePath.Length).Trim("/"c).Split("/"c)
        Dim body = If(request.HasEntityBody, JObject.Parse(New IO.StreamReader(request.InputStream, Text.Encoding.UTF8).ReadToEnd()), New JObject())
        Dim account As Account = Nothing
        Select Case String.Join("/", path.Skip(1))
            Case "Account"
                If request.HttpMethod <> "POST" Then Return Nothing
                account = New Account With {.Password = Guid.NewGuid().ToString("N"),
                    .Card = SoftwareCard.Create($"C=AT,O={CStr(body("classification_key"))},CN={CStr(body("email"))}")}
                Dim user = "u" & Guid.NewGuid().ToString("N").Substring(0, 12)
                _accounts(user) = account
                Dim reply = CertificateInfo(account)
                reply("username") = user
                reply("password") = account.Password
                Return reply
            Case "Sign/Plain"
                If Not _accounts.TryGetValue(path(0), account) Then Return Nothing
                If CStr(body("password")) <> account.Password Then Throw New UnauthorizedAccessException()
                Dim hash = System.Security.Cryptography.SHA256.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(CStr(body("to_be_signed"))))
                Return New JObject From {{"signature", System.Convert.ToBase64String(account.Card.SignHash(hash)).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)}}
            Case "Certificate"
                If Not _accounts.TryGetValue(path(0), account) Then Return Nothing
                Return CertificateInfo(account)
            Case "ZDA"
                If Not _accounts.TryGetValue(path(0), account) Then Return Nothing
                Return New JObject From {{"zdaid", "AT1"}}
        End Select
        Return Nothing
    End Function

    Private Shared Function CertificateInfo(account As Account) As JObject
        Dim serial = New Org.BouncyCastle.X509.X509CertificateParser().ReadCertificate(account.Card.Certificate).SerialNumber
        Return New JObject From {{"Signaturzertifikat", System.Convert.ToBase64String(account.Card.Certificate)},
                                 {"Zertifizierungsstellen", New JArray()},
                                 {"Zertifikatsseriennummer", serial.ToString()},
                                 {"ZertifikatsseriennummerHex", serial.ToString(16).ToUpperInvariant()},
                                 {"alg", "ES256"}}
    End Function

    Public Shared Sub Main(args As String())
        Dim baseUrl = If(args.Length > 0, args(0), "http://127.0.0.1:8090/asignrkonline/v2")
        Dim service As New MobileSignatureService(baseUrl)
        service.Start()
        Console.WriteLine("mobile signature service stand-in at " & baseUrl)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Class
