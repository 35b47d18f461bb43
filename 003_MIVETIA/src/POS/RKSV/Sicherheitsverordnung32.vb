Namespace POS.RKSV

    ''' <summary>
    ''' COM entry of the receipt signatures (MIVETIA.POS.RKSV) for the host: Initialize with the access settings,
    ''' then the jobs. Card, network and mobile errors of a receipt give a receipt marked as failed; GetLastError
    ''' tells the last stored error.
    ''' </summary>
    <Runtime.InteropServices.Guid("A8274123-F555-4C0C-93E1-C4687E1DE6A2"), Runtime.InteropServices.ComVisible(True),
     Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.AutoDual), Runtime.InteropServices.ProgId("MIVETIA.POS.RKSV.Sicherheitsverordnung32")>
    Public Class Sicherheitsverordnung32

        ''' <summary>
        ''' Initialize is the only place this is set. CreateSignatur, GetZertifikatInfo and
        ''' GetQRCodeRepForUnitTest call through it, so Initialize must run before them.
        ''' GetLastError returns String.Empty until then.
        ''' </summary>
        Private _objSicherheitsverordnung As Sicherheitsverordnung

        ''' <summary>
        ''' Copies the COM access settings field by field. Art crosses as its integer value, so
        ''' ZugriffsArt32 and ZugriffsArt must keep the same numbers.
        ''' </summary>
        Private Shared Function ToInputParameter(Input As InputParameter32) As Sicherheitsverordnung.InputParameter
            Return New Sicherheitsverordnung.InputParameter With {.Art = CType(CInt(Input.Art), ZugriffsArt), .Benutzername = Input.Benutzername,
                .Passwort = Input.Passwort, .ServerName = Input.ServerName, .Port = Input.Port, .KartenLeser = Input.KartenLeser, .Logging = Input.Logging}
        End Function

        ''' <summary>
        ''' Packs the flat COM arguments into the nested parameter. The receipt fields go into
        ''' Belegdaten, while the previous signature, certificate serials, key and failure flag sit
        ''' on SignaturParameter itself.
        ''' </summary>
        Private Shared Function ToSignaturParameter(KassenID As String, Belegnummer As String, Belegdatum As Date, Art As Belegart32,
                                                    BetragNormal As Decimal, BetragErmaessigt1 As Decimal, BetragErmaessigt2 As Decimal,
                                                    BetragNull As Decimal, BetragBesonders As Decimal, UmsatzZaehler As Decimal,
                                                    SignaturVorigerBeleg As String, SeriennummernZertifikat As String(), AESKey As String,
                                                    SicherheitseinrichtungAusgefallen As Boolean) As Sicherheitsverordnung.SignaturParameter
            ' Belegart32 maps to Belegart by integer value, so both enums must keep the same
            ' numbers.
            Return New Sicherheitsverordnung.SignaturParameter With {
                .Belegdaten = New Sicherheitsverordnung.Belegdaten With {.KassenID = KassenID, .Belegnummer = Belegnummer, .Belegdatum = Belegdatum,
                    .Art = CType(CInt(Art), Belegart), .BetragNormal = BetragNormal, .BetragErmaessigt1 = BetragErmaessigt1,
                    .BetragErmaessigt2 = BetragErmaessigt2, .BetragNull = BetragNull, .BetragBesonders = BetragBesonders, .UmsatzZaehler = UmsatzZaehler},
                .SignaturVorigerBeleg = SignaturVorigerBeleg, .SeriennummernZertifikat = SeriennummernZertifikat, .AESKey = AESKey,
                .SicherheitseinrichtungAusgefallen = SicherheitseinrichtungAusgefallen}
        End Function

        ''' <summary>Chooses the access (card, card in the network service, mobile) for the jobs of this object.</summary>
        Public Sub Initialize(Input As InputParameter32)
            ' Each call replaces the wrapped object, so the settings of an earlier call are
            ' dropped and GetLastError then asks the new object.
            _objSicherheitsverordnung = New Sicherheitsverordnung(ToInputParameter(Input))
        End Sub

        ''' <summary>
        ''' Takes the receipt as flat arguments and returns a flat ResultSignaturErstellung32 copied
        ''' from the inner result, so the host needs no nested types.
        ''' </summary>
        Public Function CreateSignatur(KassenID As String, Belegnummer As String, Belegdatum As Date, Art As Belegart32,
                                       BetragNormal As Decimal, BetragErmaessigt1 As Decimal, BetragErmaessigt2 As Decimal,
                                       BetragNull As Decimal, BetragBesonders As Decimal, UmsatzZaehler As Decimal,
                                       SignaturVorigerBeleg As String, SeriennummernZertifikat As String(), AESKey As String,
                                       SicherheitseinrichtungAusgefallen As Boolean) As ResultSignaturErstellung32
            ' The caller's SicherheitseinrichtungAusgefallen goes in on the parameter. The inner
            ' result carries its own flag of the same name back out.
            Dim objResult = _objSicherheitsverordnung.CreateSignatur(ToSignaturParameter(KassenID, Belegnummer, Belegdatum, Art, BetragNormal,
                BetragErmaessigt1, BetragErmaessigt2, BetragNull, BetragBesonders, UmsatzZaehler, SignaturVorigerBeleg, SeriennummernZertifikat,
                AESKey, SicherheitseinrichtungAusgefallen))
            ' Copies five fields. A field added to the inner result reaches the host only once it
            ' is also copied here.
            Return New ResultSignaturErstellung32 With {.QRCode = objResult.QRCode, .SeriennummerZertifikat = objResult.SeriennummerZertifikat,
                .Signatur = objResult.Signatur, .SicherheitseinrichtungAusgefallen = objResult.SicherheitseinrichtungAusgefallen,
                .MaschinenlesbarerCode = objResult.MaschinenlesbarerCode}
        End Function

        Public Function GetZertifikatInfo() As ResultZertifikatInfo32
            ' Needs Initialize first, like CreateSignatur.
            Dim objResult = _objSicherheitsverordnung.GetZertifikatInfo()
            ' Only Seriennummer and AusgestelltFuer are passed on to the host.
            Return New ResultZertifikatInfo32 With {.Seriennummer = objResult.Seriennummer, .AusgestelltFuer = objResult.AusgestelltFuer}
        End Function

        ''' <summary>The machine-readable code (QR code text) of a receipt, signed as CreateSignatur does.</summary>
        Public Function GetQRCodeRepForUnitTest(KassenID As String, Belegnummer As String, Belegdatum As Date, Art As Belegart32,
                                                BetragNormal As Decimal, BetragErmaessigt1 As Decimal, BetragErmaessigt2 As Decimal,
                                                BetragNull As Decimal, BetragBesonders As Decimal, UmsatzZaehler As Decimal,
                                                SignaturVorigerBeleg As String, SeriennummernZertifikat As String(), AESKey As String,
                                                SignatureinrichtungAusgefallen As Boolean) As String
            ' Unlike CreateSignatur, this puts False on the parameter and passes the caller's
            ' failure flag as a separate argument.
            Return _objSicherheitsverordnung.GetQRCodeRepForUnitTest(ToSignaturParameter(KassenID, Belegnummer, Belegdatum, Art, BetragNormal,
                BetragErmaessigt1, BetragErmaessigt2, BetragNull, BetragBesonders, UmsatzZaehler, SignaturVorigerBeleg, SeriennummernZertifikat,
                AESKey, False), SignatureinrichtungAusgefallen)
        End Function

        ''' <summary>Card readers of this machine (Chip) or of the network signature service (ServerName, Port).</summary>
        Public Function GetKartenleser(Input As InputParameter32) As ResultKartenleser32()
            ' Chip lists the readers of this machine. Any other Art asks the service at ServerName
            ' and Port.
            Dim arrLeser = If(Input.Art = ZugriffsArt32.Chip, Sicherheitsverordnung.GetKartenleser(), Sicherheitsverordnung.GetKartenleser(Input.ServerName, Input.Port))
            ' Copies each reader's serial into the COM type's Seriennumer property. An empty
            ' reader list gives an empty array.
            Return arrLeser.Select(Function(tmp) New ResultKartenleser32 With {.Name = tmp.Name, .Seriennumer = tmp.Seriennummer}).ToArray()
        End Function

        ''' <summary>Whether the signature unit of the given access is available, and its certificate serial.</summary>
        Public Function CheckSignaturerstellungsEinheit(Input As InputParameter32, ByRef SeriennummerZertifikat As String) As Boolean
            ' A shared call, so it works without Initialize and leaves the wrapped object
            ' untouched.
            Dim objResult = Sicherheitsverordnung.CheckSignaturerstellungsEinheit(ToInputParameter(Input))
            ' A Nothing result gives String.Empty for the serial, and the function below then
            ' returns False.
            SeriennummerZertifikat = If(objResult Is Nothing, String.Empty, objResult.SeriennummerZertifikat)
            ' True only when a result came back and it reports Verfügbar.
            Return objResult IsNot Nothing AndAlso objResult.Verfügbar
        End Function

        ''' <summary>
        ''' A shared pass-through that does not need Initialize; the three Create* subs below are
        ''' the same.
        ''' </summary>
        Public Function CreateAESKey() As String
            Return Sicherheitsverordnung.CreateAESKey()
        End Function

        ''' <summary>
        ''' Passes FileName and the other values on unchanged; the settings given to Initialize are
        ''' not used.
        ''' </summary>
        Public Sub CreateAnmeldungKassa(FileName As String, KassenID As String, AESKey As String, FASTNR As String)
            Sicherheitsverordnung.CreateAnmeldungKassa(FileName, KassenID, AESKey, FASTNR)
        End Sub

        Public Sub CreateAnmeldungSignaturerstellungseinheit(FileName As String, Seriennummer As String, Webservice As Boolean, FASTNR As String)
            Sicherheitsverordnung.CreateAnmeldungSignaturerstellungseinheit(FileName, Seriennummer, Webservice, FASTNR)
        End Sub

        Public Sub CreateStartJahresbeleg(FileName As String, MaschinenlesbarerCode As String, FASTNR As String)
            Sicherheitsverordnung.CreateStartJahresbeleg(FileName, MaschinenlesbarerCode, FASTNR)
        End Sub

        ''' <summary>Opens a customer account at the mobile signature service; gives its user name and password.</summary>
        Public Sub KundenKontoAnlegen(Typ As ClassificationKeyType32, ClassificationKey As String, Email As String, PartnerBenutzername As String,
                                      PartnerPasswort As String, Produktversion As Integer, ByRef Benutzername As String, ByRef Passwort As String)
            ' Maps the COM key type to Mobile.ClassificationKeyType by integer value, so both
            ' enums must keep the same numbers.
            Dim objKonto = Sicherheitsverordnung.KundenKontoAnlegen(CType(CInt(Typ), Mobile.ClassificationKeyType), ClassificationKey, Email,
                                                                    PartnerBenutzername, PartnerPasswort, Produktversion)
            ' The new account's username and password come back through the ByRef parameters.
            Benutzername = objKonto.username
            Passwort = objKonto.password
        End Sub

        Public Function GetLastError() As String
            ' Before Initialize there is no object to ask, so the method returns String.Empty
            ' instead of throwing.
            Return If(_objSicherheitsverordnung Is Nothing, String.Empty, _objSicherheitsverordnung.GetLastError())
        End Function

    End Class

End Namespace
