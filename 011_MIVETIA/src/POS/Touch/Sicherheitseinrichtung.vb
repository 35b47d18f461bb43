' Tracks whether the device has failed (Ausgefallen) and shows plain or yes/no messages through
' the shared UI functions of the client cache container. The constructor only stores the POS
' client reference. The Ausgefallen flag is the only state, and listeners learn about its changes
' through StatusChanged.
Imports MIVETIA.POS.Client

Namespace POS.Touch
    Public Class Sicherheitseinrichtung
        Inherits ObjectBase
        Implements ISicherheitseinrichtung


        Private _objPosClient As POSClientBase = Nothing


        Public Sub New(POSClient As MIVETIA.POS.Client.POSClientBase)
            _objPosClient = POSClient
        End Sub


#Region "Eigenschaften"

        Public Property Ausgefallen As Boolean Implements ISicherheitseinrichtung.Ausgefallen
            Get
                Return _booAusgefallen
            End Get
            Set(value As Boolean)
                ' StatusChanged fires only when SetProperty reports an actual change, so setting
                ' the same value twice raises it once.
                If SetProperty(_booAusgefallen, value) Then
                    RaiseEvent StatusChanged(Me, EventArgs.Empty)
                End If
            End Set
        End Property
        Private _booAusgefallen As Boolean = False


#End Region


#Region "Methoden"

        ''' <summary>
        ''' Informationstext anzeigen.
        ''' </summary>
        ''' <param name="InfoText">Anzuzeigender Text</param>
        Public Sub ShowMessageBox(InfoText As String) Implements ISicherheitseinrichtung.ShowMessageBox
            Caching.Client.CacheContainer.UIFunctions.ShowMessageBox(InfoText)
        End Sub

        ''' <summary>
        ''' Abfrage mit Informationstext anzeigen.
        ''' </summary>
        ''' <param name="InfoText">Anzuzeigender Text</param>
        Public Function ShowMessageBoxYesNo(InfoText As String) As Boolean Implements ISicherheitseinrichtung.ShowMessageBoxYesNo
            ' Returns the answer of the shared yes/no dialog unchanged.
            Return Caching.Client.CacheContainer.UIFunctions.ShowMessageBoxYesNo(InfoText)
        End Function

#End Region

#Region "Events"

        Public Event StatusChanged(sender As Object, e As EventArgs) Implements ISicherheitseinrichtung.StatusChanged

#End Region

    End Class
End Namespace
