' Parses a status-information message into typed fields. FromBytes passes the byte list to the
' base class, strips an optional leading result-code pair, then calls NextBitmap repeatedly. Each
' call takes one tag byte plus that tag's fixed-width or length-prefixed value off the front of
' the same list and stores it in a private field. Parsing stops when the list empties, an
' unrecognised tag appears, or an exception is thrown. Most properties return the stored fields,
' but CardName, SignatureRequired, NFC, EMV46 and EMV47 consult the TLV container from tag 0x06
' when it exists.
Imports System.Text

Public Class StatusInformationAPDU
    Inherits MIVETIA.Payment.APDU

    ''' <summary>
    ''' Assigned by FromBytes only when the payload starts with byte 39; otherwise this class leaves
    ''' it at its current value.
    ''' </summary>
    Private _byteResultCode As Byte

    ''' <summary>
    ''' The nullable fields stay Nothing unless their tag is present, so a caller can tell "not
    ''' sent" apart from zero. Time, date and expiry fields are also reset to Nothing when their
    ''' digits fail to parse.
    ''' </summary>
    Private _decAmount As Decimal?
    Private _intTraceNumber As Int32?
    Private _intOrigTraceNumber As Int32?
    Private _objTime As DateTime?
    Private _objDateVal As DateTime?
    Private _strVUNumber As String
    Private _objExpireDate As DateTime? = Nothing
    Private _intCardSequenceNumber As Int32?
    Private _strTerminalID As String
    Private _ushortCurrencyCode As UInt16?
    Private _ushortReceiptNr As UInt16?
    Private _byteCardType As Byte?
    Private _strAdditionalText As String
    Private _strCardName As String
    Private _strPAN As String
    Private _strGenNr As String
    ''' <summary>
    ''' Filled from tag 0x06 and read by the TLV-aware properties, which fall back to the tag-based
    ''' fields or to empty or False results while it is Nothing.
    ''' </summary>
    Private _objTLV As TLVContainer
    ''' <summary>
    ''' This field and the count and total fields below are written only by the 0x60 block in
    ''' NextBitmap and keep their zero defaults when that block is absent.
    ''' </summary>
    Private _intStartReceiptNr As Int32 '2byte
    Private _intEndReceiptNr As Int32 '2Byte
    Private _intNumGirocard As Int32 '1byte
    Private _intNumJCB As Int32 '1Byte
    Private _intNumEurocard As Int32 '1Byte
    Private _intNumAmex As Int32 '1Byte
    Private _intNumVisa As Int32 '1Byte
    Private _intNumDiners As Int32 '1Byte
    Private _intNumRemainingCards As Int32 '1Byte
    Private _decAmountGirocard As Decimal '6Byte
    Private _decAmountJCB As Decimal '6Byte
    Private _decAmountEurocard As Decimal '6Byte
    Private _decAmountAmex As Decimal '6Byte
    Private _decAmountVisa As Decimal '6Byte
    Private _decAmountDiners As Decimal '6Byte
    Private _decAmountRemainingCards As Decimal '6Byte
    ''' <summary>
    ''' Holds the tag 0x19 result. SignatureRequired returns it only when the TLV container is
    ''' missing or has no cardholder-authentication object.
    ''' </summary>
    Private _boolSignatureRequired As Boolean

    Public Property ResultCode As Byte
        Get
            Return _byteResultCode
        End Get
        Set(value As Byte)
            _byteResultCode = value
        End Set
    End Property

    Public ReadOnly Property Amount() As Decimal?
        Get
            Return _decAmount
        End Get
    End Property

    Public ReadOnly Property TraceNumber() As Int32?
        Get
            Return _intTraceNumber
        End Get
    End Property

    Public ReadOnly Property OrigTraceNumber() As Int32?
        Get
            Return _intOrigTraceNumber
        End Get
    End Property

    Public ReadOnly Property Time As DateTime?
        Get
            Return _objTime
        End Get
    End Property

    Public ReadOnly Property DateVal As DateTime?
        Get
            Return _objDateVal
        End Get
    End Property

    Public ReadOnly Property VUNumber As String
        Get
            Return _strVUNumber
        End Get
    End Property

    Public ReadOnly Property ExpireDate As DateTime?
        Get
            Return _objExpireDate
        End Get
    End Property

    Public ReadOnly Property CardSequenceNumber As Int32?
        Get
            Return _intCardSequenceNumber
        End Get
    End Property

    Public ReadOnly Property TerminalID As String
        Get
            Return _strTerminalID
        End Get
    End Property

    Public ReadOnly Property CurrencyCode As UInt16?
        Get
            Return _ushortCurrencyCode
        End Get
    End Property

    Public ReadOnly Property ReceiptNr As UInt16?
        Get
            Return _ushortReceiptNr
        End Get
    End Property

    Public ReadOnly Property CardType As Byte?
        Get
            Return _byteCardType
        End Get
    End Property

    Public ReadOnly Property AdditionalText As String
        Get
            Return _strAdditionalText
        End Get
    End Property

    Public ReadOnly Property CardName As String
        Get
            ' The outer test lets _objTLV be dereferenced only when the stored name is empty, and
            ' that branch is reached only with a non-null TLV. A name from tag 0x8B therefore
            ' always wins over the TLV application name.
            If TLV IsNot Nothing OrElse Not String.IsNullOrEmpty(_strCardName) Then
                If String.IsNullOrEmpty(_strCardName) Then
                    Dim ListF2s As List(Of DataObject) = _objTLV.SearchRecursive(DataObjectID.NameOfApplication)
                    ' Only the first NameOfApplication object is used. If the TLV holds none,
                    ' execution falls through to String.Empty.
                    If (ListF2s.Count > 0) Then
                        Return CType(ListF2s.Item(0), MIVETIA.Payment.NameOfApplicationDataObject).Text
                    End If
                Else
                    Return _strCardName
                End If

            End If
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property PAN As String
        Get
            Return _strPAN
        End Get
    End Property

    Public ReadOnly Property GenNr As String
        Get
            Return _strGenNr
        End Get
    End Property

    Public ReadOnly Property TLV As TLVContainer
        Get
            Return _objTLV
        End Get
    End Property

    Public ReadOnly Property StartReceiptNr As Int32
        Get
            Return _intStartReceiptNr
        End Get
    End Property

    Public ReadOnly Property EndReceiptNr As Int32
        Get
            Return _intEndReceiptNr
        End Get
    End Property

    Public ReadOnly Property NumGirocard As Int32
        Get
            Return _intNumGirocard
        End Get
    End Property

    Public ReadOnly Property NumJCB As Int32
        Get
            Return _intNumJCB
        End Get
    End Property

    Public ReadOnly Property NumEurocard As Int32
        Get
            Return _intNumEurocard
        End Get
    End Property

    Public ReadOnly Property NumAmex As Int32
        Get
            Return _intNumAmex
        End Get
    End Property

    Public ReadOnly Property NumVisa As Int32
        Get
            Return _intNumVisa
        End Get
    End Property

    Public ReadOnly Property NumDiners As Int32
        Get
            Return _intNumDiners
        End Get
    End Property

    Public ReadOnly Property NumRemainingCards As Int32
        Get
            Return _intNumRemainingCards
        End Get
    End Property

    Public ReadOnly Property AmountGirocard As Decimal
        Get
            Return _decAmountGirocard
        End Get
    End Property

    Public ReadOnly Property AmountJCB As Decimal
        Get
            Return _decAmountJCB
        End Get
    End Property

    Public ReadOnly Property AmountEurocard As Decimal
        Get
            Return _decAmountEurocard
        End Get
    End Property

    Public ReadOnly Property AmountAmex As Decimal
        Get
            Return _decAmountAmex
        End Get
    End Property

    Public ReadOnly Property AmountVisa As Decimal
        Get
            Return _decAmountVisa
        End Get
    End Property

    Public ReadOnly Property AmountDiners As Decimal
        Get
            Return _decAmountDiners
        End Get
    End Property

    Public ReadOnly Property AmountRemainingCards As Decimal
        Get
            Return _decAmountRemainingCards
        End Get
    End Property


    Public ReadOnly Property SignatureRequired() As Boolean
        Get
            ' The TLV value takes precedence: values 0x01, 0x05, 0x06 and 0x07 give True and any
            ' other value gives False, whatever tag 0x19 said.
            If TLV IsNot Nothing Then
                Dim AuthList As IEnumerable(Of DataObject) = _objTLV.SearchRecursive(DataObjectID.CardholderAuthentication)
                If AuthList.Count > 0 Then
                    Dim byteAuth As Integer = CType(AuthList(0), CardholderAuthenticationDataObject).Data
                    Select Case byteAuth
                        Case &H1, &H5, &H6, &H7
                            Return True
                        Case Else
                            Return False
                    End Select
                End If
            End If
            Return _boolSignatureRequired
        End Get
    End Property

    Public ReadOnly Property NFC As Boolean
        Get
            If TLV IsNot Nothing Then
                Dim TypeList As IEnumerable(Of DataObject) = _objTLV.SearchRecursive(DataObjectID.CardType)
                ' True only when the first CardType object found anywhere in the TLV tree has Data
                ' equal to 2. A missing TLV, a missing object or any other value gives False.
                If TypeList.Count > 0 AndAlso CType(TypeList(0), CardTypeDataObject).Data = 2 Then
                    Return True
                End If

            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property EMV46 As String
        Get
            If TLV IsNot Nothing Then
                ' Unlike CardName and SignatureRequired, this searches only the container's
                ' top-level DataObjects, so a 0x46 object nested deeper is not found.
                Dim EMVList As IEnumerable(Of DataObject) = TLV.DataObjects.Where(Function(d) d.TagByte = &H46)
                If EMVList.Count > 0 Then
                    Return CType(EMVList.First(), MIVETIA.Payment.EMVPrintDataObject).ASCIIText
                End If
            End If
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property EMV47 As String
        Get
            If TLV IsNot Nothing Then
                ' Same top-level-only search as EMV46, for tag byte 0x47. The first match must be
                ' an EMVPrintDataObject for the cast to succeed.
                Dim EMVList As IEnumerable(Of DataObject) = TLV.DataObjects.Where(Function(d) d.TagByte = &H47)
                If EMVList.Count > 0 Then
                    Return CType(EMVList.First(), MIVETIA.Payment.EMVPrintDataObject).ASCIIText
                End If
            End If
            Return String.Empty
        End Get
    End Property

    Public Sub New()
        ' Every instance passes the StatusInformation type and the fixed values 4 and 15 to the
        ' base constructor.
        MyBase.New(APDUType.StatusInformation, 4, 15)
    End Sub

    Public Overrides Sub FromBytes(ByVal Data As List(Of Byte))
        Dim hexValues As String = Nothing
        For Each value As Byte In Data
            hexValues &= value.ToString("X2") & " "
        Next

        ' The base parser sees the full list before anything is removed. After that, this method
        ' consumes Data in place from the front, so the caller's list is shortened or emptied.
        MyBase.FromBytes(Data)

        ' If Data is empty here, Data(0) throws ArgumentOutOfRangeException, and this check sits
        ' outside the Try. When present, the 39 byte and the result-code byte are both removed so
        ' that the loop starts on a field tag.
        If Data(0) = 39 Then
            ResultCode = Data(1)
            Data.RemoveRange(0, 2)
        End If

        Try

            ' The loop body is empty because each NextBitmap call does the work. Any exception,
            ' such as GetRange running past the end of a truncated field, is swallowed. Fields
            ' parsed before the failure keep their values, and later fields keep their defaults.
            Do

            Loop While NextBitmap(Data)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns True after consuming exactly one tag and its value, and False on an empty list, an
    ''' unknown tag or a failed 0x60 block. The value layout is fixed per tag: a fixed byte count,
    ''' or a length read by LVAR from a 2-byte (LL) or 3-byte (LLL) prefix.
    ''' </summary>
    Private Function NextBitmap(Data As List(Of Byte)) As Boolean
        If Data.Count > 0 Then
            Select Case Data(0)
                Case &H60 'BitMap60
                    Try
                        Data.RemoveAt(0)
                        ' The LLL length covers the whole block and is used only at the end to
                        ' drop it. Fields inside are read at running offsets from the block start:
                        ' 2 + 2 receipt-number bytes, then seven groups of a 1-byte count and a
                        ' 6-byte amount, 53 bytes in all.
                        Dim intLen As Int32 = LVAR.GetLengthLLLVar(Data.GetRange(0, 3))
                        Data.RemoveRange(0, 3)
                        Dim iIterator As Int32 = 0
                        _intStartReceiptNr = Convert.ToInt32(BCD.BCDToString(Data.GetRange(iIterator, 2), ""))
                        iIterator = iIterator + 2
                        _intEndReceiptNr = Convert.ToInt32(BCD.BCDToString(Data.GetRange(iIterator, 2), ""))
                        iIterator = iIterator + 2
                        ' Card counts are taken as raw binary bytes, not BCD, so byte 0x12 counts
                        ' as 18.
                        _intNumGirocard = Convert.ToInt32(Data(iIterator))
                        iIterator = iIterator + 1
                        ' Each 6-byte amount is divided by 100. For example, if BCDToString yields
                        ' "000000012550", the stored total is 12550 / 100 = 125.50.
                        _decAmountGirocard = Convert.ToDecimal(BCD.BCDToString(Data.GetRange(iIterator, 6), "")) / 100
                        iIterator = iIterator + 6
                        _intNumJCB = Convert.ToInt32(Data(iIterator))
                        iIterator = iIterator + 1
                        _decAmountJCB = Convert.ToDecimal(BCD.BCDToString(Data.GetRange(iIterator, 6), "")) / 100
                        iIterator = iIterator + 6
                        _intNumEurocard = Convert.ToInt32(Data(iIterator))
                        iIterator = iIterator + 1
                        _decAmountEurocard = Convert.ToDecimal(BCD.BCDToString(Data.GetRange(iIterator, 6), "")) / 100
                        iIterator = iIterator + 6
                        _intNumAmex = Convert.ToInt32(Data(iIterator))
                        iIterator = iIterator + 1
                        _decAmountAmex = Convert.ToDecimal(BCD.BCDToString(Data.GetRange(iIterator, 6), "")) / 100
                        iIterator = iIterator + 6
                        _intNumVisa = Convert.ToInt32(Data(iIterator))
                        iIterator = iIterator + 1
                        _decAmountVisa = Convert.ToDecimal(BCD.BCDToString(Data.GetRange(iIterator, 6), "")) / 100
                        iIterator = iIterator + 6
                        _intNumDiners = Convert.ToInt32(Data(iIterator))
                        iIterator = iIterator + 1
                        _decAmountDiners = Convert.ToDecimal(BCD.BCDToString(Data.GetRange(iIterator, 6), "")) / 100
                        iIterator = iIterator + 6
                        _intNumRemainingCards = Convert.ToInt32(Data(iIterator))
                        iIterator = iIterator + 1
                        _decAmountRemainingCards = Convert.ToDecimal(BCD.BCDToString(Data.GetRange(iIterator, 6), "")) / 100
                        iIterator = iIterator + 6
                        ' Removing by the declared length rather than by iIterator skips any bytes
                        ' the block carries beyond the 53 read above.
                        Data.RemoveRange(0, intLen)
                    Catch ex As Exception
                        ' Any failure inside the block discards all remaining input and ends
                        ' parsing. Counts and totals assigned before the failure keep their new
                        ' values.
                        Data.Clear()
                        Return False
                    End Try
                Case &H4 'BitMap04
                    Data.RemoveAt(0)
                    ' Six BCD bytes give 12 digits, and the value is divided by 100. For example,
                    ' if BCDToString yields "000000001234", Amount becomes 12.34.
                    Dim strTempValue As String = BCD.BCDToString(Data.GetRange(0, 6), "")
                    _decAmount = Convert.ToDecimal(strTempValue)
                    _decAmount = _decAmount / 100
                    Data.RemoveRange(0, 6)
                Case &HB 'BitMap0B
                    Data.RemoveAt(0)
                    Dim strTempValue As String = BCD.BCDToString(Data.GetRange(0, 3), "")
                    ' Three BCD bytes give up to six digits, so the trace number ranges from 0 to
                    ' 999999. Tag 0x37 below reads its value the same way.
                    _intTraceNumber = Convert.ToInt32(strTempValue)
                    Data.RemoveRange(0, 3)
                Case &H37 'BitMap37
                    Data.RemoveAt(0)
                    Dim strTempValue As String = BCD.BCDToString(Data.GetRange(0, 3), "")
                    _intOrigTraceNumber = Convert.ToInt32(strTempValue)
                    Data.RemoveRange(0, 3)
                Case &HC 'BitMap0C
                    Data.RemoveAt(0)
                    Dim strTempValue As String = BCD.BCDToString(Data.GetRange(0, 3), "")
                    Try
                        ' Only the time of day is carried; the date part of the DateTime is
                        ' supplied by ParseExact. Invalid digits such as hour 25 give Nothing, but
                        ' the three bytes are still removed so parsing continues.
                        _objTime = DateTime.ParseExact(strTempValue, "HHmmss", System.Globalization.CultureInfo.InvariantCulture)
                    Catch ex As Exception
                        _objTime = Nothing
                    End Try
                    Data.RemoveRange(0, 3)
                Case &HD 'Bitmap0D
                    Data.RemoveAt(0)
                    Dim strTempValue As String = BCD.BCDToString(Data.GetRange(0, 2), "")
                    Try
                        ' Only month and day are carried. Digits that are not a valid month and
                        ' day yield Nothing while the two bytes are still consumed.
                        _objDateVal = DateTime.ParseExact(strTempValue, "MMdd", System.Globalization.CultureInfo.InvariantCulture)
                    Catch ex As Exception
                        _objDateVal = Nothing
                    End Try
                    Data.RemoveRange(0, 2)
                Case &HE 'BitMap0E
                    Data.RemoveAt(0)
                    Dim strTempValue As String = BCD.BCDToString(Data.GetRange(0, 2), "")
                    Try
                        ' The day is always 1 and the two-digit year is expanded by the invariant
                        ' calendar. For example, "2512" becomes 1 December 2025.
                        _objExpireDate = DateTime.ParseExact(strTempValue, "yyMM", System.Globalization.CultureInfo.InvariantCulture)
                    Catch ex As Exception
                        _objExpireDate = Nothing
                    End Try
                    Data.RemoveRange(0, 2)
                Case &H17 'BitMap17
                    Data.RemoveAt(0)
                    Dim strTempValue As String = BCD.BCDToString(Data.GetRange(0, 2), "")
                    _intCardSequenceNumber = Convert.ToInt32(strTempValue)
                    Data.RemoveRange(0, 2)
                Case &H19 'BitMap19
                    Data.RemoveAt(0)
                    Select Case Data(0)
                        ' Exactly one value byte follows; only 0x40 and 0x60 set the flag, and
                        ' every other value clears it.
                        Case &H40, &H60
                            _boolSignatureRequired = True
                        Case Else
                            _boolSignatureRequired = False
                    End Select
                    Data.RemoveRange(0, 1)
                Case &H22 'BitMap22
                    Data.RemoveAt(0)
                    Dim intLen As Int32 = LVAR.GetLengthLLVar(Data.GetRange(0, 2))
                    Data.RemoveRange(0, 2)
                    ' The length prefix bounds the PAN bytes, and they are removed before
                    ' decoding, so the list stays aligned even if decoding or masking throws. A
                    ' zero length makes bValues(0) throw, which ends parsing in FromBytes.
                    Dim bValues As List(Of Byte) = Data.GetRange(0, intLen)
                    Data.RemoveRange(0, intLen)
                    Dim blnIsNummerCode As Boolean = False
                    ' A first byte of exactly 0x0E marks that the first decoded character is
                    ' dropped after decoding.
                    If bValues(0) = &HE Then
                        blnIsNummerCode = True
                    End If
                    _strPAN = BCD.BCDToString(bValues, "*")
                    ' A trailing "*" filler from an odd digit count is trimmed before masking so
                    ' that it does not count as a visible digit.
                    If _strPAN.Substring(_strPAN.Length - 1, 1) = "*" Then
                        _strPAN = _strPAN.Remove(_strPAN.Length - 1, 1)
                    End If
                    If blnIsNummerCode Then
                        _strPAN = _strPAN.Remove(0, 1)
                    End If
                    If (_strPAN.Length > 4) Then
                        ' Only the last four characters stay visible, left-padded with "*" to the
                        ' full length. For example, "1234567890123456" becomes "************3456".
                        ' Values of four characters or fewer are kept unmasked.
                        _strPAN = _strPAN.Substring(_strPAN.Length - 4, 4).PadLeft(_strPAN.Length, "*"c)
                    End If
                Case &H29 'BitMap29
                    Data.RemoveAt(0)
                    ' The four BCD bytes are kept as a digit string, so leading zeros in the
                    ' terminal ID are preserved.
                    Dim strValue As String = BCD.BCDToString(Data.GetRange(0, 4), "")
                    _strTerminalID = strValue
                    Data.RemoveRange(0, 4)
                Case &H3B 'BitMap3b
                    Data.RemoveAt(0)
                    Dim lstBytes As List(Of Byte) = Data.GetRange(0, 8)
                    Dim lstGenNr As New List(Of Byte)
                    For Each value As Byte In lstBytes
                        ' For a Byte, Nothing compares as 0, so zero padding bytes anywhere in the
                        ' eight are dropped before ASCII decoding.
                        If (value <> Nothing) Then
                            lstGenNr.Add(value)
                        End If
                    Next
                    _strGenNr = Encoding.ASCII.GetString(lstGenNr.ToArray())
                    Data.RemoveRange(0, 8)
                Case &H49 'BitMap49
                    Data.RemoveAt(0)
                    Dim strValue As String = BCD.BCDToString(Data.GetRange(0, 2), "")
                    ' Two BCD bytes give at most four digits, which always fits in UInt16.
                    _ushortCurrencyCode = Convert.ToUInt16(strValue)
                    Data.RemoveRange(0, 2)
                Case &H4C 'BitMap4C
                    Data.RemoveAt(0)
                    Dim intLen As Int32 = LVAR.GetLengthLLVar(Data.GetRange(0, 2))
                    Data.RemoveRange(0, 2)
                    ' The value is skipped by its LL length without being stored. Tags 0x92, 0x9A
                    ' and 0xAF below do the same with LLL lengths.
                    Data.RemoveRange(0, intLen)
                Case &H87 'BitMap87
                    Data.RemoveAt(0)
                    Dim strValue As String = BCD.BCDToString(Data.GetRange(0, 2), "")
                    _ushortReceiptNr = Convert.ToUInt16(strValue)
                    Data.RemoveRange(0, 2)
                Case &H8A 'BitMap8A
                    Data.RemoveAt(0)
                    ' The card type is stored as the raw byte with no decoding.
                    _byteCardType = Data(0)
                    Data.RemoveAt(0)
                Case &H92 'BitMap92
                    Data.RemoveAt(0)
                    Dim intLen As Int32 = LVAR.GetLengthLLLVar(Data.GetRange(0, 3))
                    Data.RemoveRange(0, 3)
                    Data.RemoveRange(0, intLen)
                Case &H9A 'BitMap9A
                    Data.RemoveAt(0)
                    Dim intLen As Int32 = LVAR.GetLengthLLLVar(Data.GetRange(0, 3))
                    Data.RemoveRange(0, 3)
                    Data.RemoveRange(0, intLen)
                Case &HBA 'BitMapBA
                    Data.RemoveAt(0)
                    ' Tags 0xBA, 0xA0 and 0x88 carry fixed-width values of 5, 1 and 3 bytes that
                    ' are removed unread.
                    Data.RemoveRange(0, 5)
                Case &HAF 'BitMapAF
                    Data.RemoveAt(0)
                    Dim intLen As Int32 = LVAR.GetLengthLLLVar(Data.GetRange(0, 3))
                    Data.RemoveRange(0, 3)
                    Data.RemoveRange(0, intLen)
                Case &H2A 'Bitmap2A
                    Data.RemoveAt(0)
                    ' Always exactly 15 ASCII bytes, so any padding bytes stay in the string.
                    _strVUNumber = Encoding.ASCII.GetString(Data.GetRange(0, 15).ToArray())
                    Data.RemoveRange(0, 15)
                Case &H3C 'BitMap3C
                    Data.RemoveAt(0)
                    Dim intLen As Int32 = LVAR.GetLengthLLLVar(Data.GetRange(0, 3))
                    Data.RemoveRange(0, 3)
                    ' The LLL length allows up to three digits of text length. The bytes are
                    ' decoded as ASCII, so non-ASCII bytes become "?".
                    _strAdditionalText = Encoding.ASCII.GetString(Data.GetRange(0, intLen).ToArray())
                    Data.RemoveRange(0, intLen)
                Case &HA0 'BitMapA0
                    Data.RemoveAt(0)
                    Data.RemoveRange(0, 1)
                Case &H88 'BitMap88
                    Data.RemoveAt(0)
                    Data.RemoveRange(0, 3)
                Case &H8B 'BitMap8B
                    Data.RemoveAt(0)
                    Dim intLen As Int32 = LVAR.GetLengthLLVar(Data.GetRange(0, 2))
                    Data.RemoveRange(0, 2)
                    _strCardName = Encoding.ASCII.GetString(Data.GetRange(0, intLen).ToArray())
                    ' Only one trailing NUL is removed. A zero length makes the index -1 and
                    ' throws, which ends parsing in FromBytes.
                    If _strCardName(_strCardName.Length - 1) = vbNullChar Then
                        _strCardName = _strCardName.Remove(_strCardName.Length - 1)
                    End If
                    Data.RemoveRange(0, intLen)
                Case &H6 'BitMap06
                    Data.RemoveAt(0)
                    ' The bytes after the tag are handed to TLVContainer.GetTLVContainer. This
                    ' method removes nothing further itself, so moving past the TLV bytes depends
                    ' on that call.
                    _objTLV = TLVContainer.GetTLVContainer(Data)
                Case Else
                    ' An unknown tag's length cannot be known, so parsing stops here. The tag and
                    ' everything after it stay in Data, and those fields are ignored.
                    Return False
            End Select
            Return True
        Else
            Return False
        End If
    End Function

End Class
