' Validation contract that reports DataAnnotations ValidationResult errors and holds a settable
' ValidationContext object.
Imports System.ComponentModel.DataAnnotations

Public Interface IValidation
    Sub ValidateObject()

    Function GetValidationErrors() As IEnumerable(Of ValidationResult)

    Function HasValidationErrors() As Boolean

    Property ValidationContext As Object
End Interface
