' Holds the visibility of the position display area in the touch status bar and lets a bound
' command toggle it. Changes go through SetProperty so that bound views update.
Imports System.Windows
Imports MIVETIA.POS.Client

Namespace POS.Touch
Public Class StatusleistenBereichViewModel
    Inherits POSViewModelBase

    Public Property DBCommand As Command = New Command(AddressOf ChangeDBVisibility)

    Private Sub ChangeDBVisibility()
        ' Any value other than Collapsed, including Hidden, switches to Collapsed, so the command
        ' only ever moves between two states.
        If AnzeigePositionDBVisibility = Visibility.Collapsed Then
            AnzeigePositionDBVisibility = Visibility.Visible
        Else
            AnzeigePositionDBVisibility = Visibility.Collapsed
        End If

    End Sub

    Private _objAnzeigePositionDBVisibility As Visibility = Visibility.Collapsed
    Public Property AnzeigePositionDBVisibility() As Visibility
        Get
            Return _objAnzeigePositionDBVisibility
        End Get
        Set(ByVal value As Visibility)
            SetProperty(_objAnzeigePositionDBVisibility, value, NameOf([AnzeigePositionDBVisibility]))
        End Set
    End Property

#Region "Init"

    Public Sub New(CurrentClient As POSClientBase)
        MyBase.New(CurrentClient)
    End Sub


#End Region
End Class
End Namespace
