' Abstracts user dialogs: message boxes with a choice of buttons, icon and initially focused
' answer, and shorthand overloads for error, info, OK/Cancel and Yes/No boxes. Each message box
' call returns a Boolean answer, and ShowException reports an exception.
Imports System.Windows

Public Interface IUserInterfaceFunctions

    ''' <summary>
    ''' Four button layouts; the MessageBox window shows OKButton for the first two and JaButton
    ''' with NeinButton for the Yes/No pair.
    ''' </summary>
    Enum MessageBoxButton
        OK
        OKCancel
        YesNo
        YesNoCancel
    End Enum

    Enum MessageBoxIcon
        None
        [Error]
        Information
        Question
        Warning
    End Enum

    ''' <summary>
    ''' Picks the initially focused answer; the MessageBox window focuses NeinButton for No and
    ''' JaButton for OK, each only when visible.
    ''' </summary>
    Enum MessageBoxFocus
        OK
        No
    End Enum

    Function ShowMessageBox(messageBoxText As String) As Boolean

    Function ShowMessageBoxError(messageBoxText As String) As Boolean

    Function ShowMessageBoxError(messageBoxText As String, FocusElement As Object) As Boolean

    Function ShowMessageBoxOKCancel(messageBoxText As String) As Boolean

    Function ShowMessageBox(messageBoxText As String, messageBoxButton As MessageBoxButton, messageBoxImage As MessageBoxIcon) As Boolean

    Function ShowMessageBox(messageBoxText As String, messageBoxButton As MessageBoxButton, messageBoxImage As MessageBoxIcon, FocusedElement As Object) As Boolean

    Function ShowMessageBoxInfo(messageBoxText As String) As Boolean

    Function ShowMessageBoxYesNo(messageBoxText As String) As Boolean

    Function ShowMessageBoxYesNo(messageBoxText As String, ErrorIcon As Boolean, MessageBoxFocus As MessageBoxFocus) As Boolean

    Function ShowMessageBoxYesNo(messageBoxText As String, ErrorIcon As Boolean) As Boolean

    Sub ShowException(ex As System.Exception)

End Interface
