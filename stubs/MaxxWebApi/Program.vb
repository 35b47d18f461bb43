' Stand-in for the Maxx cloud Web API (not the product): answers the endpoints under /api/ that WebApiClient calls, on
' loopback with plain http (prefix MAXX_WEBAPI_PREFIX, default http://127.0.0.1:44353/). Replies are PascalCase JSON,
' Byte() as base64, booleans bare; a failure answers 400 with the header MaxxServerExceptionType and the message as
' plain text. The licence server's part (License, Connection, licensed users, user check, viewer key) always refuses.

Public Class ServiceException
    Inherits Exception
    Public ReadOnly Property TypeName As String
    Public Sub New(typeName As String, message As String)
        MyBase.New(message)
        Me.TypeName = typeName
    End Sub
End Class

Public Class Request
    Public ReadOnly Property Route As String
    Public ReadOnly Property Headers As Specialized.NameValueCollection
    Public ReadOnly Property Body As String
    Private ReadOnly Query As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(route As String, rawQuery As String, headers As Specialized.NameValueCollection, body As String)
        Me.Route = route
        Me.Headers = headers
        Me.Body = body
        For Each pair In If(rawQuery, "").Split({"&"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim parts = pair.Split({"="c}, 2)
            Query(Uri.UnescapeDataString(parts(0))) = If(parts.Length > 1, Uri.UnescapeDataString(parts(1).Replace("+", " ")), "")
        Next
    End Sub

    Public Function Q(name As String) As String
        Dim value As String = Nothing
        Query.TryGetValue(name, value)
        Return value
    End Function

    ''' <summary>An empty value (worxxKontaktId=&amp;...) stands for Nothing.</summary>
    Public Function QInt(name As String) As Integer?
        Dim value = Q(name)
        If String.IsNullOrEmpty(value) Then Return Nothing
        Return Integer.Parse(value, Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function Read(Of T)() As T
        Return JsonConvert.DeserializeObject(Of T)(Body)
    End Function

    ''' <summary>The SharePoint site of a request with client credentials.</summary>
    Public ReadOnly Property SiteUrl As String
        Get
            If Headers("headersScheme") <> "maxxClientCredentials" OrElse String.IsNullOrEmpty(Headers("siteUrl")) Then
                Throw New ServiceException("UnauthorizedAccessException", "Missing client credentials.")
            End If
            Return Headers("siteUrl")
        End Get
    End Property
End Class

Public Module Program

    Sub Main()
        Dim prefix = If(Environment.GetEnvironmentVariable("MAXX_WEBAPI_PREFIX"), "http://127.0.0.1:44353/")
        Start(prefix)
        Console.WriteLine($"Maxx Web API stand-in on {prefix}api/, site store {MaxxStubs.SharePoint.SiteStore.Folder}")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>Listens on the prefix (e.g. http://127.0.0.1:44353/) until the listener is stopped.</summary>
    Public Function Start(prefix As String) As HttpListener
        Dim listener As New HttpListener
        listener.Prefixes.Add(prefix)
        listener.Start()
        Dim loopThread As New Threading.Thread(Sub()
                                                   Do While listener.IsListening
                                                       Try
                                                           Dim context = listener.GetContext()
                                                           Task.Run(Function() HandleAsync(context))
                                                       Catch ex As HttpListenerException
                                                       Catch ex As ObjectDisposedException
                                                       End Try
                                                   Loop
                                               End Sub) With {.IsBackground = True}
        loopThread.Start()
        Return listener
    End Function

    Private Async Function HandleAsync(context As HttpListenerContext) As Task
        Dim response = context.Response
        Try
            Dim raw = context.Request.RawUrl
            Dim cut = raw.IndexOf("?"c)
            Dim route = If(cut < 0, raw, raw.Substring(0, cut)).TrimEnd("/"c)
            If Not route.StartsWith("/api/", StringComparison.OrdinalIgnoreCase) Then
                response.StatusCode = 404
                Return
            End If
            Dim body As String
            Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
                body = reader.ReadToEnd()
            End Using
            Dim request As New Request(route.Substring(5), If(cut < 0, Nothing, raw.Substring(cut + 1)), context.Request.Headers, body)
            Dim result = Await Endpoints.AnswerAsync(request)
            If result Is Endpoints.NotFound Then
                response.StatusCode = 404
            ElseIf result Is Endpoints.NoContent Then
                response.StatusCode = 204
            Else
                Write(response, 200, "application/json", JsonConvert.SerializeObject(result))
            End If
        Catch ex As Exception
            Dim inner = If(TypeOf ex Is AggregateException, ex.InnerException, ex)
            Dim service = TryCast(inner, ServiceException)
            response.Headers.Add("MaxxServerExceptionType", If(service?.TypeName, inner.GetType().FullName))
            Write(response, 400, "text/plain", inner.Message)
        Finally
            response.Close()
        End Try
    End Function

    Private Sub Write(response As HttpListenerResponse, status As Integer, contentType As String, text As String)
        Dim bytes = Encoding.UTF8.GetBytes(text)
        response.StatusCode = status
        response.ContentType = contentType & "; charset=utf-8"
        response.ContentLength64 = bytes.Length
        response.OutputStream.Write(bytes, 0, bytes.Length)
    End Sub

End Module
