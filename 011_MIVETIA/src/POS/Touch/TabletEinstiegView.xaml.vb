' Code-behind for a tablet entry view: it passes the sizes of its table areas and table list to
' the view model's viewers, and pulses an opacity storyboard on a border while the client's
' Sicherheitseinrichtung reports Ausgefallen. DataContextChanged must run first, since it caches
' the view model the other handlers use.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation

Namespace POS.Touch
Public Class TABLETEinstiegView

#Region "Events für das Füllen der Listen TischeView"
    Private _objVM As TABLETEinstiegViewModel = Nothing
    Private _objSBOpacityAnimation As Storyboard
    Private Sub TABLETEinstiegView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Unsubscribe from the previous view model so a replaced DataContext no longer calls back
        ' into this view.
        If _objVM IsNot Nothing Then
            RemoveHandler _objVM.Client.Sicherheitseinrichtung.StatusChanged, AddressOf CheckAnimationState
        End If
        If e.NewValue IsNot Nothing Then

            _objVM = DirectCast(Me.DataContext, TABLETEinstiegViewModel)

            ' The storyboard is looked up and targeted once, so the Completed handler is never
            ' attached twice.
            If _objSBOpacityAnimation Is Nothing Then
                _objSBOpacityAnimation = DirectCast(Me.FindResource("OpacityAnimation"), Storyboard)
                Storyboard.SetTarget(_objSBOpacityAnimation, Me.BorderSicherheitseinrichtung)
                ' Completed re-runs the check, so the pulse repeats while Ausgefallen stays true
                ' and ends after the current run once it clears.
                AddHandler _objSBOpacityAnimation.Completed, AddressOf CheckAnimationState
            End If
            If _objVM.Client.Sicherheitseinrichtung.Ausgefallen Then
                StartAnimation()
            End If
            AddHandler _objVM.Client.Sicherheitseinrichtung.StatusChanged, AddressOf CheckAnimationState
        End If
    End Sub

    Private Sub TischBereichSizeChanged(sender As Object, e As SizeChangedEventArgs) Handles TischBereiche.SizeChanged
        If _objVM IsNot Nothing Then
            _objVM.Client.ParkFunktion.TabletTischBereicheViewer.SetActualSize(CType(Me.TischBereiche.ActualWidth, Integer))
            ' The canvas only grows to fit the table areas and is never shrunk here.
            If Me.TischBereiche.ActualHeight > Me.Canvas1.ActualHeight Then
                Me.Canvas1.Height = Me.TischBereiche.ActualHeight
            End If
        End If
    End Sub
    Private Sub TischelisteSizeChanged(sender As Object, e As SizeChangedEventArgs) Handles TABLETTischeliste.SizeChanged
        If _objVM IsNot Nothing Then
            _objVM.Client.ParkFunktion.TischeViewer.SetActualSize(CInt(Me.TABLETTischeliste.ActualWidth), CInt(Me.TABLETTischeliste.ActualHeight))
        End If
    End Sub
#End Region

#Region "Sicherheitseinrichtung/SBB"
    ''' <summary>
    ''' This handles both StatusChanged and storyboard Completed, and it only starts the animation.
    ''' </summary>
    Private Sub CheckAnimationState(sender As Object, e As EventArgs)
        If _objVM.Client.Sicherheitseinrichtung.Ausgefallen Then
            StartAnimation()
        End If
    End Sub
    Private Sub StartAnimation()
        _objSBOpacityAnimation.Begin()
    End Sub

    Private Sub TABLETEinstiegView_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        RemoveHandler _objVM.Client.Sicherheitseinrichtung.StatusChanged, AddressOf CheckAnimationState
    End Sub
#End Region

End Class
End Namespace
