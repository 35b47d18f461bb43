' A string length attribute that keeps the base length check and reports a German message. It
' names the field by a fixed label when one is set, and otherwise by the name the framework
' supplies.
Imports System.ComponentModel.DataAnnotations

Namespace DataAnnotations
  <AttributeUsage(AttributeTargets.Property)>
  Public NotInheritable Class MIVETIAStringLengthAttribute
    Inherits StringLengthAttribute

    ''' <summary>
    ''' Every other constructor chains here, with a minimum of 0 and an empty label. For the
    ''' two-argument overloads, the Integer or String type of the second argument decides which one
    ''' is used.
    ''' </summary>
    Public Sub New(ByVal maximumLength As Integer, ByVal minimumLength As Integer, ByVal Name As String)
      MyBase.New(maximumLength)
      Me.MinimumLength = minimumLength
      _strName = Name
    End Sub

    Public Sub New(ByVal maximumLength As Integer)
      Me.New(maximumLength, 0, String.Empty)
    End Sub

    Public Sub New(ByVal maximumLength As Integer, ByVal minimumLength As Integer)
      Me.New(maximumLength, minimumLength, String.Empty)
    End Sub

    Public Sub New(ByVal maximumLength As Integer, ByVal Name As String)
      Me.New(maximumLength, 0, Name)
    End Sub

    Private _strName As String = String.Empty
    Public ReadOnly Property Name As String
      Get
        Return _strName
      End Get
    End Property

    Public Overrides Function FormatErrorMessage(name As String) As String
      ' A non-zero minimum gives the from-to text: minimum 3 and maximum 50 yields "mindestens 3
      ' Zeichen und maximal 50 Zeichen". A zero minimum reports only the maximum.
      If MinimumLength <> 0 Then
        If Not String.IsNullOrEmpty(_strName) Then Return StringLenghtValidationResult.GetErrorMessageVonZeichenBisZeichen(_strName, MinimumLength, MaximumLength)
        Return StringLenghtValidationResult.GetErrorMessageVonZeichenBisZeichen(name, MinimumLength, MaximumLength)
      Else
        If Not String.IsNullOrEmpty(_strName) Then Return StringLenghtValidationResult.GetErrorMessageExaktZeichen(_strName, MaximumLength, StringLenghtValidationResult.StringLenghtEnum.Maximal)
        Return StringLenghtValidationResult.GetErrorMessageExaktZeichen(name, MaximumLength, StringLenghtValidationResult.StringLenghtEnum.Maximal)
      End If
    End Function
  End Class
End Namespace
