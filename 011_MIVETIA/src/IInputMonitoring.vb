''' <summary>
''' Lets an implementer be notified through KeyPressed when a key is pressed.
''' </summary>
Public Interface IInputMonitoring
    Sub KeyPressed()
End Interface
