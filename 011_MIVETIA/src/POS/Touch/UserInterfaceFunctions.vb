' Implements the application's user-interface functions on WPF. Exceptions become either a short
' error box or a full exception dialog. Every message box goes through one ShowMessageBox
' overload, which builds a styled, topmost MessageBox window and returns its dialog result. The
' wrappers set the shared focus field before delegating, so the last wrapper called decides the
' default focus for later plain ShowMessageBox calls as well.
Imports System
Imports System.Windows

Namespace POS.Touch
    Public Class UserInterfaceFunctions
        Implements IUserInterfaceFunctions
        ' Als einzige Instanz ist das Forms-Control vorgesehen
        <Obsolete>
        Public Shared Function CreateUIFunction() As UserInterfaceFunctions
            Return New UserInterfaceFunctions()
        End Function

        Sub ShowException(ex As Exception) Implements IUserInterfaceFunctions.ShowException

            ' MIVETIAException and its subclasses show only their message in an error box. Any
            ' other exception opens the full exception dialog.
            If GetType(MIVETIAException).IsAssignableFrom(ex.GetType) Then
                Me.ShowMessageBoxError(ex.Message)
            Else
                ' The returned task isn't awaited. The call still blocks, because DialogWindow
                ' shows the window with ShowDialog.
                DialogWindow.ShowDialogWindow(New ExceptionDialogViewModel(ex), New ExceptionDialogView())
            End If

        End Sub

        Function ShowMessageBox(messageBoxText As String) As Boolean Implements IUserInterfaceFunctions.ShowMessageBox
            Return Me.ShowMessageBox(messageBoxText, IUserInterfaceFunctions.MessageBoxButton.OK, IUserInterfaceFunctions.MessageBoxIcon.None)
        End Function

        Function ShowMessageBox(messageBoxText As String, messageBoxButton As IUserInterfaceFunctions.MessageBoxButton, messageBoxImage As IUserInterfaceFunctions.MessageBoxIcon) As Boolean Implements IUserInterfaceFunctions.ShowMessageBox
            Return Me.ShowMessageBox(messageBoxText, messageBoxButton, messageBoxImage, Nothing)
        End Function

        ''' <summary>
        ''' Starts as No and keeps whatever value the last wrapper set. For example, after
        ''' ShowMessageBoxError a plain ShowMessageBox call also gets OK.
        ''' </summary>
        Private _enuMessageBoxFunction As IUserInterfaceFunctions.MessageBoxFocus = IUserInterfaceFunctions.MessageBoxFocus.No

        Function ShowMessageBox(messageBoxText As String, messageBoxButton As IUserInterfaceFunctions.MessageBoxButton, messageBoxImage As IUserInterfaceFunctions.MessageBoxIcon, FocusedElement As Object) As Boolean Implements IUserInterfaceFunctions.ShowMessageBox
            Dim _objMessageBox As New MessageBox(messageBoxText, messageBoxButton, messageBoxImage, _enuMessageBoxFunction)

            ' The style comes from the message box's own resources, not from the application.
            _objMessageBox.Style = CType(_objMessageBox.Resources("WindowStyle"), Style)
            _objMessageBox.Title = "mivetia®fakt"
            _objMessageBox.Topmost = True
            _objMessageBox.WindowStartupLocation = WindowStartupLocation.CenterScreen

            ' Returns the DialogResult that the MessageBox sets when it closes.
            Return _objMessageBox.ShowDialog().Value
        End Function

        Function ShowMessageBoxError(messageBoxText As String) As Boolean Implements IUserInterfaceFunctions.ShowMessageBoxError
            _enuMessageBoxFunction = IUserInterfaceFunctions.MessageBoxFocus.OK
            Return Me.ShowMessageBox(messageBoxText, IUserInterfaceFunctions.MessageBoxButton.OK, IUserInterfaceFunctions.MessageBoxIcon.Error)

        End Function
        Function ShowMessageBoxError(messageBoxText As String, FocusElement As Object) As Boolean Implements IUserInterfaceFunctions.ShowMessageBoxError
            _enuMessageBoxFunction = IUserInterfaceFunctions.MessageBoxFocus.OK
            Return Me.ShowMessageBox(messageBoxText, IUserInterfaceFunctions.MessageBoxButton.OK, IUserInterfaceFunctions.MessageBoxIcon.Error, FocusElement)
        End Function


        Function ShowMessageBoxInfo(messageBoxText As String) As Boolean Implements IUserInterfaceFunctions.ShowMessageBoxInfo
            _enuMessageBoxFunction = IUserInterfaceFunctions.MessageBoxFocus.OK
            Return Me.ShowMessageBox(messageBoxText, IUserInterfaceFunctions.MessageBoxButton.OK, IUserInterfaceFunctions.MessageBoxIcon.Information)
        End Function

        Function ShowMessageBoxOKCancel(messageBoxText As String) As Boolean Implements IUserInterfaceFunctions.ShowMessageBoxOKCancel
            _enuMessageBoxFunction = IUserInterfaceFunctions.MessageBoxFocus.OK
            Return Me.ShowMessageBox(messageBoxText, IUserInterfaceFunctions.MessageBoxButton.OKCancel, IUserInterfaceFunctions.MessageBoxIcon.Question)
        End Function

        Function ShowMessageBoxYesNo(messageBoxText As String) As Boolean Implements IUserInterfaceFunctions.ShowMessageBoxYesNo
            ' Yes/No questions default the focus to No.
            _enuMessageBoxFunction = IUserInterfaceFunctions.MessageBoxFocus.No
            Return Me.ShowMessageBox(messageBoxText, IUserInterfaceFunctions.MessageBoxButton.YesNo, IUserInterfaceFunctions.MessageBoxIcon.Question)
        End Function

        Function ShowMessageBoxYesNo(messageBoxText As String, ErrorIcon As Boolean) As Boolean Implements IUserInterfaceFunctions.ShowMessageBoxYesNo
            ' Uses the Question icon when ErrorIcon is False, with the focus on No.
            Return Me.ShowMessageBoxYesNo(messageBoxText, ErrorIcon, IUserInterfaceFunctions.MessageBoxFocus.No)
        End Function

        ''' <summary>
        ''' With ErrorIcon True the box shows the Error icon, otherwise the Question icon. The
        ''' MessageBoxFocus argument applies in both cases.
        ''' </summary>
        Function ShowMessageBoxYesNo(messageBoxText As String, ErrorIcon As Boolean, MessageBoxFocus As IUserInterfaceFunctions.MessageBoxFocus) As Boolean Implements IUserInterfaceFunctions.ShowMessageBoxYesNo
            _enuMessageBoxFunction = MessageBoxFocus
            If ErrorIcon = True Then
                Return Me.ShowMessageBox(messageBoxText, IUserInterfaceFunctions.MessageBoxButton.YesNo, IUserInterfaceFunctions.MessageBoxIcon.Error)
            Else
                Return Me.ShowMessageBox(messageBoxText, IUserInterfaceFunctions.MessageBoxButton.YesNo, IUserInterfaceFunctions.MessageBoxIcon.Question)
            End If
        End Function

    End Class

End Namespace
