Imports System.Windows.Media

Namespace POS.Touch
    ''' <summary>
    ''' The Open Sans faces the touch views use, from the fonts in POS/Touch/Fonts.
    ''' </summary>
    Public NotInheritable Class FontSource

        Private Shared ReadOnly _objBaseUri As New Uri("pack://application:,,,/MIVETIA;component/POS/Touch/Fonts/")

        Public Shared ReadOnly Property OpenSans As New FontFamily(_objBaseUri, "./#Open Sans")
        Public Shared ReadOnly Property OpenSansLight As New FontFamily(_objBaseUri, "./#Open Sans Light")
        Public Shared ReadOnly Property OpenSansSemiBold As New FontFamily(_objBaseUri, "./#Open Sans Semibold")

    End Class
End Namespace
