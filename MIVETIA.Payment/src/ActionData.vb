''' <summary>
''' Read-only result records raised when a terminal action finishes, plus ActionData, which names an
''' action to run. ActionCompletedEventArgs holds the action code, the completion code and a status
''' text. Each derived class passes its own fixed ActionCode to MyBase.New, so callers never supply
''' it, and adds the data that action returns: printouts, transaction info, a terminal ID, totals or
''' a diagnostics result. Every value comes in through a constructor and goes out only through
''' ReadOnly properties. A handler can tell which data is present by ActionCode or by the interface
''' the arguments implement.
''' </summary>
Public Class ActionCompletedEventArgs
    Implements IActionCompletedEventArgs

    Private _objActionCode As ActionCode
    Private _objStatus As CompletionCode
    Private _strStatusText As String

    ''' <summary>
    ''' ErrorText is stored as StatusText exactly as given, so a Nothing passed for a successful
    ''' action reaches handlers as Nothing; nothing here checks it against Status.
    ''' </summary>
    Sub New(ByVal AC As ActionCode, ByVal Status As CompletionCode, ByVal ErrorText As String)
        _objActionCode = AC
        _objStatus = Status
        _strStatusText = ErrorText
    End Sub

    Public ReadOnly Property ActionCode() As ActionCode Implements IActionCompletedEventArgs.ActionCode
        Get
            Return _objActionCode
        End Get
    End Property

    Public ReadOnly Property Status() As CompletionCode Implements IActionCompletedEventArgs.Status
        Get
            Return _objStatus
        End Get
    End Property

    Public ReadOnly Property StatusText() As String Implements IActionCompletedEventArgs.StatusText
        Get
            Return _strStatusText
        End Get
    End Property

End Class

''' <summary>
''' Result of a payment deletion; ActionCode is always DeletePayment, and the transaction info and
''' printout travel alongside the base status.
''' </summary>
Public Class DeletePaymentCompletedEventArgs
    Inherits ActionCompletedEventArgs
    Implements IDeletePaymentCompletedEventArgs

    Private _objPrintout As IEnumerable(Of IPrintoutItem)
    Private _objTransactionInfo As ITransactionInfo

    ''' <summary>
    ''' Printout is stored without being enumerated, so a lazily built sequence is only evaluated
    ''' when a handler reads Printout, and a Nothing argument stays Nothing.
    ''' </summary>
    Sub New(ByVal TInfo As ITransactionInfo, ByVal Status As CompletionCode, ByVal ErrorText As String, ByVal Printout As IEnumerable(Of IPrintoutItem))
        MyBase.New(ActionCode.DeletePayment, Status, ErrorText)
        _objPrintout = Printout
        _objTransactionInfo = TInfo
    End Sub

    Public ReadOnly Property Printout() As IEnumerable(Of IPrintoutItem) Implements IDeletePaymentCompletedEventArgs.Printout
        Get
            Return _objPrintout
        End Get
    End Property

    Public ReadOnly Property TransactionInfo() As ITransactionInfo Implements IDeletePaymentCompletedEventArgs.TransactionInfo
        Get
            Return _objTransactionInfo
        End Get
    End Property

End Class

''' <summary>
''' Log-off returns nothing beyond the base status, so this class only fixes ActionCode to LogOff.
''' </summary>
Public Class LogOffCompletedEventArgs
    Inherits ActionCompletedEventArgs
    Implements ILogOffCompletedEventArgs

    Sub New(ByVal Status As CompletionCode, ByVal ErrorText As String)
        MyBase.New(ActionCode.LogOff, Status, ErrorText)
    End Sub

End Class

''' <summary>
''' Same shape as the delete, refund and repeat-receipt results: transaction info plus receipt
''' printout, here behind IPaymentCompletedEventArgs.
''' </summary>
Public Class PaymentCompletedEventArgs
    Inherits ActionCompletedEventArgs
    Implements IPaymentCompletedEventArgs

    Public ReadOnly Property Printout() As IEnumerable(Of IPrintoutItem) Implements IPaymentCompletedEventArgs.Printout
        Get
            Return _objReceiptPrintout
        End Get
    End Property

    Public ReadOnly Property TransactionInfo() As ITransactionInfo Implements IPaymentCompletedEventArgs.TransactionInfo
        Get
            Return _objTransactionInfo
        End Get
    End Property

    Private _objReceiptPrintout As IEnumerable(Of IPrintoutItem)
    Private _objTransactionInfo As ITransactionInfo

    ''' <summary>
    ''' Both arguments are kept as passed; neither TInfo nor Printout is checked for Nothing, even
    ''' when Status reports a failure.
    ''' </summary>
    Sub New(ByVal TInfo As ITransactionInfo, ByVal Status As CompletionCode, ByVal ErrorText As String, ByVal Printout As IEnumerable(Of IPrintoutItem))
        MyBase.New(ActionCode.Payment, Status, ErrorText)
        _objTransactionInfo = TInfo
        _objReceiptPrintout = Printout
    End Sub

End Class

''' <summary>
''' Implements IPaymentCompletedEventArgs rather than an interface of its own, so code that handles
''' payment results through that interface also accepts telephonic authorisations; only ActionCode,
''' TelephonicAuthorisation instead of Payment, tells the two apart.
''' </summary>
Public Class TelephonicAuthorisationCompletedEventArgs
    Inherits ActionCompletedEventArgs
    Implements IPaymentCompletedEventArgs

    Public ReadOnly Property Printout() As IEnumerable(Of IPrintoutItem) Implements IPaymentCompletedEventArgs.Printout
        Get
            Return _objReceiptPrintout
        End Get
    End Property

    Public ReadOnly Property TransactionInfo() As ITransactionInfo Implements IPaymentCompletedEventArgs.TransactionInfo
        Get
            Return _objTransactionInfo
        End Get
    End Property

    Private _objReceiptPrintout As IEnumerable(Of IPrintoutItem)
    Private _objTransactionInfo As ITransactionInfo

    ''' <summary>
    ''' ActionCode is fixed to TelephonicAuthorisation here, which is what lets handlers separate
    ''' this result from an ordinary payment despite the shared interface.
    ''' </summary>
    Sub New(ByVal TInfo As ITransactionInfo, ByVal Status As CompletionCode, ByVal ErrorText As String, ByVal Printout As IEnumerable(Of IPrintoutItem))
        MyBase.New(ActionCode.TelephonicAuthorisation, Status, ErrorText)
        _objTransactionInfo = TInfo
        _objReceiptPrintout = Printout
    End Sub

End Class

''' <summary>
''' Log-on result; besides the status it carries the terminal ID supplied by whoever creates it.
''' </summary>
Public Class LogOnCompletedEventArgs
    Inherits ActionCompletedEventArgs
    Implements ILogOnCompletedEventArgs

    Private _strTerminalID As String

    Public ReadOnly Property TerminalID() As String Implements ILogOnCompletedEventArgs.TerminalID
        Get
            Return _strTerminalID
        End Get
    End Property

    ''' <summary>
    ''' TerminalID is the last parameter here, unlike the other results where the data comes first;
    ''' it is stored unchecked.
    ''' </summary>
    Sub New(ByVal Status As CompletionCode, ByVal ErrorText As String, ByVal TerminalID As String)
        MyBase.New(ActionCode.LogOn, Status, ErrorText)
        _strTerminalID = TerminalID
    End Sub

End Class

Public Class GetTransactionsCompletedEventArgs
    Inherits ActionCompletedEventArgs
    Implements IGetTransactionsCompletedEventArgs

    ' The terminal's turnover report carries only its total (Amount), no single transactions.
    Private _objTransactions As IEnumerable(Of ITransactionInfo) = New List(Of ITransactionInfo)
    Private _decAmount As Decimal

    ''' <summary>
    ''' Returns the same empty list on every call, never Nothing, so callers can enumerate it
    ''' without a null check; nothing in this class ever adds to it.
    ''' </summary>
    Public ReadOnly Property Transactions() As IEnumerable(Of ITransactionInfo) Implements IGetTransactionsCompletedEventArgs.Transactions
        Get
            Return _objTransactions
        End Get
    End Property

    ''' <summary>
    ''' Amount is the only data, held as Decimal so a currency total keeps its exact decimal digits.
    ''' </summary>
    Sub New(ByVal Status As CompletionCode, ByVal ErrorText As String, ByVal Amount As Decimal)
        MyBase.New(ActionCode.GetTransactions, Status, ErrorText)
        _decAmount = Amount
    End Sub

    Public ReadOnly Property Amount As Decimal Implements IGetTransactionsCompletedEventArgs.Amount
        Get
            Return _decAmount
        End Get
    End Property
End Class

''' <summary>
''' Diagnostics result; the terminal's diagnostics code object is kept next to the completion
''' status.
''' </summary>
Public Class DiagnosticsCompletedEventArgs
    Inherits ActionCompletedEventArgs
    Implements IDiagnosticsCompletedEventArgs

    Private _objResultCode As IDiagnosticsResultCode

    Public ReadOnly Property DiagnosticsResultCode() As IDiagnosticsResultCode Implements IDiagnosticsCompletedEventArgs.DiagnosticsResultCode
        Get
            Return _objResultCode
        End Get
    End Property

    ''' <summary>
    ''' ResultCode comes first and is stored as given; a failed Status may come with a Nothing
    ''' ResultCode, and nothing here prevents it.
    ''' </summary>
    Sub New(ByVal ResultCode As IDiagnosticsResultCode, ByVal Status As CompletionCode, ByVal ErrorText As String)
        MyBase.New(ActionCode.Diagnostics, Status, ErrorText)
        _objResultCode = ResultCode
    End Sub

End Class

''' <summary>
''' Refund result with the same transaction info and printout pair as a payment, exposed through
''' IRefundCompletedEventArgs so refund handlers stay separate from payment handlers.
''' </summary>
Public Class RefundCompletedEventArgs
    Inherits ActionCompletedEventArgs
    Implements IRefundCompletedEventArgs

    Public ReadOnly Property Printout() As IEnumerable(Of IPrintoutItem) Implements IRefundCompletedEventArgs.Printout
        Get
            Return _objPrintout
        End Get
    End Property

    Public ReadOnly Property TransactionInfo() As ITransactionInfo Implements IRefundCompletedEventArgs.TransactionInfo
        Get
            Return _objTransactionInfo
        End Get
    End Property

    Private _objPrintout As IEnumerable(Of IPrintoutItem)
    Private _objTransactionInfo As ITransactionInfo

    Sub New(ByVal TInfo As ITransactionInfo, ByVal Status As CompletionCode, ByVal ErrorText As String, ByVal Printout As IEnumerable(Of IPrintoutItem))
        MyBase.New(ActionCode.Refund, Status, ErrorText)
        _objTransactionInfo = TInfo
        _objPrintout = Printout
    End Sub

End Class

''' <summary>
''' End-of-day result: a printout, the range of receipt numbers covered and the totals per card.
''' </summary>
Public Class EndOfDayCompletedEventArgs
    Inherits ActionCompletedEventArgs
    Implements IEndOfDayCompletedEventArgs

    ' The end of day carries totals per card (Payments), no single transactions.
    Private _objTransactions As IEnumerable(Of ITransactionInfo) = New List(Of ITransactionInfo)
    Private _objPrintout As IEnumerable(Of IPrintoutItem)
    Private _intReceiptNrStart As Integer
    Private _intReceiptNrEnd As Integer
    Private _objPayments As IEnumerable(Of IPaymentInfo)

    ''' <summary>
    ''' Follows the same rule as GetTransactionsCompletedEventArgs.Transactions: a per-instance
    ''' empty list that is never Nothing and never filled.
    ''' </summary>
    Public ReadOnly Property Transactions() As IEnumerable(Of ITransactionInfo) Implements IEndOfDayCompletedEventArgs.Transactions
        Get
            Return _objTransactions
        End Get
    End Property

    ''' <summary>
    ''' ReceiptNrStart and ReceiptNrEnd are stored unchecked, and nothing enforces Start &lt;= End.
    ''' A handler that derives a receipt count as End - Start + 1 (120 to 135 gives 16) must guard
    ''' the range itself.
    ''' </summary>
    Sub New(ByVal Status As CompletionCode, ByVal ErrorText As String, ByVal Printout As IEnumerable(Of IPrintoutItem), ByVal ReceiptNrStart As Integer, ByVal ReceiptNrEnd As Integer, ByVal Payments As IEnumerable(Of IPaymentInfo))
        MyBase.New(ActionCode.EndOfDay, Status, ErrorText)
        _objPrintout = Printout
        _intReceiptNrStart = ReceiptNrStart
        _intReceiptNrEnd = ReceiptNrEnd
        _objPayments = Payments
    End Sub

    Public ReadOnly Property Printout() As IEnumerable(Of IPrintoutItem) Implements IEndOfDayCompletedEventArgs.Printout
        Get
            Return _objPrintout
        End Get
    End Property

    Public ReadOnly Property ReceiptNrStart() As Integer Implements IEndOfDayCompletedEventArgs.ReceiptNrStart
        Get
            Return _intReceiptNrStart
        End Get
    End Property

    Public ReadOnly Property ReceiptNrEnd() As Integer Implements IEndOfDayCompletedEventArgs.ReceiptNrEnd
        Get
            Return _intReceiptNrEnd
        End Get
    End Property

    ''' <summary>
    ''' Per-card totals arrive here instead of in Transactions; the sequence is exposed as passed to
    ''' the constructor.
    ''' </summary>
    Public ReadOnly Property Payments() As IEnumerable(Of IPaymentInfo) Implements IEndOfDayCompletedEventArgs.Payments
        Get
            Return _objPayments
        End Get
    End Property

End Class

''' <summary>
''' Result of printing a receipt again; it carries the reprinted printout and the transaction it
''' belongs to.
''' </summary>
Public Class RepeatReceiptCompletedEventArgs
    Inherits ActionCompletedEventArgs
    Implements IRepeatReceiptCompletedEventArgs

    Private _objReceiptPrintout As IEnumerable(Of IPrintoutItem)
    Private _objTransactionInfo As ITransactionInfo

    Public ReadOnly Property Printout() As IEnumerable(Of IPrintoutItem) Implements IRepeatReceiptCompletedEventArgs.Printout
        Get
            Return _objReceiptPrintout
        End Get
    End Property

    Public ReadOnly Property TransactionInfo() As ITransactionInfo Implements IRepeatReceiptCompletedEventArgs.TransactionInfo
        Get
            Return _objTransactionInfo
        End Get
    End Property

    Sub New(ByVal TInfo As ITransactionInfo, ByVal Status As CompletionCode, ByVal ErrorText As String, ByVal Printout As IEnumerable(Of IPrintoutItem))
        MyBase.New(ActionCode.RepeatReceipt, Status, ErrorText)
        _objReceiptPrintout = Printout
        _objTransactionInfo = TInfo
    End Sub

End Class

''' <summary>
''' Request-side record that names only the action to run; its ActionCode is fixed at construction
''' and has no setter.
''' </summary>
Public Class ActionData
    Implements IActionData

    Private _objActionCode As ActionCode

    Public ReadOnly Property ActionCode() As ActionCode Implements IActionData.ActionCode
        Get
            Return _objActionCode
        End Get
    End Property

    Public Sub New(ByVal Code As ActionCode)
        _objActionCode = Code
    End Sub
End Class
