' A validation result for a missing mandatory value. Its shared formatter, also used by
' MIVETIARequiredAttribute, quotes the name and appends " ist ein Pflichtfeld.".
Imports System.ComponentModel.DataAnnotations

Namespace DataAnnotations
  Public NotInheritable Class RequiredValidationResult
    Inherits ValidationResult

    Public Sub New(ByVal Name As String)
      MyBase.New(GetErrorMessage(Name))
    End Sub

    Public Shared Function GetErrorMessage(ByVal Name As String) As String
      Return String.Format("'{0}' ist ein Pflichtfeld.", Name)
    End Function
  End Class
End Namespace
