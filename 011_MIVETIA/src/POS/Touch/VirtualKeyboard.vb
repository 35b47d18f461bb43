' Builds an on-screen keyboard for touch input in two layouts: a full German QWERTZ layout and a
' compact tablet layout. The tablet keys are tagged by group, so several groups can occupy the
' same grid cells. The constructor fills one key list, and the factory helpers for caps lock,
' shift and AltGr attach PropertyChanged handlers that rewrite the text of letter keys and keep
' paired modifier keys in step. Modifier state lives in private flags exposed through
' ShiftActivated and AltGrActivated, and each handler ends by raising notifications for both.
' RefreshKeyState releases shift and AltGr after use, and two shared properties hand out one
' instance of each layout.
Imports MIVETIA.Input

Namespace POS.Touch

    ''' <summary>
    ''' Holds the key models for one layout; every key is created with a reference to this keyboard
    ''' (Me) as its first constructor argument.
    ''' </summary>
    Public Class VirtualKeyboard
        Inherits ObjectBase
        Implements IVirtualKeyboard

#Region "Fields"

        ''' <summary>
        ''' Single store for every key of the layout, in the order added; all lookups by
        ''' FunctionKeyCode below take the first match in this order.
        ''' </summary>
        Private _objKeys As New List(Of IVirtualKey)

        ''' <summary>
        ''' Caption shown on both ALT keys of the standard layout.
        ''' </summary>
        Private Const _strAltGrKeyString As String = "Alt Gr"

        ''' <summary>
        ''' Re-entrancy guard for the ALT handlers: while set, ALT notifications are ignored, so
        ''' syncing the partner ALT key does not recurse back into onAltKeyChanged.
        ''' </summary>
        Private _booOnAltKeyChanging As Boolean = False
        ''' <summary>
        ''' Set by both the shift and the caps lock handlers, so shift notifications raised while
        ''' either one runs are ignored.
        ''' </summary>
        Private _booOnShiftKeyChanging As Boolean = False

        ''' <summary>
        ''' Default key width for the standard layout; the tablet layout uses 26 instead, chosen by
        ''' DefaultKeyWidth from _booIstTabletKeyboard.
        ''' </summary>
        Private Const _intDefaultKeyWidth As Integer = 65
        ''' <summary>
        ''' Fixed by Initialize; decides both which key set is built and which default width
        ''' applies.
        ''' </summary>
        Private _booIstTabletKeyboard As Boolean = False
        Private Const _intDefaultTabletKeyWidth As Integer = 26

        ''' <summary>
        ''' Modifier flags mirror the Activated state of the keys and are written only by the key
        ''' handlers below; ShiftActivated combines the first two.
        ''' </summary>
        Private _booCapsLockActivated As Boolean = False
        Private _booShiftKeyActivated As Boolean = False
        Private _booAltGrActivated As Boolean = False


        ''' <summary>
        ''' The standard keyboard is created on first access of CurrentKeyboard, while the tablet
        ''' keyboard is built by this shared initializer when the class is first used.
        ''' </summary>
        Private Shared _objCurrentKeyboard As IVirtualKeyboard = Nothing
        Private Shared _objCurrentTabletKeyboard As IVirtualKeyboard = New VirtualKeyboard(True)

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Protected, so instances come from the shared properties or from derived classes.
        ''' </summary>
        Protected Sub New(ByVal IstTabletKeyboard As Boolean)

            Initialize(IstTabletKeyboard)

        End Sub

        Private Sub Initialize(ByVal IstTabletKeyboard As Boolean)

            ' Stored before any key is built, because DefaultKeyWidth reads this flag while
            ' SetStandardKeyboardKeys creates keys.
            _booIstTabletKeyboard = IstTabletKeyboard

            If (IstTabletKeyboard) Then
                SetTabletKeyboardKeys()
            Else
                SetStandardKeyboardKeys()
            End If


        End Sub

#End Region

#Region "Methods"

#Region "Initialisierung Tastatur"

        ''' <summary>
        ''' The tablet layout is assembled from five groups tagged with TabletKeyMembership. Groups
        ''' reuse the same grid cells, e.g. cell (0,0) holds "q", "1" and "[", so the membership
        ''' value is what tells those keys apart.
        ''' </summary>
        Private Sub SetTabletKeyboardKeys()

            SetTabletUeberGreifendKeys()
            SetTabletBuchstabenKeys()
            SetTabletZahlenKeys()
            SetTabletZahlenundSonderzeichenKeys()

            SetSonderzeichenKeys()

        End Sub

        ''' <summary>
        ''' Keys tagged Uebergreifend sit outside the other groups' cells: backspace at row 2,
        ''' column 8 lies right of the letter row (columns 0 to 7) and of the punctuation row
        ''' (columns 0 to 5), and row 3 holds the switch, space and return keys.
        ''' </summary>
        Private Sub SetTabletUeberGreifendKeys()

            ' Row 3 is the bottom row; the same local constant in
            ' SetTabletZahlenundSonderzeichenKeys places that group one row above it, so both
            ' values must change together.
            Const intRowSwitchTabletZahlenSonderzeichen As Integer = 3

            _objKeys.Add(New VirtualKey(Me, intRowSwitchTabletZahlenSonderzeichen - 1, 8, VirtualKeyCode.BACKSPACE, 57, "Backspace.png", TabletKeyMembership.Uebergreifend))
            _objKeys.Add(New VirtualKey(Me, intRowSwitchTabletZahlenSonderzeichen, 0, VirtualKeyCode.SwitchTabletKeys, 57, Nothing, TabletKeyMembership.Uebergreifend))
            _objKeys.Add(New VirtualKey(Me, intRowSwitchTabletZahlenSonderzeichen, 1, VirtualKeyCode.SPACE, 181, Nothing, TabletKeyMembership.Uebergreifend))
            _objKeys.Add(New VirtualKey(Me, intRowSwitchTabletZahlenSonderzeichen, 2, VirtualKeyCode.RETURN, 88, "Enter.png", TabletKeyMembership.Uebergreifend))

        End Sub

        ''' <summary>
        ''' Letters are passed True for case sensitivity, so the shift handler rewrites their text.
        ''' </summary>
        Private Sub SetTabletBuchstabenKeys()

            _objKeys.Add(New VirtualKey(Me, 0, 0, "q", True, TabletKeyMembership.Buchstaben))
            _objKeys.Add(New VirtualKey(Me, 0, 1, "w", True, TabletKeyMembership.Buchstaben))
            _objKeys.Add(New VirtualKey(Me, 0, 2, "e", True, TabletKeyMembership.Buchstaben))
            _objKeys.Add(New VirtualKey(Me, 0, 3, "r", True, TabletKeyMembership.Buchstaben))
            _objKeys.Add(New VirtualKey(Me, 0, 4, "t", True, TabletKeyMembership.Buchstaben))
            _objKeys.Add(New VirtualKey(Me, 0, 5, "z", True, TabletKeyMembership.Buchstaben))
            _objKeys.Add(New VirtualKey(Me, 0, 6, "u", True, TabletKeyMembership.Buchstaben))
            _objKeys.Add(New VirtualKey(Me, 0, 7, "i", True, TabletKeyMembership.Buchstaben))
            _objKeys.Add(New VirtualKey(Me, 0, 8, "o", True, TabletKeyMembership.Buchstaben))
            _objKeys.Add(New VirtualKey(Me, 0, 9, "p", True, TabletKeyMembership.Buchstaben))
            _objKeys.Add(New VirtualKey(Me, 0, 10, "ü", True, TabletKeyMembership.Buchstaben))

            _objKeys.Add(New VirtualKey(Me, 1, 0, "a", True, TabletKeyMembership.Buchstaben))
            _objKeys.Add(New VirtualKey(Me, 1, 1, "s", True, TabletKeyMembership.Buchstaben))
            _objKeys.Add(New VirtualKey(Me, 1, 2, "d", True, TabletKeyMembership.Buchstaben))
            _objKeys.Add(New VirtualKey(Me, 1, 3, "f", True, TabletKeyMembership.Buchstaben))
            _objKeys.Add(New VirtualKey(Me, 1, 4, "g", True, TabletKeyMembership.Buchstaben))
            _objKeys.Add(New VirtualKey(Me, 1, 5, "h", True, TabletKeyMembership.Buchstaben))
            _objKeys.Add(New VirtualKey(Me, 1, 6, "j", True, TabletKeyMembership.Buchstaben))
            _objKeys.Add(New VirtualKey(Me, 1, 7, "k", True, TabletKeyMembership.Buchstaben))
            _objKeys.Add(New VirtualKey(Me, 1, 8, "l", True, TabletKeyMembership.Buchstaben))
            _objKeys.Add(New VirtualKey(Me, 1, 9, "ö", True, TabletKeyMembership.Buchstaben))
            _objKeys.Add(New VirtualKey(Me, 1, 10, "ä", True, TabletKeyMembership.Buchstaben))

            ' Only shift key of the tablet layout; it goes through GetLeftShiftKey so its handler
            ' is attached, and onShiftKeyChanged finds no partner for it.
            _objKeys.Add(GetLeftShiftKey(2, 0, 57, "Shift.png", TabletKeyMembership.Buchstaben))
            _objKeys.Add(New VirtualKey(Me, 2, 1, "y", True, TabletKeyMembership.Buchstaben))
            _objKeys.Add(New VirtualKey(Me, 2, 2, "x", True, TabletKeyMembership.Buchstaben))
            _objKeys.Add(New VirtualKey(Me, 2, 3, "c", True, TabletKeyMembership.Buchstaben))
            _objKeys.Add(New VirtualKey(Me, 2, 4, "v", True, TabletKeyMembership.Buchstaben))
            _objKeys.Add(New VirtualKey(Me, 2, 5, "b", True, TabletKeyMembership.Buchstaben))
            _objKeys.Add(New VirtualKey(Me, 2, 6, "n", True, TabletKeyMembership.Buchstaben))
            _objKeys.Add(New VirtualKey(Me, 2, 7, "m", True, TabletKeyMembership.Buchstaben))

        End Sub


        ''' <summary>
        ''' Digits and symbols are passed False, so shift leaves their text unchanged.
        ''' </summary>
        Private Sub SetTabletZahlenKeys()
            _objKeys.Add(New VirtualKey(Me, 0, 0, "1", False, TabletKeyMembership.Zahlen))
            _objKeys.Add(New VirtualKey(Me, 0, 1, "2", False, TabletKeyMembership.Zahlen))
            _objKeys.Add(New VirtualKey(Me, 0, 2, "3", False, TabletKeyMembership.Zahlen))
            _objKeys.Add(New VirtualKey(Me, 0, 3, "4", False, TabletKeyMembership.Zahlen))
            _objKeys.Add(New VirtualKey(Me, 0, 4, "5", False, TabletKeyMembership.Zahlen))
            _objKeys.Add(New VirtualKey(Me, 0, 5, "6", False, TabletKeyMembership.Zahlen))
            _objKeys.Add(New VirtualKey(Me, 0, 6, "7", False, TabletKeyMembership.Zahlen))
            _objKeys.Add(New VirtualKey(Me, 0, 7, "8", False, TabletKeyMembership.Zahlen))
            _objKeys.Add(New VirtualKey(Me, 0, 8, "9", False, TabletKeyMembership.Zahlen))
            _objKeys.Add(New VirtualKey(Me, 0, 9, "0", False, TabletKeyMembership.Zahlen))

            _objKeys.Add(New VirtualKey(Me, 1, 0, "-", False, TabletKeyMembership.Zahlen))
            _objKeys.Add(New VirtualKey(Me, 1, 1, "/", False, TabletKeyMembership.Zahlen))
            _objKeys.Add(New VirtualKey(Me, 1, 2, ":", False, TabletKeyMembership.Zahlen))
            _objKeys.Add(New VirtualKey(Me, 1, 3, ";", False, TabletKeyMembership.Zahlen))
            _objKeys.Add(New VirtualKey(Me, 1, 4, "(", False, TabletKeyMembership.Zahlen))
            _objKeys.Add(New VirtualKey(Me, 1, 5, ")", False, TabletKeyMembership.Zahlen))
            _objKeys.Add(New VirtualKey(Me, 1, 6, "€", False, TabletKeyMembership.Zahlen))
            _objKeys.Add(New VirtualKey(Me, 1, 7, "&", False, TabletKeyMembership.Zahlen))
            _objKeys.Add(New VirtualKey(Me, 1, 8, "@", False, TabletKeyMembership.Zahlen))
            ' The doubled quote is the Visual Basic escape for a key whose text is a single quote
            ' character.
            _objKeys.Add(New VirtualKey(Me, 1, 9, """", False, TabletKeyMembership.Zahlen))

        End Sub

        Private Sub SetTabletZahlenundSonderzeichenKeys()

            Const intRowSwitchTabletZahlenSonderzeichen As Integer = 3

            ' Row 2 (3 - 1) of this group starts with the group switch key, followed by five
            ' punctuation keys whose widths are passed explicitly.
            _objKeys.Add(New VirtualKey(Me, intRowSwitchTabletZahlenSonderzeichen - 1, 0, VirtualKeyCode.SwitchTabletZahlenSonderzeichen, 45, Nothing, TabletKeyMembership.ZahlenundSonderzeichen))
            _objKeys.Add(New VirtualKey(Me, intRowSwitchTabletZahlenSonderzeichen - 1, 1, ".", VirtualKeyCode.None, 41, Nothing, TabletKeyMembership.ZahlenundSonderzeichen))
            _objKeys.Add(New VirtualKey(Me, intRowSwitchTabletZahlenSonderzeichen - 1, 2, ",", VirtualKeyCode.None, 41, Nothing, TabletKeyMembership.ZahlenundSonderzeichen))
            _objKeys.Add(New VirtualKey(Me, intRowSwitchTabletZahlenSonderzeichen - 1, 3, "?", VirtualKeyCode.None, 40, Nothing, TabletKeyMembership.ZahlenundSonderzeichen))
            _objKeys.Add(New VirtualKey(Me, intRowSwitchTabletZahlenSonderzeichen - 1, 4, "!", VirtualKeyCode.None, 41, Nothing, TabletKeyMembership.ZahlenundSonderzeichen))
            _objKeys.Add(New VirtualKey(Me, intRowSwitchTabletZahlenSonderzeichen - 1, 5, "'", VirtualKeyCode.None, 41, Nothing, TabletKeyMembership.ZahlenundSonderzeichen))

        End Sub

        ''' <summary>
        ''' Fifth group, added last; its cells overlap those of the letter and digit groups.
        ''' </summary>
        Private Sub SetSonderzeichenKeys()
            _objKeys.Add(New VirtualKey(Me, 0, 0, "[", False, TabletKeyMembership.Sonderzeichen))
            _objKeys.Add(New VirtualKey(Me, 0, 1, "]", False, TabletKeyMembership.Sonderzeichen))
            _objKeys.Add(New VirtualKey(Me, 0, 2, "{", False, TabletKeyMembership.Sonderzeichen))
            _objKeys.Add(New VirtualKey(Me, 0, 3, "}", False, TabletKeyMembership.Sonderzeichen))
            _objKeys.Add(New VirtualKey(Me, 0, 4, "#", False, TabletKeyMembership.Sonderzeichen))
            _objKeys.Add(New VirtualKey(Me, 0, 5, "%", False, TabletKeyMembership.Sonderzeichen))
            _objKeys.Add(New VirtualKey(Me, 0, 6, "^", False, TabletKeyMembership.Sonderzeichen))
            _objKeys.Add(New VirtualKey(Me, 0, 7, "*", False, TabletKeyMembership.Sonderzeichen))
            _objKeys.Add(New VirtualKey(Me, 0, 8, "+", False, TabletKeyMembership.Sonderzeichen))
            _objKeys.Add(New VirtualKey(Me, 0, 9, "=", False, TabletKeyMembership.Sonderzeichen))

            _objKeys.Add(New VirtualKey(Me, 1, 0, "_", False, TabletKeyMembership.Sonderzeichen))
            _objKeys.Add(New VirtualKey(Me, 1, 1, "\", False, TabletKeyMembership.Sonderzeichen))
            _objKeys.Add(New VirtualKey(Me, 1, 2, "|", False, TabletKeyMembership.Sonderzeichen))
            _objKeys.Add(New VirtualKey(Me, 1, 3, "~", False, TabletKeyMembership.Sonderzeichen))
            _objKeys.Add(New VirtualKey(Me, 1, 4, "<", False, TabletKeyMembership.Sonderzeichen))
            _objKeys.Add(New VirtualKey(Me, 1, 5, ">", False, TabletKeyMembership.Sonderzeichen))
            _objKeys.Add(New VirtualKey(Me, 1, 6, "$", False, TabletKeyMembership.Sonderzeichen))
        End Sub

        ''' <summary>
        ''' Standard German layout in five rows. Keys with two extra strings list the characters
        ''' that key carries under Shift and under AltGr, with an empty string where it has none,
        ''' e.g. "2" with the quote and "²".
        ''' </summary>
        Private Sub SetStandardKeyboardKeys()

            ' Row 0 starts at column 1; column 0 stays empty, as it does in row 4.
            _objKeys.Add(New VirtualKey(Me, 0, 1, "^", False, "°", "", TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 0, 2, "1", False, "!", "", TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 0, 3, "2", False, """", "²", TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 0, 4, "3", False, "§", "³", TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 0, 5, "4", False, "$", "", TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 0, 6, "5", False, "%", "", TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 0, 7, "6", False, "&", "", TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 0, 8, "7", False, "/", "{", TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 0, 9, "8", False, "(", "[", TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 0, 10, "9", False, ")", "]", TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 0, 11, "0", False, "=", "}", TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 0, 12, "ß", False, "?", "\", TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 0, 13, "´", False, "`", "", TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 0, 14, VirtualKeyCode.BACKSPACE, 103, "Backspace.png", TabletKeyMembership.None))

            _objKeys.Add(New VirtualKey(Me, 1, 0, VirtualKeyCode.TAB, 103, "Tab.png", TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 1, 1, "q", True, "", "@", TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 1, 2, "w", True, TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 1, 3, "e", True, "", "€", TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 1, 4, "r", True, TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 1, 5, "t", True, TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 1, 6, "z", True, TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 1, 7, "u", True, TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 1, 8, "i", True, TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 1, 9, "o", True, TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 1, 10, "p", True, TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 1, 11, "ü", True, TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 1, 12, "+", False, "*", "~", TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 1, 13, "#", False, "'", "", TabletKeyMembership.None))

            ' Caps lock exists only in this layout, so only here can CapsLockActivated become
            ' True.
            _objKeys.Add(GetCapslockKey(2, 0, 118, "CapsLock.png"))
            _objKeys.Add(New VirtualKey(Me, 2, 1, "a", True, TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 2, 2, "s", True, TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 2, 3, "d", True, TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 2, 4, "f", True, TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 2, 5, "g", True, TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 2, 6, "h", True, TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 2, 7, "j", True, TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 2, 8, "k", True, TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 2, 9, "l", True, TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 2, 10, "ö", True, TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 2, 11, "ä", True, TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 2, 12, VirtualKeyCode.RETURN, 119, "Enter.png", TabletKeyMembership.None))

            ' Left and right shift keys are paired: toggling either one sets the other through
            ' onShiftKeyChanged.
            _objKeys.Add(GetLeftShiftKey(3, 0, _intDefaultKeyWidth, "Shift.png", TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 3, 1, "<", False, ">", "|", TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 3, 2, "y", True, TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 3, 3, "x", True, TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 3, 4, "c", True, TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 3, 5, "v", True, TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 3, 6, "b", True, TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 3, 7, "n", True, TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 3, 8, "m", True, TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 3, 9, ",", False, ";", "", TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 3, 10, ".", False, ":", "", TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 3, 11, "-", False, "_", "", TabletKeyMembership.None))
            ' DefaultKeyWidth reads _booIstTabletKeyboard, already set in Initialize, so it yields
            ' 65 here.
            _objKeys.Add(New VirtualKey(Me, 3, 12, VirtualKeyCode.UP, DefaultKeyWidth, "Up.png", TabletKeyMembership.None))
            _objKeys.Add(GetRightShiftKey(3, 13, 103, "Shift.png"))

            _objKeys.Add(New VirtualKey(Me, 4, 1, VirtualKeyCode.KeyboardExit, DefaultKeyWidth, "VirtKeybAusblenden.png", TabletKeyMembership.None))
            ' Two ALT keys, both captioned Alt Gr; onAltKeyChanged needs the second one to exist,
            ' since it looks up the partner with First.
            _objKeys.Add(GetLeftAltKey(4, 2, 79, Nothing))
            ' Space spans six default widths less 3: 65 * 6 - 3 = 387.
            _objKeys.Add(New VirtualKey(Me, 4, 3, VirtualKeyCode.SPACE, DefaultKeyWidth * 6 - 3, Nothing, TabletKeyMembership.None))
            _objKeys.Add(GetRightAltKey(4, 4, 79, Nothing))
            _objKeys.Add(New VirtualKey(Me, 4, 5, VirtualKeyCode.LEFT, DefaultKeyWidth, "Left.png", TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 4, 6, VirtualKeyCode.DOWN, DefaultKeyWidth, "Down.png", TabletKeyMembership.None))
            _objKeys.Add(New VirtualKey(Me, 4, 7, VirtualKeyCode.RIGHT, DefaultKeyWidth, "Right.png", TabletKeyMembership.None))

        End Sub

#End Region

#Region "Status"

        Private ReadOnly Property CapsLockActivated As Boolean
            Get
                Return _booCapsLockActivated
            End Get
        End Property

        Private ReadOnly Property ShiftKeyActivated As Boolean
            Get
                Return _booShiftKeyActivated
            End Get
        End Property

        Public ReadOnly Property AltGrActivated As Boolean Implements IVirtualKeyboard.AltGrActivated
            Get
                Return _booAltGrActivated
            End Get
        End Property

        ''' <summary>
        ''' True while shift or caps lock is on, e.g. caps lock on with shift off still gives True.
        ''' </summary>
        Public ReadOnly Property ShiftActivated As Boolean Implements IVirtualKeyboard.ShiftActivated
            Get
                If ShiftKeyActivated Or CapsLockActivated Then
                    Return True
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Returns 26 for the tablet layout and 65 otherwise; the standard layout uses it for the
        ''' arrow, exit and space keys.
        ''' </summary>
        Friend ReadOnly Property DefaultKeyWidth As Integer
            Get
                If _booIstTabletKeyboard Then
                    Return _intDefaultTabletKeyWidth
                Else
                    Return _intDefaultKeyWidth
                End If
            End Get
        End Property


#End Region


        ''' <summary>
        ''' Returns the internal list itself, not a copy, so callers see the same key objects whose
        ''' Text the shift and caps lock handlers rewrite.
        ''' </summary>
        Public Function GetKeys() As IEnumerable(Of IVirtualKey) Implements IVirtualKeyboard.GetKeys

            Return _objKeys

        End Function

        ''' <summary>
        ''' Releases the modifiers after use by switching off the first ALT key and the first SHIFT
        ''' key. When those keys raise their Activated change, the attached handlers clear the
        ''' flags, sync the partner keys and lowercase the letters. The ALT branch is reached only
        ''' when AltGr is on, which needs the ALT keys of the standard layout.
        ''' </summary>
        Protected Friend Sub RefreshKeyState()

            If AltGrActivated Then

                _objKeys.Where(Function(ak) ak.FunctionKeyCode = VirtualKeyCode.ALT).
                         First.Activated = False

            End If

            ' With caps lock on, shift is left as it is; the letters stay upper case from caps
            ' lock either way.
            If ShiftKeyActivated And Not CapsLockActivated Then

                _objKeys.Where(Function(sk) sk.FunctionKeyCode = VirtualKeyCode.SHIFT).
                         First.Activated = False

            End If

            OnStateChanged()
        End Sub

        ''' <summary>
        ''' Raises notifications for both combined properties together; ShiftActivated depends on
        ''' two flags, so a caps lock change must notify it too.
        ''' </summary>
        Private Sub OnStateChanged()
            OnPropertyChanged("ShiftActivated")
            OnPropertyChanged("AltGrActivated")
        End Sub

#Region "Capslock"

        ''' <summary>
        ''' Creates the caps lock key and attaches onCapslockChanged without a guard, so every
        ''' property change of this key reaches the handler.
        ''' </summary>
        Private Function GetCapslockKey(ByVal GridRow As Integer, ByVal GridCol As Integer, ByVal Width As Integer, ByVal ImageResourceName As String) As VirtualKey

            Dim objKey As New VirtualKey(Me, GridRow, GridCol, VirtualKeyCode.CAPSLOCK, Width, ImageResourceName, TabletKeyMembership.None)

            AddHandler objKey.PropertyChanged, Sub(Sender, e) onCapslockChanged(Sender, e)

            Return objKey

        End Function

        ''' <summary>
        ''' Rewrites letter keys only when shift is off, because with shift on they are already
        ''' upper case and must stay so. Example: caps lock on turns "a" into "A"; pressing shift
        ''' changes nothing; releasing caps lock with shift still on keeps "A"; releasing shift then
        ''' lowercases it.
        ''' </summary>
        Private Sub onCapslockChanged(ByVal Sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)

            ' Holds the shift guard during the rewrite, so shift notifications raised meanwhile
            ' are ignored.
            _booOnShiftKeyChanging = True
            Dim objCLockKey As IVirtualKey = Sender

            If e.PropertyName.Equals("Activated") Then

                If Not ShiftKeyActivated Then

                    For Each objKey In _objKeys.Where(Function(k) k.CaseSensitiveKey)

                        If objCLockKey.Activated Then
                            objKey.Text = objKey.Text.ToUpper
                        Else
                            objKey.Text = objKey.Text.ToLower
                        End If

                    Next

                End If

                ' Stored after the loop, so once the handler returns the flag equals the key's
                ' Activated state.
                _booCapsLockActivated = objCLockKey.Activated

            End If
            _booOnShiftKeyChanging = False
            ' Notifies for any property change of the key, including ones other than Activated.
            OnStateChanged()
        End Sub

#End Region

#Region "Initialize Shift"

        ''' <summary>
        ''' Both shift factories attach the same guarded handler; the guard drops notifications
        ''' raised while a shift or caps lock handler is running, such as the partner sync in
        ''' onShiftKeyChanged. Member is optional so the tablet layout can pass its group.
        ''' </summary>
        Private Function GetLeftShiftKey(ByVal GridRow As Integer, ByVal GridCol As Integer, ByVal Width As Integer, ByVal ImageResourceName As String, Optional Member As TabletKeyMembership = TabletKeyMembership.None) As VirtualKey

            Dim objKey As New VirtualKey(Me, GridRow, GridCol, VirtualKeyCode.SHIFT, Width, ImageResourceName, Member)

            AddHandler objKey.PropertyChanged, Sub(Sender, e)
                                                   If Not _booOnShiftKeyChanging Then
                                                       onShiftKeyChanged(Sender, e)
                                                   End If
                                               End Sub

            Return objKey

        End Function

        ''' <summary>
        ''' Same as GetLeftShiftKey but fixed to no tablet group; only the standard layout uses it.
        ''' </summary>
        Private Function GetRightShiftKey(ByVal GridRow As Integer, ByVal GridCol As Integer, ByVal Width As Integer, ByVal ImageResourceName As String) As VirtualKey

            Dim objKey As New VirtualKey(Me, GridRow, GridCol, VirtualKeyCode.SHIFT, Width, ImageResourceName, TabletKeyMembership.None)

            AddHandler objKey.PropertyChanged, Sub(Sender, e)
                                                   If Not _booOnShiftKeyChanging Then
                                                       onShiftKeyChanged(Sender, e)
                                                   End If
                                               End Sub

            Return objKey

        End Function

        ''' <summary>
        ''' Mirrors onCapslockChanged: letters change case only when caps lock is off, because caps
        ''' lock already keeps them upper case. It then records the new state and copies it to the
        ''' other SHIFT key.
        ''' </summary>
        Private Sub onShiftKeyChanged(ByVal Sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)

            _booOnShiftKeyChanging = True
            Dim objShiftKey As IVirtualKey = Sender

            If e.PropertyName.Equals("Activated") Then

                If Not CapsLockActivated Then

                    For Each objKey In _objKeys.Where(Function(k) k.CaseSensitiveKey)

                        If objShiftKey.Activated Then

                            objKey.Text = objKey.Text.ToUpper

                        Else

                            objKey.Text = objKey.Text.ToLower

                        End If

                    Next

                End If

                _booShiftKeyActivated = objShiftKey.Activated

                ' Looks up the partner by reference, excluding the sender; in the tablet layout
                ' there is none, and FirstOrDefault returns Nothing.
                Dim objOtherShiftKey = _objKeys.Where(Function(sk) sk.FunctionKeyCode = VirtualKeyCode.SHIFT AndAlso
                                                                    Not sk Is objShiftKey).
                                                FirstOrDefault

                If Not objOtherShiftKey Is Nothing Then

                    ' SetActivationState is used on the partner instead of the Activated property;
                    ' with the guard still set, any notification it raises is ignored, so the two
                    ' keys do not keep toggling each other.
                    DirectCast(objOtherShiftKey, VirtualKey).SetActivationState(objShiftKey.Activated)

                End If

            End If
            ' Cleared only after the partner is synced, which is what keeps that sync from
            ' re-entering this handler.
            _booOnShiftKeyChanging = False
            OnStateChanged()

        End Sub

#End Region

#Region "Initialize Alt"

        ''' <summary>
        ''' Both ALT factories share one guarded handler; that guard is separate from the shift
        ''' guard, so ALT and shift changes do not block each other.
        ''' </summary>
        Private Function GetLeftAltKey(ByVal GridRow As Integer, ByVal GridCol As Integer, ByVal Width As Integer, ByVal ImageResourceName As String) As VirtualKey

            Dim objKey As New VirtualKey(Me, GridRow, GridCol, VirtualKeyboard._strAltGrKeyString, VirtualKeyCode.ALT, Width, ImageResourceName, TabletKeyMembership.None)

            AddHandler objKey.PropertyChanged, Sub(Sender, e)
                                                   If Not _booOnAltKeyChanging Then
                                                       onAltKeyChanged(Sender, e)
                                                   End If
                                               End Sub

            Return objKey

        End Function

        ''' <summary>
        ''' Same as GetLeftAltKey; two separate keys are needed because onAltKeyChanged syncs a
        ''' partner.
        ''' </summary>
        Private Function GetRightAltKey(ByVal GridRow As Integer, ByVal GridCol As Integer, ByVal Width As Integer, ByVal ImageResourceName As String) As VirtualKey

            Dim objKey As New VirtualKey(Me, GridRow, GridCol, VirtualKeyboard._strAltGrKeyString, VirtualKeyCode.ALT, Width, ImageResourceName, TabletKeyMembership.None)

            AddHandler objKey.PropertyChanged, Sub(Sender, e)
                                                   If Not _booOnAltKeyChanging Then
                                                       onAltKeyChanged(Sender, e)
                                                   End If
                                               End Sub

            Return objKey

        End Function

        ''' <summary>
        ''' Records AltGr and copies it to the other ALT key; unlike the shift handler, it changes
        ''' no key text.
        ''' </summary>
        Private Sub onAltKeyChanged(ByVal Sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            _booOnAltKeyChanging = True

            Dim objAltKey As IVirtualKey = Sender

            If e.PropertyName.Equals("Activated") Then

                _booAltGrActivated = objAltKey.Activated

                ' First requires a second ALT key besides the sender; the standard layout adds
                ' exactly two.
                Dim vk = CType(_objKeys.Where(Function(ak) ak.FunctionKeyCode = VirtualKeyCode.ALT AndAlso
                                                           Not ak Is objAltKey).First, VirtualKey)

                vk.SetActivationState(objAltKey.Activated)

            End If

            _booOnAltKeyChanging = False
            OnStateChanged()
        End Sub

#End Region

#End Region


#Region "Properties"

        ''' <summary>
        ''' Built on first access and reused for every later call.
        ''' </summary>
        Public Shared ReadOnly Property CurrentKeyboard As IVirtualKeyboard
            Get
                If _objCurrentKeyboard Is Nothing Then
                    _objCurrentKeyboard = New VirtualKeyboard(False)
                End If
                Return _objCurrentKeyboard
            End Get
        End Property

        ''' <summary>
        ''' Returns the instance created by the shared field initializer.
        ''' </summary>
        Public Shared ReadOnly Property CurrentTabletKeyboard As IVirtualKeyboard
            Get
                Return _objCurrentTabletKeyboard
            End Get
        End Property

#End Region


    End Class

End Namespace
