Imports System.Windows.Input
Imports WpfKeyboard = System.Windows.Input.Keyboard

Namespace Input
    ''' <summary>
    ''' Types for the on-screen keyboards: text and key presses go to the element that has the
    ''' keyboard focus through WPF's own input pipeline, as a physical keyboard's would.
    ''' </summary>
    Public NotInheritable Class SendInput

        ''' <summary>
        ''' Presses and releases one key, e.g. BACKSPACE or RETURN.
        ''' </summary>
        Public Shared Sub SendKeyPress(KeyCode As VirtualKeyCode)
            Dim objTarget = WpfKeyboard.FocusedElement
            Dim objVisual = TryCast(objTarget, Windows.Media.Visual)
            If objTarget Is Nothing OrElse objVisual Is Nothing Then Exit Sub
            Dim objSource = Windows.PresentationSource.FromVisual(objVisual)
            If objSource Is Nothing Then Exit Sub
            Dim objKey = KeyInterop.KeyFromVirtualKey(CInt(KeyCode))
            For Each objEvent In {WpfKeyboard.PreviewKeyDownEvent, WpfKeyboard.KeyDownEvent, WpfKeyboard.PreviewKeyUpEvent, WpfKeyboard.KeyUpEvent}
                InputManager.Current.ProcessInput(New KeyEventArgs(WpfKeyboard.PrimaryDevice, objSource, 0, objKey) With {.RoutedEvent = objEvent})
            Next
        End Sub

        ''' <summary>
        ''' Types the text into the focused element.
        ''' </summary>
        Public Shared Sub SendStringKeys(Text As String)
            Dim objTarget = WpfKeyboard.FocusedElement
            If objTarget Is Nothing OrElse String.IsNullOrEmpty(Text) Then Exit Sub
            TextCompositionManager.StartComposition(New TextComposition(InputManager.Current, objTarget, Text))
        End Sub

    End Class

    ''' <summary>
    ''' Single key presses for the function buttons (e.g. delete one character).
    ''' </summary>
    Public NotInheritable Class InputSimulator

        Public Shared Sub SendKey(KeyCode As VirtualKeyCode)
            SendInput.SendKeyPress(KeyCode)
        End Sub

    End Class
End Namespace
