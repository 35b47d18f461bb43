' Confirms deletion of a connection. Delete awaits DisconnectAsync and then closes with False,
' while Close closes with True.
Namespace ViewModel.Einstellungen
Public Class VerbindungLoeschenViewModel
    Inherits ViewModelBase

    Public ReadOnly Property Diconnect As DisconnectViewModel
    Public ReadOnly Property OnBoarding As OnBoardingViewModel
    Public Property CloseCommand As New Command(Sub() Me.Close(True))
    Public Property VerbindungLoeschenCommand As New Command(
      Async Sub()
          Try
              Await Me.Diconnect.DisconnectAsync
              ' Reached only when DisconnectAsync succeeds; on failure the error is shown and the
              ' dialog stays open.
              Me.Close(False)
          Catch ex As Exception
              UIFunction.ShowException(ex)
          End Try
      End Sub)
    Sub New(Diconnect As DisconnectViewModel, OnBoarding As OnBoardingViewModel)
        _Diconnect = Diconnect
        _OnBoarding = OnBoarding
    End Sub

End Class
End Namespace
