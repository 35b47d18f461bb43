''' <summary>
''' Gives the diagnostics outcome: OK (0) or NetworkError (1), numbered implicitly.
''' </summary>
Public Enum IDiagnosticsResultCode
    OK
    NetworkError
End Enum
