Imports System.Windows.Media.Animation

Namespace POS.Touch
    Public Class TabletKeyboardView

#Region "properties"

        ''' <summary>
        ''' ViewModel Reference.
        ''' </summary>
        Dim _objVM As TabletKeyboardViewModel = Nothing

#End Region

#Region "constructors"

        ''' <summary>
        ''' Initialisiert eine neue Instanz der <see cref="TabletKeyboardView" /> Klasse.
        ''' </summary>
        Public Sub New()
            ' Dieser Aufruf ist für den Designer erforderlich.
            InitializeComponent()

        End Sub

        
#End Region

#Region "eventhandler"

        ''' <summary>
        ''' The keyboard is rebuilt into KeyboardContainer on every non-null DataContext change once a view model is known. A
        ''' context of another type leaves _objVM as it was, and that earlier view model still
        ''' generates the keyboard.
        ''' </summary>
        Private Sub TabletKeyboardView_DataContextChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
            If e.NewValue IsNot Nothing Then
                If GetType(TabletKeyboardViewModel).IsAssignableFrom(e.NewValue.GetType()) Then
                    _objVM = DirectCast(e.NewValue, TabletKeyboardViewModel)
                End If
                If _objVM IsNot Nothing Then
                    _objVM.GenerateVirtualKeyboard(Me.KeyboardContainer)
                End If
            End If
        End Sub

#Region "handlers"

#End Region

#End Region

    End Class
End Namespace
