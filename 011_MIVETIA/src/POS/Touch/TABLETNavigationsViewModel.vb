' Handles the tablet's navigation group bar: one command reacts to taps on navigation buttons, and
' two commands page the client's navigation button viewer. Tapping the add button opens a
' definition dialog for a new button. Tapping a different button makes it the client's current
' one, which the order-entry screen answers by showing products. Tapping the current button again
' opens its definition dialog in admin mode, or otherwise returns to the first navigation level.
Namespace POS.Touch
Public Class TABLETNavigationsViewModel
    Inherits POSViewModelBase

    Private _GruppenNavigationsButtonCommand As Command(Of INavigationsButton)
    Public Property GruppenNavigationsButtonCommand() As Command(Of INavigationsButton)
        Get
            Return _GruppenNavigationsButtonCommand
        End Get
        Set(value As Command(Of INavigationsButton))
            _GruppenNavigationsButtonCommand = value
        End Set
    End Property

    Public Sub New(CurrentClient As MIVETIA.POS.Client.POSClientBase)
        MyBase.New(CurrentClient)
        Me.GruppenNavigationsButtonCommand = New Command(Of INavigationsButton)(AddressOf NavigationsCommandAction)
        Me.NavigationButtonsViewerNextPageCommand = New Command(AddressOf NavigationButtonsViewerNextPage)
        Me.NavigationButtonsViewerPreviousPageCommand = New Command(AddressOf NavigationButtonsViewerPreviousPage)
    End Sub

    ''' <summary>
    ''' The definition client is created with False for the add button and True when the current
    ''' button is tapped again in admin mode. In admin mode the overview button cannot be edited.
    ''' Outside admin mode, a repeat tap jumps to the first level only when more than one level
    ''' exists; with a single level it does nothing.
    ''' </summary>
    Private Sub NavigationsCommandAction(NavigationsButton As INavigationsButton)
        Select Case NavigationsButton.Type
            Case NavigationsButtonType.ButtonHinzufuegen
                Dim VM As New NavigationsButtonDefinierenViewModel(Me.Client.CreateNavigationsButtonDefinitionClient(False))
                NavigationsButtonDialog(VM)

            Case Else
                If Not Me.Client.AktuellerNavigationsButton Is NavigationsButton Then
                    Me.Client.AktuellerNavigationsButton = NavigationsButton
                Else
                    If Me.Client.AdminModus Then
                        If Not (Me.Client.AktuellerNavigationsButton.Type = NavigationsButtonType.Uebersicht) Then
                            Dim VM As New NavigationsButtonDefinierenViewModel(Me.Client.CreateNavigationsButtonDefinitionClient(True))
                            NavigationsButtonDialog(VM)
                        End If
                    Else
                        If Me.Client.NavigationsEbeneItems.Count > 1 Then
                            Me.Client.SelectedNavigationsEbene = Me.Client.NavigationsEbeneItems.First
                        End If
                    End If
                End If

        End Select
    End Sub

    Private _NavigationButtonsViewerNextPageCommand As Command
    Public Property NavigationButtonsViewerNextPageCommand() As Command
        Get
            Return _NavigationButtonsViewerNextPageCommand
        End Get
        Set(value As Command)
            _NavigationButtonsViewerNextPageCommand = value
        End Set
    End Property

    ''' <summary>
    ''' Paging is delegated to the client's NavigationButtonsViewer, so this view model keeps no
    ''' page state of its own.
    ''' </summary>
    Private Sub NavigationButtonsViewerNextPage()
        Me.Client.TABLETViewSteuerung.NavigationButtonsViewer.NextPage()
    End Sub

    Private _NavigationButtonsViewerPreviousPageCommand As Command
    Public Property NavigationButtonsViewerPreviousPageCommand() As Command
        Get
            Return _NavigationButtonsViewerPreviousPageCommand
        End Get
        Set(value As Command)
            _NavigationButtonsViewerPreviousPageCommand = value
        End Set
    End Property

    Private Sub NavigationButtonsViewerPreviousPage()
        Me.Client.TABLETViewSteuerung.NavigationButtonsViewer.PreviousPage()
    End Sub

    ''' <summary>
    ''' An Async Sub, so NavigationsCommandAction returns at the first Await and does not wait for
    ''' the dialog to close.
    ''' </summary>
    Private Async Sub NavigationsButtonDialog(VM As NavigationsButtonDefinierenViewModel)
        Await DialogWindow.ShowDialogWindow(VM, New NavigationsButtonDefinierenView)
    End Sub
End Class
End Namespace
