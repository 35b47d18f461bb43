' Account selection dialog. Saving asks the client to take over the selected account and then
' closes, and closing the window disposes the client received from the caller.
Namespace POS.Touch
Public Class KontenlisteViewModel
    Inherits ViewModelBase

    Public Sub New(ByVal CurrentClient As MIVETIA.POS.Client.POSClientBase)
        MyBase.New()
        SpeichernCommand = New Command(AddressOf Speichern)
        _objClient = CurrentClient
        Titel = "Kontoauswahl"
    End Sub
    Private _SpeichernCommand As Command

    Public Property SpeichernCommand As Command
        Get
            Return _SpeichernCommand
        End Get
        Set(value As Command)
            _SpeichernCommand = value
        End Set
    End Property

    Private _objClient As MIVETIA.POS.Client.POSClientBase = Nothing
    Public ReadOnly Property Client As MIVETIA.POS.Client.POSClientBase
        Get
            Return _objClient
        End Get
    End Property

    Public Sub Speichern()
        ' This call comes before Close, so the client is used while the dialog is still open; the
        ' WindowClosed handler later disposes it.
        Me.Client.SelectedKontoUebernehmen()
        Me.Close(False)
    End Sub

    Private Sub KontenlisteViewModel_WindowClosed(sender As Object, e As EventArgs) Handles MyClass.WindowClosed
        Me.Client.Dispose()
    End Sub

End Class
End Namespace
