' Custom WPF dialog that shows a message with one of four button layouts and an optional icon. It
' reports the answer through DialogResult and OnMessageBoxClosed. After loading, a deferred call
' sets the first focus through FocusControl, which focuses now and again at ContextIdle priority.
' Arrow keys move focus within the visible button pair, and Enter answers OK-only boxes. Escape
' closes most layouts with False and suppresses the closed event. MessageBoxClosedEventArgs
' carries the nullable result.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

Public Class MessageBox
    Inherits Window
    ''' <summary>
    ''' Wird nach dem närchsten schließen der Messagebox ausgelöst.
    ''' </summary>
    Public Event OnMessageBoxClosed As EventHandler(Of MessageBoxClosedEventArgs)
    ''' <summary>
    ''' Set only by the Escape handler; while true, MessageBox_Closed does not raise
    ''' OnMessageBoxClosed.
    ''' </summary>
    Private _booESC As Boolean = False
    ''' <summary>
    ''' Set by any Left or Right key-down; once true, the deferred Loaded logic no longer focuses
    ''' JaButton or NeinButton, so an early arrow choice is kept.
    ''' </summary>
    Private _booWurdeKeyGedrueckt As Boolean = False
    Private _objFrameworkElement As FrameworkElement
    Private _strMessage As String = String.Empty
    ''' <summary>
    ''' These defaults describe an OK box with no icon and No focus, but the only constructor
    ''' overwrites all three.
    ''' </summary>
    Private _objMessageBoxButtons As IUserInterfaceFunctions.MessageBoxButton = IUserInterfaceFunctions.MessageBoxButton.OK
    Private _objMessageBoxIcon As IUserInterfaceFunctions.MessageBoxIcon = IUserInterfaceFunctions.MessageBoxIcon.None
    Private _objMessageBoxFocus As IUserInterfaceFunctions.MessageBoxFocus = IUserInterfaceFunctions.MessageBoxFocus.No

    ''' <summary>
    ''' Order matters: InitializeComponent creates the named buttons and icons, and the option
    ''' fields must be set before DisplayButton and DisplayImage read them.
    ''' </summary>
    Public Sub New(Message As String, MessageBoxButtons As IUserInterfaceFunctions.MessageBoxButton, MessageBoxIcon As IUserInterfaceFunctions.MessageBoxIcon, MessageBoxFocus As IUserInterfaceFunctions.MessageBoxFocus)
        Me.InitializeComponent()
        ' The window becomes its own binding source, so a binding path such as Message resolves to
        ' this instance.
        Me.DataContext = Me
        _objMessageBoxFocus = MessageBoxFocus
        _strMessage = Message
        _objMessageBoxButtons = MessageBoxButtons
        _objMessageBoxIcon = MessageBoxIcon
        DisplayButton()
        DisplayImage()
    End Sub

    ''' <summary>
    ''' Exactly one of OKButton and JaButton is visible in each layout; e.g. YesNoCancel shows
    ''' JaButton, NeinButton and AbbrechenButton. The Loaded focus logic relies on this.
    ''' </summary>
    Private Sub DisplayButton()
        Select Case _objMessageBoxButtons
            Case IUserInterfaceFunctions.MessageBoxButton.OK
                JaButton.Visibility = Windows.Visibility.Collapsed
                NeinButton.Visibility = Windows.Visibility.Collapsed
                AbbrechenButton.Visibility = Windows.Visibility.Collapsed
                OKButton.Visibility = Windows.Visibility.Visible

            Case IUserInterfaceFunctions.MessageBoxButton.OKCancel
                JaButton.Visibility = Windows.Visibility.Collapsed
                NeinButton.Visibility = Windows.Visibility.Collapsed
                AbbrechenButton.Visibility = Windows.Visibility.Visible
                OKButton.Visibility = Windows.Visibility.Visible

            Case IUserInterfaceFunctions.MessageBoxButton.YesNo
                JaButton.Visibility = Windows.Visibility.Visible
                NeinButton.Visibility = Windows.Visibility.Visible
                AbbrechenButton.Visibility = Windows.Visibility.Collapsed
                OKButton.Visibility = Windows.Visibility.Collapsed

            Case IUserInterfaceFunctions.MessageBoxButton.YesNoCancel
                JaButton.Visibility = Windows.Visibility.Visible
                NeinButton.Visibility = Windows.Visibility.Visible
                AbbrechenButton.Visibility = Windows.Visibility.Visible
                OKButton.Visibility = Windows.Visibility.Collapsed

        End Select

    End Sub

    ''' <summary>
    ''' All icons are collapsed first, so None, or any value without a case, shows no icon.
    ''' </summary>
    Private Sub DisplayImage()
        ErrorIcon.Visibility = Visibility.Collapsed
        WarningIcon.Visibility = Visibility.Collapsed
        InfoIcon.Visibility = Visibility.Collapsed
        QuestionIcon.Visibility = Visibility.Collapsed

        Select Case _objMessageBoxIcon
            Case IUserInterfaceFunctions.MessageBoxIcon.Error
                ErrorIcon.Visibility = Visibility.Visible

            Case IUserInterfaceFunctions.MessageBoxIcon.Warning
                WarningIcon.Visibility = Visibility.Visible

            Case IUserInterfaceFunctions.MessageBoxIcon.Information
                InfoIcon.Visibility = Visibility.Visible

            Case IUserInterfaceFunctions.MessageBoxIcon.Question
                QuestionIcon.Visibility = Visibility.Visible

        End Select

    End Sub

#Region "Button Events"
    ''' <summary>
    ''' Setting DialogResult on a window opened with ShowDialog closes it; Ja and OK answer True,
    ''' Nein and Abbrechen answer False.
    ''' </summary>
    Protected Sub JaButton_Click_1(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = True
    End Sub

    Protected Sub NeinButton_Click_1(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
    End Sub

    Protected Sub OKButton_Click_1(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = True
    End Sub

    Protected Sub AbbrechenButton_Click_1(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
    End Sub

#End Region

    ''' <summary>
    ''' Runs on every close and passes the current DialogResult; after an Escape close no event is
    ''' raised.
    ''' </summary>
    Private Sub MessageBox_Closed(sender As Object, e As System.EventArgs) Handles Me.Closed
        If _booESC = False Then
            RaiseEvent OnMessageBoxClosed(Me, New MessageBoxClosedEventArgs(Me.DialogResult))
        End If
    End Sub

    ''' <summary>
    ''' Escape is handled on key-up and only for OK, OKCancel and YesNo, answering False even in an
    ''' OK-only box and marking _booESC. For YesNoCancel this handler leaves Escape alone.
    ''' </summary>
    Private Sub MessageBox_KeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyUp
        If e.Key = Key.Escape Then
            Select Case _objMessageBoxButtons
                Case IUserInterfaceFunctions.MessageBoxButton.OK, IUserInterfaceFunctions.MessageBoxButton.OKCancel, IUserInterfaceFunctions.MessageBoxButton.YesNo
                    e.Handled = True
                    Me.DialogResult = False
                    _booESC = True
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Right moves focus from JaButton to NeinButton, or from OKButton to AbbrechenButton; Left
    ''' moves it back. Focus is moved only when the source button is visible and focused.
    ''' </summary>
    Private Sub MessageBox_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Right Then
            _booWurdeKeyGedrueckt = True
            If JaButton.Visibility = Visibility.Visible Then
                If JaButton.IsFocused Then
                    NeinButton.Focus()
                End If
            End If
            If OKButton.Visibility = Visibility.Visible Then
                If OKButton.IsFocused Then
                    AbbrechenButton.Focus()
                End If
            End If
        ElseIf e.Key = Key.Left Then
            _booWurdeKeyGedrueckt = True
            If NeinButton.Visibility = Visibility.Visible Then
                If NeinButton.IsFocused Then
                    JaButton.Focus()
                End If
            End If
            If AbbrechenButton.Visibility = Visibility.Visible Then
                If AbbrechenButton.IsFocused Then
                    OKButton.Focus()
                End If
            End If
        End If

        ' Enter closes with True only in the OK layout; this handler does nothing with Enter for
        ' the other layouts.
        If e.Key = Key.Enter AndAlso _objMessageBoxButtons = IUserInterfaceFunctions.MessageBoxButton.OK Then
            e.Handled = True
            Me.DialogResult = True
        End If

    End Sub

    ''' <summary>
    ''' BeginInvoke defers the choice until after Loaded returns. With No, NeinButton is focused;
    ''' with OK, JaButton is focused. Each happens only when that button is visible and no arrow key
    ''' was pressed; e.g. YesNo with No starts on NeinButton.
    ''' </summary>
    Private Sub MessageBox_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.Dispatcher.BeginInvoke(Sub()
                                      If _objMessageBoxFocus = IUserInterfaceFunctions.MessageBoxFocus.No Then
                                          If _booWurdeKeyGedrueckt = False Then
                                              If NeinButton.Visibility = Visibility.Visible Then
                                                  FocusControl.SetFocusControl(NeinButton, Me.Dispatcher)
                                              End If
                                          End If

                                      ElseIf _objMessageBoxFocus = IUserInterfaceFunctions.MessageBoxFocus.OK Then
                                          If _booWurdeKeyGedrueckt = False Then
                                              If JaButton.Visibility = Visibility.Visible Then
                                                  FocusControl.SetFocusControl(JaButton, Me.Dispatcher)
                                              End If
                                          End If

                                      End If

                                      ' Runs regardless of MessageBoxFocus and the key flag, so
                                      ' the OK and OKCancel layouts always start on OKButton.
                                      If OKButton.Visibility = Visibility.Visible Then
                                          FocusControl.SetFocusControl(OKButton, Me.Dispatcher)
                                      End If
                                  End Sub)

    End Sub

    Public ReadOnly Property Message As String
        Get
            Return _strMessage
        End Get
    End Property

End Class
Public NotInheritable Class FocusControl
    ''' <summary>
    ''' Sets the control's focus, the parent's focused element and keyboard focus at once. It then
    ''' repeats all three at ContextIdle, after pending higher-priority dispatcher work, so a focus
    ''' change made by that work is overridden. A null Parent skips only the FocusManager step.
    ''' </summary>
    Public Shared Sub SetFocusControl(Control As Controls.Control, Dispatcher As Dispatcher)
        Control.Focus()
        If Control.Parent IsNot Nothing Then
            FocusManager.SetFocusedElement(Control.Parent, Control)
        End If
        Keyboard.Focus(Control)
        Dispatcher.BeginInvoke(DispatcherPriority.ContextIdle, CType(
                                   Sub()
                                       Control.Focus()
                                       If Control.Parent IsNot Nothing Then
                                           FocusManager.SetFocusedElement(Control.Parent, Control)
                                       End If
                                       Keyboard.Focus(Control)
                                   End Sub, Action))
    End Sub

End Class

''' <summary>
''' Carries the window's nullable DialogResult at close time, fixed in the constructor and read-only
''' afterward.
''' </summary>
Public Class MessageBoxClosedEventArgs
    Inherits EventArgs

    Public Sub New(DialogResult As Boolean?)
        _booDialogResult = DialogResult
    End Sub

    Private _booDialogResult As Boolean? = Nothing
    Public ReadOnly Property DialogResult As Boolean?
        Get
            Return _booDialogResult
        End Get
    End Property
End Class
