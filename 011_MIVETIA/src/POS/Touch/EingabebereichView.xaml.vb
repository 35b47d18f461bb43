' Keeps the input text box's focus and selection in step with the client object held by the view
' model. When a non-null data context arrives, the view detaches its property-change handler from
' the previous client and attaches it to the new one. It also subscribes inline handlers to the
' client's text-refresh, focus and current-position events, and queues a focus request. Changes to
' three client properties move focus and then either select the whole text or put the caret at its
' end. Typed text goes to the client first, and the client decides whether the keystroke is
' swallowed.
Imports System.ComponentModel
Imports System.Windows
Imports MIVETIA.POS.Touch
Imports MIVETIA.POS.Client

Namespace POS.Touch
Public Class EingabebereichView

    ''' <summary>
    ''' Holds the view model taken from the last non-null data context; it stays Nothing until then
    ''' and is read by every handler below.
    ''' </summary>
    Private _objViewModel As EingabeBereichViewModel = Nothing

    Private Sub EingabebereichView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged

        If e.NewValue IsNot Nothing Then

            ' Only the named property-change handler is detached before switching, so the previous
            ' client's property changes stop reaching this view.
            If _objViewModel IsNot Nothing Then
                RemoveHandler _objViewModel.Client.PropertyChanged, AddressOf OnClientPropertyChanged
            End If

            ' The new data context is used as an EingabeBereichViewModel exposing a Client; the
            ' subscriptions below all go through that Client.
            _objViewModel = e.NewValue
            AddHandler _objViewModel.Client.PropertyChanged, AddressOf OnClientPropertyChanged
            ' After a text refresh, closing mode selects the whole text; otherwise, unless the
            ' search keyboard is shown, the caret collapses at the end, e.g. text "12" gives
            ' SelectionStart 2 and SelectionLength 0.
            AddHandler _objViewModel.Client.EingabeTextRefreshed, Sub()

                                                                      If _objViewModel.Client.Abschluss Then
                                                                          Me.txtEingabe.SelectAll()
                                                                      Else
                                                                          If Not _objViewModel.Client.KeyboardAnzeigenSuche Then
                                                                              Me.txtEingabe.SelectionStart = Me.txtEingabe.Text.Length

                                                                              Me.txtEingabe.SelectionLength = 0
                                                                          End If
                                                                      End If
                                                                  End Sub

            AddHandler _objViewModel.Client.SetFocusEingabeText, Sub(sender1, e1)


                                                                     ' The sender is cast to POSClientBase, so this event
                                                                     ' must come from that client type; focus is skipped
                                                                     ' while the search keyboard is shown.
                                                                     If Not CType(sender1, MIVETIA.POS.Client.POSClientBase).KeyboardAnzeigenSuche Then
                                                                         Me.txtEingabe.Focus()
                                                                     End If

                                                                 End Sub
            AddHandler _objViewModel.Client.AktuellePositionChanged, Sub(sender2, e2)
                                                                         If DirectCast(sender2, MIVETIA.POS.Client.POSClientBase).SelectFullText Then
                                                                             Me.txtEingabe.SelectAll()
                                                                         End If
                                                                     End Sub

            ' Focus is queued at ContextIdle priority so it runs after pending dispatcher work
            ' such as binding and layout, when the text box can take focus.
            Me.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.ContextIdle, Sub()

                                                                                                   Me.txtEingabe.Focus()

                                                                                               End Sub)

        End If

    End Sub

    Private Sub OnClientPropertyChanged(sender As Object, e As PropertyChangedEventArgs)

        Dim objPOSClientBase As POSClientBase = DirectCast(sender, POSClientBase)

        ' Any property name other than these three is ignored.
        If e.PropertyName.Equals("Abschluss") Then
            If objPOSClientBase.Abschluss Then
                Me.txtEingabe.Focus()
                Me.txtEingabe.SelectAll()
            End If
        ElseIf e.PropertyName.Equals("KeyboardAnzeigen") Then

            ' Focus returns to the text box only when the keyboard is hidden; SelectFullText then
            ' chooses between selecting all and a collapsed caret at the end.
            If Not objPOSClientBase.KeyboardAnzeigen Then

                If objPOSClientBase.SelectFullText Then
                    Me.txtEingabe.Focus()
                    Me.txtEingabe.SelectAll()
                Else
                    Me.txtEingabe.Focus()
                    Me.txtEingabe.SelectionStart = Me.txtEingabe.Text.Length

                    Me.txtEingabe.SelectionLength = 0
                End If
            End If
        ElseIf e.PropertyName.Equals("AktuelleEingabeFunktion_Readonly") Then
            If objPOSClientBase.SelectFullText Then
                Me.txtEingabe.Focus()
                Me.txtEingabe.SelectAll()
            End If
        End If


    End Sub

    Private Sub EingabebereichView_PreviewTextInput(sender As Object, e As System.Windows.Input.TextCompositionEventArgs) Handles Me.PreviewTextInput
        ' A True result from HandledKey marks the input handled, so the text box never receives
        ' those characters; this needs a data context to have been set first.
        e.Handled = _objViewModel.Client.HandledKey(e.Text)
    End Sub
End Class
End Namespace
