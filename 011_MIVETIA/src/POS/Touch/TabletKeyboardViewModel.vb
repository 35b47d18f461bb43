' Builds an on-screen tablet keyboard. There is one KeyboardCommand per key of the current tablet
' keyboard, and GenerateVirtualKeyboard lays them out in a caller's StackPanel as three four-row
' grids for letters, numbers and special characters. Buttons bind to their commands by index in
' KeyboardCommands, so the list order must stay as built. Switch events from TABLETViewSteuerung
' toggle which grid is visible and relabel the switch keys. The grid fields stay Nothing until
' GenerateVirtualKeyboard runs, and the switch handlers do nothing before then.
Imports MIVETIA.POS.Client
Imports MIVETIA.Input
Imports System.Windows
Imports System.Windows.Controls

Namespace POS.Touch
Public Class TabletKeyboardViewModel

    Inherits POSViewModelBase

#Region "Felder"
    Private _objKeyboardCommands As New Generic.List(Of KeyboardCommand)
    Private _objBuchstabenGrid As Grid = Nothing
    Private _objZahlenGrid As Grid = Nothing
    Private _objSonderzeichenGrid As Grid = Nothing
#End Region

#Region "Konstruktor"
    Public Sub New(CurrentClient As POSClientBase)

        MyBase.New(CurrentClient)

        Initialize()
    End Sub
#End Region

#Region "Methoden"

    Private Sub Initialize()
        ' Handlers are attached only if client initialization has completed; otherwise this
        ' instance never reacts to switch events.
        If Client.InitializeCompleted Then
            SetHandlerTABLETViewSteuerung()
        End If

        ' Filled once here; the index bindings built in GetGrid rely on these positions.
        For Each objVirtualKey As IVirtualKey In VirtualKeyboard.CurrentTabletKeyboard.GetKeys
            KeyboardCommands.Add((New KeyboardCommand(Me.Client, objVirtualKey)))
        Next
    End Sub

#End Region

#Region "Properties"
    Public ReadOnly Property KeyboardCommands As Generic.List(Of KeyboardCommand)
        Get
            Return _objKeyboardCommands
        End Get
    End Property

    Public ReadOnly Property BuchstabenGrid As Grid
        Get
            Return _objBuchstabenGrid
        End Get
    End Property

    Public ReadOnly Property ZahlenGrid As Grid
        Get
            Return _objZahlenGrid
        End Get
    End Property

    Public ReadOnly Property SonderzeichenGrid As Grid
        Get
            Return _objSonderzeichenGrid
        End Get
    End Property

#End Region

#Region "Eigendefinierte Ereignisse"

    Private Sub SetHandlerTABLETViewSteuerung()

        AddHandler Me.Client.TABLETViewSteuerung.SwitchTabletKeys, AddressOf OnSwitchTabletKeys
        AddHandler Me.Client.TABLETViewSteuerung.SwitchZahlenSonderzeichen, AddressOf OnSwitchZahlenSonderzeichen
    End Sub

    ''' <summary>
    ''' TabletKeys werden ein- oder ausgeblendet
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub OnSwitchTabletKeys(sender As Object, e As EventArgs)
        ' Special characters are hidden and letters toggled. Numbers are toggled only when letters
        ' and numbers are both hidden or both visible, so one of them shows. Example: letters
        ' visible, numbers hidden gives letters hidden, then numbers visible; the next switch
        ' gives letters visible, then numbers hidden.
        If SonderzeichenGrid Is Nothing Or BuchstabenGrid Is Nothing Or ZahlenGrid Is Nothing Then
            Exit Sub
        End If


        SonderzeichenGrid.Visibility = Visibility.Collapsed
        ChangeVisibillity(BuchstabenGrid)

        If (BuchstabenGrid.Visibility = Visibility.Collapsed And ZahlenGrid.Visibility = Visibility.Collapsed) Or (BuchstabenGrid.Visibility = Visibility.Visible And ZahlenGrid.Visibility = Visibility.Visible) Then
            ChangeVisibillity(ZahlenGrid)
        End If

        SetButtonText()
    End Sub

    ''' <summary>
    ''' Toggles numbers and special characters; with numbers visible and special characters hidden
    ''' this gives the reverse. Letters are left untouched.
    ''' </summary>
    Private Sub OnSwitchZahlenSonderzeichen(sender As Object, e As EventArgs)
        If SonderzeichenGrid Is Nothing Or ZahlenGrid Is Nothing Or BuchstabenGrid Is Nothing Then
            Exit Sub
        End If

        ChangeVisibillity(ZahlenGrid)
        ChangeVisibillity(SonderzeichenGrid)

        SetButtonText()
    End Sub

    ''' <summary>
    ''' Ändert die Sichtbar keit für die jeweilige Grid.
    ''' </summary>
    ''' <param name="Grid"></param>
    Private Sub ChangeVisibillity(Grid As Grid)
        If Grid.Visibility = Visibility.Visible Then
            Grid.Visibility = Visibility.Collapsed
        Else
            Grid.Visibility = Visibility.Visible
        End If
    End Sub


#End Region

#Region "GenerateVirtualKeyboard"

    ''' <summary>
    ''' Clearing first means a repeated call replaces the grids instead of adding more, and the
    ''' fields then point at the new grids.
    ''' </summary>
    Public Sub GenerateVirtualKeyboard(ContainerElement As StackPanel)
        ContainerElement.Children.Clear()

        _objBuchstabenGrid = GetGrid(TabletKeyMembership.Buchstaben)
        _objZahlenGrid = GetGrid(TabletKeyMembership.Zahlen)
        _objSonderzeichenGrid = GetGrid(TabletKeyMembership.Sonderzeichen)

        ContainerElement.Children.Add(BuchstabenGrid)
        ContainerElement.Children.Add(ZahlenGrid)
        ContainerElement.Children.Add(SonderzeichenGrid)

        SetButtonText()
    End Sub

    Private Function GetGrid(Member As TabletKeyMembership) As Grid
        Dim objGrid As New Grid
        Dim objRowDefinition1 As New RowDefinition
        Dim objRowDefinition2 As New RowDefinition
        Dim objRowDefinition3 As New RowDefinition
        Dim objRowDefinition4 As New RowDefinition

        objGrid.RowDefinitions.Add(objRowDefinition1)
        objGrid.RowDefinitions.Add(objRowDefinition2)
        objGrid.RowDefinitions.Add(objRowDefinition3)
        objGrid.RowDefinitions.Add(objRowDefinition4)


        ' Only the letters grid starts visible, which matches SetButtonText's initial labels.
        If Member <> TabletKeyMembership.Buchstaben Then
            objGrid.Visibility = Visibility.Collapsed
        End If

        ' Each of the four rows is one centred horizontal StackPanel, filled with the keys whose
        ' GridRow matches, ordered by GridCol.
        For Row As Integer = 0 To 3

            Dim objStackpanel As New StackPanel
            ' Stack erzeugen
            objStackpanel.Orientation = Orientation.Horizontal
            objStackpanel.HorizontalAlignment = HorizontalAlignment.Center
            Grid.SetRow(objStackpanel, Row)


            Dim objOrderKeys As Collections.Generic.IEnumerable(Of KeyboardCommand) = Nothing

            Select Case Member
                ' Numbers and special characters both take keys marked ZahlenundSonderzeichen.
                ' Every grid takes Uebergreifend keys, so such a key gets a button in each grid.
                Case TabletKeyMembership.Zahlen, TabletKeyMembership.Sonderzeichen
                    objOrderKeys = From c As KeyboardCommand In KeyboardCommands Where (c.VirtualKey.Member = Member _
                                                                                        Or c.VirtualKey.Member = TabletKeyMembership.ZahlenundSonderzeichen _
                                                                                        Or c.VirtualKey.Member = TabletKeyMembership.Uebergreifend) AndAlso c.VirtualKey.GridRow = Row Order By c.VirtualKey.GridCol

                Case Else
                    objOrderKeys = From c As KeyboardCommand In KeyboardCommands Where (c.VirtualKey.Member = Member _
                                                                                        Or c.VirtualKey.Member = TabletKeyMembership.Uebergreifend) AndAlso c.VirtualKey.GridRow = Row Order By c.VirtualKey.GridCol
            End Select

            For Each objkey As KeyboardCommand In objOrderKeys

                Dim objButton As New Button
                objButton.SetResourceReference(Button.StyleProperty, "VirtualKeyboardButton")
                ' The path indexes into KeyboardCommands, for example the fifth command gives
                ' "KeyboardCommands[4]". It resolves against the button's DataContext, which must
                ' therefore be this view model.
                objButton.SetBinding(Button.CommandProperty, String.Format("KeyboardCommands[{0}]", KeyboardCommands.IndexOf(objkey)))

                objStackpanel.Children.Add(objButton)
            Next

            objGrid.Children.Add(objStackpanel)

        Next

        Return objGrid
    End Function

#End Region

    ''' <summary>
    ''' Labels each switch key after the state it leads to. The letters key shows "123" while
    ''' letters are visible and "ABC" otherwise. The numbers/special-characters key shows "123"
    ''' while special characters are visible and "#+=" otherwise. Only the first key with each code
    ''' is relabeled, and the grids must already exist.
    ''' </summary>
    Private Sub SetButtonText()
        Dim objColonButton As KeyboardCommand = KeyboardCommands.Where(Function(k) k.VirtualKey.FunctionKeyCode = VirtualKeyCode.SwitchTabletKeys).FirstOrDefault
        If objColonButton IsNot Nothing Then
            If BuchstabenGrid.Visibility = Visibility.Visible Then
                objColonButton.VirtualKey.Text = "123"
            Else
                objColonButton.VirtualKey.Text = "ABC"
            End If
        End If

        Dim objSlashButton As KeyboardCommand = KeyboardCommands.Where(Function(k) k.VirtualKey.FunctionKeyCode = VirtualKeyCode.SwitchTabletZahlenSonderzeichen).FirstOrDefault
        If objSlashButton IsNot Nothing Then
            If SonderzeichenGrid.Visibility = Visibility.Visible Then
                objSlashButton.VirtualKey.Text = "123"
            Else
                objSlashButton.VirtualKey.Text = "#+="
            End If
        End If
    End Sub


End Class

End Namespace
