' Three view models back touch-screen till dialogs. LaufkundschaftViewModel collects walk-in
' customer details and, on OK, hands them to the till client as a customer search result.
' OptionenViewModel pages through the option buttons and picks one. In admin mode it instead opens
' OptionenDefinitionViewModel, which edits one button through its own OptionButtonDefinitionClient
' and disposes that client when its window closes. The keyboard and numeric-pad dialogs write
' their input back only through their EingabeTextUebernehmen handlers.
Option Explicit On
Option Infer Off
Option Strict On


Namespace POS.Touch
	Public Class LaufkundschaftViewModel
		Inherits POSViewModelBase

#Region "Ctor"
		Public Sub New(CurrentClient As MIVETIA.POS.Client.POSClientBase)
            MyBase.New(CurrentClient)

            Titel = "Laufkundschaft"
            KeyboardViewModel = New KeyboardDialogViewModel(Client)

            ' A current customer already marked as walk-in seeds the dialog with that customer's
            ' info kind, blank-line count and line texts. Otherwise the defaults of the fields
            ' apply.
            If Client.Kunde IsNot Nothing AndAlso Client.Kunde.Laufkundschaft Then
                With Client.Kunde
                    LaufKundschafInfoArt = .LaufkundschaftInfoArt
                    AnzahlLeerzeilen = .LaufkundschaftAnzahlLeerzeilen

                    ' The lines are copied, so the dialog edits its own lines rather than the
                    ' customer's, and edits made before cancelling do not reach the customer. The
                    ' backing field is set directly because the property is read-only, so the
                    ' change notification has to be raised by hand.
                    _objLaufkundschaftZeilen = New List(Of ILaufkundschaftInfoZeile)(From Zeile As ILaufkundschaftInfoZeile In .LaufkundschaftZeilen Select New LaufkundschaftInfoZeile With {.Text = Zeile.Text})
                    OnPropertyChanged("LaufkundschaftZeilen")
                End With
            Else
                ' Without a walk-in customer, eight empty lines are created (i runs from 0 to 7).
                ' These lines are the editable slots the dialog shows.
                For i As Integer = 0 To 7
                    LaufkundschaftZeilen.Add(New LaufkundschaftInfoZeile())
                Next
            End If

            ' The call is an Async Sub and is not awaited, so the constructor returns first.
            ' AnzahlLeerzeilen is replaced when the client answers, even when it was just taken
            ' from the customer above.
            GetAnzahlLeerzeilenLaufkundschaft()
        End Sub
#End Region

#Region "Commands"
        Public Property KeyboardViewModel As KeyboardDialogViewModel

        Public Property OKCommand As New Command(AddressOf OKDelegate)

        ''' <summary>
        ''' Builds a fresh result flagged as walk-in from the dialog's current state. It validates
        ''' that result and only then selects it on the client and closes.
        ''' </summary>
        Private Sub OKDelegate()
            Try
                Dim objKundeSuchergebnis As New KundeSuchergebnis
                objKundeSuchergebnis.Laufkundschaft = True
                objKundeSuchergebnis.LaufkundschaftInfoArt = LaufKundschafInfoArt
                objKundeSuchergebnis.LaufkundschaftAnzahlLeerzeilen = AnzahlLeerzeilen
                ' The dialog's own list is handed over, not another copy.
                objKundeSuchergebnis.LaufkundschaftZeilen = LaufkundschaftZeilen

                ' In Text mode an empty or null LaufkundschaftZeilenValue is rejected. The message
                ' box appears and the method returns before selecting, so the dialog stays open
                ' for input.
                If LaufKundschafInfoArt = LaufkundschafInfoArt.Text AndAlso String.IsNullOrEmpty(objKundeSuchergebnis.LaufkundschaftZeilenValue) Then
                    Caching.Client.CacheContainer.UIFunctions.ShowMessageBoxError("Geben Sie Name und Anschrift der Laufkundschaft ein. Möchten Sie nichts erfassen, brechen Sie den Vorgang mit ‚Abbrechen‘ ab.")
                    Return
                End If

                Client.KundeAuswaehlen(objKundeSuchergebnis, False)

                ' OK closes with False, while cancel closes with True.
                Close(False)

            Catch ex As Exception
                Caching.Client.CacheContainer.UIFunctions.ShowException(ex)
            End Try
		End Sub

		Public Property AbbrechenCommand As New Command(AddressOf AbbrechenDelegate)
		Private Sub AbbrechenDelegate()
            Try
                Close(True)
            Catch ex As Exception
                Caching.Client.CacheContainer.UIFunctions.ShowException(ex)
            End Try
        End Sub
#End Region

#Region "Properties"
		Private _objLaufkundschaftZeilen As New List(Of ILaufkundschaftInfoZeile)
		Public ReadOnly Property LaufkundschaftZeilen As List(Of ILaufkundschaftInfoZeile)
			Get
				Return _objLaufkundschaftZeilen
			End Get
		End Property

		''' <summary>
		''' Default of 3 until the client's value arrives or a walk-in customer supplies one.
		''' </summary>
		Private _intAnzahlLeerzeilen As Integer = 3
		Public Property AnzahlLeerzeilen As Integer
            Set(ByVal value As Integer)
                SetProperty(_intAnzahlLeerzeilen, value, "AnzahlLeerzeilen")
            End Set
            Get
                Return _intAnzahlLeerzeilen
            End Get
        End Property

        ''' <summary>
        ''' Text is the default, so OK requires line text unless another info kind is chosen.
        ''' </summary>
        Private _objLaufKundschafInfoArt As LaufkundschafInfoArt = LaufkundschafInfoArt.Text
        Public Property LaufKundschafInfoArt As LaufkundschafInfoArt
            Set(ByVal value As LaufkundschafInfoArt)
                SetProperty(_objLaufKundschafInfoArt, value, "LaufKundschafInfoArt")
            End Set
            Get
                Return _objLaufKundschafInfoArt
            End Get
        End Property

#End Region

#Region "Funktionen"
        ''' <summary>
        ''' Assigning through the property lets SetProperty raise the change notification for the
        ''' bound view.
        ''' </summary>
        Private Async Sub GetAnzahlLeerzeilenLaufkundschaft()
            AnzahlLeerzeilen = Await Client.GetLeerzeilenLaufkundschaft
        End Sub

#End Region
    End Class

	Public Class OptionenViewModel
		Inherits POSViewModelBase

#Region "Ctor"
		Public Sub New(CurrentClient As MIVETIA.POS.Client.POSClientBase)
			MyBase.New(CurrentClient)
		End Sub

#End Region

#Region "Commands"
        Public Property OptionsButtonViewerPreviousPageCommand As New Command(AddressOf PreviousPage)
		Private Sub PreviousPage()
			Client.Optionen.OptionButtonViewer.PreviousPage()
		End Sub

		Public Property OptionsButtonViewerNetxtPageCommand As New Command(AddressOf NextPage)
		Private Sub NextPage()
			Client.Optionen.OptionButtonViewer.NextPage()
		End Sub

		Public Property ButtonCommand As New Command(Of IOptionsButton)(AddressOf ButtonCommandAction)
		''' <summary>
		''' The admin mode decides what a tap means: edit the button definition, or select the
		''' button's text and price as the current option.
		''' </summary>
		Private Sub ButtonCommandAction(ByVal Button As IOptionsButton)
            If Client.AdminModus Then
                ' Each edit dialog gets its own definition client, and the dialog's WindowClosed
                ' handler disposes it.
                Dim objPOSClient As New MIVETIA.POS.Client.OptionButtonDefinitionClient(Button, Client)
                DialogWindow.ShowDialogWindow(New OptionenDefinitionViewModel(objPOSClient), New OptionenDefinitionView)
            Else
				Client.Optionen.SetSelectedOption(Button.Text, Button.Preis)
			End If
		End Sub

#End Region
	End Class

	Public Class OptionenDefinitionViewModel
		Inherits ViewModelBase

#Region "Ctor"
        Public Sub New(CurrentClient As MIVETIA.POS.Client.OptionButtonDefinitionClient)
            _objClient = CurrentClient
            Titel = "Optionen verwalten"
            ' The product-group choice of the button is built from the till's groups.
            OptionsButton.Warengruppen = CurrentClient.POSClient.WarengruppenAuswahl
            ' Admin mode is initialised after the product groups are assigned.
            CurrentClient.OptionsButton.InitializeAdminMode()
		End Sub

		''' <summary>
		''' Disposing on close covers every way the window ends: save, delete and plain closing.
		''' </summary>
		Private Sub OptionenDefinitionViewModel_WindowClosed(sender As Object, e As EventArgs) Handles Me.WindowClosed
			Client.Dispose()
		End Sub

#End Region

#Region "Commands"
		Public Property SpeichernCommand As New Command(AddressOf SpeichernDelegate)
		''' <summary>
		''' The window closes only after saving succeeds. A failed save shows the exception and
		''' keeps the dialog open for another try.
		''' </summary>
		Private Async Sub SpeichernDelegate()
            Try
                Await Client.Speichern()
                Close(False)
            Catch ex As Exception
                Caching.Client.CacheContainer.UIFunctions.ShowException(ex)
            End Try
        End Sub

		Public Property LoeschenCommand As New Command(AddressOf LoeschenDelegate)
        ''' <summary>
        ''' Nothing is deleted unless the user answers yes. A failed delete shows the exception and
        ''' leaves the window open.
        ''' </summary>
        Private Async Sub LoeschenDelegate()
            If Caching.Client.CacheContainer.UIFunctions.ShowMessageBoxYesNo("Möchten Sie diesen Button wirklich löschen?") Then
                Try
                    Dim _MustClose As Boolean
                    Await Client.Loeschen()
                    If Not _MustClose Then Close(False)
                Catch ex As Exception
                    Caching.Client.CacheContainer.UIFunctions.ShowException(ex)
                End Try
            End If
        End Sub

		Public Property TastaturCommand As New Command(AddressOf TastaturDelegate)
        Private Async Sub TastaturDelegate()
            ' The keyboard starts with the button's current text, limited to
            ' Client.String_Max_Length characters.
            Dim objViewModel As New KeyboardDialogViewModel("Text:", Client.OptionsButton.Text, Client.String_Max_Length, Client.POSClient)
            objViewModel.Titel = "Optionen verwalten"

            ' The text is copied only when the keyboard raises EingabeTextUebernehmen, so
            ' dismissing it leaves the button unchanged.
            AddHandler objViewModel.EingabeTextUebernehmen, Sub(sender, e) Client.OptionsButton.Text = objViewModel.EingabeText

            Await KeyboardWindow.ShowKeyboardWindow(objViewModel)
        End Sub

		Public Property NumericKeyPadCommand As New Command(AddressOf NumericKeyPadDelegate)
        Private Async Sub NumericKeyPadDelegate()
            ' The pad starts with the current price as text, with 999999 passed as its limit.
            Dim objViewModel As New NumericKeyPadDialogViewModel("Preis:", Client.OptionsButton.Preis.ToString, 999999, True)
            objViewModel.Titel = "Optionen verwalten"

            ' CDec converts the entered text using the current culture before it is stored as the
            ' price.
            AddHandler objViewModel.EingabeTextUebernehmen, Sub(sender, e) Client.OptionsButton.Preis = CDec(objViewModel.EingabeText)

            Await NumericKeyPadWindow.ShowNumericKeyPadWindow(objViewModel)
        End Sub

#End Region

#Region "Properties"
        ''' <summary>
        ''' Set once in the constructor, and disposed in the WindowClosed handler.
        ''' </summary>
        Private _objClient As MIVETIA.POS.Client.OptionButtonDefinitionClient = Nothing
        Public ReadOnly Property Client As MIVETIA.POS.Client.OptionButtonDefinitionClient
            Get
                Return _objClient
            End Get
        End Property

#End Region

#Region "Funktionen"

#End Region
	End Class

End Namespace
