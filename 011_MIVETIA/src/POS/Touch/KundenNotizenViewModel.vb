' Dialog view model for adding a note to the current customer, run as an edit transaction on
' Client.Kunde. Construction loads the notes if they are missing and then calls BeginEdit. Saving
' awaits KundenNotizenSpeichern, commits with EndEdit and closes, while closing with an edit still
' open calls CancelEdit. Client.Kunde must be set before the dialog is created.
Imports  System.ComponentModel

Namespace POS.Touch
Public Class KundenNotizenViewModel
    Inherits ViewModelBase

    Private _objClient As MIVETIA.POS.Client.POSClientBase = Nothing

    Public Sub New(CurrentClient As MIVETIA.POS.Client.POSClientBase)

        MyBase.New()

        NotizSpeichernCommand = New Command(AddressOf NotizSpeichernDelegate)

        _objClient = CurrentClient

        Titel = "Kundennotiz hinzufügen"

        Initialize()


    End Sub

#Region "Properties"
    Private _NotizSpeichernCommand As Command
    Public Property NotizSpeichernCommand() As Command
        Get
            Return _NotizSpeichernCommand
        End Get
        Set(ByVal value As Command)
            _NotizSpeichernCommand = value
        End Set
    End Property
    Private _KeyboardBereich As KeyboardDialogViewModel
    Public Property KeyboardBereich() As KeyboardDialogViewModel
        Get
            Return _KeyboardBereich
        End Get
        Set(ByVal value As KeyboardDialogViewModel)
            _KeyboardBereich = value
        End Set
    End Property
#End Region

    Public ReadOnly Property Client As MIVETIA.POS.Client.POSClientBase
        Get
            Return _objClient
        End Get
    End Property

    Private Sub KundenNotizenViewModel_Closing() Handles Me.Closing

        ' Speichern calls EndEdit before Close, so this rolls back only when the dialog closes
        ' without a successful save.
        If Me.Client.Kunde.EditInProgress Then Me.Client.Kunde.CancelEdit()

    End Sub

    ''' <summary>
    ''' This Async Sub is started from the constructor, so the constructor returns before the notes
    ''' load and BeginEdit runs after the await. If loading fails, the error is shown and editing
    ''' still begins.
    ''' </summary>
    Private Async Sub Initialize()

        Me.KeyboardBereich = New KeyboardDialogViewModel(Me.Client)

        ' Notes are fetched only when Notizen is Nothing. A loaded but empty list is not fetched
        ' again.
        If Me.Client.Kunde.Notizen Is Nothing Then
            Try

                Await Me.Client.GetKundenNotizen

            Catch ex As Exception
                MIVETIA.Caching.Client.CacheContainer.UIFunctions.ShowException(ex)
            End Try
        End If

        'Edit
        Me.Client.Kunde.BeginEdit()

    End Sub

#Region "Commands"

    ''' <summary>
    ''' If saving throws, EndEdit and Close are skipped, so the edit stays open and the dialog
    ''' remains for another try.
    ''' </summary>
    Private Async Sub NotizSpeichernDelegate()
        Try

            Await Me.Client.KundenNotizenSpeichern
            Me.Client.Kunde.EndEdit()

            Me.Close(False)

        Catch ex As Exception
            MIVETIA.Caching.Client.CacheContainer.UIFunctions.ShowException(ex)
        End Try
    End Sub

#End Region


End Class
End Namespace
