''' <summary>
''' The message boxes of the tests: every text is recorded and answered Yes/OK.
''' </summary>
Public Class Meldungen
    Inherits Concurrent.ConcurrentQueue(Of String)
    Implements IUserInterfaceFunctions

    ''' <summary>
    ''' Every overload below ends here. The text is enqueued on this object, which is itself the
    ''' ConcurrentQueue, so a test can read or dequeue what was shown. Returning True makes every
    ''' Yes/No and OK/Cancel question count as confirmed.
    ''' </summary>
    Private Function Melden(Text As String) As Boolean
        Enqueue(Text)
        Return True
    End Function
    ''' <summary>
    ''' The overloads differ only in what the interface passes. Buttons, icons, focus targets and
    ''' error flags are all ignored, and only the text is recorded.
    ''' </summary>
    Public Function ShowMessageBox(messageBoxText As String) As Boolean Implements IUserInterfaceFunctions.ShowMessageBox
        Return Melden(messageBoxText)
    End Function
    Public Function ShowMessageBoxError(messageBoxText As String) As Boolean Implements IUserInterfaceFunctions.ShowMessageBoxError
        Return Melden(messageBoxText)
    End Function
    Public Function ShowMessageBoxError(messageBoxText As String, FocusElement As Object) As Boolean Implements IUserInterfaceFunctions.ShowMessageBoxError
        Return Melden(messageBoxText)
    End Function
    Public Function ShowMessageBoxOKCancel(messageBoxText As String) As Boolean Implements IUserInterfaceFunctions.ShowMessageBoxOKCancel
        Return Melden(messageBoxText)
    End Function
    Public Function ShowMessageBox(messageBoxText As String, messageBoxButton As IUserInterfaceFunctions.MessageBoxButton, messageBoxImage As IUserInterfaceFunctions.MessageBoxIcon) As Boolean Implements IUserInterfaceFunctions.ShowMessageBox
        Return Melden(messageBoxText)
    End Function
    Public Function ShowMessageBox(messageBoxText As String, messageBoxButton As IUserInterfaceFunctions.MessageBoxButton, messageBoxImage As IUserInterfaceFunctions.MessageBoxIcon, FocusedElement As Object) As Boolean Implements IUserInterfaceFunctions.ShowMessageBox
        Return Melden(messageBoxText)
    End Function
    Public Function ShowMessageBoxInfo(messageBoxText As String) As Boolean Implements IUserInterfaceFunctions.ShowMessageBoxInfo
        Return Melden(messageBoxText)
    End Function
    Public Function ShowMessageBoxYesNo(messageBoxText As String) As Boolean Implements IUserInterfaceFunctions.ShowMessageBoxYesNo
        Return Melden(messageBoxText)
    End Function
    ''' <summary>
    ''' Even with ErrorIcon set or a focus given, the answer is still True, so code asking this
    ''' question always takes its "Yes" branch in tests.
    ''' </summary>
    Public Function ShowMessageBoxYesNo(messageBoxText As String, ErrorIcon As Boolean, MessageBoxFocus As IUserInterfaceFunctions.MessageBoxFocus) As Boolean Implements IUserInterfaceFunctions.ShowMessageBoxYesNo
        Return Melden(messageBoxText)
    End Function
    Public Function ShowMessageBoxYesNo(messageBoxText As String, ErrorIcon As Boolean) As Boolean Implements IUserInterfaceFunctions.ShowMessageBoxYesNo
        Return Melden(messageBoxText)
    End Function
    ''' <summary>
    ''' ShowException has no answer to give. Only the exception's Message is queued, not its type or
    ''' stack trace, so a test sees it like any other message text.
    ''' </summary>
    Public Sub ShowException(ex As Exception) Implements IUserInterfaceFunctions.ShowException
        Melden(ex.Message)
    End Sub
End Class
