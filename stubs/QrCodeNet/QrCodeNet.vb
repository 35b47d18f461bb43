' Stand-in for the QR encoder library QrCode.Net (not served), with only the members that MIVETIA.POS.RKSV calls.
' Encoding and drawing are handed on to the served QRCoder.
Namespace Encoding

    Public Enum ErrorCorrectionLevel
        M
    End Enum

    Public Class QrEncoder
        Public Property ErrorCorrectionLevel As ErrorCorrectionLevel = ErrorCorrectionLevel.M

        Public Function Encode(content As String) As QrCode
            Dim level = CType([Enum].Parse(GetType(QRCodeGenerator.ECCLevel), ErrorCorrectionLevel.ToString()), QRCodeGenerator.ECCLevel)
            Return New QrCode With {.Matrix = New BitMatrix(New QRCodeGenerator().CreateQrCode(content, level))}
        End Function
    End Class

    Public Class QrCode
        Public Property Matrix As BitMatrix
    End Class

    ''' <summary>The modules of an encoded code.</summary>
    Public Class BitMatrix
        Friend ReadOnly Data As QRCodeData

        Friend Sub New(data As QRCodeData)
            Me.Data = data
        End Sub
    End Class

End Namespace

Namespace Encoding.Windows.Render

    Public Enum QuietZoneModules
        Zero = 0
    End Enum

    Public Class FixedModuleSize
        Friend ReadOnly ModuleSize As Integer
        Friend ReadOnly QuietZone As QuietZoneModules

        Public Sub New(moduleSize As Integer, quietZone As QuietZoneModules)
            Me.ModuleSize = moduleSize
            Me.QuietZone = quietZone
        End Sub
    End Class

    ''' <summary>Draws a matrix with the given module size and colours into an image of the given format.</summary>
    Public Class GraphicsRenderer
        Private ReadOnly _size As FixedModuleSize
        Private ReadOnly _dark As Drawing.Brush
        Private ReadOnly _light As Drawing.Brush

        Public Sub New(size As FixedModuleSize, darkBrush As Drawing.Brush, lightBrush As Drawing.Brush)
            _size = size
            _dark = darkBrush
            _light = lightBrush
        End Sub

        Public Sub WriteToStream(matrix As BitMatrix, format As Drawing.Imaging.ImageFormat, stream As IO.Stream)
            Using image = New QRCoder.QRCode(matrix.Data).GetGraphic(_size.ModuleSize, CType(_dark, Drawing.SolidBrush).Color,
                                                              CType(_light, Drawing.SolidBrush).Color, _size.QuietZone <> QuietZoneModules.Zero)
                image.Save(stream, format)
            End Using
        End Sub
    End Class

End Namespace
