Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media.Imaging
''' <summary>
''' Turns raw image bytes from a bound source into a BitmapImage for display; only the
''' source-to-target direction does any work.
''' </summary>
Public Class ImageConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Only byte arrays become a bitmap; any other value, including Nothing, gives no image.
        If value IsNot Nothing AndAlso TypeOf value Is Byte() Then
            Dim bitmap As New BitmapImage()
            Dim bytes() As Byte = DirectCast(value, Byte())
            ' The stream closes at End Using, so the whole bitmap must be built inside this block.
            Using stream As New System.IO.MemoryStream(bytes)
                bitmap.BeginInit()
                ' OnLoad makes EndInit decode all the bytes at once, so the returned image stays
                ' usable after the stream is disposed; delayed loading would read a closed stream.
                bitmap.CacheOption = BitmapCacheOption.OnLoad
                bitmap.StreamSource = stream
                bitmap.EndInit()
            End Using

            Return bitmap
        Else
            Return Nothing
        End If

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return New System.NotImplementedException
    End Function
End Class
