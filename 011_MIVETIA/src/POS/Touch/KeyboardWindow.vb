Imports System.Threading.Tasks

Namespace POS.Touch
    ''' <summary>
    ''' Shows a text input with the on-screen keyboard as a modal dialog.
    ''' </summary>
    Public NotInheritable Class KeyboardWindow

        ''' <summary>
        ''' True unless the dialog was cancelled.
        ''' </summary>
        Public Shared Function ShowKeyboardWindow(ViewModel As KeyboardDialogViewModel) As Task(Of Boolean)
            Return DialogWindow.ShowDialogWindow(ViewModel, New KeyboardView())
        End Function

    End Class

    ''' <summary>
    ''' Shows a number input with the numeric keypad as a modal dialog.
    ''' </summary>
    Public NotInheritable Class NumericKeyPadWindow

        ''' <summary>
        ''' True unless the dialog was cancelled.
        ''' </summary>
        Public Shared Function ShowNumericKeyPadWindow(ViewModel As NumericKeyPadDialogViewModel) As Task(Of Boolean)
            Return DialogWindow.ShowDialogWindow(ViewModel, New NumericKeypadView())
        End Function

    End Class
End Namespace
