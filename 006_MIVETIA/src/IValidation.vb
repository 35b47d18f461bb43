Imports System.ComponentModel.DataAnnotations

Public Interface IValidation
    Sub ValidateObject()
    ''' <summary>
    ''' Returns DataAnnotations ValidationResult items, each with an error message and affected
    ''' member names.
    ''' </summary>
    Function GetValidationErrors() As IEnumerable(Of ValidationResult)
    Function HasValidationErrors() As Boolean
    Property ValidationContext As Object
End Interface
