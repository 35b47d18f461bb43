' Two touch POS view models that turn screen buttons into commands for the view. The first creates
' five position-list commands, one per function type, through the base class. The second runs the
' navigation bar. Its scroll and product-search commands go straight to the client, while the
' navigation button command chooses between selecting a button, opening the define-button dialog,
' or going back to the first navigation level. It also holds a C1 drag-drop manager on which views
' register their drop targets.
Imports C1.WPF
Imports MIVETIA.POS.Client
Imports MIVETIA.POS.Touch

Namespace POS.Touch


    Public Class PositionslisteBereichViewModel
        Inherits POSViewModelBase

        Public Sub New(ByVal CurrentClient As POSClientBase)
            MyBase.New(CurrentClient)

            ' Each command comes from the base class factory with its FunktionsType, so these
            ' properties only hold ready-made commands for binding.
            Me.PositionsAnzahlErhoehenCommand = Me.CreateFunktionsCommand(FunktionsType.PositionsAnzahlErhoehen)
            Me.PositionsAnzahlVerringernCommand = Me.CreateFunktionsCommand(FunktionsType.PositionsAnzahlVerringern)
            Me.PositionLoeschenCommand = Me.CreateFunktionsCommand(FunktionsType.PositionLoeschen)
            Me.AktivePositionUpCommand = Me.CreateFunktionsCommand(FunktionsType.AktivePositionUp)
            Me.AktivePositionDownCommand = Me.CreateFunktionsCommand(FunktionsType.AktivePositionDown)
        End Sub

        Public Property PositionsAnzahlErhoehenCommand As FunktionsCommand
        Public Property PositionsAnzahlVerringernCommand As FunktionsCommand
        Public Property PositionLoeschenCommand As FunktionsCommand
        Public Property AktivePositionUpCommand As FunktionsCommand
        Public Property AktivePositionDownCommand As FunktionsCommand

    End Class


    Public Class NavigationsBereichViewModel
        Inherits POSViewModelBase

        Public Sub New(ByVal CurrentClient As POSClientBase)
            MyBase.New(CurrentClient)

            ' The scroll commands are bound directly to client methods, so the button selection
            ' state stays in the client, not here.
            Me.NaviLeisteScrollLinksCommand = New Command(AddressOf Me.Client.SelectPreviousNavigationsButton)
            Me.NaviLeisteScrollRechtsCommand = New Command(AddressOf Me.Client.SelectNextNavigationsButton)

            ' This command is built from the client's ProduktDetailSuche function button, with
            ' FunktionAusfuehren as its action, instead of going through CreateFunktionsCommand.
            Me.ProduktSucheCommand = New FunktionsCommand(Me.Client.GetFunktionsButton(FunktionsType.ProduktDetailSuche), AddressOf Me.FunktionAusfuehren)

        End Sub


        Public Property ProduktSucheCommand As FunktionsCommand
        ''' <summary>
        ''' Initialized inline, so the command exists before the constructor runs; the view passes
        ''' the pressed INavigationsButton as the parameter.
        ''' </summary>
        Public Property NavigationsButtonCommand As Command(Of INavigationsButton) = New Command(Of INavigationsButton)(AddressOf Me.NavigationsCommandAction)

        Private WithEvents _objDragDropManager As New C1DragDropManager

        ''' <summary>
        ''' The element is registered as a drop target on the one shared manager that the
        ''' DragDropManager property exposes.
        ''' </summary>
        Public Sub RegisterDropSource(ByVal UIElement As Windows.UIElement)

            Me._objDragDropManager.RegisterDropTarget(UIElement, True)
        End Sub

        Public ReadOnly Property DragDropManager As C1DragDropManager
            Get
                Return Me._objDragDropManager
            End Get

        End Property

        Private Sub _objDragDropManager_DragDrop(source As Object, e As C1.WPF.DragDropEventArgs) Handles _objDragDropManager.DragDrop
        End Sub

        ''' <summary>
        ''' The add button always opens the dialog with a new definition client (False) and stops. A
        ''' different button becomes the current one. Pressing the current button again opens the
        ''' dialog for editing (True) in admin mode, except for the overview button. Outside admin
        ''' mode it goes back to the first navigation level.
        ''' </summary>
        Private Sub NavigationsCommandAction(ByVal NavigationsButton As INavigationsButton)

            If NavigationsButton.Type = NavigationsButtonType.ButtonHinzufuegen Then

                Dim objNaviButtonVM As New NavigationsButtonDefinierenViewModel(Me.Client.CreateNavigationsButtonDefinitionClient(False))
                Me.NavigationsButtonDialog(objNaviButtonVM)
                Exit Sub
            End If

            If Me.Client.AktuellerNavigationsButton IsNot NavigationsButton Then

                Me.Client.AktuellerNavigationsButton = NavigationsButton

            Else

                If Me.Client.AdminModus Then

                    If Not Me.Client.AktuellerNavigationsButton.Type = NavigationsButtonType.Uebersicht Then

                        Dim objNaviButtonVM As New NavigationsButtonDefinierenViewModel(Me.Client.CreateNavigationsButtonDefinitionClient(True))
                        Me.NavigationsButtonDialog(objNaviButtonVM)

                    End If

                Else

                    ' Example: with levels [root, sub], pressing the current button again selects
                    ' root; with only [root] the selection stays as it is.
                    If Me.Client.NavigationsEbeneItems.Count > 1 Then
                        Me.Client.SelectedNavigationsEbene = Me.Client.NavigationsEbeneItems.First
                    End If

                End If

            End If

        End Sub

        Public Property NaviLeisteScrollLinksCommand As Command
        Public Property NaviLeisteScrollRechtsCommand As Command

        ''' <summary>
        ''' Zeigt den Dialog zum Definieren eines Navigations-Buttons an.
        ''' </summary>
        Private Async Sub NavigationsButtonDialog(ByVal VM As NavigationsButtonDefinierenViewModel)

            ' Each call pairs the given view model with a freshly created view.
            Dim objView As New NavigationsButtonDefinierenView
            Await DialogWindow.ShowDialogWindow(VM, objView)

        End Sub

    End Class

End Namespace
