Namespace DataGrid
    ''' <summary>
    ''' One chosen grid column as stored in the user settings: its name and its width in pixels.
    ''' </summary>
    Public Class UserGridSetting
        Public Property Name As String
        Public Property AcutalPixelWidth As Double?
    End Class
End Namespace
