' Backs the Boxx pop-up. It offers a close command under several binding names, plus two commands
' that open a contact or product info dialog for the id passed as the command parameter. Each info
' command loads a summary through DocumentListViewModel's libraries. It then asks a Shared lookup
' delegate for the full properties and shows the dialog, owned by the window handle given to the
' constructor. The lookup delegates start as Nothing, so the host must assign them before full
' details can appear. Until then each lookup reports an error and the dialog falls back to id and
' title only.
Imports MIVETIA.MaxxClient.BusinessLogic
Imports MIVETIA.MaxxClient.DataContracts
Imports System.Windows

Namespace ViewModel.Document
    Public Class BoxxPopUpViewModel
        Inherits ViewModelBase

        ''' <summary>
        ''' May be Nothing; it is passed unchanged as the owner argument of every ShowDialog call in
        ''' this class.
        ''' </summary>
        Private _faktMainWindow_hWnd As IntPtr? = Nothing

        Public Sub New(ByVal DocumentListViewModel As DocumentListViewModel, ByVal FaktMainWindow_hWnd As IntPtr?)
            _DocumentListViewModel = DocumentListViewModel
            _faktMainWindow_hWnd = FaktMainWindow_hWnd
        End Sub

        ''' <summary>
        ''' Bound directly and through CmdMainBeenden; runs CloseDelegate, which shows any close
        ''' failure instead of letting it escape.
        ''' </summary>
        Public Property CloseCommand As New Command(AddressOf CloseDelegate)

        ''' <summary>
        ''' The pop-up's list shows this view model; its close button is the close command, labelled Label.
        ''' </summary>
        Public ReadOnly Property Label As String = "Schließen"

        ''' <summary>
        ''' Returns this instance, so bindings that go through a BoxxSearchMainViewModel path
        ''' resolve to the pop-up itself.
        ''' </summary>
        Public ReadOnly Property BoxxSearchMainViewModel As BoxxPopUpViewModel
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property CmdMainBeenden As Command
            Get
                Return CloseCommand
            End Get
        End Property

        ''' <summary>
        ''' Runs as an Async Sub, so the command returns at the first Await and failures surface
        ''' only through the Catch below. The contact id is read from this same command's Parameter
        ''' when it executes.
        ''' </summary>
        Public Property ShowKontaktstammdatenCommand As New Command(Async Sub()
                                                                        Try
                                                                            Dim Kontakt As KontaktInfo = Await DocumentListViewModel.KontaktLibrary.GetKontaktInfoAsync(ShowKontaktstammdatenCommand.Parameter)
                                                                            ' A summary with no FaktAdressenId, or with 0, is
                                                                            ' treated as not openable: for example, a parameter
                                                                            ' resolving to FaktAdressenId 0 ends in the info
                                                                            ' message below instead of a dialog.
                                                                            If (Kontakt IsNot Nothing AndAlso Kontakt.FaktAdressenId IsNot Nothing AndAlso Kontakt.FaktAdressenId <> 0) Then
                                                                                ' FaktAdressenId is non-null here because of the
                                                                                ' check above. GetKontaktByID returns Nothing both
                                                                                ' when no lookup is registered and when the lookup
                                                                                ' throws, after showing the error.
                                                                                Dim KontaktPropertiesInfo As KontaktPropertiesInfo = Me.GetKontaktByID(Kontakt.FaktAdressenId)
                                                                                If (KontaktPropertiesInfo IsNot Nothing) Then
                                                                                    UIFunction.ShowDialog(New KontaktInfoViewModel(KontaktPropertiesInfo), "Kontakt-Info", False, String.Empty, Nothing, Nothing, Nothing, Me._faktMainWindow_hWnd)
                                                                                Else
                                                                                    ' The fallback dialog carries only the id and title
                                                                                    ' from the summary, so a dialog still opens after
                                                                                    ' any error shown by GetKontaktByID.
                                                                                    Dim viewModel = New KontaktInfoViewModel(New KontaktPropertiesInfo() With {.FaktAdressenId = Kontakt.FaktAdressenId, .Title = Kontakt.Title})
                                                                                    UIFunction.ShowDialog(viewModel, "Kontakt-Info", False, String.Empty, Nothing, Nothing, Nothing, Me._faktMainWindow_hWnd)
                                                                                End If
                                                                            Else
                                                                                UIFunction.ShowMessageBoxInfo("Öffnen nicht möglich, da der Kontakt aus worxx stammt.")
                                                                            End If

                                                                        Catch ex As Exception
                                                                            UIFunction.ShowException(ex)

                                                                        End Try
                                                                    End Sub)



        ''' <summary>
        ''' Mirrors the contact command for products, keyed by FaktArtikelId and using
        ''' GetProduktByID and ProduktInfoViewModel.
        ''' </summary>
        Public Property ShowProduktStammdatenCommand As New Command(Async Sub()
                                                                        Try
                                                                            Dim Produkt As ProduktInfo = Await DocumentListViewModel.ProduktLibrary.GetProduktInfoAsync(ShowProduktStammdatenCommand.Parameter)
                                                                            If (Produkt IsNot Nothing AndAlso Produkt.FaktArtikelId IsNot Nothing AndAlso Produkt.FaktArtikelId <> 0) Then
                                                                                Dim ProduktPropertiesInfo As ProduktPropertiesInfo = GetProduktByID(Produkt.FaktArtikelId)
                                                                                If (ProduktPropertiesInfo IsNot Nothing) Then
                                                                                    UIFunction.ShowDialog(New ProduktInfoViewModel(ProduktPropertiesInfo), "Produkt-Info", False, String.Empty, Nothing, Nothing, Nothing, Me._faktMainWindow_hWnd)
                                                                                Else
                                                                                    Dim viewModel = New ProduktInfoViewModel(New ProduktPropertiesInfo() With {.FaktArtikelId = Produkt.FaktArtikelId, .Title = Produkt.Title})
                                                                                    UIFunction.ShowDialog(viewModel, "Produkt-Info", False, String.Empty, Nothing, Nothing, Nothing, Me._faktMainWindow_hWnd)
                                                                                End If
                                                                            Else
                                                                                UIFunction.ShowMessageBoxInfo("Öffnen nicht möglich, da das Produkt aus worxx stammt.")
                                                                            End If

                                                                        Catch ex As Exception
                                                                            UIFunction.ShowException(ex)

                                                                        End Try
                                                                    End Sub)

        Private _DocumentListViewModel As DocumentListViewModel
        Public ReadOnly Property DocumentListViewModel As DocumentListViewModel
            Get
                Return _DocumentListViewModel
            End Get
        End Property


        Public Delegate Function GetKontaktInfoByID(ByVal id As Integer) As KontaktPropertiesInfo

        ''' <summary>
        ''' Shared by all instances; Nothing means contact details are unavailable, and
        ''' GetKontaktByID turns that into a shown MIVETIAException.
        ''' </summary>
        Public Shared Property GetKontaktInfoByIDDelegate As GetKontaktInfoByID = Nothing


        ''' <summary>
        ''' Never throws: an exception from the missing-delegate check or from the lookup itself is
        ''' shown and converted to Nothing, which the caller handles with the fallback dialog.
        ''' </summary>
        Private Function GetKontaktByID(ByVal id As Integer) As KontaktPropertiesInfo
            Try
                If GetKontaktInfoByIDDelegate Is Nothing Then Throw New MIVETIAException("Kontaktinformationen in diesem Programm nicht möglich.")
                Return GetKontaktInfoByIDDelegate.Invoke(id)
            Catch ex As Exception
                UIFunction.ShowException(ex)
                Return Nothing
            End Try
        End Function


        Public Delegate Function GetProduktInfoByID(ByVal id As Integer) As ProduktPropertiesInfo

        ''' <summary>
        ''' Product counterpart of GetKontaktInfoByIDDelegate, with the same Shared, initially
        ''' Nothing lifetime.
        ''' </summary>
        Public Shared Property GetProduktInfoByIDDelegate As GetProduktInfoByID = Nothing

        Private Function GetProduktByID(ByVal id As Integer) As ProduktPropertiesInfo
            Try
                If GetProduktInfoByIDDelegate Is Nothing Then Throw New MIVETIAException("Produktinformationen in diesem Programm nicht möglich.")
                Return GetProduktInfoByIDDelegate.Invoke(id)
            Catch ex As Exception
                UIFunction.ShowException(ex)
                Return Nothing
            End Try
        End Function


        ''' <summary>
        ''' Wraps Close(True) so an exception while closing is shown to the user rather than
        ''' escaping the command.
        ''' </summary>
        Private Sub CloseDelegate()
            Try
                Me.Close(True)
            Catch ex As Exception
                UIFunction.ShowException(ex)
            End Try
        End Sub
    End Class

End Namespace
