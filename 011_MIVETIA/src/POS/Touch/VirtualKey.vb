' Models one key on an on-screen touch keyboard and turns a press into simulated input through the
' imported input helpers. Each public constructor funnels into Initialize, either through the
' private image-aware constructor or, for placeholders, directly. Modifier state lives on the
' owning VirtualKeyboard, so GetSendString reads that shared state at press time rather than
' caching it. KeyPress chooses between toggling a modifier, sending a key code and sending text,
' then asks the keyboard to refresh its key state.
Imports MIVETIA.Input

Namespace POS.Touch
Public Class VirtualKey
    Inherits ImageContent
    Implements IVirtualKey


#Region "Class members"

    ''' <summary>
    ''' Owning keyboard; GetSendString reads its AltGr and Shift flags and KeyPress calls back into
    ''' it, so it must be set before either is used.
    ''' </summary>
    Private _objKeyboard As VirtualKeyboard = Nothing
    Private _intGridRow As Integer = 0
    Private _intGridCol As Integer = 0
    Private _intWidth As Integer = 0
    Private _strText As String = String.Empty
    Private _strTextShift As String = String.Empty
    Private _strTextAltGr As String = String.Empty
    ''' <summary>
    ''' When True, GetSendString ignores Shift and sends Text; AltGr still takes precedence.
    ''' </summary>
    Private _booCaseSensitiveKey As Boolean = False
    ''' <summary>
    ''' A nonzero value makes IsFunctionKey true, which routes KeyPress to key-code sending or
    ''' modifier toggling instead of text.
    ''' </summary>
    Private _objFunctionKeyCode As VirtualKeyCode = VirtualKeyCode.None
    Private _booActivated As Boolean = False
    Private _booPlaceholder As Boolean = False
    Private _objMember As TabletKeyMembership = TabletKeyMembership.None

#End Region

#Region "Init Constructors"

    Public Sub New(ByVal Keyboard As VirtualKeyboard,
                   ByVal GridRow As Integer, ByVal GridCol As Integer,
                   ByVal Text As String,
                   ByVal CaseSensitive As Boolean,
                   Optional ByVal Member As TabletKeyMembership = TabletKeyMembership.None)

        ' Passes String.Empty for both TextShift and TextAltGr, so with Shift (on a key that is
        ' not case sensitive) or AltGr active, the send string is empty and KeyPress sends
        ' nothing.
        Me.New(Keyboard, GridRow, GridCol, Text, CaseSensitive, String.Empty, String.Empty, Member)
    End Sub

    Public Sub New(ByVal Keyboard As VirtualKeyboard,
                   ByVal GridRow As Integer, ByVal GridCol As Integer,
                   ByVal Text As String,
                   ByVal CaseSensitive As Boolean,
                   ByVal TextShift As String, ByVal TextAltGr As String,
                   Optional ByVal Member As TabletKeyMembership = TabletKeyMembership.None)

        ' Keyboard is dereferenced here for its DefaultKeyWidth, so a Nothing keyboard fails at
        ' construction in this path.
        Me.New(Keyboard, GridRow, GridCol, Text,
               CaseSensitive, TextShift, TextAltGr,
               Keyboard.DefaultKeyWidth,
               Member)
    End Sub

    Public Sub New(ByVal Keyboard As VirtualKeyboard,
               ByVal GridRow As Integer, ByVal GridCol As Integer,
               ByVal Text As String,
               ByVal CaseSensitive As Boolean,
               ByVal TextShift As String, ByVal TextAltGr As String,
               ByVal Width As Integer,
               Optional ByVal Member As TabletKeyMembership = TabletKeyMembership.None)

        ' Text keys get no function key code and no image resource.
        Me.New(Keyboard, GridRow, GridCol, Text,
               CaseSensitive, TextShift, TextAltGr,
               VirtualKeyCode.None, Width, Nothing, Member)
    End Sub

    Public Sub New(ByVal Keyboard As VirtualKeyboard,
                   ByVal GridRow As Integer, ByVal GridCol As Integer,
                   ByVal KeyCode As VirtualKeyCode,
                   ByVal Width As Integer, ByVal ImageResourceName As String,
                   Optional ByVal Member As TabletKeyMembership = TabletKeyMembership.None)

        ' Function keys built here carry no text, so they depend on the image resource for
        ' display.
        Me.New(Keyboard, GridRow, GridCol, Nothing, False, Nothing, Nothing, KeyCode, Width, ImageResourceName, Member)
    End Sub

    Public Sub New(ByVal Keyboard As VirtualKeyboard,
                   ByVal GridRow As Integer, ByVal GridCol As Integer,
                   ByVal Text As String,
                   ByVal KeyCode As VirtualKeyCode,
                   ByVal Width As Integer, ByVal ImageResourceName As String,
                   Optional ByVal Member As TabletKeyMembership = TabletKeyMembership.None)

        Me.New(Keyboard, GridRow, GridCol, Text, False, Nothing, Nothing, KeyCode, Width, ImageResourceName, Member)
    End Sub

    Public Sub New(ByVal Keyboard As VirtualKeyboard,
                   ByVal GridRow As Integer, ByVal GridCol As Integer,
                   ByVal PlatzHalter As Boolean,
                   ByVal Width As Integer,
                   Optional ByVal Member As TabletKeyMembership = TabletKeyMembership.None)

        ' Skips the image-aware constructor and goes straight to Initialize with placeholder set
        ' and no text or key code.
        Call Initialize(Keyboard, GridRow, GridCol, Nothing,
                        False, Nothing, Nothing, VirtualKeyCode.None,
                        PlatzHalter, Width, Member)
    End Sub

    Private Sub New(ByVal Keyboard As VirtualKeyboard,
                   ByVal GridRow As Integer, ByVal GridCol As Integer,
                   ByVal Text As String,
                   ByVal CaseSensitive As Boolean,
                   ByVal TextShift As String, ByVal TextAltGr As String,
                   ByVal KeyCode As VirtualKeyCode,
                   ByVal Width As Integer, ByVal ImageResourceName As String,
                   ByVal Member As TabletKeyMembership)

        ' The image resource name goes to ImageContent before any key state is assigned.
        MyBase.New(ImageResourceName)


        Call Initialize(Keyboard, GridRow, GridCol, Text, CaseSensitive,
                        TextShift, TextAltGr, KeyCode, False, Width, Member)
    End Sub

    ''' <summary>
    ''' Single place where all key state is stored, shared by the image-aware constructor and the
    ''' placeholder constructor.
    ''' </summary>
    Private Sub Initialize(ByVal Keyboard As VirtualKeyboard,
                           ByVal GridRow As Integer, ByVal GridCol As Integer,
                           ByVal Text As String,
                           ByVal CaseSensitive As Boolean,
                           ByVal TextShift As String, ByVal TextAltGr As String,
                           ByVal KeyCode As VirtualKeyCode,
                           ByVal PlatzHalter As Boolean,
                           ByVal Width As Integer,
                           ByVal Member As TabletKeyMembership)

        _objKeyboard = Keyboard
        _intGridRow = GridRow
        _intGridCol = GridCol
        ' Assigned through the property rather than the field, so a "Text" change notification is
        ' raised even during construction.
        Me.Text = Text
        _booCaseSensitiveKey = CaseSensitive
        _strTextShift = TextShift
        _strTextAltGr = TextAltGr
        _objFunctionKeyCode = KeyCode
        _booPlaceholder = PlatzHalter
        _intWidth = Width
        _objMember = Member
    End Sub

#End Region

#Region "ReadOnly Properties"

    Public ReadOnly Property GridRow As Integer Implements IVirtualKey.GridRow
        Get
            Return _intGridRow
        End Get
    End Property

    Public ReadOnly Property GridCol As Integer Implements IVirtualKey.GridCol
        Get
            Return _intGridCol
        End Get
    End Property

    Public ReadOnly Property Width() As Integer Implements IVirtualKey.Width
        Get
            Return _intWidth
        End Get
    End Property

    Public Property Text As String Implements IVirtualKey.Text
        Get
            Return _strText
        End Get
        Set(ByVal value As String)
            _strText = value
            OnPropertyChanged("Text")
        End Set
    End Property

    Public ReadOnly Property TextShift As String Implements IVirtualKey.TextShift
        Get
            Return _strTextShift
        End Get
    End Property

    Public ReadOnly Property TextAltGr As String Implements IVirtualKey.TextAltGr
        Get
            Return _strTextAltGr
        End Get
    End Property

    Public ReadOnly Property SendString As String Implements IVirtualKey.SendString
        Get
            Return GetSendString()
        End Get
    End Property

    Public ReadOnly Property CaseSensitiveKey As Boolean Implements IVirtualKey.CaseSensitiveKey
        Get
            Return _booCaseSensitiveKey
        End Get
    End Property

    Public ReadOnly Property FunctionKeyCode As VirtualKeyCode Implements IVirtualKey.FunctionKeyCode
        Get
            Return _objFunctionKeyCode
        End Get
    End Property

    Public ReadOnly Property IsFunctionKey As Boolean Implements IVirtualKey.IsFunctionKey
        Get
            ' For example, a key built with VirtualKeyCode.SHIFT is a function key, while
            ' text-only constructors leave it a text key.
            Return Not (FunctionKeyCode = 0)
        End Get
    End Property

    Public Property Activated As Boolean Implements IVirtualKey.Activated
        Get
            Return _booActivated
        End Get
        Set(ByVal value As Boolean)
            ' Only a real change raises "Activated", so repeated assignments of the same value
            ' stay silent.
            If _booActivated <> value Then
                _booActivated = value
                OnPropertyChanged("Activated")
            End If
        End Set
    End Property

    Public ReadOnly Property Placeholder As Boolean Implements IVirtualKey.Placeholder
        Get
            Return _booPlaceholder
        End Get
    End Property

    Public ReadOnly Property Member As TabletKeyMembership Implements IVirtualKey.Member
        Get
            Return _objMember
        End Get
    End Property

    Public ReadOnly Property Keyboard As IVirtualKeyboard Implements IVirtualKey.Keyboard
        Get
            Return _objKeyboard
        End Get
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Unlike the Activated setter, this always raises "Activated", even when State equals the
    ''' current value.
    ''' </summary>
    Friend Sub SetActivationState(ByVal State As Boolean)
        _booActivated = State
        OnPropertyChanged("Activated")
    End Sub

    Private Function GetSendString() As String

        Dim strSendString As String = String.Empty

        ' Text is produced for non-function keys and for placeholders; other function keys fall
        ' through and return String.Empty.
        If ((Not Me.IsFunctionKey) Or Me.Placeholder) Then
            ' AltGr wins over both case sensitivity and Shift; a key without AltGr text then
            ' yields Nothing or empty.
            If _objKeyboard.AltGrActivated Then
                Return Me.TextAltGr
            Else
                ' Example: a case-sensitive key with Text "a" sends "a" whether or not Shift is
                ' active.
                If Me.CaseSensitiveKey Then
                    strSendString = Me.Text
                Else
                    ' Example: a key with Text "a" and TextShift "A" that is not case sensitive
                    ' sends "A" while Shift is active, "a" otherwise.
                    If _objKeyboard.ShiftActivated Then
                        strSendString = Me.TextShift
                    Else
                        strSendString = Me.Text
                    End If
                End If
            End If
        End If

        Return strSendString
    End Function


    ''' <summary>
    ''' Runs when the key is pressed and dispatches on whether it is a function key.
    ''' </summary>
    Public Sub KeyPress() Implements IVirtualKey.KeyPress
        If (Me.IsFunctionKey) Then
            Select Case Me.FunctionKeyCode
                ' Modifier keys only flip their own Activated flag, which GetSendString reads
                ' through the keyboard's state on later presses; the early exit also skips
                ' RefreshKeyState.
                Case VirtualKeyCode.SHIFT, VirtualKeyCode.ALT, VirtualKeyCode.CAPSLOCK
                    Me.Activated = Not (Me.Activated)
                    Exit Sub
                Case Else
                    ' Any other function key is forwarded as a single key press using its key
                    ' code.
                    MIVETIA.Input.SendInput.SendKeyPress(Me.FunctionKeyCode)
            End Select
        Else
            ' SendString is computed again on each read, so modifier state is evaluated at the
            ' moment of the press; empty results send nothing.
            If Not String.IsNullOrEmpty(SendString) Then
                MIVETIA.Input.SendInput.SendStringKeys(SendString)
            End If
        End If

        ' Reached after any key other than Shift, Alt or CapsLock, including text keys whose send
        ' string turned out empty.
        _objKeyboard.RefreshKeyState()
    End Sub

#End Region

End Class
End Namespace
