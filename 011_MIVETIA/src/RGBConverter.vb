' Splits an Integer colour, with red in the low byte and blue in the third byte, into an RGBColor
' whose Hash gives "#RRGGBB" text.
Imports System.Windows

Public NotInheritable Class RGBConverter

    Private Sub New()
    End Sub

    Public Shared Function FromInteger(ByVal value As Integer) As RGBColor
        Dim rgb = New RGBColor()
        ' For example, 16744512 (&HFF8040) gives Blue 255, Green 128, Red 64 and Hash "#4080FF";
        ' negative values or values above &HFFFFFF overflow CByte.
        rgb.Blue = CByte((value \ 65536))
        rgb.Green = CByte(((value - rgb.Blue * 65536) \ 256))
        rgb.Red = CByte((value - rgb.Blue * 65536 - rgb.Green * 256))
        Return rgb
    End Function

    Public Structure RGBColor
        Public Property Red As Byte
        Public Property Green As Byte
        Public Property Blue As Byte

        Public ReadOnly Property Hash As String
            Get
                Return "#" + Red.ToString("X2") + Green.ToString("X2") + Blue.ToString("X2")
            End Get
        End Property
    End Structure

End Class
