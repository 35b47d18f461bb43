' A required attribute that keeps the base presence check but words the error as "'Name' ist ein
' Pflichtfeld.", using the fixed label when one was given.
Imports System.ComponentModel.DataAnnotations

Namespace DataAnnotations
  ''' <summary>
  ''' Kann verwendet werden, wenn ein Wert eingegeben werden muss.
  ''' </summary>
  <AttributeUsage(AttributeTargets.Property)>
  Public NotInheritable Class MIVETIARequiredAttribute
    Inherits RequiredAttribute

    Public ReadOnly Property Name As String
      Get
        Return _strName
      End Get
    End Property

    Public Sub New(ByVal Name As String)
      _strName = Name
    End Sub

    Public Sub New()
    End Sub

    Private _strName As String = String.Empty

    Public Overrides Function FormatErrorMessage(name As String) As String
      ' An empty label, as the parameterless constructor leaves it, falls back to the member name
      ' the framework supplies.
      If Not String.IsNullOrEmpty(_strName) Then Return RequiredValidationResult.GetErrorMessage(_strName)
      Return RequiredValidationResult.GetErrorMessage(name)
    End Function
  End Class
End Namespace
