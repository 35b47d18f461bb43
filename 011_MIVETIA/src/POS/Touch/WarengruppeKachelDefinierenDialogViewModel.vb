' Edits one Warengruppe's display text through an on-screen keyboard and saves it via the
' WarengruppeDefinitionClient passed to the constructor. The client is disposed once the window
' raises WindowClosed.
Namespace POS.Touch
Public Class WarengruppeKachelDefinierenDialogViewModel
    Inherits ViewModelBase

    Public Property SpeichernCommand As Command = New Command(AddressOf Speichern)

    Private _objClient As Client.WarengruppeDefinitionClient = Nothing

    Public Sub New(ByVal CurrentClient As Client.WarengruppeDefinitionClient)
        MyBase.new()
        Titel = String.Format("Warengruppe {0} bearbeiten", CurrentClient.Warengruppe.DefaultText)
        _objClient = CurrentClient
    End Sub

    Public ReadOnly Property Client() As Client.WarengruppeDefinitionClient
        Get
            Return _objClient
        End Get
    End Property

    Public Property TastaturCommand As Command = New Command(AddressOf Tastatur)
    Private Async Sub Tastatur()
        ' The keyboard starts with the current text and is limited to the client's
        ' String_Max_Length.
        Dim tasVM As New KeyboardDialogViewModel("Anzeigetext:", Client.Warengruppe.Text, Client.String_Max_Length, Client.POSClient)
        tasVM.Titel = "Warengruppe definieren"
        ' The text is written back only when the keyboard raises EingabeTextUebernehmen, otherwise
        ' Warengruppe.Text is left unchanged.
        AddHandler tasVM.EingabeTextUebernehmen, Sub(sender As Object, e As EventArgs) Client.Warengruppe.Text = tasVM.EingabeText

        Await KeyboardWindow.ShowKeyboardWindow(tasVM)
    End Sub

    Public Async Sub Speichern()
        Try
            ' Close runs only after the awaited save completes; a failure shows its message and
            ' keeps the dialog open.
            Await Client.Speichern()
            Close(False)
        Catch ex As Exception
            UIFunctions.ShowMessageBoxError(ex.Message)
        End Try
    End Sub

    Private Sub WarengruppeKachelDefinierenDialogViewModel_WindowClosed(sender As Object, e As EventArgs) Handles Me.WindowClosed
        Client.Dispose()
    End Sub

End Class
End Namespace
