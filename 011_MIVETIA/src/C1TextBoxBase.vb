' Gives the C1 text box a plain UIElementAutomationPeer for UI Automation.
Imports System.Windows.Automation.Peers

Public Class C1TextBoxBase
    Inherits C1.WPF.C1TextBoxBase

	Protected Overrides Function OnCreateAutomationPeer() As AutomationPeer
		Return New UIElementAutomationPeer(Me)
	End Function
End Class
