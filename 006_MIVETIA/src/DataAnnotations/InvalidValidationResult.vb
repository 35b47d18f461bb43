' Produces a ValidationResult whose message is the given name followed by " ungültig."; the e-mail
' attribute also reuses the shared formatter.
Imports System.ComponentModel.DataAnnotations

Namespace DataAnnotations
  Public NotInheritable Class InvalidValidationResult
    Inherits ValidationResult

    Public Sub New(ByVal Name As String)
      MyBase.New(GetErrorMessageRequired(Name))
    End Sub

    Public Shared Function GetErrorMessageRequired(ByVal Name As String) As String
      Return String.Format("{0} ungültig.", Name)
    End Function
  End Class
End Namespace
