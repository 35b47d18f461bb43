Namespace Input
    ''' <summary>
    ''' Values from 8 to 145 equal the Windows virtual-key code numbers of the same keys, so a
    ''' Windows key code can be cast straight to this enum. Casting an Integer with no named member
    ''' does not fail; it yields an unnamed value, and callers must handle that. Ranges 48 to 95,
    ''' 136 to 143 and 146 to 996 have no member here, so main-block digit and letter keys cannot be
    ''' named. The three tablet members at 997, 998 and 999 lie above every one-byte Windows key
    ''' code, so they never collide with a real key. Keep those explicit numbers when adding
    ''' members. Adding a member without a value after SCROLLLOCK would take 146, and one after
    ''' KeyboardExit would take 1000.
    ''' </summary>
    Public Enum VirtualKeyCode
        ''' <summary>
        ''' None is 0, the default of an unset field; Windows assigns no key to 0, so it cannot be
        ''' mistaken for a pressed key.
        ''' </summary>
        None

        ' Summary: 
        '     BACKSPACE key
        BACKSPACE = 8
        '
        ' Summary: 
        '     TAB key
        TAB = 9
        '
        ' Summary: 
        '     ENTER key
        [RETURN] = 13
        '
        ' Summary: 
        '     SHIFT key
        SHIFT = 16
        '
        ' Summary: 
        '     CTRL key
        [CONTROL] = 17
        '
        ' Summary: 
        '     ALT key
        [ALT] = 18
        '
        ' Summary: 
        '     PAUSE key
        PAUSE = 19
        '
        ' Summary: 
        '     CAPS LOCK key
        CAPSLOCK = 20
        '
        ' Summary: 
        '     ESC key
        ESCAPE = 27
        '
        ' Summary: 
        '     SPACEBAR
        SPACE = 32

        ''' <summary>
        ''' Blättern nach oben / Seite nach oben
        ''' </summary>
        ''' <remarks></remarks>
        PAGEUP = 33
        ''' <summary>
        ''' Blättern nach unten / Seite nach unten
        ''' </summary>
        ''' <remarks></remarks>
        PAGEDOWN = 34

        '
        ' Summary: 
        '     END key
        [END] = 35
        '
        ' Summary: 
        '     HOME key
        HOME = 36
        '
        ' Summary: 
        '     LEFT ARROW key
        LEFT = 37
        '
        ' Summary: 
        '     UP ARROW key
        UP = 38
        '
        ' Summary: 
        '     RIGHT ARROW key
        RIGHT = 39
        '
        ' Summary: 
        '     DOWN ARROW key
        DOWN = 40
        '
        ' Summary: 
        '     SELECT key
        [SELECT] = 41
        '
        ' Summary: 
        '     PRINT key
        PRINT = 42
        '
        ' Summary: 
        '     EXECUTE key
        EXECUTE = 43
        '
        ' Summary: 
        '     PRINT SCREEN key
        PRINTSCREEN = 44
        '
        ' Summary: 
        '     INS key
        INSERT = 45
        '
        ' Summary: 
        '     DEL key
        DELETE = 46
        '
        ' Summary: 
        '     HELP key
        HELP = 47

        ''' <summary>
        ''' 0 key
        ''' </summary>
        ''' <remarks></remarks>
        NUMPAD0 = 96
        ''' <summary>
        ''' 1 key
        ''' </summary>
        ''' <remarks></remarks>
        NUMPAD1 = 97
        ''' <summary>
        ''' 2 key
        ''' </summary>
        ''' <remarks></remarks>
        NUMPAD2 = 98
        ''' <summary>
        ''' 3 key
        ''' </summary>
        ''' <remarks></remarks>
        NUMPAD3 = 99
        ''' <summary>
        ''' 4 key
        ''' </summary>
        ''' <remarks></remarks>
        NUMPAD4 = 100
        ''' <summary>
        ''' 5 key
        ''' </summary>
        ''' <remarks></remarks>
        NUMPAD5 = 101
        ''' <summary>
        ''' 6 key
        ''' </summary>
        ''' <remarks></remarks>
        NUMPAD6 = 102
        ''' <summary>
        ''' 7 key
        ''' </summary>
        ''' <remarks></remarks>
        NUMPAD7 = 103
        ''' <summary>
        ''' 8 key
        ''' </summary>
        ''' <remarks></remarks>
        NUMPAD8 = 104
        ''' <summary>
        ''' 9 key
        ''' </summary>
        ''' <remarks></remarks>
        NUMPAD9 = 105

        ''' <summary>
        ''' Multiplizieren (*) key
        ''' </summary>
        ''' <remarks></remarks>
        MULTIPLY = 106

        ''' <summary>
        ''' Addieren key
        ''' </summary>
        ''' <remarks></remarks>
        ADD = 107

        ''' <summary>
        ''' Dezimaltrennzeichen (,) key
        ''' </summary>
        ''' <remarks></remarks>
        SEPARATOR = 108

        ''' <summary>
        ''' Subtrahieren key
        ''' </summary>
        ''' <remarks></remarks>
        SUBTRACT = 109

        ''' <summary>
        ''' Dezimaltrennzeichen key
        ''' </summary>
        ''' <remarks></remarks>
        [DECIMAL] = 110

        ''' <summary>
        ''' Dividieren (/) key
        ''' </summary>
        ''' <remarks></remarks>
        [DIVIDE] = 111

        ' Summary: 
        '     F1 key
        F1 = 112
        '
        ' Summary: 
        '     F2 key
        F2 = 113
        '
        ' Summary: 
        '     F3 key
        F3 = 114
        '
        ' Summary: 
        '     F4 key
        F4 = 115
        '
        ' Summary: 
        '     F5 key
        F5 = 116
        '
        ' Summary: 
        '     F6 key
        F6 = 117
        '
        ' Summary: 
        '     F7 key
        F7 = 118
        '
        ' Summary: 
        '     F8 key
        F8 = 119
        '
        ' Summary: 
        '     F9 key
        F9 = 120
        '
        ' Summary: 
        '     F10 key
        F10 = 121
        '
        ' Summary: 
        '     F11 key
        F11 = 122
        '
        ' Summary: 
        '     F12 key
        F12 = 123
        '
        ' Summary: 
        '     F13 key
        F13 = 124
        '
        ' Summary: 
        '     F14 key
        F14 = 125
        '
        ' Summary: 
        '     F15 key
        F15 = 126
        '
        ' Summary: 
        '     F16 key
        F16 = 127
        '
        ' Summary: 
        '     F17 key
        F17 = 128
        '
        ' Summary: 
        '     F18 key
        F18 = 129
        '
        ' Summary: 
        '     F19 key
        F19 = 130
        '
        ' Summary: 
        '     F20 key
        F20 = 131
        '
        ' Summary: 
        '     F21 key
        F21 = 132
        '
        ' Summary: 
        '     F22 key
        F22 = 133
        '
        ' Summary: 
        '     F23 key
        F23 = 134
        '
        ' Summary: 
        '     F24 key
        F24 = 135

        ''' <summary>
        ''' NUM LOCK key
        ''' </summary>
        ''' <remarks></remarks>
        NUMLOCK = 144

        ''' <summary>
        ''' SCROLL LOCK key
        ''' </summary>
        ''' <remarks></remarks>
        SCROLLLOCK = 145

        ''' <summary>
        ''' Schaltet Tastatur auf Zahlen, Sonderzeichen (für Tablet / Touch) 
        ''' </summary>
        ''' <remarks></remarks>
        SwitchTabletZahlenSonderzeichen = 997

        ''' <summary>
        ''' Schaltet Tastatur auf Buchstaben um (wird nach Virtueller Tastatur für Tablet / Touch gesendet)
        ''' </summary>
        ''' <remarks></remarks>
        SwitchTabletKeys = 998
        ''' <summary>
        ''' Verlässt die Tastatursteuerung für Tablet / Touch
        ''' </summary>
        ''' <remarks></remarks>
        KeyboardExit = 999
    End Enum
End Namespace
