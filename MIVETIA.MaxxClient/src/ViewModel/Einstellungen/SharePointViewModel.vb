' Presents the SharePoint connection step and lets the user remove the connection through a
' confirmation dialog built on the shared OnBoardingViewModel.
Namespace ViewModel.Einstellungen
Public Class SharePointViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Window handle from the constructor, handed unchanged to UIFunction.ShowDialog; it may be
    ''' Nothing.
    ''' </summary>
    Private _faktMainWindow_hWnd As IntPtr? = Nothing
    Sub New(OnBoarding As OnBoardingViewModel, FaktMainWindow_hWnd As IntPtr?)
        _faktMainWindow_hWnd = FaktMainWindow_hWnd
        _OnBoarding = OnBoarding

    End Sub

    Public ReadOnly Property OnBoarding As OnBoardingViewModel

    Public Property VerbindungTrennenCommand As New Command(Sub()
                                                                  Dim objDiconnectVM As DisconnectViewModel = Me.OnBoarding.CreateDisconnectViewModel
                                                                  ' CreateDisconnectViewModel may return Nothing, in
                                                                  ' which case the command does nothing and no dialog
                                                                  ' is shown.
                                                                  If Not objDiconnectVM Is Nothing Then

                                                                      Dim objVerbindungLoeschenVM As New VerbindungLoeschenViewModel(objDiconnectVM, Me.OnBoarding)

                                                                      UIFunction.ShowDialog(objVerbindungLoeschenVM, "Verbindung löschen", False, String.Empty, Nothing, Nothing, Nothing, _faktMainWindow_hWnd)

                                                                  End If
                                                              End Sub)

End Class
End Namespace
