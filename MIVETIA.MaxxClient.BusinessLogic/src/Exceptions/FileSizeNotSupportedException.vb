' Parameterless exception whose fixed German message says display of this document type is limited
' to 50 MB.
Namespace Exceptions
    Public Class FileSizeNotSupportedException
        Inherits MIVETIA.MaxxClient.Exceptions.MaxxExceptionBase

        Public Sub New()
            MyBase.New("Anzeige für diesen Dokumententyp nur bis zu einer Größe von 50 MB möglich.")

        End Sub
    End Class
End Namespace
