' Code-behind for a WPF view that only keeps a typed reference to its
' TABLETFertigstellenViewModel, taken whenever a non-null DataContext is set.
Imports System.Windows.Media.Animation

Namespace POS.Touch
    Public Class TABLETFertigstellenView

#Region "properties"

        ''' <summary>
        ''' Viewmodel Reference.
        ''' </summary>
        Private _objVM As TABLETFertigstellenViewModel = Nothing

#End Region

#Region "constructors"
        Public Sub New()

            ' Dieser Aufruf ist für den Designer erforderlich.
            InitializeComponent()

        End Sub
#End Region

#Region "eventhandler"

        Private Sub TABLETFertigstellenView_DataContextChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
            If e.NewValue IsNot Nothing Then
                ' Me.DataContext equals e.NewValue here; a context of another type throws
                ' InvalidCastException, while a null context keeps the earlier reference.
                _objVM = DirectCast(Me.DataContext, TABLETFertigstellenViewModel)
            End If
        End Sub

#End Region

    End Class
End Namespace
