' A range validation attribute that keeps the base range check but replaces its message with the
' German range text from RangeValidationResult. It can name the field by a fixed label instead of
' the member name.
Imports System.ComponentModel.DataAnnotations

Namespace DataAnnotations
  ''' <summary>
  ''' Kann verwendet werden, wenn die Eigenschaft einen bestimmten Wert besitzen soll.
  ''' </summary>
  <AttributeUsage(AttributeTargets.Property)>
  Public NotInheritable Class MIVETIARangeAttribute
    Inherits RangeAttribute

    Public Sub New(ByVal Minimum As Integer, ByVal Maximum As Integer)
      MyBase.New(Minimum, Maximum)
    End Sub

    Public Sub New(ByVal Minimum As Double, ByVal Maximum As Double)
      MyBase.New(Minimum, Maximum)
    End Sub

    Public Sub New(ByVal Minimum As Integer, ByVal Maximum As Integer, ByVal Name As String)
      MyBase.New(Minimum, Maximum)
      _strName = Name
    End Sub

    Public Sub New(ByVal Minimum As Double, ByVal Maximum As Double, ByVal Name As String)
      MyBase.New(Minimum, Maximum)
      _strName = Name
    End Sub

    ''' <summary>
    ''' Holds the fixed label. When it is left empty, FormatErrorMessage falls back to the name the
    ''' validation framework passes in.
    ''' </summary>
    Private _strName As String = String.Empty

    Public Overrides Function FormatErrorMessage(name As String) As String
      ' An explicitly set ErrorMessage takes precedence over the generated range text.
      If Not String.IsNullOrEmpty(ErrorMessage) Then Return ErrorMessageString

      Dim strName As String = String.Empty
      If Not String.IsNullOrEmpty(_strName) Then
        strName = _strName
      Else
        strName = name
      End If

      ' Only the Double constructors store Double bounds, and those get the two-decimal N2
      ' message; Integer bounds print as plain whole numbers.
      If GetType(Double).IsAssignableFrom(Minimum.GetType) Then
        Return RangeValidationResult.GetErrorMessageVonBisValue(strName, CDbl(Minimum), CDbl(Maximum))
      End If
      Return RangeValidationResult.GetErrorMessageVonBisValue(strName, CInt(Minimum), CInt(Maximum))
    End Function
  End Class
End Namespace
