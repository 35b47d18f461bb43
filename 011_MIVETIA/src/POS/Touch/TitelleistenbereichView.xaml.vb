' Code-behind for the title bar area view that stores its TitelleistenBereichViewModel from the
' DataContext and plays an opacity storyboard when the view model's client reports its
' Sicherheitseinrichtung as Ausgefallen. CheckAnimationState has an event handler signature and
' reads _objVM without a null check, so it needs a view model to be set first.
Imports System.Windows.Media.Animation


Namespace POS.Touch
    Public Class TitelleistenbereichView

#Region "properties"

        Private _objVM As TitelleistenBereichViewModel
        Private _objSBOpacityAnimation As Storyboard

#End Region

#Region "constructors"

        ''' <summary>
        ''' Initialisiert eine neue Instanz der <see cref="TitelleistenbereichView" /> Klasse.
        ''' </summary>
        Public Sub New()
            ' Dieser Aufruf ist für den Designer erforderlich.
            InitializeComponent()
        End Sub

        
#End Region

#Region "eventhandler"

        Private Sub TitelleistenbereichView_DataContextChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
            If e.NewValue IsNot Nothing Then
                ' DirectCast throws InvalidCastException for a non-null context of another type.
                _objVM = DirectCast(e.NewValue, TitelleistenBereichViewModel)
            End If
        End Sub

        Private Sub CheckAnimationState(sender As Object, e As EventArgs)
            If _objVM.Client.Sicherheitseinrichtung.Ausgefallen Then
                StartAnimation()
            End If
        End Sub


        Private Sub StartAnimation()
            _objSBOpacityAnimation.Begin()
        End Sub

#Region "handlers"

#End Region

#End Region

    End Class
End Namespace
