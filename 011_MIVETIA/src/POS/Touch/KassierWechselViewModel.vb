' Login dialog that switches the till's active seller, or in quick-park mode confirms a given
' seller's password before parking. Choosing a seller clears the typed password. Every password
' change reruns GetPasswortOk, which drives the OK button, the info text and its visibility, and
' the same check backs the data-annotation validation. OKCommand, Enter and the keyboard's confirm
' all run Speichern, which checks again and then parks or sets the client's seller. An inserted
' waiter key also ends the dialog as successful, and on close the client learns whether the login
' was abandoned.
Imports MIVETIA.Caching.Client
Imports MIVETIA.POS.Client
Imports System.ComponentModel.DataAnnotations
Namespace POS.Touch
Public Class KassierWechselViewModel
    Inherits POSViewModelBase

#Region "private Const"
    Const _strPasswortInfo As String = "Kennwort falsch"
    Const _strPasswortErforderlichInfo As String = "Kennwort erforderlich"
    Const _strTitel As String = "Verkäufer anmelden"
#End Region

#Region "private Members"
    ''' <summary>
    ''' Set only when the dialog ends as a successful login, through Speichern or a waiter key.
    ''' WindowClosed passes its negation to LogOnDialogClosed.
    ''' </summary>
    Private _booOK As Boolean = False
    ''' <summary>
    ''' Decides in Speichern between Client.Schnellparken and replacing Client.Verkaeufer.
    ''' </summary>
    Private _booSchnellparken As Boolean = False

    Private _objVerkaeufer As IVerkaeufer = Nothing
    Private _strPasswort As String = Nothing

    Private _strPasswortInfo_Text As String = String.Empty
    Private _booOKButton_enabled As Boolean = False

    ''' <summary>
    ''' Quick-park mode reverses these defaults: it hides the seller list, and with it the
    ''' close-till button, and shows the cancel button.
    ''' </summary>
    Private _objVerkaeuferListeVisibillity As System.Windows.Visibility = Windows.Visibility.Visible
    Private _objAbbrechenButtonVisibillity As System.Windows.Visibility = Windows.Visibility.Collapsed
#End Region

    ''' <summary>
    ''' Preselects the client's current seller in normal, non-parking mode.
    ''' </summary>
    Public Sub New(CurrentClient As POSClientBase)

        MyBase.New(CurrentClient)

        Initialize(CurrentClient.Verkaeufer, False)


    End Sub
    Public Sub New(CurrentClient As POSClientBase, Verkaeufer As IVerkaeufer, Schnellparken As Boolean)

        MyBase.New(CurrentClient)
        Initialize(Verkaeufer, Schnellparken)
    End Sub
    ''' <summary>
    ''' Assigning Verkaeufer resets Passwort, which runs the first OK check. The waiter-key handler
    ''' attached here is detached again in WindowClosed.
    ''' </summary>
    Private Sub Initialize(Verkaeufer As IVerkaeufer, Schnellparken As Boolean)

        _booSchnellparken = Schnellparken
        If Schnellparken Then
            ' Verkaeufer must be set in this mode, because its Name goes into the title.
            Me.Titel = String.Format("Kennworteingabe für Verkäufer {0} erforderlich", Verkaeufer.Name)
            _objVerkaeuferListeVisibillity = System.Windows.Visibility.Collapsed
            _objAbbrechenButtonVisibillity = System.Windows.Visibility.Visible
        Else
            Me.Titel = _strTitel
        End If

        Me.Verkaeufer = Verkaeufer


        Me.KeyboardBereich = New KeyboardDialogViewModel(Me.Client)
        AddHandler Me.KeyboardBereich.EingabeTextUebernehmen, AddressOf HandleOKCommand


        If Me.Client.KeyManager IsNot Nothing Then
            AddHandler Me.Client.KeyManager.KellnerSchuesselGesteckt, AddressOf HandleKellnerSchuesselGesteckt
        End If
        Me.SchliessenCommand = Me.CreateFunktionsCommand(FunktionsType.FensterSchliessen)

    End Sub


    Public Property OKCommand As New Command(AddressOf Speichern)
    Public Property SchliessenCommand As FunktionsCommand
    Public Property AbbrechenCommand As New Command(AddressOf Abbrechen)

    Public Property KeyboardBereich As KeyboardDialogViewModel

    Public Property Verkaeufer As IVerkaeufer
        Get
            Return _objVerkaeufer
        End Get
        Set(value As IVerkaeufer)
            _objVerkaeufer = value
            OnPropertyChanged("Verkaeufer")
            ' Every seller change forces the password to be typed again and re-evaluates OK
            ' against the new seller's Kennwort.
            Me.Passwort = Nothing
        End Set
    End Property


    <CustomValidation(GetType(KassierWechselViewModel), "PasswortValidation")>
    Public Property Passwort As String
        Get
            Return _strPasswort
        End Get
        Set(value As String)
            _strPasswort = value

            ' Every assignment, including the Nothing set by the Verkaeufer setter, recomputes the
            ' OK state and the info text.
            CheckOKButtonState()
            OnPropertyChanged("Passwort")
        End Set
    End Property

    Public ReadOnly Property PasswortInfo As String
        Get
            Return _strPasswortInfo_Text
        End Get
    End Property

    ''' <summary>
    ''' The info is visible exactly while OK is disabled. The text is rewritten only when a check
    ''' fails, so it keeps the last failure message.
    ''' </summary>
    Public ReadOnly Property PasswortInfo_Visiblity As System.Windows.Visibility
        Get
            If Me.OKButton_enabled = False Then
                Return System.Windows.Visibility.Visible
            Else
                Return System.Windows.Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property OKButton_enabled As Boolean
        Get
            Return _booOKButton_enabled
        End Get
    End Property

    Public ReadOnly Property VerkaeuferListeVisibillity As System.Windows.Visibility
        Get
            Return _objVerkaeuferListeVisibillity
        End Get
    End Property
    ''' <summary>
    ''' Mirrors the seller list, so it is hidden in quick-park mode.
    ''' </summary>
    Public ReadOnly Property KassaSchliesenButtonVisibillity As System.Windows.Visibility
        Get
            Return Me.VerkaeuferListeVisibillity
        End Get
    End Property
    Public ReadOnly Property AbbrechenButtonVisibillity As System.Windows.Visibility
        Get
            Return _objAbbrechenButtonVisibillity
        End Get
    End Property


    ''' <summary>
    ''' A seller with a Kennwort needs an exactly equal password (case-sensitive String.Equals). A
    ''' seller without one, or no seller at all, needs an empty password. Example: with Kennwort
    ''' "1234", the entry "123" sets "Kennwort falsch" and returns False, while Nothing sets
    ''' "Kennwort erforderlich". PasswortInfo is raised only when its text actually changes.
    ''' </summary>
    Private Function GetPasswortOk() As Boolean
        Dim booOK As Boolean = True
        If Me.Verkaeufer IsNot Nothing Then

            If String.IsNullOrEmpty(Me.Verkaeufer.Kennwort) = False Then
                If String.IsNullOrEmpty(Me.Passwort) = True Then
                    If Me.PasswortInfo <> _strPasswortErforderlichInfo Then
                        _strPasswortInfo_Text = _strPasswortErforderlichInfo
                        OnPropertyChanged("PasswortInfo")
                    End If
                    booOK = False
                Else
                    If Me.Verkaeufer.Kennwort.Equals(Me.Passwort) = False Then
                        If Me.PasswortInfo <> _strPasswortInfo Then
                            _strPasswortInfo_Text = _strPasswortInfo
                            OnPropertyChanged("PasswortInfo")
                        End If
                        booOK = False
                    End If
                End If

            Else
                If String.IsNullOrEmpty(Me.Passwort) = False Then
                    If Me.PasswortInfo <> _strPasswortInfo Then
                        _strPasswortInfo_Text = _strPasswortInfo
                        OnPropertyChanged("PasswortInfo")
                    End If
                    booOK = False
                End If
            End If

        Else
            If Me.Verkaeufer Is Nothing And String.IsNullOrEmpty(Me.Passwort) = False Then
                If Me.PasswortInfo <> _strPasswortInfo Then
                    _strPasswortInfo_Text = _strPasswortInfo
                    OnPropertyChanged("PasswortInfo")
                End If
                booOK = False
            End If
        End If

        Return booOK
    End Function

    ''' <summary>
    ''' Notifies only when the result flips. PasswortInfo_Visiblity is raised with it because that
    ''' property derives from OKButton_enabled.
    ''' </summary>
    Private Sub CheckOKButtonState()
        Dim booOKButton_enabled As Boolean = GetPasswortOk()
        If booOKButton_enabled <> Me.OKButton_enabled Then
            _booOKButton_enabled = booOKButton_enabled
            OnPropertyChanged("OKButton_enabled")
            OnPropertyChanged("PasswortInfo_Visiblity")
        End If
    End Sub


    ''' <summary>
    ''' Shared so CustomValidationAttribute can call it. The passed value is ignored: the instance
    ''' from context.ObjectInstance is checked, and its PasswortInfo becomes the error message.
    ''' </summary>
    Shared Function PasswortValidation(value As String, context As ValidationContext) As ValidationResult
        Dim objViewModel As KassierWechselViewModel = DirectCast(context.ObjectInstance, KassierWechselViewModel)
        If objViewModel.GetPasswortOk() Then
            Return ValidationResult.Success
        Else
            Return New ValidationResult(objViewModel.PasswortInfo)
        End If
    End Function

    ''' <summary>
    ''' Enter saves only while OK is enabled. Other keys are ignored.
    ''' </summary>
    Public Sub KeyDown_Delegate(sender As System.Object, e As System.Windows.Input.KeyEventArgs)
        Select Case e.Key
            Case System.Windows.Input.Key.Enter
                If Me.OKButton_enabled Then
                    Speichern()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Checks the password again on its own, because the keyboard path reaches it whether or not OK
    ''' is enabled. With no seller selected it skips all checks and client updates but still closes
    ''' as successful.
    ''' </summary>
    Private Sub Speichern()
        If Me.Verkaeufer IsNot Nothing Then

            If String.IsNullOrEmpty(Me.Verkaeufer.Kennwort) = False Then
                If Me.Passwort Is Nothing OrElse Me.Verkaeufer.Kennwort.Equals(Me.Passwort) = False Then
                    CacheContainer.UIFunctions.ShowMessageBoxError("Kennwort ungültig.")
                    Exit Sub
                End If

            Else
                If String.IsNullOrEmpty(Me.Passwort) = False Then
                    CacheContainer.UIFunctions.ShowMessageBoxError("Kennwort ungültig.")
                    Exit Sub
                End If
            End If

            If _booSchnellparken Then
                Me.Client.Schnellparken(Me.Verkaeufer)
            Else
                Me.Client.Verkaeufer = Me.Verkaeufer
                If Me.Client.EinstellungenKassa.KellnerSchluesselVerwenden Then
                    Me.Client.KeyManagerAnmeldung = False
                End If
            End If
        End If
        _booOK = True
        Me.Close(False)
    End Sub


    ''' <summary>
    ''' Leaves _booOK False, so LogOnDialogClosed is told the login was not completed.
    ''' </summary>
    Private Sub Abbrechen()
        Me.Close(True)
    End Sub
    ''' <summary>
    ''' Runs on every way the window closes. LogOnDialogClosed receives True whenever no successful
    ''' login happened.
    ''' </summary>
    Private Sub KassierWechselViewModel_WindowClosed(sender As Object, e As EventArgs) Handles Me.WindowClosed
        If Me.Client.KeyManager IsNot Nothing Then
            RemoveHandler Me.Client.KeyManager.KellnerSchuesselGesteckt, AddressOf HandleKellnerSchuesselGesteckt
        End If
        Me.Client.LogOnDialogClosed(_booOK = False)
    End Sub
    ''' <summary>
    ''' Wraps the keyboard path so that exceptions from client calls are shown instead of escaping
    ''' the event handler.
    ''' </summary>
    Private Sub HandleOKCommand()
        Try
            Speichern()
        Catch ex As Exception
            CacheContainer.UIFunctions.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' An inserted waiter key counts as success here without a password check or a seller change.
    ''' </summary>
    Private Sub HandleKellnerSchuesselGesteckt(sender As Object, e As EventArgs)
        _booOK = True
        Me.Close(False)
    End Sub

    ''' <summary>
    ''' Closing the window closes this dialog first, with _booOK still False, then forwards the
    ''' function to the client. Every other function goes to the base handler.
    ''' </summary>
    Protected Overrides Async Sub FunktionAusfuehren(Of T As IFunktionsButton)(Funktion As T)
        If Funktion.Type = FunktionsType.FensterSchliessen Then
            Me.Close(False)
            Await Me.Client.FunktionAusfuehren(Funktion)
        Else
            MyBase.FunktionAusfuehren(Funktion)
        End If
    End Sub

End Class
End Namespace
