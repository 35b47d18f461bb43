Imports System.Windows.Media

Namespace POS.Touch
    ''' <summary>
    ''' The Open Sans faces the touch views use: the installed Open Sans, else WPF's fallback font.
    ''' </summary>
    Public NotInheritable Class FontSource

        Public Shared ReadOnly Property OpenSans As New FontFamily("Open Sans")
        Public Shared ReadOnly Property OpenSansLight As New FontFamily("Open Sans Light")
        Public Shared ReadOnly Property OpenSansSemiBold As New FontFamily("Open Sans Semibold")

    End Class
End Namespace
