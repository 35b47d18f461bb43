' Parameterless exception whose fixed German message says no display exists for this document
' type.
Namespace Exceptions
    Public Class FileTypeNotSupportedException
        Inherits MIVETIA.MaxxClient.Exceptions.MaxxExceptionBase

        Public Sub New()
            MyBase.New("Keine Anzeige dieses Dokumententyps verfügbar.")

        End Sub
    End Class
End Namespace
