' Dialog view model for entering a new customer. It shows an on-screen keyboard tied to the search
' client's POS client and closes with one of two flag values. Abbrechen closes with True and
' Speichern with False, so the opener can tell them apart only by that argument. Neither command
' writes any data itself.
Imports MIVETIA.POS.Client

Namespace POS.Touch
Public Class KontaktViewModel
    Inherits ViewModelBase

    Public Sub New(KundeSuchenClient As KundeSuchenClient)

        AbbrechenCommand = New Command(AddressOf Abbrechen)
        SpeichernCommand = New Command(AddressOf Speichern)

        Me.Titel = "Neuer Kunde"
        Me.KundeSuchenClient = KundeSuchenClient
        ' The keyboard is built from KundeSuchenClient.POSClient, so passing Nothing as the search
        ' client throws a NullReferenceException in the constructor.
        KeyboardBereich = New KeyboardDialogViewModel(KundeSuchenClient.POSClient)

    End Sub

#Region "Commands"

    Private _KeyboardBereich As KeyboardDialogViewModel
    Public Property KeyboardBereich() As KeyboardDialogViewModel
        Get
            Return _KeyboardBereich
        End Get
        Set(ByVal value As KeyboardDialogViewModel)
            _KeyboardBereich = value
        End Set
    End Property
    Private _KundeSuchenClient As KundeSuchenClient
    Public Property KundeSuchenClient() As KundeSuchenClient
        Get
            Return _KundeSuchenClient
        End Get
        Set(ByVal value As KundeSuchenClient)
            _KundeSuchenClient = value
        End Set
    End Property

    Private _AbbrechenCommand As Command
    Public Property AbbrechenCommand() As Command
        Get
            Return _AbbrechenCommand
        End Get
        Set(ByVal value As Command)
            _AbbrechenCommand = value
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
#End Region

#Region "Functions"

    ''' <summary>
    ''' Any exception from Close is shown to the user instead of escaping from the command.
    ''' </summary>
    Private Sub Abbrechen()
        Try

            Me.Close(True)

        Catch ex As Exception
            MIVETIA.Caching.Client.CacheContainer.UIFunctions.ShowException(ex)
        End Try
    End Sub

    Private Sub Speichern()
        Try

            ' This method only closes the dialog. Any saving is left to whoever handles the close.
            Me.Close(False)

        Catch ex As Exception
            MIVETIA.Caching.Client.CacheContainer.UIFunctions.ShowException(ex)
        End Try
    End Sub

#End Region

End Class
End Namespace
