' Dialog view model for choosing delivery notes through a receipt-info client. Select-all and
' deselect-all pass True or False to the client's ChangeAuswahlAlle. Saving awaits the client's
' BelegAuswaehlen before closing with False. An error while saving is shown as a message and
' leaves the dialog open.
Namespace POS.Touch
Public Class LieferscheineAuswaehlenViewModel
    Inherits ViewModelBase


    Private _AllesAuswaehlenCommand As Command
    Public Property AllesAuswaehlenCommand() As Command
        Get
            Return _AllesAuswaehlenCommand
        End Get
        Set(ByVal value As Command)
            _AllesAuswaehlenCommand = value
        End Set
    End Property
    Private _AllesAbwaehlenCommand As Command
    Public Property AllesAbwaehlenCommand() As Command
        Get
            Return _AllesAbwaehlenCommand
        End Get
        Set(ByVal value As Command)
            _AllesAbwaehlenCommand = value
        End Set
    End Property
    Private _SpeichernCommand As Command
    Public Property SpeichernCommand() As Command
        Get
            Return _SpeichernCommand
        End Get
        Set(ByVal value As Command)
            _SpeichernCommand = value
        End Set
    End Property

    ''' <summary>
    ''' Set once in the constructor and exposed only through the read-only Client property.
    ''' </summary>
    Private _objClient As MIVETIA.POS.Client.POSBelegInfoClient = Nothing

    Public Sub New(CurrentClient As MIVETIA.POS.Client.POSBelegInfoClient)

        MyBase.New()

        AllesAuswaehlenCommand = New Command(AddressOf AllesAuswaehlenDelegate)
        AllesAbwaehlenCommand = New Command(AddressOf AllesAbwaehlenDelegate)
        SpeichernCommand = New Command(AddressOf Speichern)

        _objClient = CurrentClient


        Titel = "Lieferscheine auswählen"


    End Sub

#Region "Commands"
    Public ReadOnly Property Client As MIVETIA.POS.Client.POSBelegInfoClient
        Get
            Return _objClient
        End Get
    End Property

    ''' <summary>
    ''' Selection state is held by the client, not by this view model, so both commands toggle every
    ''' entry with a single call.
    ''' </summary>
    Private Sub AllesAuswaehlenDelegate()

        Me.Client.ChangeAuswahlAlle(True)

    End Sub
    Private Sub AllesAbwaehlenDelegate()

        Me.Client.ChangeAuswahlAlle(False)

    End Sub

    Private Async Sub Speichern()
        Try

            ' Close runs only after BelegAuswaehlen finishes without error. An exception skips it
            ' and is reported through ShowException.
            Await Client.BelegAuswaehlen

            Me.Close(False)

        Catch ex As Exception
            MIVETIA.Caching.Client.CacheContainer.UIFunctions.ShowException(ex)
        End Try
    End Sub

#End Region

End Class
End Namespace
