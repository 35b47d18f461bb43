' Backs the touch parking screen by wiring commands to small handlers that forward to the client's
' park function: cancel, back, finish, table paging, bon selection and splitting. Enter and Escape
' map onto the same save and cancel handlers. Entering the current bon's name and showing the
' parked positions open keyboard and dialog windows asynchronously. Entered text is written back
' only from the keyboard's acceptance event.
Imports MIVETIA.Caching.Client
Imports System.Windows.Input
Imports MIVETIA.POS.Client


Namespace POS.Touch
Public Class ParkbereichViewModel
	Inherits POSViewModelBase


#Region "Primitive Properties"

    Public Property OpenPopUpCommand() As Command
    Public Property AbbrechenCommand() As Command
    Public Property ZurueckCommand() As Command
    Public Property WeiterCommand() As Command
    Public Property SpeichernCommand() As Command

    Public Property TastaturCommand() As Command

    Public Property TischeViewerPreviousPageCommand() As Command
    Public Property TischeViewerNextPageCommand() As Command


    ' Info anzeige
    Public Property InfoCommand() As Command


    Public Property WiederaufnahmeViewModel() As WiederaufnahmeViewModel
    ''' <summary>
    ''' Auswahl Command eines geparkten Bons
    ''' </summary>
    ''' <remarks></remarks>
    Public Property BonAuswahlCommand() As Command(Of Object)

    Public Property BonSplittenCommand As Command

#End Region

#Region "Primitive Methods"

	Public Sub New(ByVal CurrentClient As POSClientBase)
		MyBase.New(CurrentClient)

		OpenPopUpCommand = New Command(AddressOf OpenPopUpDelegate)
		AbbrechenCommand = New Command(AddressOf Abbrechen)
		ZurueckCommand = New Command(AddressOf Zurueck)

		WeiterCommand = New Command(AddressOf Weiter)

		SpeichernCommand = New Command(AddressOf Speichern)

		TastaturCommand = New Command(AddressOf Tastatur)

		TischeViewerPreviousPageCommand = New Command(AddressOf PreviousPage)
		TischeViewerNextPageCommand = New Command(AddressOf NextPage)


        ' Info anzeige
        InfoCommand = New Command(AddressOf InfoDelegate)


        ' Shares this view model's client, so it works on the same park function state.
        WiederaufnahmeViewModel = New WiederaufnahmeViewModel(Me.Client)

		BonAuswahlCommand = New Command(Of Object)(AddressOf GeparkterBonGewaehlt)
        BonSplittenCommand = New Command(AddressOf BonSplittenDelegate)
    End Sub


	''' <summary>
	''' Den Parkenvorgang abbrechen (alle Änderungen rückgängig machen)
	''' </summary>
	''' <remarks></remarks>
	Private Sub Abbrechen()
		Me.Client.ParkFunktion.ParkenAbbrechen()
	End Sub

	''' <summary>
	''' Zu Bonansicht kehrt nur zurück, ohne die durchgeführten Änderungen zu löschen
	''' </summary>
	''' <remarks></remarks>
	Private Sub Zurueck()
		Me.Client.ParkFunktion.ParkenZurueck()
	End Sub

	Private Sub OpenPopUpDelegate()
		Me.Client.ParkenPopupMenu = True
	End Sub

	Private Sub Weiter()

		If Me.Client.ParkFunktion.PositionenAufnehmen = True Then

			If Me.Client.ParkFunktion.MehrfachAuswahl = True Then


				' The customer check runs only when taking over positions with multiple selection.
				' Bons with AdressenID -1 are ignored, and at most one distinct ID may remain. For
				' example, IDs 5, -1, 5 give one distinct ID and continue, while 5 and 7 give two
				' and stop with a message.
				If Me.Client.ParkFunktion.SelectedBons.Where(Function(k) k.AdressenID <> -1).Select(Function(k) k.AdressenID).Distinct.Count > 1 Then
					CacheContainer.UIFunctions.ShowMessageBox("Bon Aufnehmen nicht möglich, da es sich nicht um den gleichen Kunden handelt!")
					Exit Sub
				End If

			End If
		End If

		' Every entry is marked selected before finishing.
		Me.Client.ParkFunktion.ChangeAuswahlAlle(True)
		Me.Client.ParkFunktion.ParkenFertigstellen(False)



	End Sub


#Region "Speichern"

	Public Event SpeichernEvent As EventHandler(Of EventArgs)
	Private Sub Speichern()

		' Unlike Weiter, no select-all is done first, and an exception from finishing is shown in
		' the UI instead of propagating.
		Try
            Me.Client.ParkFunktion.ParkenFertigstellen(False)
		Catch ex As Exception
			CacheContainer.UIFunctions.ShowException(ex)
		End Try

	End Sub

	''' <summary>
	''' Enter and Escape are marked handled so they go no further; any other key passes through
	''' unchanged.
	''' </summary>
	Public Sub KeyUp_Delegate(sender As Object, e As KeyEventArgs)
		If e.Key = Key.Enter Then
			e.Handled = True
			'speichern EA
			If Me.Client.ParkFunktion.SelectedBons.Count Then
				Speichern()
			End If

		ElseIf e.Key = Key.Escape Then
			e.Handled = True
			'abbrechen und zurueck zur Bonansicht
			Abbrechen()

		End If
	End Sub

#End Region


    Private Sub GeparkterBonGewaehlt(ByVal value As Object)
        ' The chosen item may be a table, whose parked bon is forwarded, or a parked bon itself;
        ' any other type is ignored. GetType is called on value, so Nothing would throw.
        If GetType(ITisch).IsAssignableFrom(value.GetType) Then
            Dim Tisch As ITisch = value
            Me.Client.ParkFunktion.GeparkterBonGewaehlt(Tisch.GeparkterBon)
        ElseIf GetType(IGeparkterBon).IsAssignableFrom(value.GetType) Then
            Dim Bon As IGeparkterBon = value
            Me.Client.ParkFunktion.GeparkterBonGewaehlt(Bon)
        End If
    End Sub

	Private Sub NextPage()
		Me.Client.ParkFunktion.TischeViewer.NextPage()
	End Sub

	Private Sub PreviousPage()
		Me.Client.ParkFunktion.TischeViewer.PreviousPage()
	End Sub


   ''' <summary>
   ''' As an Async Sub the command returns at the first Await, and the split finishes later without
   ''' reporting back to the command.
   ''' </summary>
   Private Async Sub BonSplittenDelegate()
        Await Me.Client.ParkFunktion.BonSplittenDelegate
    End Sub

    ''' <summary>
    ''' Geparkte Positionen mit Windows Dialog andezigen
    ''' </summary>
    ''' <remarks></remarks>
    Private Async Sub InfoDelegate()

        ' False selects the selected bons' display text and the existing positions rather than the
        ' re-park bon.
        Dim vm As New GeparktePositionenViewModel(Me.Client, False)
        vm.Titel = "Geparkte Positionen"

        Dim view As New GeparktePositionenView

        Await DialogWindow.ShowDialogWindow(vm, view)

    End Sub


    Private Async Sub MengeAendernDelegate(value As IGeparktePosition)

        With value

            ' The keypad starts from the current take-over amount and receives 99999 as its limit.
            Dim numeric As New NumericKeyPadDialogViewModel(String.Empty, .MengeUebernehmen.ToString, 99999, False)
            numeric.Titel = "Menge eingeben"
            AddHandler numeric.EingabeTextUebernehmen, Async Sub(sender As Object, e As EventArgs)
                                                           ' An amount above the position's Menge shows an
                                                           ' error and reopens the same keypad. With Menge 3,
                                                           ' entering 5 reopens it, while entering 2 sets
                                                           ' MengeUebernehmen to 2.
                                                           If CDec(numeric.EingabeText) <= .Menge Then
                                                               .MengeUebernehmen = CDec(numeric.EingabeText)
                                                           Else
                                                               CacheContainer.UIFunctions.ShowMessageBoxError("Maximale Menge: " & .Menge.ToString)
                                                               Await NumericKeyPadWindow.ShowNumericKeyPadWindow(numeric)
                                                           End If
                                                       End Sub
            Await NumericKeyPadWindow.ShowNumericKeyPadWindow(numeric)

        End With

    End Sub

#Region "Tastatur"

    Private Async Sub Tastatur()


        ' Starts with the current bon's text, limited to the client's String_Max_Length.
        Dim keyboardvm As New Touch.KeyboardDialogViewModel("Bezeichnung:", Me.Client.ParkFunktion.AktuellerBon.Text, Client.String_Max_Length, Me.Client)
        keyboardvm.Titel = "Bezeichnung für geparkte Positionen / Bon:"
        ' The bon text changes only here, when the keyboard raises EingabeTextUebernehmen.
        AddHandler keyboardvm.EingabeTextUebernehmen, Sub(sender As Object, e As EventArgs)
                                                          Me.Client.ParkFunktion.AktuellerBon.Text = keyboardvm.EingabeText
                                                      End Sub
        Await KeyboardWindow.ShowKeyboardWindow(keyboardvm)

    End Sub

#End Region


#End Region

End Class
End Namespace
