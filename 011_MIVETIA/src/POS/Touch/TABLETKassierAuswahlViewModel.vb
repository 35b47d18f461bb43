' Lets the user pick a cashier on the tablet and confirm with that cashier's password before the
' client switches to it. Setting Verkaeufer clears Passwort, and each Passwort change reruns
' GetPasswortOk through CheckOKButtonState, which updates the info text and the OK button state.
' The same check also serves the attribute validation. Speichern repeats the test with message
' boxes, stores the cashier on the client and returns to the entry screen. The shared Anzeigen
' remembers the previously active view model so that an inserted waiter key can return there.
Imports MIVETIA.POS.Client
Imports MIVETIA.Caching.Client
Imports System.ComponentModel.DataAnnotations
Imports System.Windows
Imports System.Windows.Input

Namespace POS.Touch
Public Class TABLETKassierAuswahlViewModel
    Inherits POSViewModelBase

#Region "Felder"

    Private Const _strPasswortInfo As String = "Kennwort falsch"
    Private Const _strPasswortErforderlichInfo As String = "Kennwort erforderlich"
    Private _OKCommand As Command
    Private _SchliessenCommand As FunktionsCommand
    Private _VerkaeuferViewerNextPageCommand As Command
    Private _VerkaeuferViewerPreviousPageCommand As Command
    Private _TabletKeyboardBereich As TabletKeyboardViewModel
    Private _objVerkaeufer As IVerkaeufer = Nothing
    Private _strPasswort As String = Nothing
    Private _strPasswortInfo_Text As String = String.Empty
    ''' <summary>
    ''' Starts False, so OK is disabled and the info area visible until the first Passwort
    ''' assignment runs CheckOKButtonState.
    ''' </summary>
    Private _booOKButton_enabled As Boolean = False
    ''' <summary>
    ''' Shared by all instances: Anzeigen sets it to the view model active before this screen, and
    ''' KellnerSchuesselGesteckt reads it to go back there.
    ''' </summary>
    Private Shared _objFromViewModel As ViewModelBase = Nothing

#End Region

#Region "Konstruktor"

    Public Sub New(CurrentClient As POSClientBase)
        MyBase.New(CurrentClient)
        OKCommand = New Command(AddressOf Speichern)
        VerkaeuferViewerNextPageCommand = New Command(AddressOf VerkaeuferViewerNextPage)
        VerkaeuferViewerPreviousPageCommand = New Command(AddressOf VerkaeuferViewerPreviousPage)
        SchliessenCommand = CreateFunktionsCommand(FunktionsType.FensterSchliessen)
        TabletKeyboardBereich = New TabletKeyboardViewModel(Me.Client)

        ' Without a key manager this screen does not react to the waiter key.
        If Me.Client.KeyManager IsNot Nothing Then
            AddHandler Me.Client.KeyManager.KellnerSchuesselGesteckt, AddressOf KellnerSchuesselGesteckt
        End If
    End Sub

#End Region

#Region "Properties"

    Public Property OKCommand As Command
        Get
            Return _OKCommand
        End Get
        Set(value As Command)
            _OKCommand = value
        End Set
    End Property

    Public Property SchliessenCommand As FunktionsCommand
        Get
            Return _SchliessenCommand
        End Get
        Set(value As FunktionsCommand)
            _SchliessenCommand = value
        End Set
    End Property

    Public Property VerkaeuferViewerNextPageCommand As Command
        Get
            Return _VerkaeuferViewerNextPageCommand
        End Get
        Set(value As Command)
            _VerkaeuferViewerNextPageCommand = value
        End Set
    End Property

    Public Property VerkaeuferViewerPreviousPageCommand As Command
        Get
            Return _VerkaeuferViewerPreviousPageCommand
        End Get
        Set(value As Command)
            _VerkaeuferViewerPreviousPageCommand = value
        End Set
    End Property

    Public Property TabletKeyboardBereich As TabletKeyboardViewModel
        Get
            Return _TabletKeyboardBereich
        End Get
        Set(value As TabletKeyboardViewModel)
            _TabletKeyboardBereich = value
        End Set
    End Property

    Public Property Verkaeufer As IVerkaeufer
        Get
            Return _objVerkaeufer
        End Get
        Set
            _objVerkaeufer = Value
            OnPropertyChanged("Verkaeufer")
            ' Picking a cashier resets the typed password through the Passwort setter, so the OK
            ' state is recomputed for the new cashier.
            Passwort = Nothing
        End Set
    End Property

    ''' <summary>
    ''' The attribute points to the shared PasswortValidation, which reuses GetPasswortOk on the
    ''' instance being validated.
    ''' </summary>
    <CustomValidation(GetType(TABLETKassierAuswahlViewModel), "PasswortValidation")>
    Public Property Passwort As String
        Get
            Return _strPasswort
        End Get
        Set(value As String)
            _strPasswort = value
            ' The button state and PasswortInfo are updated before the Passwort notification, so
            ' bindings reacting to the new password already see current values.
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
    ''' Visible whenever OK is disabled, so the info text shows only while the password check fails.
    ''' </summary>
    Public ReadOnly Property PasswortInfo_Visiblity As Visibility
        Get
            If OKButton_enabled = False Then
                Return Visibility.Visible
            End If
            Return Visibility.Collapsed
        End Get
    End Property

    Public ReadOnly Property OKButton_enabled As Boolean
        Get
            Return _booOKButton_enabled
        End Get
    End Property

#End Region

#Region "Methoden"

    Public Sub GotoCurrentVerkaufer()
        Me.Client.TABLETViewSteuerung.VerkauferViewer.GotoCurrentVerkaufer(Me.Client.Verkaeufer)
        Verkaeufer = Me.Client.Verkaeufer
    End Sub

    Private Sub VerkaeuferViewerNextPage()
        Me.Client.TABLETViewSteuerung.VerkauferViewer.NextPage()
    End Sub

    Private Sub VerkaeuferViewerPreviousPage()
        Me.Client.TABLETViewSteuerung.VerkauferViewer.PreviousPage()
    End Sub

    ''' <summary>
    ''' Returns True unless a check fails. For a cashier with a Kennwort, an empty Passwort gives
    ''' "Kennwort erforderlich" and a different one gives "Kennwort falsch". A password typed for a
    ''' cashier without a Kennwort, or with no cashier selected, also gives "Kennwort falsch".
    ''' PasswortInfo is changed and notified only when the text differs, and on success it keeps its
    ''' last text.
    ''' </summary>
    Private Function GetPasswortOk() As Boolean

        Dim booPasswortOk As Boolean = True

        If Verkaeufer IsNot Nothing Then
            If String.IsNullOrEmpty(Verkaeufer.Kennwort) = False Then

                'Es ist ein Kennwort angemeldet
                If String.IsNullOrEmpty(Passwort) Then

                    If PasswortInfo <> _strPasswortErforderlichInfo Then
                        _strPasswortInfo_Text = _strPasswortErforderlichInfo
                        OnPropertyChanged("PasswortInfo")
                    End If

                    booPasswortOk = False
                Else
                    ' String.Equals compares exactly and case-sensitively: Kennwort "Ab1" with
                    ' Passwort "ab1" fails.
                    If Verkaeufer.Kennwort.Equals(Passwort) = False Then

                        If PasswortInfo <> _strPasswortInfo Then
                            _strPasswortInfo_Text = _strPasswortInfo
                            OnPropertyChanged("PasswortInfo")
                        End If

                        booPasswortOk = False
                    End If
                End If

            Else
                If String.IsNullOrEmpty(Passwort) = False Then

                    'Kein Passwort aber es wurde eingegeben
                    If PasswortInfo <> _strPasswortInfo Then
                        _strPasswortInfo_Text = _strPasswortInfo
                        OnPropertyChanged("PasswortInfo")
                    End If

                    booPasswortOk = False
                End If

            End If
        Else
            If Verkaeufer Is Nothing And String.IsNullOrEmpty(Passwort) = False Then

                'Kein Kassierer ausgewählt aber es wurde ein Passwort eingegeben
                If PasswortInfo <> _strPasswortInfo Then
                    _strPasswortInfo_Text = _strPasswortInfo
                    OnPropertyChanged("PasswortInfo")
                End If

                booPasswortOk = False
            End If
        End If


        Return booPasswortOk
    End Function

    Private Sub CheckOKButtonState()
        Dim booNewOKButtonState As Boolean = GetPasswortOk()

        ' Notifies only on a real change, so typing more characters of a still-wrong password
        ' raises no further events.
        If booNewOKButtonState <> OKButton_enabled Then
            _booOKButton_enabled = booNewOKButtonState
            OnPropertyChanged("OKButton_enabled")
            OnPropertyChanged("PasswortInfo_Visiblity")
        End If


    End Sub

    ''' <summary>
    ''' DirectCast requires the validation context to target this view model. The error message is
    ''' whatever PasswortInfo holds after GetPasswortOk updated it.
    ''' </summary>
    Public Shared Function PasswortValidation(value As String, context As ValidationContext) As ValidationResult
        Dim objTABLETKassierAuswahlViewModel As TABLETKassierAuswahlViewModel = DirectCast(context.ObjectInstance, TABLETKassierAuswahlViewModel)

        If objTABLETKassierAuswahlViewModel.GetPasswortOk() = False Then
            Return New ValidationResult(objTABLETKassierAuswahlViewModel.PasswortInfo)
        End If

        Return ValidationResult.Success
    End Function

    Public Sub KeyDown_Delegate(sender As Object, e As System.Windows.Input.KeyEventArgs)
        Select Case e.Key
            Case Key.Enter
                ' Enter saves only when the OK button would be enabled.
                If OKButton_enabled Then
                    Speichern()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Rechecks the password regardless of the button state. Here only Nothing counts as missing:
    ''' an empty string for a cashier with a Kennwort reaches Equals and fails there. With no
    ''' cashier selected nothing is checked and the client's cashier stays unchanged, but the screen
    ''' still closes.
    ''' </summary>
    Private Sub Speichern()
        If Verkaeufer IsNot Nothing Then
            If String.IsNullOrEmpty(Verkaeufer.Kennwort) = False Then

                'Es ist ein Kennwort angemeldet
                If Passwort Is Nothing Then
                    CacheContainer.UIFunctions.ShowMessageBoxError("Kennwort ungültig.")
                    Return
                Else
                    If Verkaeufer.Kennwort.Equals(Passwort) = False Then
                        CacheContainer.UIFunctions.ShowMessageBoxError("Kennwort ungültig.")
                        Return
                    End If
                End If

            Else
                If String.IsNullOrEmpty(Passwort) = False Then

                    'Kein Passwort aber es wurde eingegeben
                    CacheContainer.UIFunctions.ShowMessageBoxError("Kennwort ungültig.")
                    Return
                End If

            End If

            Me.Client.Verkaeufer = Verkaeufer
        End If

        ' Reached on every path that did not return, including when no cashier was selected.
        TABLETMainViewModel.Current.ZurueckZuEinstieg()

        Me.Client.LogOnDialogClosed(False)
    End Sub

    ''' <summary>
    ''' Handles the key manager event: it leaves the screen without a password check and without
    ''' changing Verkaeufer. It goes to the remembered view model, or else to the entry screen.
    ''' </summary>
    Private Sub KellnerSchuesselGesteckt()
        If _objFromViewModel IsNot Nothing Then
            TABLETMainViewModel.Current.ActiveViewModel = _objFromViewModel
        Else
            TABLETMainViewModel.Current.ZurueckZuEinstieg()
        End If

        Me.Client.LogOnDialogClosed(False)
    End Sub

#End Region

#Region "shared Methoden"

    ''' <summary>
    ''' The previous view model is stored only when one is active, otherwise the older value stays.
    ''' When SelectViewModel returns False, a new instance with the main client is made active.
    ''' </summary>
    Public Shared Sub Anzeigen()
        If TABLETMainViewModel.Current.ActiveViewModel IsNot Nothing Then
            _objFromViewModel = TABLETMainViewModel.Current.ActiveViewModel
        End If

        If TABLETMainViewModel.Current.SelectViewModel(GetType(TABLETKassierAuswahlViewModel)) = False Then
            TABLETMainViewModel.Current.ActiveViewModel = New TABLETKassierAuswahlViewModel(TABLETMainViewModel.Current.Client)
        End If
    End Sub

#End Region

End Class
End Namespace
