' Backs the tablet screen for editing the current position as a whole. The constructor opens one
' edit on AktuellePosition, builds function commands for discount amount, price, text and
' quantity, sets a new placeholder's price to 0 and preselects the line's account. The overridden
' FunktionAusfuehren opens the text or value dialog with PositionsEdit True, so those dialogs work
' inside this edit. Fertig then validates, commits, applies a changed account and may finish a new
' position. Abbrechen cancels the whole edit.
Imports MIVETIA.Caching.Client

Namespace POS.Touch
Public Class TABLETPositionEditViewModel
    Inherits POSViewModelBase

    Public Sub New(ByVal CurrentClient As POS.Client.POSClientBase)
        MyBase.New(CurrentClient)
        Titel = "Edit"
        Me.Client.AktuellePosition.BeginEdit()
        TABLETPositionRabattBetragCommand = CreateFunktionsCommand(FunktionsType.PositionsRabattBetrag, True)
        TABLETPositionPreisCommand = CreateFunktionsCommand(FunktionsType.PreisEingeben, True)
        TABLETPositionTextEingebenCommand = CreateFunktionsCommand(FunktionsType.TextEingeben, True)
        TABLETPositionMengeCommand = CreateFunktionsCommand(FunktionsType.MengeEingeben, True)
        ' A new placeholder's price is reset inside the open edit, before any sub-dialog runs.
        If Me.Client.AktuellePosition.PlatzhalterNeu Then
            Me.Client.AktuellePosition.Preis = 0
        End If
        ' The account choice starts at the line's own account (none when the till offers no accounts).
        Me.Client.SelectedKonto = Me.Client.Konten?.FirstOrDefault(Function(k) k.ID = Me.Client.AktuellePosition.KontoID)
    End Sub

    Public Property FertigCommand() As Command = New Command(AddressOf Fertig)
    Public Property AbbrechenCommand() As Command = New Command(AddressOf Abbrechen)
    Public Property TABLETPositionRabattBetragCommand() As FunktionsCommand
    Public Property TABLETPositionPreisCommand() As FunktionsCommand
    Public Property TABLETPositionTextEingebenCommand() As FunktionsCommand
    Public Property TABLETPositionMengeCommand() As FunktionsCommand


    Public ReadOnly Property ErloesekontoKorrigierbar() As Boolean
        Get
            ' Changing the account is offered exactly when the client's TABLETKontoWaehlen button
            ' is enabled.
            Return Me.Client.GetFunktionsButton(FunktionsType.TABLETKontoWaehlen, True).Enabled
        End Get
    End Property

    Private Sub Fertig()
        Try
            Me.Client.AktuellePosition.ValidateObject()
            If Me.Client.AktuellePosition.EditInProgress Then
                Me.Client.AktuellePosition.EndEdit()
            End If
            ' The account is written only when one is selected and differs from the line's own.
            ' This happens after EndEdit, and KontoGewaehlt is called once per actual change.
            If Me.Client.SelectedKonto IsNot Nothing AndAlso Me.Client.AktuellePosition.KontoID <> Me.Client.SelectedKonto.ID Then
                Me.Client.AktuellePosition.KontoID = Me.Client.SelectedKonto.ID
                Me.Client.KontoGewaehlt(Me.Client.AktuellePosition.KontoID)
            End If
            Me.Client.OnPositionChanged(Me.Client.AktuellePosition)
            ' Only a new placeholder that the client reports as complete is finished. Existing
            ' lines are just re-announced through OnPositionChanged.
            If Me.Client.AktuellePosition.PlatzhalterNeu AndAlso Me.Client.PositionIstVollstaendig() Then
                Me.Client.PositionAbschliessen()
            End If
            Me.Close(False)
        Catch ex As Exception
            CacheContainer.UIFunctions.ShowMessageBoxError(ex.Message)
        End Try
    End Sub

    Private Sub Abbrechen()
        Try
            ' Cancelling rolls back the single edit opened in the constructor, including changes
            ' made in nested dialogs, since those dialogs did not end it.
            If Me.Client.AktuellePosition.EditInProgress Then
                Me.Client.AktuellePosition.CancelEdit()
            End If
            Me.Close(True)
        Catch ex As Exception
            CacheContainer.UIFunctions.ShowMessageBoxError(ex.Message)
        End Try
    End Sub

    Protected Overrides Async Sub FunktionAusfuehren(Of T As IFunktionsButton)(ByVal Funktion As T)
        Try
            ' Receipt-discount, MegaPlus exchange and date-search functions do nothing on this
            ' screen. TextEingeben and the value functions open nested dialogs, and every other
            ' function goes to the base implementation.
            Select Case Funktion.Type
                Case FunktionsType.MegaPlusUmtauschWechselgeld, FunktionsType.MegaPlusUmtauschZahlung
                Case FunktionsType.BelegrabattProzent, FunktionsType.BelegrabattBetrag, FunktionsType.BelegrabattAufheben, FunktionsType.BelegrabattEingeben
                Case FunktionsType.NachDatumSuchen
                Case FunktionsType.TextEingeben
                    MyBase.FunktionAusfuehren(Funktion)
                    Try
                        ' PositionsEdit True tells the text dialog that this screen holds the
                        ' edit, so that dialog neither begins nor ends one.
                        Await DialogWindow.ShowDialogWindow(New TABLETEingabeTextViewModel(Me.Client, True), New TABLETEingabeTextView, False, "TABLETWindowStyle")
                    Catch ex As Exception
                        CacheContainer.UIFunctions.ShowMessageBoxError(ex.Message)
                    End Try
                    ' Exit Sub skips the final base call, which already ran above.
                    Exit Sub
                Case FunktionsType.PreisEingeben, FunktionsType.MengeEingeben, FunktionsType.PositionsRabattBetrag, FunktionsType.PositionsRabattProzent
                    ' Value functions run only when the client allows them; otherwise the button
                    ' does nothing.
                    If Me.Client.FunktionErlaubt(Funktion) Then
                        Try
                            MyBase.FunktionAusfuehren(Funktion)
                            ' The dialog opens at PositionsEbene with PositionsEdit True. On
                            ' cancel it restores the single field by hand, and on Fertig it leaves
                            ' the commit to this screen.
                            Await DialogWindow.ShowDialogWindow(New TABLETEingabeWertViewModel(Me.Client, True, FunktionsButtonEbene.PositionsEbene), New TABLETEingabeWertView, False, "TABLETWindowStyle")
                        Catch ex As Exception
                            CacheContainer.UIFunctions.ShowMessageBoxError(ex.Message)
                        End Try
                    End If
                    Exit Sub
                Case Else
            End Select
            MyBase.FunktionAusfuehren(Funktion)
        Catch ex As Exception
            CacheContainer.UIFunctions.ShowMessageBoxError(ex.Message)
        End Try
    End Sub


End Class
End Namespace
