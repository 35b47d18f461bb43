' Stand-in for the signature smart card (a device, not rebuilt): a software card that really signs. Its P-256 key
' and self-signed certificate are made when it is first put into the simulated reader and kept in the card file
' (folder: environment variable SOFTCARD_DIR, else mivetia-softcard in the temp folder), so every process that
' opens the reader sees the same card. A file named "removed" in that folder takes the card out of the reader.
' Commands (ISO 7816-4): SELECT (A4), VERIFY (20, PIN 123456), PSO COMPUTE DIGITAL SIGNATURE (2A 9E 9A: signs the
' given hash as it is, answers R||S), READ BINARY (B0) of the certificate file C000, GET DATA (CA) of the card number (here the certificate's last 8 bytes).
Public Class SoftwareCard

    Public Const ReaderName As String = "MIVETIA Software Card Reader 0"
    Public Const Pin As String = "123456"
    Private Shared ReadOnly FileLock As New Object()

    Private ReadOnly _key As ECPrivateKeyParameters
    Private _pinVerified As Boolean
    Private _selectedFile As Integer

    ''' <summary>DER bytes of the card's certificate.</summary>
    Public ReadOnly Property Certificate As Byte()

    Private Sub New(key As ECPrivateKeyParameters, certificate As Byte())
        _key = key
        Me.Certificate = certificate
    End Sub

    Public Shared ReadOnly Property CardDirectory As String
        Get
            Return If(Environment.GetEnvironmentVariable("SOFTCARD_DIR"), IO.Path.Combine(IO.Path.GetTempPath(), "mivetia-softcard"))
        End Get
    End Property

    ''' <summary>The card in the simulated reader, made on first use; Nothing when it has been removed.</summary>
    Public Shared Function InReader() As SoftwareCard
        SyncLock FileLock
            Dim folder = CardDirectory
            If IO.File.Exists(IO.Path.Combine(folder, "removed")) Then Return Nothing
            Dim file = IO.Path.Combine(folder, "card.txt")
            If Not IO.File.Exists(file) Then
                Dim card = Create("C=AT,O=MIVETIA Testkasse,CN=Software-Signaturkarte")
                IO.Directory.CreateDirectory(folder)
                IO.File.WriteAllLines(file & ".new", {System.Convert.ToBase64String(card.Certificate), card._key.D.ToString(16)})
                IO.File.Move(file & ".new", file)
            End If
            Dim lines = IO.File.ReadAllLines(file)
            Return New SoftwareCard(New ECPrivateKeyParameters("ECDSA", New BigInteger(lines(1), 16), SecObjectIdentifiers.SecP256r1), System.Convert.FromBase64String(lines(0)))
        End SyncLock
    End Function

    ''' <summary>A new card: P-256 key and a self-signed certificate for the given subject.</summary>
    Public Shared Function Create(subject As String) As SoftwareCard
        Dim generator As New ECKeyPairGenerator("ECDSA")
        generator.Init(New ECKeyGenerationParameters(SecObjectIdentifiers.SecP256r1, New SecureRandom()))
        Dim pair = generator.GenerateKeyPair()
        Dim certificateGenerator As New X509V3CertificateGenerator()
        certificateGenerator.SetSerialNumber(New BigInteger(63, New SecureRandom()).SetBit(62))
        certificateGenerator.SetIssuerDN(New Org.BouncyCastle.Asn1.X509.X509Name(subject))
        certificateGenerator.SetSubjectDN(New Org.BouncyCastle.Asn1.X509.X509Name(subject))
        certificateGenerator.SetNotBefore(Date.UtcNow.AddDays(-1))
        certificateGenerator.SetNotAfter(Date.UtcNow.AddYears(5))
        certificateGenerator.SetPublicKey(pair.Public)
        Dim certificate = certificateGenerator.Generate(New Org.BouncyCastle.Crypto.Operators.Asn1SignatureFactory("SHA256WITHECDSA", pair.Private))
        Return New SoftwareCard(CType(pair.Private, ECPrivateKeyParameters), certificate.GetEncoded())
    End Function

    ''' <summary>ECDSA over the given hash as it is: 32 bytes R followed by 32 bytes S.</summary>
    Public Function SignHash(hash As Byte()) As Byte()
        Dim signer As New ECDsaSigner()
        signer.Init(True, New ParametersWithRandom(_key, New SecureRandom()))
        Dim rs = signer.GenerateSignature(hash)
        Return To32Bytes(rs(0)).Concat(To32Bytes(rs(1))).ToArray()
    End Function

    Private Shared Function To32Bytes(value As BigInteger) As Byte()
        Dim bytes = value.ToByteArrayUnsigned()
        Return New Byte(31 - bytes.Length) {}.Concat(bytes).ToArray()
    End Function

    ''' <summary>One command APDU in, response data and status word out.</summary>
    Public Function Process(apdu As Byte()) As Byte()
        Dim ins = apdu(1), p1 = apdu(2), p2 = apdu(3)
        Dim data = If(apdu.Length > 5, apdu.Skip(5).Take(apdu(4)).ToArray(), New Byte() {})
        Select Case ins
            Case &HA4
                If p1 = 2 Then
                    _selectedFile = data(0) * 256 + data(1)
                    If _selectedFile <> &HC000 Then Return {&H6A, &H82}
                End If
                Return {&H90, 0}
            Case &H20
                _pinVerified = Text.Encoding.ASCII.GetString(data) = Pin
                Return If(_pinVerified, {&H90, 0}, New Byte() {&H63, &HC2})
            Case &H2A
                If p1 <> &H9E OrElse p2 <> &H9A Then Return {&H6A, &H86}
                If Not _pinVerified Then Return {&H69, &H82}
                Return SignHash(data).Concat({&H90, 0}).ToArray()
            Case &HB0
                If _selectedFile <> &HC000 Then Return {&H69, &H86}
                Dim offset = p1 * 256 + p2
                Dim length = If(apdu.Length = 5, If(apdu(4) = 0, 256, CInt(apdu(4))), 256)
                If offset >= Certificate.Length Then Return {&H6B, 0}
                Return Certificate.Skip(offset).Take(length).Concat({&H90, 0}).ToArray()
            Case &HCA
                Return Certificate.Skip(Certificate.Length - 8).Concat({&H90, 0}).ToArray()
        End Select
        Return {&H6D, 0}
    End Function

End Class
