''' <summary>
''' Extension methods of the MIVETIA assembly.
''' </summary>
Public Module Extensions

    ''' <summary>
    ''' True when the text is not empty and holds only the digits 0 to 9.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function IsDigit(value As String) As Boolean
        Return Not String.IsNullOrEmpty(value) AndAlso value.All(Function(c) c >= "0"c AndAlso c <= "9"c)
    End Function

    ''' <summary>
    ''' Rounds commercially (half away from zero), as the till's amounts are rounded.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function Rounded(Value As Decimal, Optional Digits As Integer = 2) As Decimal
        Return Math.Round(Value, Digits, MidpointRounding.AwayFromZero)
    End Function

End Module
