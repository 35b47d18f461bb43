' Drives the on-screen keyboard of the main input area, passing title and text straight through to
' the client. The constructor builds one client-bound KeyboardCommand per virtual key and creates
' the search, take-text, confirm and cancel commands. It also subscribes to change events of the
' client and its register settings, so bound views refresh when those values change.
' GenerateVirtualKeyboardShared builds the WPF key grid for both this class and the dialog, and
' its Dialog flag decides which extra buttons appear. Enter and Escape hide the keyboard through
' the client's KeyboardAnzeigen flag.
Imports MIVETIA.POS.Client
Imports System.ComponentModel
Imports MIVETIA.POS.Touch
Imports System.Windows
Imports System.Windows.Controls

#Region "Namespace MIVETIA.POS.Touch"
Namespace POS.Touch

#Region "Class KeyboardViewModel"
Public Class KeyboardViewModel
    Inherits POSViewModelBase

    Implements IKeyboardViewModel

    Public Sub New(ByVal CurrentClient As POSClientBase)
        MyBase.New(CurrentClient)

        ' Toggles NurText on the client's current position; with no client or no current position
        ' the command does nothing.
        Me.NurTextCommand = New Command(AddressOf NurTextDelegate)

        For Each k As IVirtualKey In VirtualKeyboard.CurrentKeyboard.GetKeys()
            KeyboardCommands.Add(New KeyboardCommand(Client, k))
        Next

        ' ProduktSuchenCommand and TextUebernehmenCommand are the binding paths used by the
        ' non-dialog button row in GenerateVirtualKeyboardShared.
        Me.ProduktSuchenCommand = CreateFunktionsCommand(FunktionsType.ProduktEingeben)
        Me.TextUebernehmenCommand = CreateFunktionsCommand(FunktionsType.TextEingeben)
        Me.EingabeBestaetigenCommand = CreateFunktionsCommand(FunktionsType.EingabeBestaetigen)
        Me.EingabeAbbrechenCommand = CreateFunktionsCommand(FunktionsType.EingabeAbbrechen)

        ' Title, text, position and settings live on the client, so these subscriptions are what
        ' let the derived properties here notify the view.
        AddHandler Client.PropertyChanged, AddressOf ClientPropertyChangedEventHandler

        AddHandler Client.EinstellungenKassa.PropertyChanged, AddressOf ClientEinstellungenKassaPropertyChangedEventHandler
    End Sub

    Public Property ProduktSuchenCommand As FunktionsCommand
    Public Property TextUebernehmenCommand As FunktionsCommand
    Public Property EingabeBestaetigenCommand As FunktionsCommand Implements IKeyboardViewModel.EingabeBestaetigenCommand
    Public Property EingabeAbbrechenCommand As FunktionsCommand Implements IKeyboardViewModel.EingabeAbbrechenCommand
    Public Property NurTextCommand As Command

    Private Sub NurTextDelegate()
        If (Client IsNot Nothing) AndAlso Client.AktuellePosition IsNot Nothing Then
            Client.AktuellePosition.NurText = Not Client.AktuellePosition.NurText
        End If
    End Sub

    Public ReadOnly Property EingabeTitel As String Implements IKeyboardViewModel.EingabeTitel
        Get
            Return Client.EingabeTitel
        End Get
    End Property

    Public Property EingabeText As String Implements IKeyboardViewModel.EingabeText
        Get
            Return Client.EingabeText
        End Get
        Set(ByVal value As String)
            ' The setter writes to the client and raises the change itself; if the client also
            ' raises EingabeText, ClientPropertyChangedEventHandler forwards it once more.
            Client.EingabeText = value
            OnPropertyChanged("EingabeText")
        End Set
    End Property

    Public ReadOnly Property TextboxHeight As Decimal
        Get
            ' Multi-line input gets a taller box, 115.38 instead of 42.46, matching Wrap from
            ' TextWrap.
            If Client.EinstellungenKassa.TextMehrzeilig Then
                Return 115.38D
            Else
                Return 42.46D
            End If
        End Get
    End Property

    Public ReadOnly Property TextWrap As TextWrapping
        Get
            If Client.EinstellungenKassa.TextMehrzeilig Then
                Return TextWrapping.Wrap
            Else
                Return TextWrapping.NoWrap
            End If
        End Get
    End Property

    Public ReadOnly Property TextMehrzeilig As Boolean
        Get
            Return Client.EinstellungenKassa.TextMehrzeilig
        End Get
    End Property

    Private _intMaxLength As Integer = 0
    Public ReadOnly Property MaxLength As Integer
        Get
            Return _intMaxLength
        End Get
    End Property

    Public ReadOnly Property EingabeZeileVisibility As Visibility Implements IKeyboardViewModel.EingabeZeileVisibility
        Get
            Return Visibility.Visible
        End Get
    End Property

    Private _objEingabeAbbrechenCommand_Visibility As Visibility = Visibility.Collapsed
    Public ReadOnly Property EingabeAbbrechenCommand_Visibility As Visibility Implements IKeyboardViewModel.EingabeAbbrechenCommand_Visibility
        Get
            Return _objEingabeAbbrechenCommand_Visibility
        End Get
    End Property

    Public ReadOnly Property Beschr_Text_Visibility As Visibility Implements IKeyboardViewModel.Beschr_Text_Visibility
        Get
            ' Visible only while a current position exists whose ProduktNummer is null or empty;
            ' with no position it stays collapsed.
            If Client.AktuellePosition IsNot Nothing AndAlso String.IsNullOrEmpty(Client.AktuellePosition.ProduktNummer) Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Private _objKeyboardCommands As New List(Of KeyboardCommand)
    Public ReadOnly Property KeyboardCommands As List(Of KeyboardCommand)
        Get
            Return _objKeyboardCommands
        End Get
    End Property

    Public Sub GenerateVirtualKeyboard(ByVal ContainerElement As StackPanel) Implements IKeyboardViewModel.GenerateVirtualKeyboard
        GenerateVirtualKeyboardShared(ContainerElement, KeyboardCommands, False)
    End Sub

    ''' <summary>
    ''' Each call rebuilds the whole keyboard: the container is cleared and gets a single Grid.
    ''' Buttons bind their Command by path, so they resolve against the inherited DataContext. That
    ''' context must expose KeyboardCommands and, when Dialog is False, ProduktSuchenCommand and
    ''' TextUebernehmenCommand.
    ''' </summary>
    Public Shared Sub GenerateVirtualKeyboardShared(ByVal ContainerElement As StackPanel, ByVal KeyboardCommands As List(Of KeyboardCommand), ByVal Dialog As Boolean)
        ContainerElement.Children.Clear()

        ContainerElement.Orientation = Orientation.Vertical

        Dim g As New Grid
        g.ColumnDefinitions.Add(New ColumnDefinition())
        g.ColumnDefinitions.Add(New ColumnDefinition())
        g.ColumnDefinitions.Add(New ColumnDefinition())
        g.RowDefinitions.Add(New RowDefinition())
        g.RowDefinitions.Add(New RowDefinition())
        g.RowDefinitions.Add(New RowDefinition())
        g.RowDefinitions.Add(New RowDefinition())
        g.RowDefinitions.Add(New RowDefinition())
        g.RowDefinitions.Add(New RowDefinition())

        ' Column 0 is fixed at 102 and column 2 at 5, leaving column 1 star-sized. Row 0 is a
        ' 5-high spacer, so key row i lands in grid row i + 1 and grid row 5 is free for the extra
        ' buttons.
        g.ColumnDefinitions(0).Width = New GridLength(102)
        g.ColumnDefinitions(2).Width = New GridLength(5)
        g.RowDefinitions(0).Height = New GridLength(5)

        ' Tastenreihen durchlaufen
        For i As Integer = 0 To 4
            ' Panel anlegen, welche eine Reihe von Tasten enthält
            Dim p As New StackPanel
            p.Orientation = Orientation.Horizontal

            ' Key rows 0 to 3 start at column 0 and span columns 0 and 1, while row 4 sits in
            ' column 1 only. For example, a key with GridRow 2 goes to grid row 3, spanning both
            ' columns.
            Grid.SetColumn(p, 0)
            Grid.SetRow(p, i + 1)
            If Not i = 4 Then
                Grid.SetColumnSpan(p, 2)
            End If
            If i = 4 Then
                Grid.SetColumn(p, 1)

            End If

            ' Aktuelle Tastenreihe ermitteln
            For Each cmd As KeyboardCommand In From c As KeyboardCommand In KeyboardCommands Where c.VirtualKey.GridRow = i Order By c.VirtualKey.GridCol

                ' Only keys with GridRow 0 to 4 are placed, each row sorted by GridCol. In dialog
                ' mode the exit key is still created but Hidden, which keeps its space so the
                ' other keys do not shift.
                If Dialog AndAlso cmd.VirtualKey.FunctionKeyCode = Input.VirtualKeyCode.KeyboardExit Then
                    ' Button für Aktuelle Taste anlegen
                    Dim btn As New Button()
                    btn.SetResourceReference(Button.StyleProperty, "VirtualKeyboardButton")
                    ' IndexOf gives the command's position in the list, so the binding path points
                    ' back to this exact entry.
                    btn.SetBinding(Button.CommandProperty, String.Format("KeyboardCommands[{0}]", KeyboardCommands.IndexOf(cmd)))
                    btn.Visibility = Visibility.Hidden
                    p.Children.Add(btn)
                Else
                    ' Button für Aktuelle Taste anlegen
                    Dim btn As New Button()
                    btn.SetResourceReference(Button.StyleProperty, "VirtualKeyboardButton")
                    btn.SetBinding(Button.CommandProperty, String.Format("KeyboardCommands[{0}]", KeyboardCommands.IndexOf(cmd)))

                    ' Button zur Tastenreihe hinzufügen
                    p.Children.Add(btn)
                End If
            Next

            ' Tastenreihe in den Container einfügen
            g.Children.Add(p)
        Next

        ' Only the main keyboard gets this row, at grid row 5, column 0. It holds two 65-wide
        ' buttons with a 5 left and bottom margin.
        If Not Dialog Then
            Dim btnP As New StackPanel
            btnP.Orientation = Orientation.Horizontal
            Grid.SetColumn(btnP, 0)
            Grid.SetRow(btnP, 5)

            Dim btnPS As New Button
            btnPS.SetResourceReference(Button.StyleProperty, "EingabebereichButtonWithHeaderText")
            btnPS.SetBinding(Button.CommandProperty, "ProduktSuchenCommand")
            btnPS.Width = 65
            btnPS.Margin = New Thickness(5, 0, 0, 5)

            Dim btnTU As New Button
            btnTU.SetResourceReference(Button.StyleProperty, "EingabebereichButtonWithHeaderText")
            btnTU.SetBinding(Button.CommandProperty, "TextUebernehmenCommand")
            btnTU.Width = 65
            btnTU.Margin = New Thickness(5, 0, 0, 5)

            btnP.Children.Add(btnPS)
            btnP.Children.Add(btnTU)

            g.Children.Add(btnP)
        End If

        ContainerElement.Children.Add(g)

    End Sub

    ''' <summary>
    ''' With multi-line input, Enter is marked handled and the keyboard stays open; otherwise Enter
    ''' hides a shown keyboard and stays unhandled. Escape is always marked handled and hides the
    ''' keyboard.
    ''' </summary>
    Public Sub KeyDown_Delegate(sender As Object, e As System.Windows.Input.KeyEventArgs)
        If e.Key = System.Windows.Input.Key.Enter Then
            If Client.EinstellungenKassa.TextMehrzeilig Then
                e.Handled = True
            Else
                If (Client.KeyboardAnzeigen) Then
                    Client.KeyboardAnzeigen = False

                End If
            End If
        ElseIf e.Key = System.Windows.Input.Key.Escape Then
            e.Handled = True
            If (Client.KeyboardAnzeigen) Then
                Client.KeyboardAnzeigen = False

            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps client property names to this view model's names. An AktuellePosition change refreshes
    ''' Beschr_Text_Visibility because that value depends on the position's ProduktNummer.
    ''' </summary>
    Private Sub ClientPropertyChangedEventHandler(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName.Equals("EingabeTitel") Then
            OnPropertyChanged("EingabeTitel")
        ElseIf e.PropertyName.Equals("EingabeText") Then
            OnPropertyChanged("EingabeText")
        ElseIf e.PropertyName.Equals("AktuellePosition") Then
            OnPropertyChanged("Beschr_Text_Visibility")
        End If
    End Sub

    ''' <summary>
    ''' The TextMehrzeilig setting feeds TextWrap and TextboxHeight, so both are re-raised when it
    ''' changes.
    ''' </summary>
    Private Sub ClientEinstellungenKassaPropertyChangedEventHandler(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName.Equals("TextMehrzeilig") Then
            OnPropertyChanged("TextWrap")
            OnPropertyChanged("TextboxHeight")
        End If
    End Sub
End Class

#End Region
End Namespace
#End Region
