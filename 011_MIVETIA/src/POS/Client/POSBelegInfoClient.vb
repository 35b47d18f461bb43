' Drives a POS document lookup view. It loads IPOSBelegInfo items from the POS client into an
' observable list, filtered by Lieferscheine, the current Kunde, Datum and SelectedBelegartInfo.
' Changing the date or the category starts a reload that is not awaited, and a version counter
' throws away results from loads that have been superseded. Handlers are attached to each loaded
' item's AuswahlChanged so that the view re-reads AuswahlEnabled. The reprint, cancel, repeat and
' settle actions pass the work to POSClientBase and show any errors through
' CacheContainer.UIFunctions.
Imports MIVETIA.Caching.Client
Imports MIVETIA.POS.Touch
Imports MIVETIA.POS.Server

Namespace POS.Client

    Public Class POSBelegInfoClient
        Inherits ClientBase


        Private _objPOSClient As POSClientBase = Nothing
        ''' <summary>
        ''' Defaults to Barverkaeufe. Assigning the field directly, as here, does not trigger a
        ''' reload; only the property setter does.
        ''' </summary>
        Private _objSelectedBelegartInfo As BelegartInfo = BelegartInfo.Barverkaeufe
        ''' <summary>
        ''' Set from POSClient.Tagesdatum in the constructor. RefreshBelefInfo refuses any date
        ''' later than Tagesdatum.
        ''' </summary>
        Private _datDatum As Date 'Datum für Belegnachdruck 2.0
        Private _objSelectedBeleg As IPOSBelegInfo = Nothing
        Private _objBelege As New ObjectModel.ObservableCollection(Of IPOSBelegInfo)
        ''' <summary>
        ''' Belege hands out this read-only wrapper, so only this class changes the list. Adds and
        ''' clears on _objBelege still reach listeners through the wrapper.
        ''' </summary>
        Private _objBelegeReadonly As New ObjectModel.ReadOnlyObservableCollection(Of IPOSBelegInfo)(_objBelege)
        ''' <summary>
        ''' Each RefreshBelefInfo increments this counter. A load keeps the value it saw before its
        ''' await and drops its results if the counter has moved since.
        ''' </summary>
        Private _intRefreshVersion As Integer = 0
        Private Property Lieferscheine As Boolean

        ''' <summary>
        ''' The constructor loads nothing. Initialize must be awaited to fill Belege the first time.
        ''' </summary>
        Public Sub New(ByVal POSClient As POSClientBase, Lieferscheine As Boolean)
            Me._objPOSClient = POSClient
            Me.Lieferscheine = Lieferscheine
            Me._datDatum = POSClient.Tagesdatum
        End Sub

        Public ReadOnly Property AuswahlEnabled As Boolean
            Get
                ' True as soon as one loaded item has Auswahl set. OnAuswahlChanged raises the
                ' change notification for this property.
                Return Belege.Where(Function(b) b.Auswahl).Count > 0
            End Get
        End Property

        Public ReadOnly Property POSClient As POSClientBase
            Get
                Return _objPOSClient
            End Get
        End Property
        Public Property SelectedBelegartInfo As BelegartInfo
            Get
                Return _objSelectedBelegartInfo
            End Get
            Set(ByVal value As BelegartInfo)
                ' Reloads only when the value actually changes. RefreshBelefInfo runs until its
                ' first await, so the list is already cleared when these notifications fire, but
                ' it is refilled later.
                If SetProperty(_objSelectedBelegartInfo, value) Then
                    RefreshBelefInfo()
                    OnPropertyChanged("BelegNachdruckVisible")
                    OnPropertyChanged("StornoVisible")
                End If
            End Set
        End Property

        Public Property Datum As Date
            Get
                Return (_datDatum)
            End Get
            Set(ByVal value As Date)
                If SetProperty(_datDatum, value) Then
                    RefreshBelefInfo()
                    OnPropertyChanged("BelegNachdruckVisible")
                End If
            End Set
        End Property

        Public Property SelectedBeleg As IPOSBelegInfo
            Get
                Return (_objSelectedBeleg)
            End Get
            Set(ByVal value As IPOSBelegInfo)
                SetProperty(_objSelectedBeleg, value)
                ' Raised even when SetProperty reports no change, because StornoEnabled depends on
                ' the selection.
                OnPropertyChanged("StornoEnabled")
            End Set
        End Property

        ''' <summary>
        ''' True only for SonstigeEinnahmenAusgaben, and then only if Datum is before Tagesdatum or
        ''' the day is closed. For example, that category with Datum equal to Tagesdatum on an open
        ''' day gives False.
        ''' </summary>
        Public ReadOnly Property BelegNachdruckVisible As Boolean
            Get
                'Belegnachdruck innerhalb des OSK
                If (SelectedBelegartInfo = BelegartInfo.SonstigeEinnahmenAusgaben AndAlso Me.Datum < Me.POSClient.Tagesdatum) _
                    Or (SelectedBelegartInfo = BelegartInfo.SonstigeEinnahmenAusgaben And POSClient.TagAbgeschlossen) Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property


        Public ReadOnly Property StornoVisible() As Boolean
            Get
                If SelectedBelegartInfo = BelegartInfo.SonstigeEinnahmenAusgaben Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property

        Public ReadOnly Property Belege As ObjectModel.ReadOnlyObservableCollection(Of IPOSBelegInfo)
            Get
                Return _objBelegeReadonly
            End Get
        End Property

        Public Property StornoNotiz As String
            Get
                ' No backing field. The note is read from and written to the POS client's current
                ' Beleg.
                Return POSClient.Beleg.StornoInfo
            End Get
            Set(ByVal value As String)
                SetProperty(POSClient.Beleg.StornoInfo, value)
            End Set
        End Property

        Public ReadOnly Property StornoEnabled As Boolean
            Get
                ' Cancelling needs an open day and a selected item.
                If POSClient.TagAbgeschlossen = False AndAlso Not SelectedBeleg Is Nothing Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Private Sub OnAuswahlChanged(sender As Object, e As EventArgs)
            OnPropertyChanged("AuswahlEnabled")
        End Sub

        Public Sub BelegNachdruck()   'Wiederholt den Beleg mit SelectedBeleg.BelegID
            ' Expects SelectedBeleg to be set. For a KundengeldAuszahlung the user is asked
            ' whether to print a copy; answering No leaves AusdruckAlsKopie as it was.
            If SelectedBeleg.Kennzeichen = MIVETIA.POS.Touch.POSBelegKennzeichen.KundengeldAuszahlung AndAlso CacheContainer.UIFunctions.ShowMessageBoxYesNo("Soll der Bon als Kopie gedruckt werden?") Then
                _objPOSClient.Beleg.AusdruckAlsKopie = True
            End If

            'Belegnachdruck-Touchscreen 2.0
            _objPOSClient.BelegNachdruck(SelectedBeleg)
        End Sub

        Public Sub ChangeAuswahlAlle(ByVal Value As Boolean)
            ' Each assignment raises AuswahlChanged on the item, which in turn re-notifies
            ' AuswahlEnabled.
            For Each item In Belege
                item.Auswahl = Value
            Next
        End Sub

        Public Async Function Initialize() As Task
            Try
                ' Thrown inside the Try block, so IsBusy is reset and the exception is rethrown to
                ' the caller.
                If Me.Lieferscheine AndAlso Me.POSClient.Kunde Is Nothing Then
                    Throw New MIVETIAException("Es wurde kein Kunde ausgewählt.")
                End If

                IsBusy = True
                ' Initialize does not increment the counter and does not clear the list. If a
                ' refresh starts during the await, this load drops its results and leaves IsBusy
                ' to that refresh.
                Dim intVersion As Integer = _intRefreshVersion
                Dim objBelege = Await Me.POSClient.GetPOSBelegInfo(Me.Lieferscheine, Me.POSClient.Kunde, Datum, SelectedBelegartInfo)
                If intVersion <> _intRefreshVersion Then Exit Function
                For Each beleg In objBelege
                    _objBelege.Add(beleg)
                    AddHandler beleg.AuswahlChanged, AddressOf OnAuswahlChanged
                Next
                IsBusy = False
            Catch ex As Exception
                IsBusy = False
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Async Sub: the property setters start this without waiting, so the list fills after the
        ''' setter returns; errors are shown rather than thrown.
        ''' </summary>
        Public Async Sub RefreshBelefInfo()

            ' A future date is rejected before anything is cleared. The property keeps the new
            ' date while the list still shows the old results.
            If Datum > Me.POSClient.Tagesdatum Then
                CacheContainer.UIFunctions.ShowMessageBoxError("Datum ungültig.")
                Exit Sub
            End If

            ' The version is incremented before the await, so any load still in flight sees the
            ' change and skips its results.
            _intRefreshVersion += 1
            Dim intVersion As Integer = _intRefreshVersion
            Me.SelectedBeleg = Nothing
            For Each b In Me.Belege
                ' Handlers are detached before Clear so that the discarded items no longer notify
                ' this instance.
                RemoveHandler b.AuswahlChanged, AddressOf OnAuswahlChanged
            Next
            _objBelege.Clear()

            Try

                IsBusy = True
                Dim objBelege = Await POSClient.GetPOSBelegInfo(Lieferscheine, POSClient.Kunde, Datum, SelectedBelegartInfo)
                If intVersion <> _intRefreshVersion Then Exit Sub
                For Each beleg In objBelege
                    _objBelege.Add(beleg)
                    AddHandler beleg.AuswahlChanged, AddressOf OnAuswahlChanged
                Next
                IsBusy = False
                OnPropertyChanged("Belege")
            Catch ex As Exception
                ' A failure from a superseded load is ignored. The newer load controls IsBusy and
                ' error display.
                If intVersion <> _intRefreshVersion Then Exit Sub
                IsBusy = False
                CacheContainer.UIFunctions.ShowException(ex)
            End Try

        End Sub

        Public Async Function BelegStornieren() As Task

            Try
                ' Errors are shown, not rethrown. The list is not reloaded after a cancellation.
                Await _objPOSClient.BelegStornieren(SelectedBeleg.BelegID)
            Catch ex As Exception
                CacheContainer.UIFunctions.ShowException(ex)
            End Try

        End Function

        Public Async Function BelegAuswaehlen() As Task

            If Lieferscheine Then
                ' This query is lazy. Count runs it once, and LieferscheineAbrechnen enumerates it
                ' again over the current Auswahl flags.
                Dim BelegIDs As IEnumerable(Of Long) = Belege.Where(Function(b) b.Auswahl = True).Select(Function(b) b.BelegID)
                If BelegIDs.Count > 0 Then
                    Try
                        Await _objPOSClient.LieferscheineAbrechnen(BelegIDs)
                        ' Set only if the settlement did not throw.
                        _objPOSClient.Bon_aus_Lieferschein = True
                    Catch ex As Exception
                        CacheContainer.UIFunctions.ShowException(ex)
                    End Try
                End If
            Else
                If Not SelectedBeleg Is Nothing Then
                    Try
                        ' Reprints when BelegNachdruckVisible holds, that is,
                        ' SonstigeEinnahmenAusgaben on a past date or a closed day. Otherwise the
                        ' selected document is repeated.
                        If BelegNachdruckVisible Then
                            BelegNachdruck()
                        Else
                            Await _objPOSClient.BelegWiederholen(SelectedBeleg)
                        End If
                    Catch ex As Exception
                        CacheContainer.UIFunctions.ShowException(ex)
                    End Try
                End If
            End If

        End Function

    End Class
End Namespace
