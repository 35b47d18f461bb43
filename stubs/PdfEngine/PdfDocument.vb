' Stand-in for the Patagames PDF engine, which no registry serves. The renderer is not rebuilt:
' PdfDocument.Load only takes a PDF file's bytes and refuses what is not a PDF.
Namespace Patagames.Pdf.Net
    Public Class PdfDocument
        Private Sub New()
        End Sub

        Public Shared Function Load(content As Byte()) As PdfDocument
            If content Is Nothing OrElse content.Length < 5 OrElse Text.Encoding.ASCII.GetString(content, 0, 5) <> "%PDF-" Then
                Throw New InvalidOperationException("The data is not a PDF document.")
            End If
            Return New PdfDocument()
        End Function
    End Class
End Namespace
