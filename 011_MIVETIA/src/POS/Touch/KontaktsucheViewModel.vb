' Drives the customer search dialog over a KundeSuchenClient. Commands and keys start a search,
' pick the highlighted customer, create a contact, switch to a walk-in customer or toggle the
' seller's notepad setting. Toggling the notepad opens an edit on the seller settings. Picking a
' customer saves and ends that edit when there are changes. Closing the window cancels any edit
' still open, so an unsaved toggle is dropped, and then disposes the client, so the client must
' not be used after closing.
Imports MIVETIA.POS.Data
Imports System.Windows.Controls
Imports C1.WPF
Imports System.Windows.Input
Imports System.ComponentModel
Imports System.Drawing
Imports MIVETIA.POS.Client
Imports MIVETIA.Caching.Client.CacheContainer

Namespace POS.Touch


Public Class KontaktsucheViewModel
    Inherits ViewModelBase

#Region "Lokale Variablen"

#End Region

#Region "Constructor"


    Public Sub New(CurrentClient As MIVETIA.POS.Client.KundeSuchenClient)
        _objClient = CurrentClient
        Titel = "Kontaktsuche"

        LaufkundschaftCommand = New Command(AddressOf LaufkundschaftDelegate)
        AktualisierenCommand = New Command(AddressOf Aktualisieren)
        AuswaehlenCommand = New Command(AddressOf Auswaehlen)
        NeuerKundeCommand = New Command(AddressOf NeuerKunde)
        EinstellungNotizCommand = New Command(AddressOf EinstellungNotiz)

        ' The keyboard area is bound to the underlying POS client, not to the search client.
        KeyboardBereich = New KeyboardDialogViewModel(Client.POSClient)
    End Sub

#End Region

#Region "Properties"

    Public Property LaufkundschaftCommand As Command

    Public Property AktualisierenCommand As Command

    Public Property AuswaehlenCommand As Command

    Public Property KeyboardBereich As KeyboardDialogViewModel

    Public Property NeuerKundeCommand As Command

    Public Property EinstellungNotizCommand As Command


#End Region

#Region "Methoden"

    Private _objClient As MIVETIA.POS.Client.KundeSuchenClient = Nothing

    Public ReadOnly Property Client As MIVETIA.POS.Client.KundeSuchenClient
        Get
            Return _objClient
        End Get
    End Property

    ''' <summary>
    ''' BeginEdit runs only when no edit is open, so repeated toggles flip the value inside one edit
    ''' session.
    ''' </summary>
    Private Sub EinstellungNotiz()
        If Not Client.POSClient.Verkaeufer.Einstellungen.EditInProgress = True Then
            Client.POSClient.Verkaeufer.Einstellungen.BeginEdit()
        End If
        Client.POSClient.Verkaeufer.Einstellungen.NotizblockEinblenden = Not Client.POSClient.Verkaeufer.Einstellungen.NotizblockEinblenden
    End Sub

    ''' <summary>
    ''' Cancelling here discards a toggled notepad setting that was never saved by a customer pick.
    ''' </summary>
    Private Sub KontaktsucheViewModel_WindowClosed(sender As Object, e As EventArgs) Handles Me.WindowClosed
        If Client.POSClient.Verkaeufer.Einstellungen.EditInProgress = True Then Client.POSClient.Verkaeufer.Einstellungen.CancelEdit()

        Me.Client.Dispose()
    End Sub

    ''' <summary>
    ''' Enter picks the highlighted customer when there is one and otherwise runs a search, so one
    ''' key both searches and selects.
    ''' </summary>
    Public Sub KeyDown_Delegate(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)

        Select Case e.Key
            Case Key.Escape
                Close(False)

            Case Key.Enter
                If Not Client.Kunden.CurrentItem Is Nothing Then
                    Auswaehlen()
                Else
                    Aktualisieren()
                End If

            Case Key.Down
                Client.Move_Down_SelectedKunde()

            Case Key.Up
                Client.Move_Up_SelectedKunde()

        End Select
    End Sub

    ''' <summary>
    ''' The dialog result is not used, and any exception is only shown to the user.
    ''' </summary>
    Private Async Sub NeuerKunde()
        Try
            If Await DialogWindow.ShowDialogWindow(New KontaktViewModel(Client), New KontaktView) Then

            End If

        Catch ex As Exception
            UIFunctions.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The search is awaited before the filter is touched.
    ''' </summary>
    Private Async Sub Aktualisieren()
        Try
            Await Client.KundenSucheStarten

            ' A number starting with "$", such as "$123", is used for this search and then
            ' cleared, so it does not remain in the filter.
            If Not Client.FilterKundenSuche.Nummer Is Nothing AndAlso Client.FilterKundenSuche.Nummer.StartsWith("$") Then
                Client.FilterKundenSuche.Nummer = String.Empty
            End If

            ' Highlighting the first hit lets a following Enter pick it straight away.
            If Client.Kunden.Count > 0 Then
                Client.Kunden.View.MoveCurrentToFirst()
            End If
        Catch ex As Exception
            UIFunctions.ShowException(ex)
        End Try
    End Sub

    Private Async Sub LaufkundschaftDelegate()
        Try
            ' The search dialog closes only when the walk-in dialog returns True.
            If Await DialogWindow.ShowDialogWindow(New LaufkundschaftViewModel(Client.POSClient), New LaufkundschaftView) Then
                Me.Close(False)
            End If
        Catch ex As Exception
            UIFunctions.ShowException(ex)
        End Try
    End Sub

    Public Async Sub Auswaehlen()
        Try
            ' Without a highlighted customer nothing is selected.
            If Client.Kunden.CurrentItem Is Nothing Then Exit Sub
            ' A customer with a delivery block is refused with a message and the search dialog
            ' stays open.
            If Not Client.Kunden.CurrentItem.Liefersperre Then
                Client.POSClient.KundeAuswaehlen(Client.Kunden.CurrentItem, False)
            Else
                UIFunctions.ShowMessageBoxError("ACHTUNG: Liefersperre!")
                Exit Sub
            End If

            Try
                'Ist NotizblockEinblenden geändert ?
                'Ja-> Verkäufer absichern
                If Client.POSClient.Verkaeufer.Einstellungen.HasChanges Then
                    ' EndEdit is reached only after the save succeeds; if the save throws, the
                    ' catch cancels the edit instead.
                    Await Client.POSClient.EinstellungNotizblockAufrufSpeichern()
                    Client.POSClient.Verkaeufer.Einstellungen.EndEdit()
                End If


                If Client.POSClient.Verkaeufer.Einstellungen.NotizblockEinblenden = True Then
                    ' The notes dialog for the chosen customer opens only when the seller setting
                    ' asks for it, and its result is not used.
                    If Await DialogWindow.ShowDialogWindow(New KundenNotizenViewModel(Client.POSClient), New KundenNotizenView(), True) Then

                    End If
                End If
            Catch ex As Exception
                UIFunctions.ShowException(ex)
                Client.POSClient.Verkaeufer.Einstellungen.CancelEdit()
            End Try

            Close(False)
        Catch ex As Exception
            UIFunctions.ShowException(ex)
        End Try
    End Sub


#End Region
End Class
End Namespace
