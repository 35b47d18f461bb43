' A tablet screen for defining function buttons, built on the shared definition view model and a
' FunktionsButtonDefinitionClient. The user picks a level (position or total), and the level
' decides which button list is visible. Switching level, or leaving a selected button, first
' validates the current button; if validation fails, the error is shown and the previous state is
' kept. A selected button is handed to the client, and the value and text dialogs work on that
' client. Showing the screen turns admin mode on for the POS client; hiding, cancelling or saving
' turns it off, and cancel and save also return to the entry screen.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports MIVETIA.POS.Client
Imports MIVETIA.Caching.Client


Namespace POS.Touch
Public Class TABLETFunktionsButtonDefinierenViewModel
    Inherits FunktionsButtonDefinierenViewModel

    ''' <summary>
    ''' Set while cancelling so that SelectionChangedDelegate skips validating the button being
    ''' deselected. It is reset when cancelling fails or when the screen is hidden.
    ''' </summary>
    Private _booAbbrechen As Boolean = False

    Sub New(ByVal CurrentClient As FunktionsButtonDefinitionClient)
        MyBase.New(CurrentClient)
    End Sub


#Region "Abbrechen Command"

    Private _AbbrechenCommand As Command = New Command(AddressOf Abbrechen)

    Public Property AbbrechenCommand() As Command
        Get
            Return _AbbrechenCommand
        End Get
        Set(ByVal value As Command)
            _AbbrechenCommand = value
        End Set
    End Property
#End Region

#Region "Fertig Command"

    ''' <summary>
    ''' Fertig runs the overridden Speichern below, which saves through TABLETSpeichern.
    ''' </summary>
    Private _FertigCommand As Command = New Command(AddressOf Speichern)

    Public Property FertigCommand() As Command
        Get
            Return _FertigCommand
        End Get
        Set(ByVal value As Command)
            _FertigCommand = value
        End Set
    End Property
#End Region


#Region "Positionsebene Command"

    Private _PositionsebeneCommand As Command = New Command(AddressOf SetPositionsebene)

    Public Property PositionsebeneCommand() As Command
        Get
            Return _PositionsebeneCommand
        End Get
        Set(ByVal value As Command)
            _PositionsebeneCommand = value
        End Set
    End Property

#End Region

#Region "Gesamtebene Command"

    Private _GesamtebeneCommand As Command = New Command(AddressOf SetGesamtEbene)

    Public Property GesamtebeneCommand() As Command
        Get
            Return _GesamtebeneCommand
        End Get
        Set(ByVal value As Command)
            _GesamtebeneCommand = value
        End Set
    End Property

#End Region

#Region "TabletNumericKeyPad Command"

    Private _TabletNumericKeyPadCommand As Command = New Command(AddressOf NumericKeyPad_View_Delegate)

    Public Property TabletNumericKeyPadCommand() As Command
        Get
            Return _TabletNumericKeyPadCommand
        End Get
        Set(ByVal value As Command)
            _TabletNumericKeyPadCommand = value
        End Set
    End Property

#End Region

#Region "TabletKeyBoard Command"

    Private _TabletKeyBoardCommand As Command = New Command(AddressOf Keyboard_View_Delegate)

    Public Property TabletKeyBoardCommand() As Command
        Get
            Return _TabletKeyBoardCommand
        End Get
        Set(ByVal value As Command)
            _TabletKeyBoardCommand = value
        End Set
    End Property

#End Region

#Region "SelectionChanged Command"

    ''' <summary>
    ''' Receives the raw list selection event so the deselected item can be validated and the change
    ''' can be marked handled.
    ''' </summary>
    Private _SelectionChangedCommand As Command(Of SelectionChangedEventArgs) = New Command(Of SelectionChangedEventArgs)(AddressOf SelectionChangedDelegate)

    Public Property SelectionChangedCommand() As Command(Of SelectionChangedEventArgs)
        Get
            Return _SelectionChangedCommand
        End Get
        Set(ByVal value As Command(Of SelectionChangedEventArgs))
            _SelectionChangedCommand = value
        End Set
    End Property

#End Region

#Region "Ebene"

    ''' <summary>
    ''' Starts at None, so both item lists stay collapsed until a level is chosen. Only
    ''' SetPositionsebene, SetGesamtEbene and SetDefaults change it.
    ''' </summary>
    Private _objSelectedFunktionsEbene As FunktionsButtonEbene = FunktionsButtonEbene.None
    Public ReadOnly Property SelectedFunktionsEbene() As FunktionsButtonEbene
        Get
            Return _objSelectedFunktionsEbene
        End Get
    End Property

    ''' <summary>
    ''' Computed from the level and has no setter, so OnFunktionsebeneChanged must raise its change
    ''' notification, together with the Gesamtebene variant.
    ''' </summary>
    Public ReadOnly Property PositionsebeneItemsVisibility() As Visibility
        Get
            If SelectedFunktionsEbene = FunktionsButtonEbene.PositionsEbene Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property GesamtebeneItemsVisibility() As Visibility
        Get
            If SelectedFunktionsEbene = FunktionsButtonEbene.Gesamtebene Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Private _objSelectedFunktionsButton As IFunktionsButton = Nothing
    Public Property SelectedFunktionsButton() As IFunktionsButton
        Get
            Return _objSelectedFunktionsButton
        End Get
        Set(ByVal value As IFunktionsButton)
            ' The button goes to the client only when SetProperty returns True, which includes
            ' Nothing when a level change clears the selection.
            If SetProperty(_objSelectedFunktionsButton, value, "SelectedFunktionsButton") Then
                Me.Client.SetButton(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only the first removed item is checked. Example: moving from button A to B puts A in
    ''' RemovedItems; if A.ValidateObject throws, the event is marked handled, the message is shown
    ''' and A is selected again, so the user must correct A before leaving it. While cancelling,
    ''' validation is skipped.
    ''' </summary>
    Private Sub SelectionChangedDelegate(ByVal e As SelectionChangedEventArgs)
        Dim objFunktionsButton As IFunktionsButton = Nothing
        Try
            If e.RemovedItems.Count > 0 Then
                objFunktionsButton = e.RemovedItems(0)
                If Not _booAbbrechen Then
                    objFunktionsButton.ValidateObject()
                End If
            End If
        Catch ex As Exception
            e.Handled = True
            CacheContainer.UIFunctions.ShowMessageBoxError(ex.Message)
            SelectedFunktionsButton = objFunktionsButton
        End Try
    End Sub

#End Region

#Region "IsVisible"

    ''' <summary>
    ''' Takes the screen's visibility. When hidden, admin mode is switched off and level, selection
    ''' and cancel flag are reset, so the next showing starts with no level and no button.
    ''' </summary>
    Public Sub SetDefaults(ByVal IsVisible As Boolean)
        If IsVisible Then
            Me.Client.POSClient.AdminModus = True
        Else
            Me.Client.POSClient.AdminModus = False
            _objSelectedFunktionsEbene = FunktionsButtonEbene.None
            SelectedFunktionsButton = Nothing
            _booAbbrechen = False
            ' Collapses both lists through the visibility notifications and clears the selection
            ' again.
            OnFunktionsebeneChanged()
        End If
    End Sub

#End Region

#Region "Commands"

    ''' <summary>
    ''' Validates the selected button before the switch. If validation or the switch throws, the
    ''' previous level is restored and SelectedFunktionsEbene is re-announced so that bound controls
    ''' show the old level again.
    ''' </summary>
    Private Sub SetPositionsebene()
        Dim objVorherigeEbene As FunktionsButtonEbene = _objSelectedFunktionsEbene
        Try

            If (SelectedFunktionsButton IsNot Nothing) Then
                SelectedFunktionsButton.ValidateObject()
            End If


            _objSelectedFunktionsEbene = FunktionsButtonEbene.PositionsEbene
            OnFunktionsebeneChanged()


        Catch ex As Exception
            CacheContainer.UIFunctions.ShowMessageBoxError(ex.Message)
            _objSelectedFunktionsEbene = objVorherigeEbene
            OnPropertyChanged("SelectedFunktionsEbene")
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors SetPositionsebene for the total level; keep the two in step when changing either.
    ''' </summary>
    Private Sub SetGesamtEbene()
        Dim objVorherigeEbene As FunktionsButtonEbene = _objSelectedFunktionsEbene
        Try

            If (SelectedFunktionsButton IsNot Nothing) Then
                SelectedFunktionsButton.ValidateObject()
            End If


            _objSelectedFunktionsEbene = FunktionsButtonEbene.Gesamtebene
            OnFunktionsebeneChanged()


        Catch ex As Exception
            CacheContainer.UIFunctions.ShowMessageBoxError(ex.Message)
            _objSelectedFunktionsEbene = objVorherigeEbene
            OnPropertyChanged("SelectedFunktionsEbene")
        End Try
    End Sub

    ''' <summary>
    ''' Every level change clears the selection, which also passes Nothing to the client, and
    ''' refreshes both visibility properties.
    ''' </summary>
    Private Sub OnFunktionsebeneChanged()
        SelectedFunktionsButton = Nothing
        OnPropertyChanged("PositionsebeneItemsVisibility")
        OnPropertyChanged("GesamtebeneItemsVisibility")
    End Sub

    ''' <summary>
    ''' The flag is set first so that selection changes during the discard and the navigation do not
    ''' validate the half-edited button. If any step throws, the flag is cleared so that validation
    ''' applies again.
    ''' </summary>
    Private Sub Abbrechen()
        Try
            _booAbbrechen = True
            Me.Client.TABLETAbbrechen()
            Me.Client.POSClient.AdminModus = False
            TABLETMainViewModel.Current.ZurueckZuEinstieg()
        Catch ex As Exception
            _booAbbrechen = False
            CacheContainer.UIFunctions.ShowMessageBoxError(ex.Message)
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Reuses an existing instance when SelectViewModel finds one of this type. Otherwise it
    ''' creates one with a new definition client, made from Nothing, and makes it the active view
    ''' model.
    ''' </summary>
    Public Shared Sub Anzeigen()

        If TABLETMainViewModel.Current.SelectViewModel(GetType(TABLETFunktionsButtonDefinierenViewModel)) = False Then
            TABLETMainViewModel.Current.ActiveViewModel = New TABLETFunktionsButtonDefinierenViewModel(TABLETMainViewModel.Current.Client.CreateFunktionsButtonDefinitionClient(Nothing))
        End If

    End Sub

    ''' <summary>
    ''' Opens the shared value dialog in numeric mode, limited by NumericMaxValue, with a maximum
    ''' length of 0.
    ''' </summary>
    Private Async Sub NumericKeyPad_View_Delegate()
        Await DialogWindow.ShowDialogWindow(New TABLETFunktionsButtonWerteDialogViewModel(Client, True, NumericMaxValue, 0) With {.Titel = "Funktions-Button definieren Wert"}, New TABLETFunktionsButtonWerteDialogView, False, "TABLETWindowStyle")
    End Sub


    ''' <summary>
    ''' Same dialog and window style in text mode, with a maximum text length of 10.
    ''' </summary>
    Private Async Sub Keyboard_View_Delegate()
        Await DialogWindow.ShowDialogWindow(New TABLETFunktionsButtonWerteDialogViewModel(Client, False, NumericMaxValue, 10) With {.Titel = "Funktions-Button definieren Text"}, New TABLETFunktionsButtonWerteDialogView, False, "TABLETWindowStyle")
    End Sub


    ''' <summary>
    ''' Admin mode is switched off and the screen returns to entry only after TABLETSpeichern
    ''' completes without an exception. On failure the screen stays open in admin mode, so the user
    ''' can correct the input and save again.
    ''' </summary>
    Public Overrides Async Sub Speichern()
        Try
            Await Client.TABLETSpeichern()
            Client.POSClient.AdminModus = False
            TABLETMainViewModel.Current.ZurueckZuEinstieg()
        Catch ex As Exception
            CacheContainer.UIFunctions.ShowMessageBoxError(ex.Message)
        End Try
    End Sub

End Class
End Namespace
