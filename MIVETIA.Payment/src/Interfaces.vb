'-------------------------------------------------------------------------------
Public Interface ITimeoutEventArgs

    ReadOnly Property Action() As ActionCode

End Interface

'-------------------------------------------------------------------------------
Public Interface IStatusEventArgs

    ''' <summary>
    ''' Code uses the coarse StatusCode enum, and StatusText carries a text alongside it.
    ''' </summary>
    ReadOnly Property Code() As StatusCode
    ReadOnly Property StatusText() As String

End Interface

'-------------------------------------------------------------------------------
Public Interface ITransactionInfo

    ''' <summary>
    ''' Receipt IDs are Int64 here, while IPaymentTerminal32.StornoStarten passes a receipt ID as
    ''' Integer.
    ''' </summary>
    ReadOnly Property ECRReceiptID As Int64
    ReadOnly Property PTReceiptID As Int64
    ''' <summary>
    ''' Amount is Decimal, whereas the COM method ZahlungsvorgangStarten takes the amount as Double.
    ''' </summary>
    ReadOnly Property Amount As Decimal
    ReadOnly Property DateTime As DateTime
    ReadOnly Property CardType As Integer
    ReadOnly Property CardName As String
    ReadOnly Property TerminalID As String
    ReadOnly Property CardNumber As String
    ''' <summary>
    ''' ExpirationDate is nullable, so consumers must handle Nothing when no date is present.
    ''' </summary>
    ReadOnly Property ExpirationDate As Date?
    ReadOnly Property GenNr As String
    ReadOnly Property EMV46 As String
    ReadOnly Property EMV47 As String
    ReadOnly Property SignatureRequired As Boolean
    ReadOnly Property NFC As Boolean
    ReadOnly Property TraceNumber As Integer
    ReadOnly Property TraceStorno As Integer
    ReadOnly Property VUNumber As String
    ReadOnly Property AdditionalText As String

End Interface

'-------------------------------------------------------------------------------
Public Interface IPrintoutItem

    ''' <summary>
    ''' Each printout item is a list of text lines.
    ''' </summary>
    ReadOnly Property PrintoutData As List(Of String)

End Interface

'-------------------------------------------------------------------------------
Public Interface ILogOnActionData
    Inherits IActionData

    ReadOnly Property Password As String
    ''' <summary>
    ''' Port settings travel with the log-on data and use the System.IO.Ports enums declared in
    ''' IPortSettings.
    ''' </summary>
    ReadOnly Property PortSettings As IPortSettings

End Interface

'-------------------------------------------------------------------------------
Public Interface ILogOnCompletedEventArgs
    Inherits IActionCompletedEventArgs

    ''' <summary>
    ''' The terminal ID is reported when log-on completes.
    ''' </summary>
    ReadOnly Property TerminalID As String

End Interface

'-------------------------------------------------------------------------------
Public Interface IPaymentActionData
    Inherits IActionData

    ''' <summary>
    ''' The payment, refund and telephonic authorisation data interfaces carry the same three
    ''' members. StartAction accepts IActionData, so the interface type is what tells these three
    ''' apart.
    ''' </summary>
    ReadOnly Property Amount As Decimal
    ReadOnly Property CardTypeID As Integer
    ReadOnly Property ECRReceiptID As Int64

End Interface

'-------------------------------------------------------------------------------
Public Interface IPaymentCompletedEventArgs
    Inherits IActionCompletedEventArgs

    ''' <summary>
    ''' TransactionInfo describes the single transaction, and Printout supplies its receipt text as
    ''' line lists.
    ''' </summary>
    ReadOnly Property TransactionInfo() As ITransactionInfo
    ReadOnly Property Printout As IEnumerable(Of IPrintoutItem)

End Interface

'-------------------------------------------------------------------------------
Public Interface IRefundActionData
    Inherits IActionData

    ReadOnly Property Amount As Decimal
    ReadOnly Property CardTypeID As Integer
    ReadOnly Property ECRReceiptID As Int64

End Interface

'-------------------------------------------------------------------------------
Public Interface IRefundCompletedEventArgs
    Inherits IActionCompletedEventArgs

    ReadOnly Property TransactionInfo As ITransactionInfo
    ReadOnly Property Printout As IEnumerable(Of IPrintoutItem)

End Interface

'-------------------------------------------------------------------------------
Public Interface IEndOfDayCompletedEventArgs
    Inherits IActionCompletedEventArgs

    ''' <summary>
    ''' End of day reports the transactions, the receipt-number range from ReceiptNrStart to
    ''' ReceiptNrEnd, and Payments, where each entry pairs a card name with a count and a total.
    ''' </summary>
    ReadOnly Property Transactions As IEnumerable(Of ITransactionInfo)
    ReadOnly Property Printout As IEnumerable(Of IPrintoutItem)
    ReadOnly Property ReceiptNrStart As Integer
    ReadOnly Property ReceiptNrEnd As Integer
    ReadOnly Property Payments As IEnumerable(Of IPaymentInfo)

End Interface
'-------------------------------------------------------------------------------
Public Interface IGetTransactionsCompletedEventArgs
    Inherits IActionCompletedEventArgs
    ''' <summary>
    ''' Amount is a separate value; nothing in this contract requires it to equal the sum of
    ''' Transactions.
    ''' </summary>
    ReadOnly Property Amount As Decimal
    ReadOnly Property Transactions As IEnumerable(Of ITransactionInfo)

End Interface

'-------------------------------------------------------------------------------
Public Interface ITelephonicAuthorisationActionData
    Inherits IActionData

    ''' <summary>
    ''' Same members as IPaymentActionData and IRefundActionData; only the interface type differs.
    ''' </summary>
    ReadOnly Property Amount As Decimal
    ReadOnly Property CardTypeID As Integer
    ReadOnly Property ECRReceiptID As Int64

End Interface

'-------------------------------------------------------------------------------
Public Interface ITelephonicAuthorisationCompletedEventArgs
    Inherits IActionCompletedEventArgs

    ReadOnly Property TransactionInfo As ITransactionInfo
    ReadOnly Property Printout As IEnumerable(Of IPrintoutItem)


End Interface

'-------------------------------------------------------------------------------
Public Interface IRepeatReceiptCompletedEventArgs
    Inherits IActionCompletedEventArgs

    ''' <summary>
    ''' A repeated receipt returns the same shape as a payment completion: TransactionInfo plus
    ''' Printout.
    ''' </summary>
    ReadOnly Property TransactionInfo As ITransactionInfo
    ReadOnly Property Printout As IEnumerable(Of IPrintoutItem)


End Interface

'-------------------------------------------------------------------------------
Public Interface IPortSettings
    ''' <summary>
    ''' These properties are settable and use the System.IO.Ports Parity and StopBits enums, whereas
    ''' IPaymentTerminal32.Initialisieren takes Parity as a String and StopBits as a Single.
    ''' </summary>
    Property PortName As String
    Property BaudRate As Integer
    Property Parity As System.IO.Ports.Parity
    Property DataBits As Integer
    Property StopBits As System.IO.Ports.StopBits
End Interface

'-------------------------------------------------------------------------------
Public Interface IPaymentInfo
    ''' <summary>
    ''' Each entry summarises one card name: the number of payments and their total as a Decimal.
    ''' </summary>
    ReadOnly Property CardName As String
    ReadOnly Property NumPayments As Integer
    ReadOnly Property TotalAmount As Decimal
End Interface
