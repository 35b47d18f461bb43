' Contract for a virtual keyboard. GenerateVirtualKeyboard fills a supplied WPF StackPanel,
' EingabeText holds the typed text, and confirm and cancel commands sit beside three read-only
' Visibility values for binding.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace POS.Touch
    Public Interface IKeyboardViewModel

        ReadOnly Property EingabeTitel As String

        Property EingabeText As String

        Sub GenerateVirtualKeyboard(ByVal ContainerElement As StackPanel)

        Property EingabeBestaetigenCommand As FunktionsCommand
        Property EingabeAbbrechenCommand As FunktionsCommand

        ReadOnly Property EingabeZeileVisibility As Visibility

        ReadOnly Property EingabeAbbrechenCommand_Visibility As Visibility

        ReadOnly Property Beschr_Text_Visibility As Visibility

    End Interface
End Namespace
