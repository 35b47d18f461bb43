' Dialog over a POSBelegInfoClient for a previously issued receipt, offering reprint, selection or
' cancellation. Each action closes the dialog once its client call is done. The Closed handler
' then disposes the client. Cancellation first opens the reason dialog with the same client
' instance and waits for it before closing.
Imports MIVETIA.Caching.Client
Namespace POS.Touch
Public Class BonWiederholenViewModel
    Inherits ViewModelBase


#Region "private Members"
    Private _objClient As MIVETIA.POS.Client.POSBelegInfoClient = Nothing
#End Region

    Public Sub New(CurrentClient As MIVETIA.POS.Client.POSBelegInfoClient)
        MyBase.New()
        _objClient = CurrentClient
        Me.Titel = "Bon wiederholen"
    End Sub

    Public ReadOnly Property Client As MIVETIA.POS.Client.POSBelegInfoClient
        Get
            Return _objClient
        End Get
    End Property

    Public Property StornierenCommand As New Command(AddressOf Stornieren)
    Public Property SpeichernCommand As New Command(AddressOf Auswaehlen)
    Public Property LoeschenCommand As Command
    Public Property NachdruckCommand As New Command(AddressOf BelegNachdruck)


    ''' <summary>
    ''' BelegNachdruck is called without Await, and the dialog closes as soon as the call returns.
    ''' </summary>
    Private Sub BelegNachdruck()
        Me.Client.BelegNachdruck()
        Me.Close(False)
    End Sub


    ''' <summary>
    ''' Disposes the shared client. Stornieren awaits the nested reason dialog before it calls
    ''' Close, so that dialog can still use the client.
    ''' </summary>
    Private Sub BonWiederholenViewModel_Closed(sender As Object, e As System.EventArgs) Handles MyBase.Closed
        Client.Dispose()
    End Sub

    ''' <summary>
    ''' Closes only if BelegAuswaehlen completes without throwing. Otherwise the error is shown and
    ''' the dialog stays open.
    ''' </summary>
    Public Async Sub Auswaehlen()
        Try
            Await Me.Client.BelegAuswaehlen
            Me.Close(False)
        Catch ex As Exception
            CacheContainer.UIFunctions.ShowException(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Refuses receipts that are already cancelled, and cancellation receipts themselves, before
    ''' the reason dialog opens. After that dialog returns, this one closes whether or not the
    ''' cancellation was confirmed.
    ''' </summary>
    Private Async Sub Stornieren()
        Dim objClient As POS.Client.POSBelegInfoClient = Me.Client

        If objClient.SelectedBeleg.BereitsStorniert Then
            CacheContainer.UIFunctions.ShowMessageBoxError("Barverkauf wurde bereits storniert!")
            Exit Sub
        End If
        If objClient.SelectedBeleg.IstStornoBeleg Then
            CacheContainer.UIFunctions.ShowMessageBoxError("Ein Storno-Beleg (Gutschrift) kann nicht storniert werden!")
            Exit Sub
        End If

        Try
            Await DialogWindow.ShowDialogWindow(New BonStornoNotizViewModel(objClient), New BonStornoNotizView())
            Me.Close(False)
        Catch ex As Exception
            CacheContainer.UIFunctions.ShowException(ex)
        End Try

    End Sub

End Class
End Namespace
