''' <summary>
''' Names the kinds of APDU message as integer codes from 0 (None) to 23; IAPDU implementations
''' report one of these through their APDUType property.
''' </summary>
Public Enum APDUType
    None = 0
    LogOff = 1
    Abort = 2
    Registration = 3
    Completion = 4
    CompletionResponse = 5
    Authorization = 6
    StatusInformation = 7
    IntermediateStatusInformation = 8
    Reversal = 9
    PrintTextBlock = 10

    SendTurnoverTotals = 11
    SelfTest = 12
    Reset = 13
    SetDate = 14
    PTAbortAPDU = 15
    EndOfDay = 16
    SetTerminalID = 17
    PrintLine = 18
    RepeatReceipt = 19
    TelephonicAuthorisation = 20
    StatusEnquiry = 21
    Response = 22
    Refund = 23
End Enum
