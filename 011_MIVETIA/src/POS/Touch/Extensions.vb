Imports System.Runtime.CompilerServices

Namespace POS.Touch
    Public Module Extensions

        ''' <summary>
        ''' Rounds commercially (half away from zero), as the till's amounts are rounded.
        ''' </summary>
        <Extension>
        Public Function Rounded(Value As Decimal, Optional Digits As Integer = 2) As Decimal
            Return Math.Round(Value, Digits, MidpointRounding.AwayFromZero)
        End Function

    End Module
End Namespace
