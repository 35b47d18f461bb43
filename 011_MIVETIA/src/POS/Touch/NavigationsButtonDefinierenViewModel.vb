' Backs the dialog that defines a navigation button. Save and Delete forward to the
' NavigationsButtonDefinitionClient and close the dialog only when the call succeeds; exceptions
' are shown through UIFunctions and not rethrown. The keyboard command edits the button's display
' text. The client is disposed when the window closes, so it must not be used after that.
Imports MIVETIA.POS.Client
Imports MIVETIA.Caching.Client

Namespace POS.Touch

    Public Class NavigationsButtonDefinierenViewModel
        Inherits ViewModelBase

        Public Property SpeichernCommand As Command
        Public Property LoeschenCommand As Command
        Public Property TastaturCommand As Command

        Private _objClient As NavigationsButtonDefinitionClient

        Public Sub New(ByVal CurrentClient As NavigationsButtonDefinitionClient)
            MyBase.New()

            Me.SpeichernCommand = New Command(AddressOf Me.Speichern)
            Me.LoeschenCommand = New Command(AddressOf Me.Loeschen)
            Me.TastaturCommand = New Command(AddressOf Me.Tastatur)

            Me._objClient = Nothing
            Me._objClient = CurrentClient
            Me.Titel = "Navigations-Button definieren"

        End Sub

        Public ReadOnly Property Client As NavigationsButtonDefinitionClient
            Get
                Return Me._objClient
            End Get
        End Property

        ''' <summary>
        ''' The client was created by the caller for this dialog alone, so the dialog disposes it
        ''' when the window closes.
        ''' </summary>
        Private Sub NavigationsButtonDefinierenViewModel_WindowClosed(sender As Object, e As EventArgs) Handles Me.WindowClosed
            Me.Client.Dispose()

        End Sub

        Public Async Sub Speichern()

            Try
                Await Me.Client.Speichern
                ' Reached only if saving threw nothing; on an error the dialog stays open and the
                ' exception is shown.
                Me.Close(False)
            Catch ex As Exception
                CacheContainer.UIFunctions.ShowException(ex)
            End Try


        End Sub
        Public Async Sub Loeschen()

            Try
                ' Deletion runs only after the user confirms; answering No leaves the dialog open
                ' and the button unchanged.
                If CacheContainer.UIFunctions.ShowMessageBoxYesNo("Möchten Sie diesen Button wirklich löschen?") Then
                    Await Me.Client.Loeschen
                    Me.Close(False)
                End If
            Catch ex As Exception
                CacheContainer.UIFunctions.ShowException(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Zeigt die Tastaturdialog an.
        ''' </summary>
        Private Async Sub Tastatur()

            ' The keyboard starts with the current text and is limited to the client's
            ' String_Max_Length.
            Dim objVM As New KeyboardDialogViewModel("Anzeigetext:", Me.Client.NavigationsButton.Text, Me.Client.String_Max_Length, _
                                                  Me.Client.POSClient)

            objVM.Titel = "Navigations-Button definieren"

            ' The button text changes only when the keyboard raises EingabeTextUebernehmen, which
            ' copies EingabeText across.
            AddHandler objVM.EingabeTextUebernehmen, _
                Sub(sender As Object, e As EventArgs)

                    Me.Client.NavigationsButton.Text = objVM.EingabeText

                End Sub

            Await KeyboardWindow.ShowKeyboardWindow(objVM)

        End Sub


    End Class

End Namespace
