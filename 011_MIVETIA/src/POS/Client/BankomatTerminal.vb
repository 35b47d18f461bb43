Namespace POS.Client

    ''' <summary>
    ''' The card terminal as the till sees it: the host drives the device (IPaymentTerminal32) and
    ''' reports back; after a time without answer the cashier may cancel.
    ''' </summary>
    Public Class BankomatTerminal
        Inherits ObjectBase

        Public Shared ReadOnly OKButton As Integer = 1
        Public Shared ReadOnly CancelButton As Integer = 2

        Private ReadOnly _objPOSClient As POSClientBase
        Private _booAktiv As Boolean
        Private _booAbbruchNachTimeout As Boolean
        Private _booBonAbschlussFertigstellen As Boolean
        Private _objTimer As Timers.Timer

        Public Event AnzeigeChanged As EventHandler

        Public Sub New(POSClient As POSClientBase)
            _objPOSClient = POSClient
        End Sub

        ''' <summary>
        ''' True when the till takes card payments through the terminal.
        ''' </summary>
        Public Property Aktiv As Boolean
            Get
                Return _booAktiv OrElse (_objPOSClient.EinstellungenKassa IsNot Nothing AndAlso _objPOSClient.EinstellungenKassa.KartenzahlungenVerwenden)
            End Get
            Set(value As Boolean)
                If SetProperty(_booAktiv, value) Then RaiseEvent AnzeigeChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property AbbruchNachTimeout As Boolean
            Get
                Return _booAbbruchNachTimeout
            End Get
            Private Set(value As Boolean)
                If SetProperty(_booAbbruchNachTimeout, value) Then RaiseEvent AnzeigeChanged(Me, EventArgs.Empty)
            End Set
        End Property

        ''' <summary>
        ''' Set while the receipt waits for the terminal before it is closed.
        ''' </summary>
        Public Property BonAbschlussFertigstellen As Boolean
            Get
                Return _booBonAbschlussFertigstellen
            End Get
            Set(value As Boolean)
                If SetProperty(_booBonAbschlussFertigstellen, value) Then RaiseEvent AnzeigeChanged(Me, EventArgs.Empty)
            End Set
        End Property

        ''' <summary>
        ''' Starts waiting for the terminal; after 60 seconds cancelling is offered.
        ''' </summary>
        Public Sub StartTimer()
            AbbruchNachTimeout = False
            If _objTimer Is Nothing Then
                _objTimer = New Timers.Timer(60000) With {.AutoReset = False}
                AddHandler _objTimer.Elapsed, Sub() AbbruchNachTimeout = True
            End If
            _objTimer.Stop()
            _objTimer.Start()
        End Sub

    End Class

End Namespace
