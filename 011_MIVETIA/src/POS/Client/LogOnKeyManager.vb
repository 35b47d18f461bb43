' Tracks a waiter key in a serial key reader and turns its insertion or removal into POS client
' logon actions. Each reader state change clears the current seller, then either maps the read key
' code to a seller and logs them in, or, on removal in the Dauerhaft mode, starts the normal user
' logon. Client work is posted through the client's dispatcher, while property notifications fire
' at once. Nothing is read until OpenPort is called.
Imports MIVETIA.POS.Touch

Namespace POS.Client
Public Class LogOnKeyManager
    Inherits MIVETIA.ObjectBase


    Private _objPOSClient As POSClientBase = Nothing
    Private _objEinstellungenKassa As IEinstellungenKassa = Nothing
    ''' <summary>
    ''' Created with the manager and subscribed in the constructor, but it only delivers state
    ''' changes after OpenPort opens it.
    ''' </summary>
    Private _objKeySerialConnection As New MIVETIA.POS.Touch.LogOnKey.SerialConnection
    Private _booSchluesselSteckt As Boolean = False
    Private _objVerkaufer As IVerkaeufer = Nothing

#Region " Constructor "

    Public Sub New(ByVal POSClient As POSClientBase)

        _objPOSClient = POSClient
        _objEinstellungenKassa = POSClient.EinstellungenKassa

        AddHandler _objKeySerialConnection.StateChanged, AddressOf OnStateChanged

    End Sub

#End Region

#Region " Properties "

    Public ReadOnly Property SchluesselSteckt() As Boolean
        Get
            Return _booSchluesselSteckt
        End Get
    End Property

    Public ReadOnly Property AnwendungsArt() As LoginKeyAnwendungsArt
        Get
            ' Without key settings the mode is None, so removing a key never starts the automatic
            ' logon.
            If Not _objEinstellungenKassa.EinstellungenKellnerSchluessel Is Nothing Then
                Return _objEinstellungenKassa.EinstellungenKellnerSchluessel.AnwendungsArt
            Else
                Return LoginKeyAnwendungsArt.None
            End If
        End Get
    End Property

    Public ReadOnly Property Verkaufer() As IVerkaeufer
        Get
            Return _objVerkaufer
        End Get
    End Property

    ''' <summary>
    ''' Clearing the seller first means that any outcome other than a recognised key leaves
    ''' Verkaufer as Nothing.
    ''' </summary>
    Private Sub OnStateChanged(ByVal sender As Object, ByVal e As MIVETIA.POS.Touch.LogOnKey.StateChangedEventArgs)

        '// Verkäufer zurücksetzen
        _objVerkaufer = Nothing

        '// Prüfen ob der Kellnerschlüssel gesteckt wurde
        If e.IsEmpty = True Then

            _booSchluesselSteckt = False

            '// Zeige den einfachen Kellner Login
            If Me.AnwendungsArt = LoginKeyAnwendungsArt.Dauerhaft AndAlso _objPOSClient.Tagesabschluss.AbschlussTagNichtAbgeschlossen = False Then
                _objPOSClient.CurrentDispatcher.BeginInvoke(Windows.Threading.DispatcherPriority.Normal, New Action(Sub()
                                                                _objPOSClient.RaiseEvent_AutoStartBenutzerLogOn()
                                                            End Sub))
            End If
        Else

            ' Takes the first seller in collection order whose KeyCode equals the read code; an
            ' unknown code is handled like a removed key.
            _objVerkaufer = _objPOSClient.VerkaeuferCollection.Where(Function(v) v.KeyCode.Equals(e.KeyCode)).FirstOrDefault
            If Not _objVerkaufer Is Nothing Then

                '// Verkäufer gefunden

                _booSchluesselSteckt = True

                _objPOSClient.CurrentDispatcher.BeginInvoke(Windows.Threading.DispatcherPriority.Normal, New Action(Sub()

                                                                ' The seller and flag are set before
                                                                ' LogOnDialogClosed(False), and the event is raised
                                                                ' only after the logon has been applied.
                                                                _objPOSClient.Verkaeufer = _objVerkaufer
                                                                _objPOSClient.KeyManagerAnmeldung = True
                                                                _objPOSClient.LogOnDialogClosed(False)

                                                                RaiseEvent KellnerSchuesselGesteckt(Me, EventArgs.Empty)

                                                            End Sub))

            Else
                _booSchluesselSteckt = False
            End If

        End If
        ' Both notifications fire in every branch, before the posted logon work has run.
        OnPropertyChanged("SchluesselSteckt")
        OnPropertyChanged("Verkaufer")

    End Sub

#End Region

#Region " Methods "

    Public Sub OpenPort()

        ' Unlike AnwendungsArt, this does not check EinstellungenKellnerSchluessel for Nothing, so
        ' key settings must exist before the port is opened.
        _objKeySerialConnection.Open(_objEinstellungenKassa.EinstellungenKellnerSchluessel.COMEinstellungen)

    End Sub

    Public Sub ClosePort()

        _objKeySerialConnection.Close()

    End Sub

#End Region

#Region " Events "


    Public Event KellnerSchuesselGesteckt As EventHandler(Of EventArgs)

#End Region

End Class
End Namespace
