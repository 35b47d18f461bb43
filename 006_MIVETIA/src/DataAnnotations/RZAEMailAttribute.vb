' An e-mail format attribute built on a fixed anchored pattern whose domain labels accept only
' lowercase letters, digits and hyphens. The error always reads "E-Mail ungültig.", whatever the
' member name.
Imports System.ComponentModel.DataAnnotations

Namespace DataAnnotations
  <AttributeUsage(AttributeTargets.Property)>
  Public NotInheritable Class RZAEMailAttribute
    Inherits RegularExpressionAttribute

    Public Sub New()
      MyBase.New("\A(?:[A-Za-z0-9ß!#$%&'*+/=?^_`{|}~-]+(?:\.[A-Za-z0-9ß!#$%&'*+/=?^_`{|}~-]+)*@(?:[a-z0-9](?:[a-z0-9-]*[a-z0-9])?\.)+[a-z0-9](?:[a-z0-9-]*[a-z0-9])?)\Z")
    End Sub

    Public Overrides Function FormatErrorMessage(name As String) As String
      Return InvalidValidationResult.GetErrorMessageRequired("E-Mail")
    End Function
  End Class
End Namespace
