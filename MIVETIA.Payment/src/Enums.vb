''' <summary>
''' Enumerations for a payment terminal integration. TransactionStatusCode holds detailed terminal
''' results and prompts numbered 0 to 94. StatusCode is a coarser set carried by
''' IStatusEventArgs.Code, and TransactionType lists the kinds of terminal action. The first two
''' enums give explicit integer values, so reordering their members leaves the numbers unchanged.
''' TransactionType takes its values from declaration order instead. StatusInformationCodes defines
''' only NoError.
''' </summary>
Public Enum TransactionStatusCode

    ''' <summary>
    ''' The first five values describe overall progress and outcome, and 0, 1 and 2 match the
    ''' numbers of StatusCode's None, InProgress and Success.
    ''' </summary>
    None = 0
    InProgress = 1
    Success = 2
    Failed = 3
    Abort = 4 'do not delete!

    ''' <summary>
    ''' Values are explicit and contiguous up to 94. Visual Basic accepts duplicate enum values
    ''' without complaint, so a new member must be given an unused number.
    ''' </summary>
    PleaseWatchPINPad = 5
    NotAccepted = 6
    CardNotAdmitted = 7
    CardUnknown = 8
    ExpiredCard = 9
    InsertCard = 10
    CardNotReadable = 11
    ProcessingError = 12
    PleaseWait = 13
    InvalidCard = 14
    SystemMalfunction = 15
    PaymentNotPossible = 16
    CreditNotSufficient = 17
    IncorrectPIN = 18
    PINTryLimitExceeded = 19
    CardDataIncorrect = 20
    ApprovedPleaseFillUp = 21
    ApprovedPleaseTakeGoods = 22
    Declined = 23
    PleaseRemoveCard = 24
    RepeatReceipt = 25
    ErrorFromNetworkOperator = 26
    CardDataNotPresent = 27
    FunctionNotPermittedForECAndMaestroCards = 28
    FunctionNotPermittedForCreditAndTankCards = 29
    TurnoverFileFull = 30
    FunctionDeactivated = 31
    AbortViaTimeoutOurAbortKey = 32
    CardInBlockedList = 33
    WrongCurrency = 34
    ChipError = 35
    EndOfDayBatchNotPossible = 36
    CardExpired = 37
    CardNotYetValid = 38
    FallbackToMagnetictStripeForGirocardNotPossible = 39
    FallbackToMagneticStripeNotPossible = 40
    CommunicationError = 41
    FallbackToMagneticStripeNotPassobleDebitAdvicePossible = 42
    FunctionNotPossible = 43
    KeyMissing = 44
    PINPadDefective = 45
    ZVTProtocolError = 46
    ErrorFromDialUp = 47
    ReceiverNotReady = 48
    RemoteStationDoesNotRespond = 49
    NoConnection = 50
    SubmissionOfGeldkarteNotPossible = 51
    MemoryFull = 52
    MerchantJournalFull = 53
    AlreadyReversed = 54
    ReversalNotPossible = 55
    PreAuthorisationIncorrect = 56
    ErrorPreAuthorisation = 57
    VoltageSupplyToLow = 58
    CardLockingMechanismDefective = 59
    MerchantCardLocked = 60
    DiagnosisRequired = 61
    MaximumAmountExceeded = 62
    CardProfileInvalid = 63
    PaymentMethodNotSupported = 64
    CurrencyNotApplicable = 65
    AmountTooSmall = 66
    MaxTransationAmountTooSmall = 67
    FunctionOnlyAllowedInEURO = 68
    PrinterNotReady = 69
    CashbackNotPossible = 70
    FunctionNotPermittedForServiceCards = 71
    CardInserted = 72
    ErrorDuringCardEject = 73
    ErrorDuringCardInsertion = 74
    RemoteMaintenanceActivated = 75
    CardReaderDoesNotAnswer = 76
    ShutterClosed = 77
    TerminalActivationRequired = 78
    MinOneGoodsGroupNotFoun = 79
    NoGoodsGroupsTableLoaded = 80
    RestirctionCodeNotPermitted = 81
    CardCodeNotPermitted = 82
    FunctionNotExecutable = 83
    PINProcessingNotPossible = 84
    OpenEndOfDayBatchPresent = 85
    ECCashMaestroOfflineError = 86
    OPTError = 87
    OPTDataNotAvailable = 88
    ErrorTransmittingOfflineTransactions = 89
    TurnoverDataSetDefective = 90
    NecessaryDeviceNotPresentOrDefective = 91
    BaudrateNotSupported = 92
    RegisterUnknown = 93
    SystemError = 94

End Enum

''' <summary>
''' Only NoError is named, so any nonzero value has no member and ToString shows it as a plain
''' integer.
''' </summary>
Public Enum StatusInformationCodes
    NoError = 0
End Enum

''' <summary>
''' The numbers jump from 2 to 97 and from 99 to 101, so they do not line up with
''' TransactionStatusCode beyond 2. Any translation between the two enums has to be written
''' explicitly.
''' </summary>
Public Enum StatusCode
    None = 0
    InProgress = 1
    Success = 2
    ''' <summary>
    ''' Timeout, UserAbort and Failed occupy 97 to 99, kept apart from the card and terminal
    ''' messages that start at 101.
    ''' </summary>
    Timeout = 97
    UserAbort = 98
    Failed = 99
    CardNotAccepted = 101
    CardExpired = 102
    InsertCard = 103
    CardNotReadable = 104
    ProcessingError = 105
    Wait = 106
    CreditNotSufficient = 107
    IncorrectPIN = 108
    PINTryLimitExceeded = 109
    WatchPINPad = 110
    PaymentApproved = 111
    RemoveCard = 112
    NoConnection = 113
    AlreadyReversed = 114
    ReversalNotPossible = 115
    PaymentMethodNotSupported = 116
    AmountTooSmall = 117
    SystemError = 118
    Other = 119
End Enum

''' <summary>
''' No values are given, so members are numbered from 0 in declaration order, for example
''' LogOnTransaction 0, EndOfDayTransaction 9 and TelephonicAuthorisationTransaction 13. Inserting
''' or reordering a member renumbers every member after it.
''' </summary>
Public Enum TransactionType
    LogOnTransaction
    LogOffTransaction
    AuthorizationTransaction
    ReversalTransaction
    ReportTransaction
    SelfTestTransaction
    Reset
    SetDate
    SetTerminalIDTransaction
    EndOfDayTransaction
    RefundTransaction
    RepeatReceipt
    ReprintTransaction
    TelephonicAuthorisationTransaction
End Enum
