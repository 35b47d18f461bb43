' Stand-in for the Patagames PDF engine, which no registry serves. The renderer is not rebuilt:
' PdfDocument.Load only takes a PDF file's bytes, refuses what is not a PDF, and keeps them for
' the viewer.
Namespace Patagames.Pdf.Net
    Public Class PdfDocument
        Private Sub New(content As Byte())
            Me.Content = content
        End Sub

        ''' <summary>The bytes of the loaded PDF file.</summary>
        Public ReadOnly Property Content As Byte()

        Public Shared Function Load(content As Byte()) As PdfDocument
            If content Is Nothing OrElse content.Length < 5 OrElse Text.Encoding.ASCII.GetString(content, 0, 5) <> "%PDF-" Then
                Throw New InvalidOperationException("The data is not a PDF document.")
            End If
            Return New PdfDocument(content)
        End Function
    End Class
End Namespace
