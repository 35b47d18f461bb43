' Builds a single error text once, in the constructor, from the exception's message and stack
' trace and then from each inner exception in turn. ErrorText exposes that text, and the copy
' command puts it on the clipboard.
Imports System.Text
Imports MIVETIA.Caching.Client

Namespace POS.Touch
Public Class ExceptionDialogViewModel
    Inherits ViewModelBase

    Public Property CopyClipboardCommand As New Command(AddressOf CopyClipboardDelegate)
    Private _strErrorText As String = Nothing

    Public Sub New(ex As Exception)
        MyBase.New()

        Me.Titel = "Ausnahmefehler aufgetreten"

        ' 5000 is only the starting capacity; the builder grows for longer traces.
        Dim sb As New StringBuilder(5000)

        sb.AppendLine("ErrorMessage:")
        sb.AppendLine(ex.Message)
        sb.AppendLine("StackTrace:")
        sb.AppendLine(ex.StackTrace)

        If (ex.InnerException IsNot Nothing) Then

            AppendInnerException(ex.InnerException, sb)

        End If

        _strErrorText = sb.ToString
    End Sub

    ''' <summary>
    ''' Recurses once per level of the InnerException chain, so an exception wrapping two others
    ''' adds two InnerException blocks, outermost first.
    ''' </summary>
    Private Sub AppendInnerException(ex As Exception, StringBuilder As StringBuilder)

        StringBuilder.AppendLine("InnerException:")
        StringBuilder.AppendLine(ex.Message)
        StringBuilder.AppendLine("StackTrace InnerException:")
        StringBuilder.AppendLine(ex.StackTrace)

        If (ex.InnerException IsNot Nothing) Then

            AppendInnerException(ex.InnerException, StringBuilder)

        End If

    End Sub

    Private Sub CopyClipboardDelegate()
        ' Copies the text fixed at construction, not a fresh rendering of the exception.
        System.Windows.Clipboard.SetText(_strErrorText)
        CacheContainer.UIFunctions.ShowMessageBoxInfo("Daten wurden in die Zwischenablage kopiert!")
    End Sub

    Public ReadOnly Property ErrorText As String
        Get
            Return _strErrorText
        End Get
    End Property

End Class
End Namespace
