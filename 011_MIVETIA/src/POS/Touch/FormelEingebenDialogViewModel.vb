' Formula entry dialog that takes its client from the caller, closes when saved, and disposes that
' client once its window closes, so the caller must not use the client afterwards.
Namespace POS.Touch
Public Class FormelEingebenDialogViewModel
    Inherits ViewModelBase

    Public Sub New(ByVal CurrentClient As MIVETIA.POS.Client.POSClientBase)
        MyBase.New()
        SpeichernCommand = New Command(AddressOf Speichern)
        _objClient = CurrentClient
        Titel = "Formel eingeben"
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

    ''' <summary>
    ''' Saving only closes the dialog; this method writes no data.
    ''' </summary>
    Public Sub Speichern()
        Me.Close(False)
    End Sub

    Private Sub FormelEingebenDialogViewModel_WindowClosed(sender As Object, e As EventArgs) Handles MyClass.WindowClosed
        Me.Client.Dispose()
    End Sub

End Class
End Namespace
