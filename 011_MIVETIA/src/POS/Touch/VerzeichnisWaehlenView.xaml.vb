Namespace POS.Touch
Public Class VerzeichnisWaehlenView

#Region "properties"

#End Region

#Region "constructors"

    ''' <summary>
    ''' Initialisiert eine neue Instanz der <see cref="VerzeichnisWaehlenView" /> Klasse.
    ''' </summary>
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub

#End Region

#Region "eventhandler"
    Private Sub VerzeichnisWaehlenView_DataContextChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If e.NewValue IsNot Nothing Then
            ' This is an implicit conversion from Object, so any other context type throws here.
            Dim _objVM As VerzeichnisWaehlenViewModel = e.NewValue
            ' The size is fixed at 340 x 640 only when TabletModusHochformat is False. Otherwise
            ' layout decides the size.
            If _objVM.Client.EinstellungenKassa.TabletModusHochformat = False Then
                Me.Width = 340
                Me.Height = 640
            End If
        End If


    End Sub
#End Region

End Class
End Namespace
