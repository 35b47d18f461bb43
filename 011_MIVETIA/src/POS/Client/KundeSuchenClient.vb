Namespace POS.Client

    ''' <summary>
    ''' The customer search: filter, hits (at most 100) and moving through them.
    ''' </summary>
    Public Class KundeSuchenClient
        Inherits ClientBase

        ''' <summary>
        ''' Upper bound for one search: 100 hits are accepted, 101 make KundenSucheStarten throw.
        ''' </summary>
        Private Const MaxTreffer As Integer = 100
        Private ReadOnly _objPOSClient As POSClientBase
        Private ReadOnly _objFilter As New FilterKundeSuchen
        ''' <summary>
        ''' Stays Nothing until Kunden is first read, which creates the view source and keeps it
        ''' here; the getter casts it back.
        ''' </summary>
        Private _objKunden As Object

        Public Sub New(POSClient As POSClientBase)
            _objPOSClient = POSClient
        End Sub

        Public ReadOnly Property POSClient As POSClientBase
            Get
                Return _objPOSClient
            End Get
        End Property

        Public ReadOnly Property FilterKundenSuche As FilterKundeSuchen
            Get
                Return _objFilter
            End Get
        End Property

        ''' <summary>
        ''' The hits of the last search.
        ''' </summary>
        Public Property Treffer As IEnumerable(Of IKundeSuchergebnis) = Enumerable.Empty(Of IKundeSuchergebnis)()

        Public ReadOnly Property Kunden As CollectionViewSource(Of IKundeSuchergebnis)
            Get
                ' The first read builds the view source from a copy of the current Treffer. Later
                ' searches swap its Source through KundenAktualisieren instead of making a new
                ' one.
                If _objKunden Is Nothing Then _objKunden = New CollectionViewSource(Of IKundeSuchergebnis) With {.Source = Treffer.ToList()}
                Return CType(_objKunden, CollectionViewSource(Of IKundeSuchergebnis))
            End Get
        End Property

        ''' <summary>
        ''' Searches with the filter; more than 100 hits are refused (narrow the filter).
        ''' </summary>
        Public Async Function KundenSucheStarten() As Task
            IsBusy = True
            Try
                Dim Daten = Await _objPOSClient.DataServiceClient.KundenSucheStarten(_objFilter)
                ' A result without a hit list counts as zero hits, so Treffer becomes empty rather
                ' than Nothing.
                Dim Liste = If(Daten.KundeSuchergebnis, Enumerable.Empty(Of IKundeSuchergebnis)()).ToList()
                ' The check runs before Treffer is assigned, so a refused search keeps the
                ' previous hits. IsBusy is still reset by the Finally block.
                If Liste.Count > MaxTreffer Then
                    Throw New MIVETIAException($"Zu viele Treffer ({Liste.Count}). Bitte die Suche einschränken.")
                End If
                Treffer = Liste
                ' Before Kunden has been read there is no view source to update. The first read
                ' will then build it from the new Treffer.
                If _objKunden IsNot Nothing Then KundenAktualisieren()
                OnPropertyChanged(NameOf(Kunden))
            Finally
                IsBusy = False
            End Try
        End Function

        ''' <summary>
        ''' Kept apart: the view is WPF, the search is not.
        ''' </summary>
        Private Sub KundenAktualisieren()
            Kunden.Source = Treffer
        End Sub

        Public Sub Move_Up_SelectedKunde()
            Kunden.View.MoveCurrentToPrevious()
            ' Moving back from the first hit leaves the position before the first item, and this
            ' line pulls it back. Example with 3 hits: 0 goes to -1, then back to 0.
            If Kunden.View.IsCurrentBeforeFirst Then Kunden.View.MoveCurrentToFirst()
        End Sub

        Public Sub Move_Down_SelectedKunde()
            Kunden.View.MoveCurrentToNext()
            ' The same guard at the other end: with 3 hits, moving on from index 2 goes past the
            ' end and returns to 2.
            If Kunden.View.IsCurrentAfterLast Then Kunden.View.MoveCurrentToLast()
        End Sub

    End Class

End Namespace
