' Code-behind for the tablet main view. Each DataContext that is a TABLETMainViewModel is stored
' and makes this view ParentWindow.MainWindow, and other values are ignored. Every resize scales
' MainGrid by one factor applied to both sides, so the grid keeps the view's aspect ratio while
' being at least 640 high and 360 wide.
Imports System.Windows.Media.Animation
Imports System.Windows.Controls.Primitives

Namespace POS.Touch

    Public Class TABLETMainView

#Region "properties"

        ''' <summary>
        ''' ViewModel Reference.
        ''' </summary>
        Private _objVM As TABLETMainViewModel = Nothing

#End Region

#Region "constructors"

        ''' <summary>
        ''' Initialisiert eine neue Instanz der <see cref="TABLETMainView" /> Klasse.
        ''' </summary>
        Public Sub New()
            ' Dieser Aufruf ist für den Designer erforderlich.
            InitializeComponent()
        End Sub
#End Region

#Region "eventhandler"
        Private Sub MainView_DataContextChanged(ByVal sender As Object,
                                                ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
            If e.NewValue IsNot Nothing Then
                ' IsAssignableFrom also accepts subclasses; a context of another type leaves
                ' _objVM and ParentWindow.MainWindow unchanged.
                If GetType(TABLETMainViewModel).IsAssignableFrom(e.NewValue.GetType()) Then
                    _objVM = DirectCast(e.NewValue, TABLETMainViewModel)
                    ParentWindow.MainWindow = Me
                End If
            End If
        End Sub

        Private Sub TABLETMainView_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
            Dim intDevX As Integer = 640
            Dim intDevY As Integer = 360
            Dim dblHeightRatio As Double = intDevX / Me.ActualHeight
            Dim dblWidthRatio As Double = intDevY / Me.ActualWidth
            ' The larger ratio wins. For a view 1280 wide and 720 high the ratios are
            ' 640/720≈0.889 and 360/1280≈0.281, so the grid becomes about 1138 by 640.
            If dblHeightRatio > dblWidthRatio Then
                MainGrid.Width = CInt(Me.ActualWidth * dblHeightRatio)
                MainGrid.Height = CInt(Me.ActualHeight * dblHeightRatio)
            Else
                MainGrid.Width = CInt(Me.ActualWidth * dblWidthRatio)
                MainGrid.Height = CInt(Me.ActualHeight * dblWidthRatio)
            End If
        End Sub

#Region "handlers"

#End Region

#End Region

    End Class
End Namespace
