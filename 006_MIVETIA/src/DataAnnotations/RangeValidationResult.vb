' A validation result carrying German range messages, either a from-to span or a one-sided bound
' chosen by RangeDoubleEnum. Its shared formatters are also called directly, for example by
' MIVETIARangeAttribute, so the same text serves both results and attribute errors. The Double
' overloads format with N2, which gives two decimals in the current culture; the Integer overloads
' print the number as is.
Imports System.ComponentModel.DataAnnotations

Namespace DataAnnotations
  Public NotInheritable Class RangeValidationResult
    Inherits ValidationResult

    Public Sub New(ByVal Name As String, ByVal Minimal As Integer, ByVal Maximal As Integer)
      MyBase.New(GetErrorMessageVonBisValue(Name, Minimal, Maximal))
    End Sub

    Public Sub New(ByVal Name As String, ByVal Minimal As Double, ByVal Maximal As Double)
      MyBase.New(GetErrorMessageVonBisValue(Name, Minimal, Maximal))
    End Sub

    ''' <summary>
    ''' The static type of Wert decides between the Double and Integer formatters, so 5 prints as
    ''' "5" but 5.0 prints with two decimals.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal Wert As Double, ByVal RangeDoubleEnum As RangeDoubleEnum)
      MyBase.New(GetErrorMessageRange(Name, Wert, RangeDoubleEnum))
    End Sub

    Public Sub New(ByVal Name As String, ByVal Wert As Integer, ByVal RangeDoubleEnum As RangeDoubleEnum)
      MyBase.New(GetErrorMessageRange(Name, Wert, RangeDoubleEnum))
    End Sub

    Public Shared Function GetErrorMessageVonBisValue(ByVal Name As String, ByVal Minimal As Double, ByVal Maximal As Double) As String
      Return String.Format("In '{0}' sind nur Werte von {1} bis {2} gültig.", Name, Minimal.ToString("N2"), Maximal.ToString("N2"))
    End Function

    Public Shared Function GetErrorMessageVonBisValue(ByVal Name As String, ByVal Minimal As Integer, ByVal Maximal As Integer) As String
      Return String.Format("In '{0}' sind nur Werte von {1} bis {2} gültig.", Name, Minimal, Maximal)
    End Function

    Public Shared Function GetErrorMessageRange(ByVal Name As String, ByVal Wert As Double, ByVal RangeDoubleEnum As RangeDoubleEnum) As String
      Select Case RangeDoubleEnum
        Case RangeDoubleEnum.GültigAb
          Return String.Format("In '{0}' sind nur Werte ab {1} gültig.", Name, Wert.ToString("N2"))
        Case RangeDoubleEnum.GültigBis
          Return String.Format("In '{0}' sind nur Werte bis {1} gültig.", Name, Wert.ToString("N2"))
        ' This branch is reached only with a value outside the two enum members, and the message
        ' is then empty.
        Case Else
          Return String.Empty
      End Select
    End Function

    Public Shared Function GetErrorMessageRange(ByVal Name As String, ByVal Wert As Integer, ByVal RangeDoubleEnum As RangeDoubleEnum) As String
      Select Case RangeDoubleEnum
        Case RangeDoubleEnum.GültigAb
          Return String.Format("In '{0}' sind nur Werte ab {1} gültig.", Name, Wert)
        Case RangeDoubleEnum.GültigBis
          Return String.Format("In '{0}' sind nur Werte bis {1} gültig.", Name, Wert)
        Case Else
          Return String.Empty
      End Select
    End Function

    ''' <summary>
    ''' GültigAb makes the value a lower bound ("ab"); GültigBis makes it an upper bound ("bis").
    ''' </summary>
    Public Enum RangeDoubleEnum
      GültigAb
      GültigBis
    End Enum
  End Class
End Namespace
