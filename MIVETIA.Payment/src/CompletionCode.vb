''' <summary>
''' Gives an action's outcome: none, success, failure, user abort or unsupported.
''' </summary>
Public Enum CompletionCode
    None = 0
    Success = 1
    Failed = 2
    UserAbort = 3
    NotSupported = 4
End Enum
