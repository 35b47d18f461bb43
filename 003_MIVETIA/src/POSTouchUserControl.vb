''' <summary>
''' The host's way into the touch register: creates the Fakt32 client and shows the first screen,
''' the desktop one (0) or the tablet/smartphone one (1, 2). The screens are WPF; where WPF is
''' missing (Mono), Initialize still readies the client and View stays empty.
''' </summary>
<ComVisible(True)>
<ProgId("MIVETIA.POSTouchUserControl")>
<ClassInterface(ClassInterfaceType.None)>
Public Class POSTouchUserControl
    Implements IPOSTouchUserControl

    Private ReadOnly _objClient As New POSClient32

    Public Sub New()
        _objClient.POSTouch = Me
    End Sub

    Public ReadOnly Property POSClient As IPOSClient32 Implements IPOSTouchUserControl.POSClient
        Get
            Return _objClient
        End Get
    End Property

    ''' <summary>
    ''' The screen shown now (MainView or TABLETMainView).
    ''' </summary>
    Public Property View As Object

    ''' <summary>
    ''' Readies the till; with a screen, the cashier logs on first, then enters the change money.
    ''' </summary>
    Public Sub Initialize(TabletModus As Integer) Implements IPOSTouchUserControl.Initialize
        _objClient.Initialisieren()
        ChangeModus(TabletModus)
        If View IsNot Nothing Then
            _objClient.WechselGeld.Initialisierung = True
            _objClient.RaiseEvent_AutoStartBenutzerLogOn()
        End If
    End Sub

    Public Sub ChangeModus(TabletModus As Integer) Implements IPOSTouchUserControl.ChangeModus
        _objClient.EinstellungenKassa.TabletModusHochformat = (TabletModus <> 0)
        Try
            View = AnsichtErstellen(TabletModus)
        Catch ex As Exception When TypeOf ex Is IO.FileNotFoundException OrElse TypeOf ex Is TypeLoadException
            View = Nothing
            _objClient.WritePOSLog("POSTouchUserControl: Bildschirme brauchen WPF: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Kept apart so that a missing WPF fails on this call, not on Initialize.
    ''' </summary>
    Private Function AnsichtErstellen(TabletModus As Integer) As Object
        If TabletModus = 0 Then
            Return New POS.Touch.MainView With {.DataContext = New POS.Touch.MainViewModel(_objClient)}
        End If
        Return New POS.Touch.TABLETMainView With {.DataContext = New POS.Touch.TABLETMainViewModel(_objClient)}
    End Function

End Class
