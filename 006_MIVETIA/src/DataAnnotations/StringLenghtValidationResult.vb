' A validation result carrying German character-count messages. It gives either a min-to-max span
' or a single count whose meaning (at least, at most, exactly) comes from StringLenghtEnum.
' MIVETIAStringLengthAttribute calls the shared formatters directly, using either the span form or
' Maximal.
Imports System.ComponentModel.DataAnnotations

Namespace DataAnnotations
  Public NotInheritable Class StringLenghtValidationResult
    Inherits ValidationResult

    Public Sub New(ByVal Name As String, ByVal AnzahlMinimumZeichen As Integer, ByVal AnzahlMaximalZeichen As Integer)
      MyBase.New(GetErrorMessageVonZeichenBisZeichen(Name, AnzahlMinimumZeichen, AnzahlMaximalZeichen))
    End Sub

    Public Sub New(ByVal Name As String, ByVal AnzahlZeichen As Integer, ByVal StringLenghtEnum As StringLenghtEnum)
      MyBase.New(GetErrorMessageExaktZeichen(Name, AnzahlZeichen, StringLenghtEnum))
    End Sub

    Public Shared Function GetErrorMessageVonZeichenBisZeichen(ByVal Name As String, ByVal AnzahlMinimumZeichen As Integer, ByVal AnzahlMaximalZeichen As Integer) As String
      Return String.Format("In '{0}' müssen mindestens {1} Zeichen und maximal {2} Zeichen eingegeben werden.", Name, AnzahlMinimumZeichen, AnzahlMaximalZeichen)
    End Function

    Public Shared Function GetErrorMessageExaktZeichen(ByVal Name As String, ByVal AnzahlZeichen As Integer, ByVal StringLenghtEnum As StringLenghtEnum) As String
      ' Each enum member maps to its own sentence; for example, Exakt with 5 gives "müssen genau 5
      ' Zeichen". A value outside the enum yields an empty message.
      Select Case StringLenghtEnum
        Case StringLenghtEnum.Exakt
          Return String.Format("In '{0}' müssen genau {1} Zeichen eingegeben werden.", Name, AnzahlZeichen)
        Case StringLenghtEnum.Maximal
          Return String.Format("In '{0}' dürfen maximal {1} Zeichen eingegeben werden.", Name, AnzahlZeichen)
        Case StringLenghtEnum.Minimal
          Return String.Format("In '{0}' müssen mindestens {1} Zeichen eingegeben werden.", Name, AnzahlZeichen)
        Case Else
          Return String.Empty
      End Select
    End Function

    ''' <summary>
    ''' The member order fixes the underlying values at 0, 1 and 2.
    ''' </summary>
    Public Enum StringLenghtEnum
      Minimal
      Maximal
      Exakt
    End Enum
  End Class
End Namespace
