' Tablet screen for the Umparken step of Client.ParkFunktion. Paging commands page its table-area
' and table viewers, and a selection sets UmparkenSelectedBon. Bestaetigen completes with
' UmparkenFertigstellen(True), while Abbrechen goes back with UmparkenZurueck.
Imports MIVETIA.Caching.Client

Namespace POS.Touch
    Public Class TABLETUmparkenViewModel
        Inherits POSViewModelBase


        Public Sub New(CurrentClient As MIVETIA.POS.Client.POSClientBase)
            MyBase.New(CurrentClient)
        End Sub


        Public Property AbbrechenCommand As New Command(AddressOf Abbrechen)
        Public Property BestaetigenCommand As New Command(AddressOf Bestaetigen)
        ''' <summary>
        ''' Takes Object because both table buttons and parked receipts reach it. Values of any
        ''' other type change nothing.
        ''' </summary>
        Public Property BonAuswahlCommand As New Command(Of Object)(AddressOf GeparkterBonGewaehlt)
        Public Property TischBereichViewerNextPageCommand As New Command(AddressOf TischBereichViewerNextPage)
        Public Property TischBereichViewerPreviousPageCommand As New Command(AddressOf TischBereichViewerPreviousPag)
        Public Property TischeViewerNextPageCommand As New Command(AddressOf TischeViewerNextPage)
        Public Property TischeViewerPreviousPageCommand As New Command(AddressOf TischeViewerPreviousPage)
        Private Sub TischBereichViewerNextPage()
            Me.Client.ParkFunktion.TabletUmparkenTischBereicheViewer.NextPage()
        End Sub
        Private Sub TischBereichViewerPreviousPag()
            Me.Client.ParkFunktion.TabletUmparkenTischBereicheViewer.PreviousPage()
        End Sub
        Private Sub TischeViewerNextPage()
            Me.Client.ParkFunktion.UmparkenTischeViewer.NextPage()
        End Sub
        Private Sub TischeViewerPreviousPage()
            Me.Client.ParkFunktion.UmparkenTischeViewer.PreviousPage()
        End Sub

        Private Sub Bestaetigen()
            Try
                ' Any exception from completing is shown, and the screen remains as it is.
                Me.Client.ParkFunktion.UmparkenFertigstellen(True)

            Catch ex As Exception

                CacheContainer.UIFunctions.ShowException(ex)
            End Try

        End Sub

        Private Sub Abbrechen()

            Me.Client.ParkFunktion.UmparkenZurueck()
        End Sub

        Public Shared Sub Anzeigen()
            If Not TABLETMainViewModel.Current.SelectViewModel(GetType(TABLETUmparkenViewModel)) Then
                TABLETMainViewModel.Current.ActiveViewModel = New TABLETUmparkenViewModel(TABLETMainViewModel.Current.Client)
            End If
        End Sub

        Private Async Sub GeparkterBonGewaehlt(value As Object)
            ' ITisch is tested first, so a table contributes its GeparkterBon. An object
            ' implementing both interfaces is handled as a table.
            If GetType(ITisch).IsAssignableFrom(value.GetType()) Then 'Tischbutton bzw. Bon gewählt
                Dim objTisch As ITisch = value

                Me.Client.ParkFunktion.UmparkenSelectedBon = objTisch.GeparkterBon

            ElseIf GetType(IGeparkterBon).IsAssignableFrom(value.GetType()) Then 'Bon gewählt

                Dim objBon As IGeparkterBon = value
                Me.Client.ParkFunktion.UmparkenSelectedBon = objBon
                ' For a receipt flagged NeuerBon, a dialog with
                ' TABLETBezeichnungGeparktenBonViewModel is awaited after the selection has
                ' already been set.
                If objBon.NeuerBon Then
                    Await DialogWindow.ShowDialogWindow(New TABLETBezeichnungGeparktenBonViewModel(Me.Client, objBon), New TABLETBezeichnungGeparktenBonView)
                End If

            End If
        End Sub


    End Class
End Namespace
