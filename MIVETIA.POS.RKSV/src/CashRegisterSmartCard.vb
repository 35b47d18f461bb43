''' <summary>
''' Gives the card access for the signature card in a connected reader. Throws when the reader holds no card
''' with the signature application.
''' </summary>
Public NotInheritable Class CashRegisterSmartCardFactory

    Private Sub New()
    End Sub

    Public Shared Function createInstance(Reader As IsoReader) As ICashRegisterSmartCard
        Dim card As New CashRegisterSmartCard(Reader)
        card.prepareSignature()
        Return card
    End Function

End Class

''' <summary>
''' The signature card, spoken to with ISO 7816-4 commands: the certificate is the file C000, the signature is
''' PSO COMPUTE DIGITAL SIGNATURE over the given hash after VERIFY of the PIN, answered as R||S.
''' </summary>
Friend Class CashRegisterSmartCard
    Implements ICashRegisterSmartCard

    Private Shared ReadOnly SignatureApplication As Byte() = {&HD0, &H40, 0, 0, &H17, 0, &H12, 1}
    Private ReadOnly _reader As IsoReader

    Friend Sub New(Reader As IsoReader)
        _reader = Reader
    End Sub

    ''' <summary>Sends one command; returns the response data, throws on any status other than 9000.</summary>
    Private Function Send(Command As Byte()) As Byte()
        Return ResponseData(_reader.Transmit(Command))
    End Function

    Private Shared Function ResponseData(response As Byte()) As Byte()
        Dim status = response(response.Length - 2) * 256 + response(response.Length - 1)
        If status <> &H9000 Then Throw New InvalidOperationException($"Signaturkarte: Status {status:X4}")
        Return response.Take(response.Length - 2).ToArray()
    End Function

    Private Shared Function Command(Ins As Byte, P1 As Byte, P2 As Byte, Data As Byte(), Optional Le As Boolean = False) As Byte()
        Dim header = New Byte() {0, Ins, P1, P2}
        If Data.Length > 0 Then header = header.Concat({CByte(Data.Length)}).Concat(Data).ToArray()
        Return header.Concat(If(Le, {CByte(0)}, {})).ToArray()
    End Function

    Public Sub prepareSignature() Implements ICashRegisterSmartCard.prepareSignature
        Send(Command(&HA4, 4, &HC, SignatureApplication))
    End Sub

    Public Function sign(pin As String, SHA256HASH() As Byte) As Byte() Implements ICashRegisterSmartCard.sign
        prepareSignature()
        Return signWithoutSelection(pin, SHA256HASH)
    End Function

    Public Function signWithoutSelection(pin As String, SHA256HASH() As Byte) As Byte() Implements ICashRegisterSmartCard.signWithoutSelection
        Send(Command(&H20, 0, &H81, Text.Encoding.ASCII.GetBytes(pin)))
        Return Send(Command(&H2A, &H9E, &H9A, SHA256HASH, True))
    End Function

    Public Function readCertificate() As X509Certificate2 Implements ICashRegisterSmartCard.readCertificate
        Return New X509Certificate2(ReadCertificateBytes())
    End Function

    Private Function ReadCertificateBytes() As Byte()
        Send(Command(&HA4, 2, &HC, {&HC0, 0}))
        Dim certificate As New List(Of Byte)
        Do
            Dim response = _reader.Transmit({0, &HB0, CByte(certificate.Count \ 256), CByte(certificate.Count Mod 256), 0})
            If response.Length = 2 AndAlso response(0) = &H6B Then Exit Do ' offset past the end of the file
            Dim chunk = ResponseData(response)
            certificate.AddRange(chunk)
            If chunk.Length < 256 Then Exit Do
        Loop
        Return certificate.ToArray()
    End Function

    Private Function SerialNumber() As Org.BouncyCastle.Math.BigInteger
        Return New Org.BouncyCastle.X509.X509CertificateParser().ReadCertificate(ReadCertificateBytes()).SerialNumber
    End Function

    Public Function readCertificateSerialDecimal() As String Implements ICashRegisterSmartCard.readCertificateSerialDecimal
        Return SerialNumber().ToString()
    End Function

    Public Function readCertificateSerialHex() As String Implements ICashRegisterSmartCard.readCertificateSerialHex
        Return SerialNumber().ToString(16).ToUpperInvariant()
    End Function

    Public Function readCIN() As String Implements ICashRegisterSmartCard.readCIN
        Return BitConverter.ToString(Send(Command(&HCA, &H9F, &H7F, {}, True))).Replace("-", "")
    End Function

End Class
