' Wraps a remote signing service that speaks JSON over HTTP. Each call joins the configured base
' URL, a user name and an endpoint segment into a URL. It serializes any request object with
' Newtonsoft.Json and sends it through the shared GetResponseRKMobile helper. The reply is either
' deserialized into a nested response class or reduced to one property by
' Convert.ExtractStringFromJson. Instance methods use the credentials captured by the constructor,
' while the shared KundenKontoAnlegen takes partner credentials and needs no instance. Both set
' the process-wide ServicePointManager.SecurityProtocol, which then applies to every later
' connection in the process.
Imports System.IO
Imports System.Text
Imports System.Net
Imports Newtonsoft.Json

Public Class Mobile
    Implements IMobile

    ' PROD: the default; the setting RKSVUrlRegMobile (appSettings) points it elsewhere.
    Public Shared ReadOnly Property UrlRegMobile As String
        Get
            ' AppSettings returns Nothing when the key is absent, and only then does If fall back
            ' to the built-in default.
            Return If(System.Configuration.ConfigurationManager.AppSettings("RKSVUrlRegMobile"), "https://www.a-trust.at/asignrkonline/v2")
        End Get
    End Property

    Private _strBenutzerName As String = String.Empty
    Private _strPasswort As String = String.Empty

    ''' <summary>
    ''' The credentials are stored as given, without checks, and are sent on every instance call.
    ''' </summary>
    Sub New(ByVal Benutzername As String, ByVal Passwort As String)
        ' TLS 1.1 required!
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls11

        _strBenutzerName = Benutzername
        _strPasswort = Passwort
    End Sub

    Public Enum ClassificationKeyType As Integer
        UID = 0
        GLN = 1
        FASteuer = 2
    End Enum
    ''' <summary>
    ''' Creates a customer account under the partner's path. Typ travels as its integer value, for
    ''' example FASteuer as 2. An HTTP error status surfaces as a WebException from GetResponse
    ''' rather than as a returned value.
    ''' </summary>
    Public Shared Function KundenKontoAnlegen(ByVal Typ As ClassificationKeyType, ByVal ClassificationKey As String, ByVal Email As String, ByVal PartnerBenutzername As String, ByVal PartnerPasswort As String, ByVal Produktversion As Integer) As IKundenKontoAntwortStruktur
        ' TLS 1.1 required!
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls11

        ' With base B and partner "p", the URL becomes "B/p/Account".
        Dim Url As String = String.Join("/", UrlRegMobile, PartnerBenutzername, "Account")
        Dim JsonRequest As String = JsonConvert.SerializeObject(New KundenkontoStruktur With {.partner_password = PartnerPasswort, .classification_key_type = Typ, .classification_key = ClassificationKey, .email = Email, .product_version = Produktversion})

        Dim JsonResponse As String = GetResponseRKMobile("POST", Url, JsonRequest)

        Return JsonConvert.DeserializeObject(Of KundenKontoAntwortStruktur)(JsonResponse)
    End Function

    Public Function ErstelleSignaturMobile(ByVal HeaderPayload As String) As String Implements IMobile.ErstelleSignaturMobile
        ' Sends HeaderPayload as the plain text to sign and returns the "signature" field exactly
        ' as the service supplies it.
        Dim Url As String = String.Join("/", UrlRegMobile, Me.BenutzerName, "Sign/Plain")
        Dim to_be_signed As String = HeaderPayload
        Dim JsonRequest As String = JsonConvert.SerializeObject(New SignaturStruktur With {.password = Me.Passwort, .to_be_signed = to_be_signed})

        Dim JsonResponse As String = GetResponseRKMobile("POST", Url, JsonRequest)

        Return MIVETIA.POS.RKSV.Convert.ExtractStringFromJson(JsonResponse, "signature")
    End Function

    ''' <summary>
    ''' Newtonsoft matches JSON field names to the properties of Zertifikatsinformationen without
    ''' regard to case, and fields it cannot match stay Nothing.
    ''' </summary>
    Public Function GetZertifikatsinfo() As IZertifikatsinformationen Implements IMobile.GetZertifikatsinfo
        Dim Url As String = String.Join("/", UrlRegMobile, Me.BenutzerName, "Certificate")

        Dim Json As String = GetResponseRKMobile("GET", Url)
        Return JsonConvert.DeserializeObject(Of Zertifikatsinformationen)(Json)
    End Function

    ''' <summary>
    ''' This is the request body for KundenKontoAnlegen, and its property names become the JSON
    ''' field names.
    ''' </summary>
    Public Class KundenkontoStruktur
        Public Property partner_password As String
        Public Property classification_key_type As Integer
        Public Property classification_key As String
        Public Property email As String
        Public Property product_version As Integer
    End Class
    ''' <summary>
    ''' The account-creation reply is filled by property name, so a renamed property no longer
    ''' receives its JSON field.
    ''' </summary>
    Public Class KundenKontoAntwortStruktur
        Implements IKundenKontoAntwortStruktur

        Public Property username As String Implements IKundenKontoAntwortStruktur.username
        Public Property password As String Implements IKundenKontoAntwortStruktur.password
        Public Property Signaturzertifikat As String Implements IKundenKontoAntwortStruktur.Signaturzertifikat
        Public Property Zertifizierungsstellen As List(Of String) Implements IKundenKontoAntwortStruktur.Zertifizierungsstellen
        Public Property Zertifikatsseriennummer As String Implements IKundenKontoAntwortStruktur.Zertifikatsseriennummer
        Public Property ZertifikatsseriennummerHex As String Implements IKundenKontoAntwortStruktur.ZertifikatsseriennummerHex
        Public Property alg As String Implements IKundenKontoAntwortStruktur.alg

    End Class
    ''' <summary>
    ''' This is the body posted to Sign/Plain.
    ''' </summary>
    Public Class SignaturStruktur
        Public Property password As String
        Public Property to_be_signed As String
    End Class
    Public Class Zertifikatsinformationen
        Implements IZertifikatsinformationen
        Public Property alg As String Implements IZertifikatsinformationen.alg
        Public Property Signaturzertifikat As String Implements IZertifikatsinformationen.Signaturzertifikat
        Public Property Zertifikatsseriennummer As String Implements IZertifikatsinformationen.Zertifikatsseriennummer
        Public Property ZertifikatsseriennummerHex As String Implements IZertifikatsinformationen.ZertifikatsseriennummerHex
        Public Property Zertifizierungsstellen As List(Of String) Implements IZertifikatsinformationen.Zertifizierungsstellen
    End Class

    ''' <summary>
    ''' Makes a GET to the ZDA endpoint and returns only its "zdaid" field.
    ''' </summary>
    Public Function GetZDAInfo() As String Implements IMobile.GetZDAInfo
        Dim Url As String = String.Join("/", UrlRegMobile, Me.BenutzerName, "ZDA")
        Dim Json As String = GetResponseRKMobile("GET", Url)
        Return MIVETIA.POS.RKSV.Convert.ExtractStringFromJson(Json, "zdaid")
    End Function

    ''' <summary>
    ''' This overload is for GET calls, where an empty body means nothing is written to the request
    ''' stream.
    ''' </summary>
    Private Shared Function GetResponseRKMobile(Method As String, Url As String) As String
        Return GetResponseRKMobile(Method, Url, String.Empty)
    End Function
    ''' <summary>
    ''' Sets the method and the JSON content type even for GET. It writes a body only when Request
    ''' is non-empty and reads the whole response as UTF-8 text.
    ''' </summary>
    Private Shared Function GetResponseRKMobile(Method As String, Url As String, Request As String) As String
        Dim httpReq As WebRequest

        httpReq = HttpWebRequest.Create(Url)

        httpReq.Method = Method
        httpReq.ContentType = "application/json"

        ' ContentLength has to be set before GetRequestStream is called. It counts UTF-8 bytes,
        ' not characters, so "ä" counts as 2.
        If Not String.IsNullOrEmpty(Request) Then
            Dim bytes As Byte() = MIVETIA.POS.RKSV.Convert.ToUtf8Bytes(Request)

            ' Set the ContentLength property of the WebRequest.

            httpReq.ContentLength = bytes.Length
            ' Get the request stream.
            Using dataStream As Stream = httpReq.GetRequestStream()
                ' Write the data to the request stream.
                dataStream.Write(bytes, 0, bytes.Length)
            End Using

        End If

        Dim Antwort As String = String.Empty

        ' AB HIER: GET RESPONSE/STRING..
        Dim objResponse As WebResponse

        objResponse = httpReq.GetResponse()

        Using sr As New StreamReader(objResponse.GetResponseStream(), Encoding.UTF8)

            Antwort = sr.ReadToEnd
        End Using

        ' Assigning to the function name is what returns the text.
        GetResponseRKMobile = Antwort

    End Function


    ''' <summary>
    ''' These read-only values are the credentials that the instance methods place in URLs and
    ''' request bodies.
    ''' </summary>
    Public ReadOnly Property BenutzerName As String Implements IMobile.BenutzerName
        Get
            Return _strBenutzerName
        End Get
    End Property
    Public ReadOnly Property Passwort As String Implements IMobile.Passwort
        Get
            Return _strPasswort
        End Get
    End Property


End Class
