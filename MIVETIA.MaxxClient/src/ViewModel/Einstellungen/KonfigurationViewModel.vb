' Exposes the OnBoardingViewModel it is given, for the view shown when StepIndex is 1.
Namespace ViewModel.Einstellungen
Public Class KonfigurationViewModel
    Inherits ViewModelBase

    Sub New(OnBoarding As OnBoardingViewModel)
        _OnBoarding = OnBoarding

    End Sub

    Public ReadOnly Property OnBoarding As OnBoardingViewModel

End Class
End Namespace
