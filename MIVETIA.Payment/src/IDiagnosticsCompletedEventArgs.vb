''' <summary>
''' Describes the result of a diagnostics action, adding a diagnostics result code to the common
''' result fields.
''' </summary>
Public Interface IDiagnosticsCompletedEventArgs
    Inherits IActionCompletedEventArgs

    ReadOnly Property DiagnosticsResultCode As IDiagnosticsResultCode
End Interface
