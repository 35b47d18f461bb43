' Drives an admin password prompt for the POS client. AdminEingabeaufforderungAnzeigen stores the
' requested function, loads the admin from the client, makes the prompt visible and asks the view
' to take focus. Eingabebestätigen then passes the typed password to the client's
' KassaSperreAufheben and hides the prompt only when that succeeds. The password input is cleared
' after every confirmation.
Imports MIVETIA.POS.Touch
Imports C1.WPF
Imports MIVETIA.POS.Objects
Namespace POS.Client
Public Class AdminViewEingabeSteuerung
    Inherits ObjectBase
    ''' <summary>
    ''' Set only in the constructor; both the show and confirm methods call into it.
    ''' </summary>
    Private _objPOSClient As POSClientBase = Nothing

    Public Enum AdminViewFunktion
        none
        KassaSperreAufheben
        Rabatt
    End Enum

    Public Sub New(POSClient As POSClientBase)
        _objPOSClient = POSClient
    End Sub

#Region "Ansicht Steuerung"
    ''' <summary>
    ''' HeadLine and HinweisText have text only in KassaSperreAufheben mode, so for none and Rabatt
    ''' they are empty.
    ''' </summary>
    Public ReadOnly Property HeadLine As String
        Get
            If AdminFunktion = AdminViewFunktion.KassaSperreAufheben Then
                Return "Kassa Gesperrt!"
            End If
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property HinweisText As String
        Get
            If AdminFunktion = AdminViewFunktion.KassaSperreAufheben Then
                Return "Der Code zum Kassa entsperren wurde 5x falsch eingegeben. Bitte geben Sie hier das Administrator-Passwort ein um mit den Barverkäufen fortfahren zu können!"
            End If
            Return String.Empty
        End Get
    End Property
#End Region

    Private _strPasswortEingabe As String = Nothing
    Public Property PasswortEingabe As String
        Get
            Return _strPasswortEingabe
        End Get
        Set(value As String)
            SetProperty(_strPasswortEingabe, value, "PasswortEingabe")
        End Set
    End Property

    Private _booAdminEingabeaufforderungVisible As Boolean = False
    ''' <summary>
    ''' There is no setter, so both methods that change the field raise PropertyChanged themselves.
    ''' </summary>
    Public ReadOnly Property AdminEingabeaufforderungVisible As Boolean
        Get
            Return _booAdminEingabeaufforderungVisible
        End Get
    End Property

    Private _enuAdminFunktion As AdminViewFunktion = AdminViewFunktion.none
    Private ReadOnly Property AdminFunktion As AdminViewFunktion
        Get
            Return _enuAdminFunktion
        End Get
    End Property
    Private _objAdmin As IVerkaeufer = Nothing
    Public ReadOnly Property Admin As IVerkaeufer
        Get
            Return _objAdmin
        End Get
    End Property
    Public Function Eingabebestätigen() As Boolean
        ' Only KassaSperreAufheben is acted on; in any other mode the method clears the input and
        ' returns False.
        If AdminFunktion = AdminViewFunktion.KassaSperreAufheben Then
            If _objPOSClient.KassaSperreAufheben(PasswortEingabe, True) Then
                _booAdminEingabeaufforderungVisible = False
                OnPropertyChanged("AdminEingabeaufforderungVisible")
                ' The input is cleared on success as well as on failure.
                PasswortEingabe = Nothing
                Return True
            End If
        End If
        PasswortEingabe = Nothing
        Return False
    End Function

    Public Event SetFocusAdminViewEingabeSteuerung As EventHandler(Of EventArgs)
    ''' <summary>
    ''' As an Async Sub the caller cannot await it. If GetAdmin throws, visibility and notifications
    ''' are skipped, so the prompt is never shown.
    ''' </summary>
    Public Async Sub AdminEingabeaufforderungAnzeigen(AdminViewFunktion As AdminViewFunktion)
        _enuAdminFunktion = AdminViewFunktion
        Try
            Me._objAdmin = Await _objPOSClient.GetAdmin()
        Catch ex As Exception
            Throw ex
        End Try
        _booAdminEingabeaufforderungVisible = True
        OnPropertyChanged("AdminEingabeaufforderungVisible")
        OnPropertyChanged("HeadLine")
        OnPropertyChanged("HinweisText")
        ' Raised last, after the view has been told the prompt is visible.
        RaiseEvent SetFocusAdminViewEingabeSteuerung(Me, EventArgs.Empty)
    End Sub

End Class
End Namespace
