' Builds the signed receipt data of a cash register and its QR code, and provides the shared
' helpers around that process. The access mode chosen at construction decides where the signature
' comes from: a local smart card, a network service or a mobile service. Initialize resolves the
' card reader, the service proxy or the mobile login once. Each CreateSignatur call then runs
' AufbereitungBelegdaten, CreateJWSSignatur and AufbereitungMaschinenLesbarerCode in that order,
' because the first step stores the certificate serial in instance state and the compact string
' embeds it. Signing failures in the card, mobile and network paths are logged and turn the
' receipt into a marked failure instead of throwing, and every PC/SC card access is serialised
' through one shared lock. Shared helpers build the DEP export JSON, AES keys, the registration
' XML files and the AES-CTR turnover encryption.
Imports System.Runtime.Serialization
Imports MIVETIA.POS.RKSV.RegistrierungKasseFile
Imports MIVETIA.POS.RKSV.RegistrierungKundenkonto
Imports Newtonsoft.Json
Imports PCSC

Public Class Sicherheitsverordnung
    Implements ISicherheitsverordnung

#Region "Member"
    Private _objSignatureCert As System.Security.Cryptography.X509Certificates.X509Certificate = Nothing
    Dim _objIssuerCert As System.Security.Cryptography.X509Certificates.X509Certificate = Nothing
    ''' <summary>
    ''' Set only in Mobile mode by Initialize and used both for signing and for certificate lookups.
    ''' </summary>
    Private _objMobileContext As IMobile = Nothing
    ''' <summary>
    ''' Service proxy created only in ChipImNetzwerk mode; it stays Nothing if channel creation
    ''' failed during construction.
    ''' </summary>
    Private _objRegKaService As IRegKaService = Nothing
    ''' <summary>
    ''' Certificate info fetched once at construction in Mobile mode and read on every mobile
    ''' receipt for the serial.
    ''' </summary>
    Private _objZertInfoMobile As IZertifikatsinformationen
    ''' <summary>
    ''' Usually the mode from the constructor input, but CreateSignaturNetzwerkserviceAusgefallen
    ''' switches it to Chip for the length of one fallback call.
    ''' </summary>
    Private _objZugriffsArt As ZugriffsArt
    Private _objMonitor As SCardMonitor
    Private Shared ReadOnly _objContextFactory As IContextFactory = ContextFactory.Instance
    ''' <summary>
    ''' Appended to "_R1-", so every compact receipt string starts with "_R1-AT1".
    ''' </summary>
    Private Const ZDA As String = "AT1" '' Österreich
    ''' <summary>
    ''' Reader name resolved by ConvertToKartenleserName; it stays empty when resolution failed, so
    ''' later card calls fail and receipts are marked as failed.
    ''' </summary>
    Private _strKartenLeser As String = String.Empty
    ''' <summary>
    ''' Serial of the certificate for the receipt being built; each AufbereitungBelegdaten call
    ''' rewrites it, and GetStringBelegDaten and CreateSignatur read it afterwards, so the steps of
    ''' one receipt must run in order on the same instance.
    ''' </summary>
    Private _strSeriennummerZertifikat As String = String.Empty
    Private _booLoggingEnabled As Boolean = True
    ''' <summary>
    ''' Overwritten by each later caught failure and not reset on success, so GetLastError may
    ''' report an earlier call.
    ''' </summary>
    Private _objLastException As Exception = Nothing
    ''' <summary>
    ''' Shared lock around every SCardContext session in this class, so instance and shared methods
    ''' in the process take turns talking to a reader.
    ''' </summary>
    Public Shared ReadOnly Property SyncLockObject As Object = New Object()

#End Region

    '' Konstruktor
    Public Sub New(Input As IInputParameter)
        ' Construction lets AssemblyVersionException from Initialize escape; other setup failures
        ' are only stored and logged.
        Me.Initialize(Input)
    End Sub


    ''' <summary>
    ''' Combines the message and stack trace of the stored exception; empty text means nothing has
    ''' failed yet.
    ''' </summary>
    Public Function GetLastError() As String
        If Me._objLastException IsNot Nothing Then
            Return (Me._objLastException.Message & Environment.NewLine & Me._objLastException.StackTrace)
        Else
            Return String.Empty
        End If
    End Function


    '' Signatur erstellen
    Function CreateSignatur(Input As ISignaturParameter) As IResultSignaturErstellung Implements ISicherheitsverordnung.CreateSignatur
        ' Stays an empty result if the access mode matches none of the cases below.
        Dim objResult As New ResultSignaturErstellung

        ' Mobile and Chip build and sign the receipt in this process, while ChipImNetzwerk hands
        ' the whole receipt to the service.
        Select Case Me._objZugriffsArt
            Case ZugriffsArt.Mobile, ZugriffsArt.Chip
                Dim tmpAufbereiteteDaten = AufbereitungBelegdaten(Input)
                Dim JWSSignatur = CreateJWSSignatur(tmpAufbereiteteDaten, Input.SicherheitseinrichtungAusgefallen)
                ' The result is the receipt string, an underscore and the signature part in
                ' standard Base64.
                Dim tmpMaschinenlesbarerCode = AufbereitungMaschinenLesbarerCode(tmpAufbereiteteDaten, JWSSignatur)
                objResult.MaschinenlesbarerCode = tmpMaschinenlesbarerCode
                objResult.QRCode = CreateQRCode(tmpMaschinenlesbarerCode)
                objResult.Signatur = JWSSignatur
                objResult.SicherheitseinrichtungAusgefallen = Input.SicherheitseinrichtungAusgefallen
                ' Read from the field that AufbereitungBelegdaten set for this receipt.
                objResult.SeriennummerZertifikat = Me._strSeriennummerZertifikat
                Dim tmpLogString As String
                tmpLogString = $"Signatur mit Seriennummer {Me._strSeriennummerZertifikat} durchgeführt"
                If Input.SicherheitseinrichtungAusgefallen Then
                    tmpLogString &= " (Sicherheitseinrichtung ausgefallen)"
                End If
                If Me.LoggingEnabled Then
                    Log.Write(tmpLogString)
                End If
            ' If the caller already marked the unit as failed, the service is skipped; if the
            ' service throws, the receipt is signed again along the local card path.
            Case ZugriffsArt.ChipImNetzwerk
                If Input.SicherheitseinrichtungAusgefallen Then
                    objResult = CreateSignaturNetzwerkserviceAusgefallen(Input)
                Else
                    Try
                        ' The service gets the reader name that was resolved through the server's
                        ' reader list at construction.
                        objResult = Me._objRegKaService.CreateSignatur(Me._strKartenLeser, Input)
                    Catch ex As Exception
                        If Me.LoggingEnabled Then
                            Log.Write(ex)
                        End If
                        objResult = CreateSignaturNetzwerkserviceAusgefallen(Input)
                    End Try
                End If
        End Select
        Return objResult
    End Function

    ''' <summary>
    ''' Switches the mode to Chip and re-enters CreateSignatur so the local card path builds the
    ''' receipt with the same reader name and input, then restores the network mode. If the input
    ''' flag is set, that path writes the failure marker without touching a card.
    ''' </summary>
    Private Function CreateSignaturNetzwerkserviceAusgefallen(Input As ISignaturParameter) As ResultSignaturErstellung
        Me._objZugriffsArt = ZugriffsArt.Chip
        Dim objResult = CType(CreateSignatur(Input), ResultSignaturErstellung)
        '' Internen Zugriff wieder korrekt setzen
        Me._objZugriffsArt = ZugriffsArt.ChipImNetzwerk
        Return objResult
    End Function

    ''' <summary>
    ''' Produces one export group with an empty certificate and a single empty CA entry, followed by
    ''' the version entries and the compact receipts in the given order. The shape is
    ''' {"Belege-Gruppe":[{"Signaturzertifikat":"","Zertifizierungsstellen":[""],"Beleg-Info":[...],"Belege-kompakt":[...]}]}.
    ''' A Nothing array throws in the loops.
    ''' </summary>
    Public Shared Function CreateDEP(ListeSignaturen() As String, VersionsInfo() As String) As String
        Dim objResult As DEPStrukturRoot = New DEPStrukturRoot
        Dim objBelege As DEPStrukturPayload = New DEPStrukturPayload

        '' Abgeschriebene Werte
        objBelege.Signaturzertifikat = String.Empty
        objBelege.Zertifizierungsstellen.Add(String.Empty)

        '' Versionsnummer des DEP
        For Each tmp In VersionsInfo
            objBelege.BelegInfo.Add(tmp)
        Next

        '' Signaturen hinzufuegen
        For Each strSignaturen As String In ListeSignaturen
            objBelege.Belegekompakt.Add(strSignaturen)
        Next

        objResult.BelegeGruppe.Add(objBelege)
        Return JsonConvert.SerializeObject(objResult)
    End Function


    '' Create a finally AES-256 key. Return it as base64 string
    Public Shared Function CreateAESKey() As String
        ' GenerateKey supplies 32 random bytes, which gives 44 Base64 characters.
        Return Convert.ToBase64(GenerateKey())
    End Function

    '' Create QRCode. Result is a JPG
    Public Shared Function CreateQRCode(MaschinenLesbarerCode As String) As Byte()
        Dim oEncoder As New Gma.QrCodeNet.Encoding.QrEncoder
        ' Level M error correction keeps the symbol smaller than the higher levels would for the
        ' long receipt string.
        oEncoder.ErrorCorrectionLevel = Gma.QrCodeNet.Encoding.ErrorCorrectionLevel.M

        Dim oMatrix = oEncoder.Encode(MaschinenLesbarerCode)

        ' Each module is drawn as 2 by 2 pixels, black on white, with no quiet zone, so any margin
        ' must come from the printed layout.
        Dim oRender As New Gma.QrCodeNet.Encoding.Windows.Render.GraphicsRenderer(New Gma.QrCodeNet.Encoding.Windows.Render.FixedModuleSize(2, Gma.QrCodeNet.Encoding.Windows.Render.QuietZoneModules.Zero), Drawing.Brushes.Black, Drawing.Brushes.White)

        Dim strStream As New IO.MemoryStream
        oRender.WriteToStream(oMatrix.Matrix, System.Drawing.Imaging.ImageFormat.Jpeg, strStream)

        Dim tmpImageByte() As Byte = strStream.GetBuffer
        strStream.Close()

        Return tmpImageByte
    End Function

    '' Aufbereitungmachinenlesbarer Code
    Private Shared Function AufbereitungMaschinenLesbarerCode(AufbereiteteDaten As String, JWSSignatur As String) As String
        ' Takes the text after the last dot of the compact JWS, which is the signature segment;
        ' for "h.p.s" this is "s". It is converted from Base64URL to Base64 because the
        ' machine-readable code uses standard Base64.
        Dim sigWert = JWSSignatur.Split(CChar(".")).Last
        Return $"{AufbereiteteDaten}_{Convert.Base64URLToBase64(sigWert)}"
    End Function

    '' Erstellen der JSONWebSignatur
    Private Function CreateJWSSignatur(AufbereiteteBelegdaten As String, ByRef SignaturAusgefallen As Boolean) As String
        Dim tmpSig As String = String.Empty
        ' The header is the fixed text {"alg":"ES256"} and the payload is the compact receipt
        ' string, both Base64URL encoded; "header.payload" is the JWS signing input.
        Dim kopf = Convert.ToBase64URL("{""alg"":""ES256""}")
        Dim nutzdaten = Convert.ToBase64URL(AufbereiteteBelegdaten)

        Dim kopfNutzdaten As String = String.Join(".", kopf, nutzdaten)

        ' When the unit is already marked as failed, the signature part is the Base64URL of the
        ' fixed failure text and no device is contacted.
        If SignaturAusgefallen Then
            tmpSig = Convert.ToBase64URL("Sicherheitseinrichtung ausgefallen")
        Else
            Select Case Me._objZugriffsArt
                Case ZugriffsArt.Chip
                    ' The card receives the SHA-256 hash of the UTF-8 signing input, 32 bytes,
                    ' rather than the data itself.
                    Dim tmpSigbyteBuffer = Convert.ToUtf8Bytes(kopfNutzdaten)
                    Dim tmpSignatur As Byte() = Nothing
                    Dim tmpHash As Byte()
                    Dim objSHA256 = New System.Security.Cryptography.SHA256Managed()
                    tmpHash = objSHA256.ComputeHash(tmpSigbyteBuffer, 0, tmpSigbyteBuffer.Length)
                    '' default Pin
                    Dim tmpStrDefaultPIN = "123456"
                    Try

                        ' Each signature opens and disposes its own PC/SC context inside the
                        ' shared lock, so no card session outlives the call.
                        SyncLock SyncLockObject

                            Using context As New SCardContext()
                                context.Establish(SCardScope.System)

                                ' Shared share mode leaves the reader usable by other processes,
                                ' and any protocol the card offers is accepted.
                                Dim cashRegisterSmartCard = CashRegisterSmartCardFactory.createInstance(New PCSC.Iso7816.IsoReader(context, Me._strKartenLeser, SCardShareMode.Shared, SCardProtocol.Any, True))
                                tmpSignatur = cashRegisterSmartCard.sign(tmpStrDefaultPIN, tmpHash)
                            End Using
                        End SyncLock

                    Catch ex As Exception
                        Me._objLastException = ex
                        If Me.LoggingEnabled Then
                            Log.Write(ex)
                        End If
                    End Try

                    ' A missing signature means the card call threw; the failure text replaces it
                    ' and the ByRef flag tells the caller that the receipt is a failed one.
                    If tmpSignatur IsNot Nothing Then
                        tmpSig = Convert.ToBase64URL(tmpSignatur)
                    Else
                        tmpSig = Convert.ToBase64URL("Sicherheitseinrichtung ausgefallen")
                        SignaturAusgefallen = True
                    End If
                Case ZugriffsArt.Mobile
                    Try
                        ' The mobile service gets the whole signing input and returns the encoded
                        ' signature segment, which is joined as it stands.
                        tmpSig = Me._objMobileContext.ErstelleSignaturMobile(kopfNutzdaten)
                    Catch ex As Exception
                        If Me.LoggingEnabled Then
                            Log.Write(ex)
                        End If

                        tmpSig = Convert.ToBase64URL("Sicherheitseinrichtung ausgefallen")
                        SignaturAusgefallen = True
                    End Try
            End Select
        End If

        ' Compact JWS form: header, payload and signature joined by dots.
        Return $"{kopf}.{nutzdaten}.{tmpSig}"
    End Function

    '' Hash alle 8 Bytes erstellen und Base64 konvertieren
    Private Shared Function VerkettungVorigerBeleg(Text As String) As String
        ' Hashes the text with SHA-256 and keeps 8 bytes chosen by Convert.ExtractBytes; 8 bytes
        ' give a 12-character Base64 value for the chaining field.
        Dim Hash() As Byte = Convert.EncodeSHA256(Text)
        Return Convert.ToBase64(Convert.ExtractBytes(8, Hash))
    End Function

    '' Erstellen der Signaturdaten in Kompakter Form
    Private Function AufbereitungBelegdaten(Input As ISignaturParameter) As String
        '' Checks
        Dim Belegdaten As IBelegdaten = Input.Belegdaten
        ' Only Chip and Mobile set the certificate serial here; in other modes the field keeps its
        ' previous value.
        Select Case Me._objZugriffsArt
            Case ZugriffsArt.Chip
                If Not Input.SicherheitseinrichtungAusgefallen Then
                    Try
                        SyncLock SyncLockObject
                            Using context As New SCardContext()
                                context.Establish(SCardScope.System)
                                Dim cashRegisterSmartCard = CashRegisterSmartCardFactory.createInstance(New PCSC.Iso7816.IsoReader(context, Me._strKartenLeser, SCardShareMode.Shared, SCardProtocol.Any, True))

                                ' The serial is read from the card again for every receipt, so a
                                ' swapped card is detected at once.
                                Me._strSeriennummerZertifikat = cashRegisterSmartCard.readCertificateSerialHex
                            End Using
                        End SyncLock

                        ''Prüfen, ob es nur ein Zertifikat gibt, das mit der zuvor verwendeten Signaturerstellungseinheit 
                        '' aus dem Start- oder Nullbeleg übereinstimmt
                        Dim blnGueltig As Boolean = False
                        ' The card's serial must equal one of the allowed serials exactly, with
                        ' ordinal comparison, so letter case matters.
                        For Each tmpSerialNumber In Input.SeriennummernZertifikat
                            If String.Equals(tmpSerialNumber, Me._strSeriennummerZertifikat, StringComparison.Ordinal) Then
                                blnGueltig = True
                            End If
                        Next

                        If Not blnGueltig Then
                            Throw New InvalidOperationException("Die gewählte Signaturkarte ist nicht gültig !")
                        End If

                    Catch ex As Exception
                        ' Any failure in this block, such as a missing reader, no card or a serial
                        ' that is not allowed, marks the receipt as failed instead of propagating.
                        Input.SicherheitseinrichtungAusgefallen = True
                        Me._objLastException = ex
                        If Me.LoggingEnabled Then
                            Log.Write(ex)
                        End If
                    End Try
                End If
                If Input.SicherheitseinrichtungAusgefallen Then
                    ' A failed receipt records the first allowed serial, so
                    ' SeriennummernZertifikat needs at least one entry or an index exception
                    ' escapes.
                    Me._strSeriennummerZertifikat = Input.SeriennummernZertifikat(0)
                End If
            Case ZugriffsArt.Mobile
                ' Without the certificate info (service not reached at construction) the receipt is
                ' marked as failed.
                If Me._objZertInfoMobile Is Nothing Then Input.SicherheitseinrichtungAusgefallen = True
                If Input.SicherheitseinrichtungAusgefallen Then
                    Me._strSeriennummerZertifikat = Input.SeriennummernZertifikat(0)
                Else
                    ' A working mobile unit uses the serial from the certificate info fetched at
                    ' construction.
                    Me._strSeriennummerZertifikat = Me._objZertInfoMobile.ZertifikatsseriennummerHex
                End If
        End Select


        ' Stays empty for receipt kinds not listed below, which leaves an empty turnover field in
        ' the string.
        Dim Signaturbereich As String = String.Empty
        Select Case Belegdaten.Art
            Case Belegart.Nullbeleg, Belegart.Standardbeleg, Belegart.Startbeleg
                ' The counter is scaled to cents; for example 1234.56 becomes 123456. CLng rounds
                ' any fractional cent to an even neighbour. It is encrypted with the
                ' Base64-decoded key and an IV from KassenID and Belegnummer, and 8 of the
                ' encrypted bytes become 12 Base64 characters.
                Dim encryptedData = Encrypt(CLng(Belegdaten.UmsatzZaehler * 100),
                                            Belegdaten.KassenID,
                                            Belegdaten.Belegnummer,
                                            Convert.ToBase64Bytes(Input.AESKey))
                Signaturbereich = Convert.ToBase64(Convert.ExtractBytes(8, encryptedData))
            Case Belegart.Stornobeleg
                ' Cancellation and training receipts carry the Base64 form of a fixed short text
                ' instead of the encrypted counter.
                Signaturbereich = Convert.ToBase64("STO")
            Case Belegart.Trainingsbeleg
                Signaturbereich = Convert.ToBase64("TRA")
        End Select


        '' Hash über den jeweils vorangegangenen Beleg
        Dim GekuerzteSignaturenVorigerBeleg As String = String.Empty

        ' A start receipt chains to the Base64 hash of its own KassenID; every other receipt
        ' chains to the signature of the previous receipt.
        Select Case Belegdaten.Art
            Case Belegart.Startbeleg
                GekuerzteSignaturenVorigerBeleg = VerkettungVorigerBeleg(Belegdaten.KassenID)
            Case Else
                GekuerzteSignaturenVorigerBeleg = VerkettungVorigerBeleg(Input.SignaturVorigerBeleg)
        End Select

        If Me.LoggingEnabled Then
            ' Writes the full receipt data to the log before the string is assembled.
            Log.Write(Belegdaten)
        End If

        Return GetStringBelegDaten(Belegdaten, ZDA, Signaturbereich, GekuerzteSignaturenVorigerBeleg)
    End Function

    '' Belegart und Signaturbereich müssen im Übergabestring gefüllt sein
    Private Function GetStringBelegDaten(Daten As IBelegdaten, ZDAID As String, StandUmsatzzaehler As String, SigVorigerBeleg As String) As String
        ' Fields in fixed order: prefix, register id, receipt number, date, five amounts, turnover
        ' field, certificate serial, chaining value. Joining with "_" gives "_R1-AT1_K1_42_..."
        ' because the prefix already starts with an underscore.
        Dim objListe As New List(Of String)

        objListe.Add("_R1-" & ZDAID)
        objListe.Add(Daten.KassenID)
        objListe.Add(Daten.Belegnummer)
        ' The local timestamp is written to the second with a literal T and no time-zone suffix.
        objListe.Add(Daten.Belegdatum.ToString("yyyy-MM-dd'T'HH:mm:ss"))
        ' The de-DE culture gives a comma decimal separator and the format has no grouping, so
        ' 1234.5 becomes "1234,50" and -3 becomes "-3,00".
        objListe.Add(Daten.BetragNormal.ToString("0.00", System.Globalization.CultureInfo.CreateSpecificCulture("de-DE")))
        objListe.Add(Daten.BetragErmaessigt1.ToString("0.00", System.Globalization.CultureInfo.CreateSpecificCulture("de-DE")))
        objListe.Add(Daten.BetragErmaessigt2.ToString("0.00", System.Globalization.CultureInfo.CreateSpecificCulture("de-DE")))
        objListe.Add(Daten.BetragNull.ToString("0.00", System.Globalization.CultureInfo.CreateSpecificCulture("de-DE")))
        objListe.Add(Daten.BetragBesonders.ToString("0.00", System.Globalization.CultureInfo.CreateSpecificCulture("de-DE")))
        objListe.Add(StandUmsatzzaehler)
        ' Depends on AufbereitungBelegdaten having set the serial just before.
        objListe.Add(Me._strSeriennummerZertifikat)
        objListe.Add(SigVorigerBeleg)

        Return String.Join("_", objListe.ToArray)
    End Function

    ''' <summary>
    ''' Runs the same three steps as CreateSignatur without the QR image or logging. The flag used
    ''' for signing is the separate parameter, not Input.SicherheitseinrichtungAusgefallen, which
    ''' the first step may change.
    ''' </summary>
    Public Function GetQRCodeRepForUnitTest(Input As ISignaturParameter, SignatureinrichtungAusgefallen As Boolean) As String Implements ISicherheitsverordnung.GetQRCodeRepForUnitTest
        Dim BelegdatenAufbereitet As String = AufbereitungBelegdaten(Input)
        Dim JWSSignatur As String = CreateJWSSignatur(BelegdatenAufbereitet, SignatureinrichtungAusgefallen)
        Return AufbereitungMaschinenLesbarerCode(BelegdatenAufbereitet, JWSSignatur)
    End Function

    ''' <summary>
    ''' Setup failures in each mode are stored in _objLastException rather than thrown, so
    ''' construction succeeds and the failure shows later as failed receipts or through
    ''' GetLastError.
    ''' </summary>
    Private Sub Initialize(Input As IInputParameter)
        Me._objZugriffsArt = Input.Art
        Me.LoggingEnabled = Input.Logging
        Select Case Me._objZugriffsArt
            '' Signaturerstellungseinheit gesteckt
            Case ZugriffsArt.Chip
                Try
                    ' Local resolution: the reader must appear in this machine's PC/SC reader
                    ' list, by name or by serial.
                    Me._strKartenLeser = ConvertToKartenleserName(Input)
                Catch ex As Exception
                    Me._objLastException = ex
                    If Me.LoggingEnabled Then
                        Log.Write(ex)
                    End If
                End Try

                '' Signaturerstellungseinheit nicht gesteckt - In einem Service am Netzwerk
            Case ZugriffsArt.ChipImNetzwerk
                Try
                    ' CInt throws for a port that is not numeric, which is caught below together
                    ' with connection errors.
                    Me._objRegKaService = RKSV.RKSVServiceClient.CreateChannel(Of IRegKaService)(Input.ServerName, CInt(Input.Port))
                    '' Kartenspeicherung übernehmen
                    Me._strKartenLeser = ConvertToKartenleserName(Input)
                    ' Runs last, so a version mismatch surfaces only after the channel and the
                    ' reader name were set up.
                    AssemblyVergleich(Me._objRegKaService)
                Catch ex As AssemblyVersionException
                    ' A version mismatch is the one setup failure rethrown from construction.
                    Throw
                Catch ex As Exception
                    Me._objLastException = ex
                End Try

                '' Mobile App
            Case ZugriffsArt.Mobile
                Try
                    ' Logs in with the given credentials and fetches the certificate info once; if
                    ' either call throws, the info stays Nothing.
                    Me._objMobileContext = New Mobile(Input.Benutzername, Input.Passwort)
                    Me._objZertInfoMobile = Me._objMobileContext.GetZertifikatsinfo()
                Catch ex As Exception
                    Me._objLastException = ex
                    If Me.LoggingEnabled Then
                        Log.Write(ex)
                    End If
                End Try
        End Select
    End Sub

    ''' <summary>
    ''' Allgemeine Zertifikatsinformationen markfähig vom Zugriff unabhängig zurückgeben
    ''' </summary>
    ''' <returns></returns>
    Public Function GetZertifikatInfo() As IResultZertifikatInfo Implements ISicherheitsverordnung.GetZertifikatInfo
        ' No exception handling here: card and service errors reach the caller. In Mobile mode the
        ' issued-for value stays empty and the certificate info is fetched again.
        Dim objResult As New ResultZertifikatInfo
        Dim strSeriennummer As String = String.Empty
        Dim strUID As String = String.Empty

        Select Case Me._objZugriffsArt
            Case ZugriffsArt.Chip
                SyncLock SyncLockObject
                    Using context As New SCardContext()
                        context.Establish(SCardScope.System)
                        ' Uses the same lock and per-call context as the signing path.
                        Dim cashRegisterSmartCard = CashRegisterSmartCardFactory.createInstance(New PCSC.Iso7816.IsoReader(context, Me._strKartenLeser, SCardShareMode.Shared, SCardProtocol.Any, True))
                        strSeriennummer = cashRegisterSmartCard.readCertificateSerialHex()
                        strUID = GetUIDFromCertificate(cashRegisterSmartCard)
                    End Using
                End SyncLock
            Case ZugriffsArt.ChipImNetzwerk
                ' The service reads the certificate through the reader name resolved at
                ' construction.
                Dim objResultService = Me._objRegKaService.GetZertifikatInfo(Me._strKartenLeser)
                strSeriennummer = objResultService.Seriennummer
                strUID = objResultService.AusgestelltFuer
            Case ZugriffsArt.Mobile
                strSeriennummer = Me._objMobileContext.GetZertifikatsinfo().ZertifikatsseriennummerHex
        End Select

        objResult.Seriennummer = strSeriennummer
        objResult.AusgestelltFuer = strUID

        Return objResult
    End Function

    Private Function GetUIDFromCertificate(ApduContext As ICashRegisterSmartCard) As String
        Dim Result As String = String.Empty
        Dim Certificate = ApduContext.readCertificate()
        ' Takes the second comma-separated part of the subject and the text after its first "=";
        ' for "C=AT, CN=Name" this gives "Name". A subject with fewer parts throws, and a value
        ' containing "=" is cut at that sign.
        Result = Certificate.Subject.Split(CChar(","))(1).Split(CChar("="))(1)
        Return Result
    End Function

    ''' <summary>
    ''' Any failure, including a port that is not numeric or an unreachable server, is reported as
    ''' False.
    ''' </summary>
    Public Shared Function CheckServiceRunning(ServerName As String, Port As String) As Boolean
        Dim Result As Boolean
        Try
            Result = RKSV.RKSVServiceClient.CreateChannel(Of IRegKaService)(ServerName, CInt(Port)).CheckServiceRunning()
        Catch ex As Exception
            Result = False
        End Try
        Return Result
    End Function

    Public Shared Function GetAssemblyVersion(ServerName As String, Port As String) As String
        ' Exceptions from channel creation or the remote call reach the caller.
        Return RKSV.RKSVServiceClient.CreateChannel(Of IRegKaService)(ServerName, CInt(Port)).GetAssemblyVersion()
    End Function

    ''' <summary>
    ''' Überprüft die Verfügbarkeit einer Signaturkarte und liefert die Seriennummer des Zertifikates
    ''' </summary>
    ''' <param name="Input">Schnittstelle zur Definition der Parameter des Aufrufes</param>
    ''' <returns></returns>
    Public Shared Function CheckSignaturerstellungsEinheit(Input As IInputParameter) As IResultCheckSignaturEinheit


        ' The result reports whether the unit answers and which serial it holds; version
        ' mismatches are rethrown, other errors become an unavailable result, and an unknown mode
        ' returns Nothing.
        Try
            Select Case Input.Art
                Case ZugriffsArt.Chip
                    Dim strSeriennummerZertifikat As String
                    SyncLock SyncLockObject
                        Using context As New SCardContext()
                            context.Establish(SCardScope.System)
                            ' The reader is resolved with the caller's context, so enumeration and
                            ' the card read share one session inside the lock; returning from
                            ' inside the Using and SyncLock releases both.
                            Dim cashRegisterSmartCard = CashRegisterSmartCardFactory.createInstance(New PCSC.Iso7816.IsoReader(context, ConvertToKartenleserName(Input, context), SCardShareMode.Shared, SCardProtocol.Any, True))
                            strSeriennummerZertifikat = cashRegisterSmartCard.readCertificateSerialHex
                            Return New ResultCheckSignaturEinheit() With {.Verfügbar = True, .SeriennummerZertifikat = strSeriennummerZertifikat}
                        End Using
                    End SyncLock
                Case ZugriffsArt.ChipImNetzwerk
                    Dim objService As IRegKaService = RKSV.RKSVServiceClient.CreateChannel(Of IRegKaService)(Input.ServerName, CInt(Input.Port))
                    ' The version check comes before the certificate request, so a mismatch is
                    ' reported rather than turned into an unavailable result.
                    AssemblyVergleich(objService)
                    Dim objZertInfo = objService.GetZertifikatInfo(ConvertToKartenleserName(Input))
                    Return New ResultCheckSignaturEinheit() With {.Verfügbar = True, .SeriennummerZertifikat = objZertInfo.Seriennummer}
                Case ZugriffsArt.Mobile
                    Dim objMobile As New Mobile(Input.Benutzername, Input.Passwort)
                    Dim objZertInfo = objMobile.GetZertifikatsinfo()
                    Return New ResultCheckSignaturEinheit() With {.Verfügbar = True, .SeriennummerZertifikat = objZertInfo.ZertifikatsseriennummerHex}
                Case Else
                    Return Nothing
            End Select
        Catch ex As AssemblyVersionException
            Throw
        Catch ex As Exception
            If Input.Logging Then
                Log.Write(ex)
            End If
            Return New ResultCheckSignaturEinheit() With {.Verfügbar = False, .SeriennummerZertifikat = String.Empty}
        End Try
    End Function

    Private Shared Sub AssemblyVergleich(Service As IRegKaService)
        Dim strLocalVersion As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString()
        Dim strRemoteVersion = Service.GetAssemblyVersion()
        If Not String.Equals(strLocalVersion, strRemoteVersion) Then
            Throw New AssemblyVersionException()
        End If
    End Sub

    ''' <summary>
    ''' Without a context, the local reader enumeration handles its own PC/SC session.
    ''' </summary>
    Private Shared Function ConvertToKartenleserName(Input As IInputParameter) As String
        Return ConvertToKartenleserName(Input, Nothing)
    End Function

    ''' <summary>
    ''' Chip mode lists local readers, and every other mode asks the server at ServerName and Port.
    ''' The first reader whose serial or name equals Input.KartenLeser gives its name. An empty or
    ''' Nothing list, or no match, throws PCSCException with NoSmartcard.
    ''' </summary>
    Private Shared Function ConvertToKartenleserName(Input As IInputParameter, Context As SCardContext) As String
        Dim arrLeser As ResultKartenLeser()
        Select Case Input.Art
            Case ZugriffsArt.Chip
                If Context IsNot Nothing Then
                    arrLeser = CashRegisterUtil.GetReaderNames(Context)
                Else
                    arrLeser = CashRegisterUtil.GetReaderNames()
                End If
            Case Else
                arrLeser = CashRegisterUtil.GetReaderNames(Input.ServerName, Input.Port)
        End Select

        If arrLeser IsNot Nothing Then
            For Each tmp In arrLeser
                If String.Equals(tmp.Seriennummer, Input.KartenLeser) Or String.Equals(tmp.Name, Input.KartenLeser) Then
                    Return tmp.Name
                End If
            Next
        End If

        Throw New PCSCException(SCardError.NoSmartcard)
    End Function


    ''' <summary>
    ''' Liefert alle am System angemeldeten Kartenleser zurück
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetKartenleser() As IResultKartenLeser()
        ' Lists the readers registered with the local PC/SC subsystem.
        Return CashRegisterUtil.GetReaderNames()
    End Function

    ''' <summary>
    ''' Rufe Kartenleser über netzwerkprotokoll ab. Nur RKSV Netzwerkkommando
    ''' </summary>
    ''' <param name="ServerName"></param>
    ''' <param name="Port"></param>
    ''' <returns></returns>
    Public Shared Function GetKartenleser(ServerName As String, Port As String) As IResultKartenLeser()
        ' Asks the service at ServerName and Port for its reader list.
        Return CashRegisterUtil.GetReaderNames(ServerName, Port)
    End Function

    ''' <summary>
    ''' Writes the register registration XML through RegKasseXMLFile with the register id, Base64
    ''' AES key and tax office number.
    ''' </summary>
    Public Shared Sub CreateAnmeldungKassa(FileName As String, KassenID As String, AESKey As String, FASTNR As String)
        Dim objXML = New RegistrierungKasseFile.RegKasseXMLFile
        objXML.CreateAnmeldungKassa(FileName, KassenID, AESKey, FASTNR)
    End Sub

    ''' <summary>
    ''' Writes the registration XML for a signature unit with its serial; Webservice is passed to
    ''' the file writer as given.
    ''' </summary>
    Public Shared Sub CreateAnmeldungSignaturerstellungseinheit(FileName As String, Seriennummer As String, Webservice As Boolean, FASTNR As String)
        Dim objXML = New RegistrierungKasseFile.RegKasseXMLFile
        objXML.CreateAnmeldungSicherheitseinrichtung(FileName, Seriennummer, Webservice, FASTNR)
    End Sub

    ''' <summary>
    ''' Writes the check file for a start or year receipt from its machine-readable code.
    ''' </summary>
    Public Shared Sub CreateStartJahresbeleg(FileName As String, MaschinenlesbarerCode As String, FASTNR As String)
        Dim objXML = New RegistrierungKasseFile.RegKasseXMLFile
        objXML.CreateStartJahresbelegPruefung(FileName, MaschinenlesbarerCode, FASTNR)
    End Sub

    Public Shared Function GenerateKey() As Byte()
        ' Only the generated key is used; the 256-bit size makes it 32 random bytes.
        Dim Result As New System.Security.Cryptography.AesManaged() With {.KeySize = 256}
        Result.GenerateKey()
        Return Result.Key
    End Function

    ' Legt ein Kundenkonto an
    Public Shared Function KundenKontoAnlegen(Typ As Mobile.ClassificationKeyType, ClassificationKey As String, Email As String, PartnerBenutzername As String, PartnerPasswort As String, Produktversion As Integer) As RegistrierungKundenkonto.IKundenKontoAntwortStruktur
        ' Passes all arguments through to the mobile service's account creation and returns its
        ' response.
        Return Mobile.KundenKontoAnlegen(Typ, ClassificationKey, Email, PartnerBenutzername, PartnerPasswort, Produktversion)
    End Function

#Region "KryptografischeNeuerungen"

    ''' <summary>
    ''' Same version string that AssemblyVergleich compares against the service.
    ''' </summary>
    Public Shared Function GetAssemblyVersion() As String
        Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString()
    End Function

    ''' <summary>
    ''' The counter is turned into 16 big-endian bytes with zero padding, the IV comes from the
    ''' register id and receipt number, and the result is 16 AES-CTR bytes. The caller keeps eight
    ''' of them.
    ''' </summary>
    Public Shared Function Encrypt(umsatz As Long, kassenID As String, belegnummer As String, aesKey As Byte()) As Byte()
        Dim bytesUmsatz = EncodeUmsatz(umsatz)
        Dim iv = GenerateIV(kassenID, belegnummer)
        Return Encrypt(bytesUmsatz, iv, aesKey)
    End Function

    ''' <summary>
    ''' Returns -1 when decryption yields nothing; otherwise it decodes the bytes back into the
    ''' counter in cents.
    ''' </summary>
    Public Shared Function Decrypt(data As Byte(), kassenID As String, belegnummer As String, aesKey As Byte()) As Long
        Dim result As Long = -1
        Dim iv = GenerateIV(kassenID, belegnummer)
        Dim bytesUmsatz = Decrypt(data, iv, aesKey)
        If Not bytesUmsatz Is Nothing Then
            result = DecodeUmsatz(bytesUmsatz)
        End If
        Return result
    End Function

    Private Shared Function Encrypt(data As Byte(), IV As Byte(), aesKey As Byte()) As Byte()
        Dim encryptedBytes() As Byte = Nothing
        ' CTR mode without padding turns the cipher into a keystream, so the output length equals
        ' the input length, and decrypting repeats the same keystream XOR.
        Dim cipher As Org.BouncyCastle.Crypto.IBufferedCipher = Org.BouncyCastle.Security.CipherUtilities.GetCipher("AES/CTR/NoPadding")

        Try
            Dim keyParam As New Org.BouncyCastle.Crypto.Parameters.KeyParameter(aesKey)
            Dim ivParamWithIV As New Org.BouncyCastle.Crypto.Parameters.ParametersWithIV(keyParam, IV)
            ' BouncyCastle rejects keys that are not 16, 24 or 32 bytes during Init, which makes
            ' this overload return Nothing.
            cipher.Init(True, ivParamWithIV)
        Catch ex As Exception
            Console.WriteLine("Encrypt exception (init): " & ex.Message)
            Return Nothing
        End Try

        Try
            Dim strStream As New IO.MemoryStream
            ' Bytes written through the CipherStream are encrypted into the memory stream, and
            ' Close flushes the final partial block.
            Dim crypto As New Org.BouncyCastle.Crypto.IO.CipherStream(strStream, Nothing, cipher)    ' just for encrypt to memory, no decrypt from memory
            crypto.Write(data, 0, data.Length)
            crypto.Close()
            encryptedBytes = strStream.ToArray
        Catch ex As Exception
            Console.WriteLine("Encrypt exception: " + ex.Message)
            encryptedBytes = Nothing
        End Try

        Return encryptedBytes
    End Function

    ''' <summary>
    ''' BitConverter writes machine byte order, which is little-endian on usual platforms, and the
    ''' reversal makes it big-endian. Resizing appends eight zero bytes. For example 123456 gives 00
    ''' 00 00 00 00 01 E2 40 followed by eight zeros, so the counter is in the first eight bytes.
    ''' </summary>
    Private Shared Function EncodeUmsatz(umsatz As Long) As Byte()
        Dim bytesValue = BitConverter.GetBytes(umsatz)
        Array.Reverse(bytesValue, 0, bytesValue.Length)
        Array.Resize(bytesValue, 16)
        Return bytesValue
    End Function

    Private Shared Function Decrypt(data As Byte(), iv As Byte(), aesKey As Byte()) As Byte()
        Dim result() As Byte = Nothing
        Dim cipher As Org.BouncyCastle.Crypto.IBufferedCipher = Org.BouncyCastle.Security.CipherUtilities.GetCipher("AES/CTR/NoPadding")

        Try
            Dim keyParam As New Org.BouncyCastle.Crypto.Parameters.KeyParameter(aesKey)
            Dim ivParamWithIV As New Org.BouncyCastle.Crypto.Parameters.ParametersWithIV(keyParam, iv)
            cipher.Init(False, ivParamWithIV)
        Catch ex As Exception
            Console.WriteLine("Decrypt exception (init): " + ex.Message)
            Return result
        End Try

        Try
            ' A read-only stream over the ciphertext; reading through the CipherStream decrypts
            ' it, and ReadBytes returns at most data.Length bytes.
            Dim strStream As New IO.MemoryStream(data, False)
            Dim crypto As New Org.BouncyCastle.Crypto.IO.CipherStream(strStream, cipher, Nothing) ' just for decrypt from memory, no encrypt to memory
            Dim brDecrypt As New IO.BinaryReader(crypto)
            result = New Byte((data.Length - 1)) {}
            Array.Clear(result, 0, result.Length)
            result = brDecrypt.ReadBytes(result.Length)
        Catch ex As Exception
            Console.WriteLine("Decrypt exception : " + ex.Message)
            Return result
        End Try

        Return result
    End Function

    Private Shared Function GenerateIV(kassenId As String, belegNummer As String) As Byte()
        ' The IV input is KassenID and Belegnummer joined without a separator and encoded as
        ' UTF-8; the first 16 bytes of its SHA-256 hash fill one AES block.
        Dim bytesId = Text.Encoding.UTF8.GetBytes(kassenId & belegNummer)
        Dim sha256Bytes = Security.Cryptography.SHA256.Create().ComputeHash(bytesId)
        Return New List(Of Byte)(sha256Bytes).GetRange(0, 16).ToArray()
    End Function

    Private Shared Function DecodeUmsatz(umsatzBytes As Byte()) As Long
        ' Reverses the caller's array in place and reads the first eight bytes as Int64, so it
        ' expects exactly the eight big-endian counter bytes.
        Array.Reverse(umsatzBytes, 0, umsatzBytes.Length)
        Return BitConverter.ToInt64(umsatzBytes, 0)
    End Function

#End Region

#Region "Properties"

    ''' <summary>
    ''' Set from the input in Initialize and checked before each Log.Write in instance methods; the
    ''' shared availability check uses Input.Logging instead.
    ''' </summary>
    Public Property LoggingEnabled As Boolean
        Get
            Return Me._booLoggingEnabled
        End Get
        Set(value As Boolean)
            Me._booLoggingEnabled = value
        End Set
    End Property

#End Region

#Region "Klassen"

    ''' <summary>
    ''' JSON root of the DEP export; the attribute gives the hyphenated property name.
    ''' </summary>
    Public Class DEPStrukturRoot

        <JsonPropertyAttribute(PropertyName:="Belege-Gruppe")>
        Public Property BelegeGruppe As List(Of DEPStrukturPayload) = New List(Of DEPStrukturPayload)
    End Class

    ''' <summary>
    ''' One export group; the attributes map the list properties to hyphenated JSON names, while
    ''' Signaturzertifikat and Zertifizierungsstellen keep their own names.
    ''' </summary>
    Public Class DEPStrukturPayload
        Public Property Signaturzertifikat As String
        Public Property Zertifizierungsstellen As List(Of String) = New List(Of String)
        <JsonPropertyAttribute(PropertyName:="Beleg-Info")>
        Public Property BelegInfo As List(Of String) = New List(Of String)
        <JsonPropertyAttribute(PropertyName:="Belege-kompakt")>
        Public Property Belegekompakt As List(Of String) = New List(Of String)
    End Class

    ''' <summary>
    ''' Belegdaten (Ist eine Klasse in der DLL vorhanden schreibt sie der Client nicht selber)
    ''' </summary>
    <DataContract()>
    Public Class Belegdaten
        Implements IBelegdaten
        ''' <summary>
        ''' Datum des Beleges
        ''' </summary>
        <DataMember()>
        Public Property Belegdatum As DateTime Implements IBelegdaten.Belegdatum

        ''' <summary>
        ''' Eindeutige Belegnummer des Beleges in der Kassa
        ''' </summary>
        <DataMember()>
        Public Property Belegnummer As String Implements IBelegdaten.Belegnummer

        ''' <summary>
        ''' Betrag zum Satz "Betrag besonders"
        ''' </summary>
        <DataMember()>
        Public Property BetragBesonders As Decimal Implements IBelegdaten.BetragBesonders

        ''' <summary>
        ''' Betrag zum Satz "Betrag ermäßigt 1"
        ''' </summary>
        <DataMember()>
        Public Property BetragErmaessigt1 As Decimal Implements IBelegdaten.BetragErmaessigt1

        ''' <summary>
        ''' Betrag zum Satz "Betrag ermäßingt 2"
        ''' </summary>
        <DataMember()>
        Public Property BetragErmaessigt2 As Decimal Implements IBelegdaten.BetragErmaessigt2

        ''' <summary>
        ''' Betrag zum Satz "Betrag normal"
        ''' </summary>
        <DataMember()>
        Public Property BetragNormal As Decimal Implements IBelegdaten.BetragNormal

        ''' <summary>
        ''' Betrag zum Satz "Betrag 0%"
        ''' </summary>
        <DataMember()>
        Public Property BetragNull As Decimal Implements IBelegdaten.BetragNull

        ''' <summary>
        ''' Frei wählbare ID vom Kunden für diese Kassa. Wird in dieser 
        ''' Form in den Beleg gedruckt
        ''' </summary>
        <DataMember()>
        Public Property KassenID As String Implements IBelegdaten.KassenID

        ''' <summary>
        ''' Umsatzzähler. Rolle wird neu ermittelt und gesetzt
        ''' </summary>
        <DataMember()>
        Public Property UmsatzZaehler As Decimal Implements IBelegdaten.UmsatzZaehler

        ''' <summary>
        ''' Art des Beleges
        ''' </summary>
        <DataMember()>
        Public Property Art As Belegart Implements IBelegdaten.Art

    End Class

    ''' <summary>
    ''' Eingabekriterien
    ''' </summary>
    Public Class InputParameter
        Implements IInputParameter

        ''' <summary>
        ''' Art der gewählten Schnittstelle
        ''' </summary>
        <DataMember()>
        Property Art As ZugriffsArt Implements IInputParameter.Art

        ''' <summary>
        ''' Benutzername für die Anmeldung am Handy. Muss gültige
        ''' Mail-Adresse sein
        ''' </summary>
        <DataMember()>
        Property Benutzername As String Implements IInputParameter.Benutzername

        ''' <summary>
        ''' Passwort der Mobile-Anmeldung
        ''' </summary>
        <DataMember()>
        Property Passwort As String Implements IInputParameter.Passwort

        ''' <summary>
        ''' Name am Netzwerk für den Servicezugriff
        ''' </summary>
        <DataMember()>
        Property ServerName As String Implements IInputParameter.ServerName

        ''' <summary>
        ''' Freier Portbereich für den lokalen Service
        ''' </summary>
        <DataMember()>
        Property Port As String Implements IInputParameter.Port

        ''' <summary>
        ''' Verwendeter Kartenleser
        ''' </summary>
        <DataMember()>
        Property KartenLeser As String Implements IInputParameter.KartenLeser

        ''' <summary>
        ''' Soll Logging stattfinden
        ''' </summary>
        <DataMember()>
        Property Logging As Boolean Implements IInputParameter.Logging

    End Class

    ''' <summary>
    ''' Signaturparameter für die Erstellung der Signatur
    ''' </summary>
    <DataContract()>
    <KnownType(GetType(Belegdaten))>
    Public Class SignaturParameter
        Implements ISignaturParameter

        ''' <summary>
        ''' Belegdaten des Beleges
        ''' </summary>
        <DataMember()>
        Public Property Belegdaten As IBelegdaten Implements ISignaturParameter.Belegdaten


        ''' <summary>
        ''' Signatur des letzten Beleges
        ''' </summary>
        <DataMember()>
        Public Property SignaturVorigerBeleg As String Implements ISignaturParameter.SignaturVorigerBeleg


        ''' <summary>
        ''' Zertifikat, welches für die Signatur des vorigen Belege verwendet worden ist.
        ''' Bei Startbeleg: Aktueller Zertifikate die abgefragt wurde
        ''' Bei Mobile app. - Aktuell bei der Abfrage ermittelte seriennummer
        ''' </summary>
        <DataMember()>
        Public Property SeriennummernZertifikat As String() Implements ISignaturParameter.SeriennummernZertifikat

        ''' <summary>
        ''' Base64 text of the AES key in the form CreateAESKey returns; it is decoded before
        ''' encrypting the turnover counter.
        ''' </summary>
        <DataMember()>
        Public Property AESKey As String Implements ISignaturParameter.AESKey

        ''' <summary>
        ''' ACHTUNG !! Sollte, sofern es nicht besonders würzig sein soll auf False bleiben !
        ''' </summary>
        ''' <returns></returns>
        <DataMember()>
        Public Property SicherheitseinrichtungAusgefallen As Boolean Implements ISignaturParameter.SicherheitseinrichtungAusgefallen

    End Class

    ''' <summary>
    ''' Raised by AssemblyVergleich; Initialize and CheckSignaturerstellungsEinheit rethrow it while
    ''' they catch other exceptions.
    ''' </summary>
    Public Class AssemblyVersionException
        Inherits Exception

        ''' <summary>
        ''' Fixed message telling the user that the library and the Windows service versions differ.
        ''' </summary>
        Public Sub New()
            MyBase.New("Sie arbeiten mit einer veralteten Version der RKSV.dll. Aktualisieren Sie Ihr RKSV Windows Service.")
        End Sub

    End Class

#End Region

End Class
