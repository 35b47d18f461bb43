' COM-visible contract for a stored window's position, size and maximized state, with a separate
' maximized position.
Imports System.Runtime.InteropServices

<ComVisible(True)>
Public Interface IWindowSettings32_DTO
    Property ID As Integer
    Property Left As Integer
    Property Top As Integer
    Property Height As Integer
    Property Width As Integer
    Property Maximized As Boolean
    Property MaximizedTop As Integer
    Property MaximizedLeft As Integer
End Interface
