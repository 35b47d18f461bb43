' Holds the value objects passed between the payment library and its callers, plus helpers for the
' byte-level messages exchanged with a terminal. Each ActionData subclass fixes its ActionCode in
' the base constructor and carries only the inputs that action needs, exposed read-only. APDU
' writes two header bytes in GetBytes, and FromBytes strips them plus the length prefix from a
' received list in place. AuthorisationAPDU adds a BCD amount built by BCD.StringToBCD. BCD and
' LVAR turn received nibble-coded bytes back into text and lengths. The remaining classes are
' immutable result and event records and a mutable serial-port settings holder.
Imports System.IO.Ports
''' <summary>
''' Carries no fields; the RepeatReceipt code handed to the base constructor is the whole request.
''' </summary>
Public Class RepeatReceiptActionData : Inherits ActionData : Implements IRepeatReceiptActionData
    Public Sub New()
        MyBase.New(ActionCode.RepeatReceipt)
    End Sub
End Class 'RepeatReceiptActionData
''' <summary>
''' Log-on request carrying the password and the serial-port settings the connection should use.
''' </summary>
Public Class LogOnActionData : Inherits ActionData : Implements ILogOnActionData

    Private _strPassword As String
    Private _objPortSettings As IPortSettings

    Public ReadOnly Property Password() As String Implements ILogOnActionData.Password
        Get
            Return _strPassword
        End Get
    End Property
    Public ReadOnly Property PortSettings As IPortSettings Implements ILogOnActionData.PortSettings
        Get
            Return _objPortSettings
        End Get
    End Property

    ''' <summary>
    ''' Stores both arguments exactly as given with no checks, so Nothing for either is kept and
    ''' surfaces only when a consumer reads it.
    ''' </summary>
    Sub New(Password As String, PortSettings As IPortSettings)
        MyBase.New(ActionCode.LogOn)
        _strPassword = Password
        _objPortSettings = PortSettings
    End Sub

End Class 'LogOnActionData
Public Class PaymentActionData : Inherits ActionData : Implements IPaymentActionData

    Private _decAmount As Decimal
    Private _intCardTypeID As Integer
    Private _lngECRReceiptID As Long

    Public ReadOnly Property Amount As Decimal Implements IPaymentActionData.Amount
        Get
            Return _decAmount
        End Get
    End Property
    Public ReadOnly Property CardTypeID As Integer Implements IPaymentActionData.CardTypeID
        Get
            Return _intCardTypeID
        End Get
    End Property
    Public ReadOnly Property ECRReceiptID As Long Implements IPaymentActionData.ECRReceiptID
        Get
            Return _lngECRReceiptID
        End Get
    End Property

    ''' <summary>
    ''' The CardType argument is exposed as CardTypeID. Amount and IDs are stored unchecked, so zero
    ''' or negative values reach the consumer unchanged.
    ''' </summary>
    Sub New(Amount As Decimal, CardType As Integer, ECRReceiptID As Long)
        MyBase.New(ActionCode.Payment)
        _decAmount = Amount
        _intCardTypeID = CardType
        _lngECRReceiptID = ECRReceiptID
    End Sub

End Class 'PaymentActionData
''' <summary>
''' Same fields and interface as PaymentActionData, so IPaymentActionData alone cannot tell the two
''' apart; only the ActionCode passed to the base differs.
''' </summary>
Public Class TelephonicAuthorisationActionData : Inherits ActionData : Implements IPaymentActionData

    Private _decAmount As Decimal
    Private _intCardTypeID As Integer
    Private _lngECRReceiptID As Long

    Public ReadOnly Property Amount As Decimal Implements IPaymentActionData.Amount
        Get
            Return _decAmount
        End Get
    End Property
    Public ReadOnly Property CardTypeID As Integer Implements IPaymentActionData.CardTypeID
        Get
            Return _intCardTypeID
        End Get
    End Property
    Public ReadOnly Property ECRReceiptID As Long Implements IPaymentActionData.ECRReceiptID
        Get
            Return _lngECRReceiptID
        End Get
    End Property

    Sub New(Amount As Decimal, CardType As Integer, ECRReceiptID As Long)
        MyBase.New(ActionCode.TelephonicAuthorisation)
        _decAmount = Amount
        _intCardTypeID = CardType
        _lngECRReceiptID = ECRReceiptID
    End Sub

End Class 'TelephonicAuthorisationActionData
''' <summary>
''' Identifies the payment to delete solely by PTReceiptID; no amount or card data is carried.
''' </summary>
Public Class DeletePaymentActionData : Inherits ActionData : Implements IDeletePaymentActionData

    Private _lngPTReceiptID As Long

    Public ReadOnly Property PTReceiptID As Long Implements IDeletePaymentActionData.PTReceiptID
        Get
            Return _lngPTReceiptID
        End Get
    End Property

    Sub New(PTReceiptID As Long)
        MyBase.New(ActionCode.DeletePayment)
        _lngPTReceiptID = PTReceiptID
    End Sub

End Class 'DeletePaymentActionData
''' <summary>
''' Parameterless request; the GetTransactions code is its only content.
''' </summary>
Public Class GetTransactionsActionData : Inherits ActionData : Implements IGetTransactionsActionData

    Public Sub New()
        MyBase.New(ActionCode.GetTransactions)
    End Sub

End Class 'GetTransactionsActionData
''' <summary>
''' Parameterless request; the LogOff code is its only content.
''' </summary>
Public Class LogOffActionData : Inherits ActionData : Implements ILogOffActionData

    Public Sub New()
        MyBase.New(ActionCode.LogOff)
    End Sub

End Class 'LogOffActionData
''' <summary>
''' Same three inputs as a payment, but exposed through IRefundActionData and tagged with the Refund
''' code.
''' </summary>
Public Class RefundActionData : Inherits ActionData : Implements IRefundActionData

    Private _decAmount As Decimal
    Private _intCardTypeID As Integer
    Private _lngECRReceiptID As Long

    Public ReadOnly Property Amount As Decimal Implements IRefundActionData.Amount
        Get
            Return _decAmount
        End Get
    End Property
    Public ReadOnly Property CardTypeID As Integer Implements IRefundActionData.CardTypeID
        Get
            Return _intCardTypeID
        End Get
    End Property
    Public ReadOnly Property ECRReceiptID As Long Implements IRefundActionData.ECRReceiptID
        Get
            Return _lngECRReceiptID
        End Get
    End Property

    Sub New(Amount As Decimal, CardType As Integer, ECRReceiptID As Long)
        MyBase.New(ActionCode.Refund)
        _decAmount = Amount
        _intCardTypeID = CardType
        _lngECRReceiptID = ECRReceiptID
    End Sub

End Class 'RefundActionData
''' <summary>
''' Parameterless request identified only by the Diagnostics code.
''' </summary>
Public Class DiagnosticsActionData : Inherits ActionData : Implements IDiagnosticsActionData

    Public Sub New()
        MyBase.New(ActionCode.Diagnostics)
    End Sub

End Class 'DiagnosticsActionData
''' <summary>
''' Parameterless request identified only by the EndOfDay code.
''' </summary>
Public Class EndOfDayActionData : Inherits ActionData : Implements IEndOfDayActionData

    Public Sub New()
        MyBase.New(ActionCode.EndOfDay)
    End Sub

End Class 'EndOfDayActionData

''' <summary>
''' Base message unit: a class byte and a function byte form the header, followed on receipt by a
''' length prefix decoded by GetLength.
''' </summary>
Public Class APDU : Implements IAPDU
    Private _byteKlassenNr As Byte
    Private _byteFunktionsNr As Byte
    Private _boolGrantMaster As Boolean
    ''' <summary>
    ''' Set only by FromBytes, so it stays 0 for an instance built for sending.
    ''' </summary>
    Private _intLength As Integer
    Private _objAPDUType As APDUType
    Public ReadOnly Property KlassenNr As Byte
        Get
            Return _byteKlassenNr
        End Get
    End Property
    Public Property FunktionsNr As Byte
        Get
            Return _byteFunktionsNr
        End Get
        Set(Value As Byte)
            _byteFunktionsNr = Value
        End Set
    End Property
    Public Property GrantMaster As Boolean
        Get
            Return _boolGrantMaster
        End Get
        Set(value As Boolean)
            _boolGrantMaster = value
        End Set
    End Property
    Public ReadOnly Property Length As Integer
        Get
            Return _intLength
        End Get
    End Property
    Public Property APDUType As APDUType Implements IAPDU.APDUType
        Get
            Return _objAPDUType
        End Get
        Set(value As APDUType)
            _objAPDUType = value
        End Set
    End Property
    ''' <summary>
    ''' KlassenNr can only be set here or by FromBytes, while FunktionsNr and APDUType stay writable
    ''' afterwards.
    ''' </summary>
    Sub New(Type As APDUType, KlassenNr As Byte, FunktionsNr As Byte)
        _objAPDUType = Type
        _byteKlassenNr = KlassenNr
        _byteFunktionsNr = FunktionsNr
    End Sub

    ''' <summary>
    ''' Base output is just the two header bytes; subclasses append their length byte and payload
    ''' after calling this.
    ''' </summary>
    Public Overridable Function GetBytes() As List(Of Byte) Implements IAPDU.GetBytes
        Return New List(Of Byte) From {_byteKlassenNr, _byteFunktionsNr}
    End Function
    ''' <summary>
    ''' Mutates the caller's list: after the call the two header bytes and the length prefix are
    ''' gone, so Data starts at the payload. Needs at least three bytes, or five when the length
    ''' byte is 255.
    ''' </summary>
    Public Overridable Sub FromBytes(Data As List(Of Byte))
        _byteKlassenNr = Data(0)
        _byteFunktionsNr = Data(1)
        Data.RemoveRange(0, 2)
        _intLength = GetLength(Data)
    End Sub
    ''' <summary>
    ''' Reads and removes the length prefix from the front of Data. A single byte gives the length
    ''' directly; 255 is an escape meaning two more bytes hold the real length.
    ''' </summary>
    Public Shared Function GetLength(Data As List(Of Byte)) As Integer
        Dim intLength As Integer = Data(0)
        Data.RemoveAt(0)
        ' The extended form is low byte first: for FF 34 12 the low byte is 0x34 and the high byte
        ' 0x12, giving 0x1234 = 4660, and three bytes are consumed in total.
        If intLength = 255 Then
            ' Indexes are taken after the escape byte was removed, so Data(0) is the low byte and
            ' Data(1) the high byte.
            Dim intHigh As Byte = Data(1)
            Dim intLow As Byte = Data(0)
            Data.RemoveRange(0, 2)
            intLength = intHigh
            intLength = intLength << 8
            intLength = intLength Or intLow
        End If
        Return intLength
    End Function

End Class 'APDU
''' <summary>
''' Authorisation request: header 06 01, then a length byte, then the amount as tag 4 plus six BCD
''' bytes, then three fixed bytes.
''' </summary>
Public Class AuthorisationAPDU : Inherits APDU

    Private _decAmount As Decimal
    Private _intCardType As Integer

    Public ReadOnly Property Amount() As Decimal
        Get
            Return _decAmount
        End Get
    End Property
    Public ReadOnly Property CardType() As Integer
        Get
            Return _intCardType
        End Get
    End Property

    Sub New(Amount As Decimal, CardType As Integer)
        ' Class byte 6 and function byte 1 become the first two bytes sent. CardType is kept for
        ' readers of the property, but GetBytes does not write it.
        MyBase.New(APDUType.Authorization, 6, 1)
        GrantMaster = True
        _decAmount = Amount
        _intCardType = CardType
    End Sub

    Public Overrides Function GetBytes() As System.Collections.Generic.List(Of Byte)
        Dim lstData = New List(Of Byte)
        lstData.AddRange(MyBase.GetBytes)
        ' 0x0A is the count of bytes that follow: 1 tag byte + 6 amount bytes + 3 fixed bytes =
        ' 10. Changing AddAmount or the trailing bytes requires changing this value.
        lstData.Add(&HA)
        AddAmount(lstData)
        ' Three constant bytes close every authorisation message regardless of amount or card
        ' type.
        lstData.Add(&H49)
        lstData.Add(&H9)
        lstData.Add(&H78)
        Return lstData
    End Function
    ''' <summary>
    ''' Appends tag 4 and the amount as 12 BCD digits in whole minor units (cents), i.e. six bytes.
    ''' </summary>
    Private Sub AddAmount(Data As List(Of Byte))
        Data.Add(4)
        ' Pads to ten integer digits and exactly two decimals, so 12.34 becomes "0000000012.34". A
        ' third decimal place is rounded away by the format.
        Dim AmountString As String = String.Format("{0:0000000000.00}", _decAmount)
        ' The decimal separator depends on the current culture, so both "," and "." are stripped;
        ' "0000000012.34" becomes "000000001234".
        AmountString = AmountString.Replace(",", "").Replace(".", "")
        ' An amount of 10^10 or more formats with extra leading digits; only the last 12 are kept,
        ' so the highest digits are silently dropped.
        If AmountString.Length >= 13 Then
            'Betragsfeld wird auf 6-Byte dargestellt = 12-Stellen
            AmountString = AmountString.Remove(0, AmountString.Length - 12)
        End If
        Dim lstAmountData As List(Of Byte)
        ' Twelve digits give six bytes: "000000001234" becomes 00 00 00 00 12 34.
        lstAmountData = BCD.StringToBCD((AmountString))
        Data.AddRange(lstAmountData.ToArray())
    End Sub

End Class 'AuthorisationAPDU
Public Class BCD


    ''' <summary>
    ''' Packs a digit string two digits per byte, high nibble first. Pairs are taken from the right
    ''' and inserted at the front, so the byte order matches the digit order. An empty string yields
    ''' an empty list.
    ''' </summary>
    Public Shared Function StringToBCD(Value As String) As List(Of Byte)
        Dim byteValue2 As Byte
        Dim Data As New List(Of Byte)
        Dim strChars As String
        ' An odd count gets a leading "0" so every byte has two digits: "12345" becomes "012345",
        ' giving 01 23 45.
        If Value.Count Mod 2 = 1 Then
            Value = Value.Insert(0, "0")
        End If
        While Value.Count > 0
            strChars = Value.Substring(Value.Count - 2, 2)
            Value = Value.Remove(Value.Count - 2, 2)
            byteValue2 = CharsToBCD(strChars)
            Data.Insert(0, byteValue2)
        End While
        Return Data
    End Function
    ''' <summary>
    ''' Each character must be a decimal digit; CInt throws on anything else, such as a letter or a
    ''' minus sign.
    ''' </summary>
    Private Shared Function CharsToBCD(Value As String) As Byte
        Dim byteHigh As Byte = CInt(Value(0).ToString) << 4
        Dim byteLow As Byte = CInt(Value(1).ToString)
        Return (byteHigh Or byteLow)
    End Function
    ''' <summary>
    ''' Unpacks each byte into two characters and concatenates them in order, so 12 34 becomes
    ''' "1234". With a separator given, nibbles above 9 are replaced by it.
    ''' </summary>
    Public Shared Function BCDToString(Data As List(Of Byte), Optional ByVal SeparatorCharacter As String = "") As String
        Dim Value As String = ""
        Dim strValue As String
        For intIndex As Integer = 0 To Data.Count - 1
            strValue = ByteToChars(Data(intIndex), SeparatorCharacter)
            Value = Value & strValue
        Next
        Return Value
    End Function
    ''' <summary>
    ''' Splits one byte into its high and low nibbles and renders each as decimal text.
    ''' </summary>
    Public Shared Function ByteToChars(Data As Byte, Optional ByVal SeparatorCharacter As String = "") As String
        Dim byteHigh, byteLow As Byte
        byteHigh = Data >> 4
        ' Shifting a Byte left drops the high nibble, and shifting back leaves only the low
        ' nibble: 0x3A gives 0xA0, then 0x0A.
        byteLow = (Data << 4) >> 4
        ' Byte-to-String conversion gives decimal text, so a nibble of 10 to 15 becomes two
        ' characters unless replaced below. For example, 0xAB without a separator gives "1011".
        Dim strHigh As String = byteHigh
        Dim strLow As String = byteLow
        ' Only with a non-empty separator are non-decimal nibbles masked: 0x3F with separator "-"
        ' gives "3-".
        If SeparatorCharacter <> "" Then
            If byteHigh > 9 Then
                strHigh = SeparatorCharacter
            End If
            If byteLow > 9 Then
                strLow = SeparatorCharacter
            End If
        End If
        Return strHigh & strLow
    End Function

End Class 'BCD
''' <summary>
''' Immutable per-card summary holding a card name, a payment count and a total amount, set once in
''' the constructor.
''' </summary>
Public Class PaymentInfo : Implements IPaymentInfo
    Private _strCardName As String
    Private _intNumPayments As Integer
    Private _decTotalAmount As Decimal
    Public ReadOnly Property CardName As String Implements IPaymentInfo.CardName
        Get
            Return _strCardName
        End Get
    End Property
    Public ReadOnly Property NumPayments As Integer Implements IPaymentInfo.NumPayments
        Get
            Return _intNumPayments
        End Get
    End Property
    Public ReadOnly Property TotalAmount As Decimal Implements IPaymentInfo.TotalAmount
        Get
            Return _decTotalAmount
        End Get
    End Property
    Sub New(CardName As String, NumPayments As Integer, TotalAmount As Decimal)
        _strCardName = CardName
        _intNumPayments = NumPayments
        _decTotalAmount = TotalAmount
    End Sub
End Class 'Paymentinfo
''' <summary>
''' Mutable serial-port configuration using System.IO.Ports enums. The parameterless constructor
''' leaves every value at its default (0 or Nothing), so each property must be set before the
''' settings are used to open a port.
''' </summary>
Public Class PortSettings : Implements IPortSettings
    Private _BaudRate As Integer
    Private _DataBits As Integer
    Private _Parity As System.IO.Ports.Parity
    Private _PortName As String
    Private _StopBits As System.IO.Ports.StopBits
    Public Sub New()
    End Sub
    Public Property BaudRate As Integer Implements IPortSettings.BaudRate
        Get
            Return _BaudRate
        End Get
        Set(value As Integer)
            _BaudRate = value
        End Set
    End Property
    Public Property DataBits As Integer Implements IPortSettings.DataBits
        Get
            Return _DataBits
        End Get
        Set(value As Integer)
            _DataBits = value
        End Set
    End Property
    Public Property Parity As Parity Implements IPortSettings.Parity
        Get
            Return _Parity
        End Get
        Set(value As Parity)
            _Parity = value
        End Set
    End Property
    Public Property PortName As String Implements IPortSettings.PortName
        Get
            Return _PortName
        End Get
        Set(value As String)
            _PortName = value
        End Set
    End Property
    Public Property StopBits As StopBits Implements IPortSettings.StopBits
        Get
            Return _StopBits
        End Get
        Set(value As StopBits)
            _StopBits = value
        End Set
    End Property
End Class 'PortSettings
''' <summary>
''' Holds the lines of one printout. The list is created in the constructor and exposed directly, so
''' it is never Nothing and callers add lines to it in place.
''' </summary>
Public Class PrintoutItem : Implements IPrintoutItem
    Private _objPrintoutData As List(Of String)
    Public ReadOnly Property PrintoutData As List(Of String) Implements IPrintoutItem.PrintoutData
        Get
            Return _objPrintoutData
        End Get
    End Property
    Public Sub New()
        _objPrintoutData = New List(Of String)
    End Sub
End Class 'PrintoutItem
Public Class StatusEventArgs : Implements IStatusEventArgs

    Private _objCode As StatusCode
    Private _strStatusText As String

    Public ReadOnly Property Code() As StatusCode Implements IStatusEventArgs.Code
        Get
            Return (_objCode)
        End Get
    End Property
    Public ReadOnly Property StatusText() As String Implements IStatusEventArgs.StatusText
        Get
            Return (_strStatusText)
        End Get
    End Property

    ''' <summary>
    ''' A non-empty OptionalText replaces StatusText, so Code and text can come from different
    ''' sources. Both empty or Nothing leaves StatusText as given.
    ''' </summary>
    Sub New(Code As StatusCode, StatusText As String, OptionalText As String)
        _objCode = Code
        If Not String.IsNullOrEmpty(OptionalText) Then
            _strStatusText = OptionalText
        Else
            _strStatusText = StatusText
        End If
    End Sub

End Class 'StatusEventArgs
''' <summary>
''' Reports which action ran into a timeout; it carries nothing else.
''' </summary>
Public Class TimeoutEventArgs : Implements ITimeoutEventArgs
    Private _objActionCode As ActionCode
    Public ReadOnly Property Action As ActionCode Implements ITimeoutEventArgs.Action
        Get
            Return _objActionCode
        End Get
    End Property
    Sub New(Action As ActionCode)
        _objActionCode = Action
    End Sub
End Class 'TimeoutEventArgs
''' <summary>
''' Immutable record of one terminal transaction, filled entirely through the constructor.
''' </summary>
Public Class TransactionInfo : Implements ITransactionInfo
    Private _intTraceStorno As Integer
    Private _decAmount As Decimal
    Private _objDateTime As DateTime
    Private _lngECRReceiptID As Long
    Private _lngPTReceiptID As Long
    Private _intCardType As Integer
    Private _strCardName As String
    Private _strTerminalID As String
    Private _strCardNumber As String
    Private _strGenNr As String
    Private _objExpirationDate As Nullable(Of DateTime)
    Private _boolSignatureRequired As Boolean
    Private _booNFC As Boolean
    Private _intTraceNumber As Integer
    Private _strVUNumber As String
    Private _strAdditionalText As String
    Private _strEMV46 As String
    Private _strEMV47 As String
    ''' <summary>
    ''' Arguments are stored without validation. The EMF46 and EMF47 arguments are exposed as EMV46
    ''' and EMV47.
    ''' </summary>
    Public Sub New(PTReceiptNr As Long, Amount As Decimal, DateTime As DateTime, ECRReceiptID As Long, PTReceiptID As Long, CardType As Integer, CardName As String, TerminalID As String, CardNumber As String,
           GenNr As String, EMF46 As String, EMF47 As String, ExpirationDate As DateTime, SignatureRequired As Boolean, NFC As Boolean, TraceNumber As Integer,
           VUNumber As String, AdditionalText As String, TraceStorno As Integer)
        _lngPTReceiptID = PTReceiptNr
        _decAmount = Amount
        _objDateTime = DateTime
        _lngECRReceiptID = ECRReceiptID
        ' PTReceiptID is assigned after PTReceiptNr, so the PTReceiptID argument is the value the
        ' property returns.
        _lngPTReceiptID = PTReceiptID
        _intCardType = CardType
        _strCardName = CardName
        _strTerminalID = TerminalID
        _strCardNumber = CardNumber
        _strGenNr = GenNr
        _strEMV46 = EMF46
        _strEMV47 = EMF47
        ' The argument is a plain DateTime, so when built through this constructor ExpirationDate
        ' always has a value and never returns Nothing.
        _objExpirationDate = ExpirationDate
        _boolSignatureRequired = SignatureRequired
        _booNFC = NFC
        _intTraceNumber = TraceNumber
        _strVUNumber = VUNumber
        _strAdditionalText = AdditionalText
        _intTraceStorno = TraceStorno
    End Sub
    Public ReadOnly Property TraceStorno As Integer Implements ITransactionInfo.TraceStorno
        Get
            Return _intTraceStorno
        End Get
    End Property
    Public ReadOnly Property Amount As Decimal Implements ITransactionInfo.Amount
        Get
            Return _decAmount
        End Get
    End Property
    Public ReadOnly Property DateTime As DateTime Implements ITransactionInfo.DateTime
        Get
            Return _objDateTime
        End Get
    End Property
    Public ReadOnly Property ECRReceiptID As Long Implements ITransactionInfo.ECRReceiptID
        Get
            Return _lngECRReceiptID
        End Get
    End Property
    Public ReadOnly Property PTReceiptID As Long Implements ITransactionInfo.PTReceiptID
        Get
            Return _lngPTReceiptID
        End Get
    End Property
    Public ReadOnly Property CardType As Integer Implements ITransactionInfo.CardType
        Get
            Return _intCardType
        End Get
    End Property
    Public ReadOnly Property CardName As String Implements ITransactionInfo.CardName
        Get
            Return _strCardName
        End Get
    End Property
    Public ReadOnly Property TerminalID As String Implements ITransactionInfo.TerminalID
        Get
            Return _strTerminalID
        End Get
    End Property
    Public ReadOnly Property CardNumber As String Implements ITransactionInfo.CardNumber
        Get
            Return _strCardNumber
        End Get
    End Property
    Public ReadOnly Property GenNr As String Implements ITransactionInfo.GenNr
        Get
            Return _strGenNr
        End Get
    End Property
    Public ReadOnly Property ExpirationDate As Nullable(Of DateTime) Implements ITransactionInfo.ExpirationDate
        Get
            Return _objExpirationDate
        End Get
    End Property
    Public ReadOnly Property SignatureRequired As Boolean Implements ITransactionInfo.SignatureRequired
        Get
            Return _boolSignatureRequired
        End Get
    End Property
    Public ReadOnly Property NFC As Boolean Implements ITransactionInfo.NFC
        Get
            Return _booNFC
        End Get
    End Property
    Public ReadOnly Property TraceNumber As Integer Implements ITransactionInfo.TraceNumber
        Get
            Return _intTraceNumber
        End Get
    End Property
    Public ReadOnly Property VUNumber As String Implements ITransactionInfo.VUNumber
        Get
            Return _strVUNumber
        End Get
    End Property
    Public ReadOnly Property AdditionalText As String Implements ITransactionInfo.AdditionalText
        Get
            Return _strAdditionalText
        End Get
    End Property
    Public ReadOnly Property EMV46 As String Implements ITransactionInfo.EMV46
        Get
            Return _strEMV46
        End Get
    End Property
    Public ReadOnly Property EMV47 As String Implements ITransactionInfo.EMV47
        Get
            Return _strEMV47
        End Get
    End Property
End Class 'TransactionInfo
''' <summary>
''' Decodes length prefixes whose digits are stored one per byte in the low nibble, as two bytes
''' (LL) or three bytes (LLL). The list is only read, not consumed.
''' </summary>
Public Class LVAR
    Public Shared Function GetLengthLLVar(Data As List(Of Byte)) As Integer
        Dim firstValue As Integer = GetValue(Data(0))
        Dim secondValue As Integer = GetValue(Data(1))
        ' Digits are joined as text and then parsed: F1 F2 gives "1" & "2" = "12", so the length
        ' is 12.
        Return Convert.ToInt32(((firstValue.ToString + secondValue.ToString)))
    End Function
    Public Shared Function GetLengthLLLVar(Data As List(Of Byte)) As Integer
        Dim firstValue As Integer = GetValue(Data(0))
        Dim secondValue As Integer = GetValue(Data(1))
        Dim thirdValue As Integer = GetValue(Data(2))
        ' Three digit bytes give a length up to 999: F1 F0 F5 gives 105.
        Return Convert.ToInt32((firstValue.ToString + secondValue.ToString + thirdValue.ToString))
    End Function
    ''' <summary>
    ''' Returns the low hex digit of a byte read as a decimal number.
    ''' </summary>
    Private Shared Function GetValue(Data As Byte) As Integer
        ' Hex gives no leading zero, so dropping the first character leaves the low nibble only
        ' for bytes 0x10 and above. For 0xF3, "F3" becomes "3". A low nibble of A to F, or a byte
        ' below 0x10, leaves text that Convert.ToInt32 rejects with an exception.
        Return Convert.ToInt32(Hex(Data).Remove(0, 1))
    End Function
End Class 'LVar
