' Drives the tablet customer search. A KundeSuchenClient runs the search and holds the Kunden
' list, and the screen either puts the current customer on the POS client or cancels. Both paths
' end on the TABLETFertigstellenViewModel screen. The shared flag set by Anzeigen records whether
' the screen came from document-type selection, which decides what cancelling undoes.
Imports MIVETIA.POS.Client
Imports MIVETIA.Caching.Client
Imports System.Windows.Input

Namespace POS.Touch
Public Class TABLETKontaktSucheViewModel
    Inherits ViewModelBase

#Region "Felder"
        Private _AuswaehlenCommand As Command
        Private _AbbrechenCommand As Command
        Private _AktualisierenCommand As Command
        Private _TabletKeyboardBereich As TabletKeyboardViewModel

    Private _objClient As KundeSuchenClient = Nothing

    ''' <summary>
    ''' Shared, so the last Anzeigen call wins, even when an existing instance is reselected instead
    ''' of created.
    ''' </summary>
    Private Shared _booAufrufBelegArtAuswahl As Boolean = False

#End Region

#Region "Konstruktor"
    ''' <summary>
    ''' Private, so instances come only from Anzeigen. The keyboard is built from the main POS
    ''' client, not from the search client passed in.
    ''' </summary>
    Private Sub New(CurrentClient As KundeSuchenClient)


        AuswaehlenCommand = New Command(AddressOf KontaktAuswaehlen)
        AbbrechenCommand = New Command(AddressOf Abbrechen)
        AktualisierenCommand = New Command(AddressOf Aktualisieren)

        _objClient = CurrentClient

        TabletKeyboardBereich = New TabletKeyboardViewModel(TABLETMainViewModel.Current.Client)
    End Sub
#End Region

#Region "Properties"
        Public Property AuswaehlenCommand As Command
            Get
                Return _AuswaehlenCommand
            End Get
            Set(value As Command)
                _AuswaehlenCommand = value
            End Set
        End Property
        Public Property AbbrechenCommand As Command
            Get
                Return _AbbrechenCommand
            End Get
            Set(value As Command)
                _AbbrechenCommand = value
            End Set
        End Property
        Public Property AktualisierenCommand As Command
            Get
                Return _AktualisierenCommand
            End Get
            Set(value As Command)
                _AktualisierenCommand = value
            End Set
        End Property
        Public Property TabletKeyboardBereich As TabletKeyboardViewModel
            Get
                Return _TabletKeyboardBereich
            End Get
            Set(value As TabletKeyboardViewModel)
                _TabletKeyboardBereich = value
            End Set
        End Property

    Public ReadOnly Property Client As KundeSuchenClient
        Get
            Return _objClient
        End Get
    End Property

#End Region

#Region "Methoden"

    Private Sub Abbrechen()
        ' A document type that needs a customer is taken back when the screen was opened from
        ' document-type selection and no customer is set yet.
        If _booAufrufBelegArtAuswahl = True AndAlso Me.Client.POSClient.Kunde Is Nothing Then
            Me.Client.POSClient.SelectedBelegArt_AbschlussAuswahl = Nothing
        End If


        TABLETFertigstellenViewModel.Anzeigen()
    End Sub

    Public Sub KontaktAuswaehlen()

        ' Does nothing when Kunden.CurrentItem is not set. The Enter path only calls this when it is.
        ' Customers with a delivery block are refused and the screen stays open.
        If Me.Client.Kunden.CurrentItem Is Nothing Then
            Return
        End If

        If Me.Client.Kunden.CurrentItem.Liefersperre = True Then
            CacheContainer.UIFunctions.ShowMessageBoxError("ACHTUNG: Liefersperre!")
            Return
        End If

        Me.Client.POSClient.KundeAuswaehlen(Me.Client.Kunden.CurrentItem, False)


        TABLETFertigstellenViewModel.Anzeigen()
    End Sub

    ''' <summary>
    ''' Enter selects the current customer if there is one, otherwise it searches. Since a search
    ''' with hits makes the first one current, a first Enter searches and a later Enter takes the
    ''' first hit.
    ''' </summary>
    Public Sub KeyDown_Delegate(sender As Object, e As System.Windows.Input.KeyEventArgs)
        Select Case e.Key
            Case Key.Enter
                If Me.Client.Kunden.CurrentItem IsNot Nothing Then
                    KontaktAuswaehlen()

                Else
                    Aktualisieren()

                End If

        End Select

    End Sub

    ''' <summary>
    ''' An Async Sub is not awaited by its callers, so exceptions are caught and shown here instead
    ''' of escaping. With zero hits no item is moved to, so Enter keeps searching.
    ''' </summary>
    Private Async Sub Aktualisieren()
            Try
                Await Me.Client.KundenSucheStarten

                If Client.Kunden.Count > 0 Then
                    Me.Client.Kunden.View.MoveCurrentToFirst()
                End If


            Catch ex As Exception
                CacheContainer.UIFunctions.ShowException(ex)
            End Try
        End Sub

#End Region

#Region "Shared Methoden"

    ''' <summary>
    ''' When SelectViewModel returns False, a new instance is created with a fresh search client
    ''' from the main POS client.
    ''' </summary>
    Public Shared Sub Anzeigen(AufrufBelegArtAuswahl As Boolean)
        _booAufrufBelegArtAuswahl = AufrufBelegArtAuswahl

        If TABLETMainViewModel.Current.SelectViewModel(GetType(TABLETKontaktSucheViewModel)) = False Then
            TABLETMainViewModel.Current.ActiveViewModel = New TABLETKontaktSucheViewModel(TABLETMainViewModel.Current.Client.CreateKundeSuchenClient)
        End If
    End Sub

#End Region

End Class
End Namespace
