' Holds an 18-character license key split into three 6-character parts for editing, and checks it
' against a trailing check character. The constructor splits an incoming key, GetLicenseKey joins
' the parts again, and IsValid computes the checksum over the joined string. LicenseValidation is
' attached to all three parts and always validates the combined key, so each part's setter also
' notifies the other two.
Imports System.ComponentModel.DataAnnotations

Namespace Management
Public Class LicenseEditing
    Inherits ObjectBase

    Public Sub New(LicenseKey As String)
        ' A key of any other length, including Nothing, leaves all three parts empty rather than
        ' partly filled.
        If Not String.IsNullOrEmpty(LicenseKey) AndAlso LicenseKey.Length = 18 Then
            Part1 = LicenseKey.Substring(0, 6)
            Part2 = LicenseKey.Substring(6, 6)
            Part3 = LicenseKey.Substring(12, 6)
        End If
    End Sub

    Public Function GetLicenseKey() As String

        ' Only the total length matters to the callers, so parts of uneven length can still form
        ' an 18-character key.
        Return String.Format("{0}{1}{2}", Part1, Part2, Part3)

    End Function


    Public Function IsValid() As Boolean
        Dim fullLicense As String = GetLicenseKey()
        If fullLicense.Length = 18 Then
            Dim calcVal As Integer = 0
            ' Runs over the first 17 characters only; the 18th is the check character compared
            ' below.
            For i As Integer = 1 To fullLicense.Length - 1
                Dim fromCodeChar As Integer = Asc(fullLicense.Chars(i - 1))
                ' Characters at odd zero-based positions (1, 3, ... 15) count three times; e.g.
                ' 'A' (code 65) adds 65 at position 0 but 195 at position 1.
                If i Mod 2 = 0 Then
                    fromCodeChar = fromCodeChar * 3
                End If
                calcVal += fromCodeChar
            Next

            Dim codeChecker As String = "0123456789ABCDEFGHIJKLMNPQRSTUVWXYZ"
            ' The lookup string has 35 characters, so calcVal Mod 35 always indexes inside it; the
            ' comparison is case-sensitive, so a lowercase final letter fails.
            Return fullLicense.Last.Equals(codeChecker(calcVal Mod 35))
        Else
            Return False
        End If
    End Function
    Private _part1 As String = String.Empty
    Public Shared Function LicenseValidation(value As String, context As ValidationContext) As ValidationResult
        ' The value argument is ignored because the result depends on all three parts, so the
        ' instance is taken from the validation context instead.
        Dim editing As LicenseEditing = context.ObjectInstance
        Dim fullLicense As String = editing.GetLicenseKey()
        If String.IsNullOrEmpty(fullLicense) Then
            ' Every result names all three parts, so the message shows on each of the three
            ' inputs.
            Return New ValidationResult("'Lizenz' ist ein Pflichtfeld.", New String() {"Part1", "Part2", "Part3"})
        ElseIf fullLicense.Length = 18 Then
            If editing.IsValid Then
                Return ValidationResult.Success
            Else
                Return New ValidationResult("Lizenznummer ungültig.", New String() {"Part1", "Part2", "Part3"})
            End If

        End If
        Return New ValidationResult("In 'Lizenz' müssen genau 18 Zeichen eingegeben werden.", New String() {"Part1", "Part2", "Part3"})
    End Function


    <CustomValidation(GetType(LicenseEditing), "LicenseValidation")>
    Public Property Part1 As String
        Get
            Return _part1
        End Get
        Set(value As String)
            ' When the value actually changed, the sibling parts are notified too, since their
            ' shared validation result may have changed with it.
            If SetProperty(_part1, value, NameOf(Part1)) Then
                OnPropertyChanged(NameOf(Part2))
                OnPropertyChanged(NameOf(Part3))
            End If
        End Set
    End Property
    Private _part2 As String = String.Empty
    <CustomValidation(GetType(LicenseEditing), "LicenseValidation")>
    Public Property Part2 As String
        Get
            Return _part2
        End Get
        Set(value As String)
            If SetProperty(_part2, value, NameOf(Part2)) Then
                OnPropertyChanged(NameOf(Part1))
                OnPropertyChanged(NameOf(Part3))
            End If
        End Set
    End Property
    Private _part3 As String = String.Empty
    <CustomValidation(GetType(LicenseEditing), "LicenseValidation")>
    Public Property Part3 As String
        Get
            Return _part3
        End Get
        Set(value As String)
            If SetProperty(_part3, value, NameOf(Part3)) Then
                OnPropertyChanged(NameOf(Part1))
                OnPropertyChanged(NameOf(Part2))
            End If
        End Set
    End Property
End Class
End Namespace
