' Drives a two-step onboarding dialog over one OnBoardingViewModel that it shares with its
' SharePoint and configuration child view models. The back and next commands move the shared step
' index, and a PropertyChanged handler swaps ActiveViewModel to match it. Save completes
' onboarding and closes. Closing with unsaved changes asks first. The close event detaches the
' handler and disposes the shared model.
Imports System.ComponentModel
Imports System.Windows

Namespace ViewModel.Einstellungen
Public Class OnBoardingMainViewModel
    Inherits ViewModelBase

    Sub New(OnBoarding As OnBoardingViewModel, FaktMainWindow_hWnd As IntPtr?)
        _OnBoarding = OnBoarding

        ' This subscription lasts until the close event, which removes it before disposing
        ' OnBoarding.
        AddHandler OnBoarding.PropertyChanged, AddressOf OnBoarding_PropertyChanged
        _sharePointViewModel = New SharePointViewModel(Me.OnBoarding, FaktMainWindow_hWnd)
        _konfigurationViewModel = New KonfigurationViewModel(Me.OnBoarding)
        ' The dialog always starts on the SharePoint view, whatever the current StepIndex is.
        Me.ActiveViewModel = _sharePointViewModel
    End Sub
    Private _sharePointViewModel As SharePointViewModel = Nothing
    Private _konfigurationViewModel As KonfigurationViewModel = Nothing
    Private Sub OnBoarding_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case NameOf(OnBoarding.StepIndex)
                ' Only step indexes 0 and 1 are mapped, and any other value leaves the current
                ' view unchanged. The identity checks avoid reassigning the view that is already
                ' active.
                If (OnBoarding.StepIndex = 0) And Not (Me.ActiveViewModel Is _sharePointViewModel) Then Me.ActiveViewModel = _sharePointViewModel
                If (OnBoarding.StepIndex = 1) And Not (Me.ActiveViewModel Is _konfigurationViewModel) Then Me.ActiveViewModel = _konfigurationViewModel
        End Select
    End Sub
    Private Sub OnBoardingMainViewModel_CloseEvent(sender As Object, e As CloseEventArgs) Handles Me.CloseEvent
        If Not Me.OnBoarding Is Nothing Then
            RemoveHandler Me.OnBoarding.PropertyChanged, AddressOf OnBoarding_PropertyChanged
            ' Dispose runs after the handler is removed, so the disposed model no longer drives
            ' view switching here.
            Me.OnBoarding.Dispose()
        End If
    End Sub

    Private Sub OnBoardingMainViewModel_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        If Not Me.OnBoarding Is Nothing AndAlso Me.OnBoarding.HasChanges Then
            If System.Windows.MessageBox.Show("Wollen Sie wirklich ohne Speichern beenden?", "maxx",
                               MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then
                ' Answering No keeps the dialog open.
                e.Cancel = True
            End If
        End If
    End Sub
    Public Property CloseCommand As New Command(
      Sub()
          Try
              Me.Close(True)
          Catch ex As Exception
              UIFunction.ShowException(ex)
          End Try
      End Sub)
    Public ReadOnly Property OnBoarding As OnBoardingViewModel

    Private _objActiveViewModel As ViewModelBase = Nothing
    Public Property ActiveViewModel As ViewModelBase
        Get
            Return _objActiveViewModel
        End Get
        Set(value As ViewModelBase)
            SetProperty(_objActiveViewModel, value)
        End Set
    End Property


    Public Property ZurueckCommand As New Command(Sub() Me.OnBoarding.StepBack())

    Public Property WeiterCommand As New Command(AddressOf WeiterDelegate)
    Public Property SaveCommand As New Command(AddressOf SaveDelegate)
    Private Async Sub SaveDelegate()
        Try
            Await Me.OnBoarding.CompleteOnBoardingAsync
            ' Closes only after CompleteOnBoardingAsync finishes; if it throws, the exception is
            ' shown and the dialog stays open.
            Me.Close(False)
        Catch ex As Exception
            UIFunction.ShowException(ex)
        End Try
    End Sub
    Private Async Sub WeiterDelegate()
        Try
            ' A failed step is shown to the user and leaves the step index wherever OnBoarding
            ' left it.
            Await Me.OnBoarding.StepForwardAsync
        Catch ex As Exception
            UIFunction.ShowException(ex)
        End Try
    End Sub
End Class
End Namespace
