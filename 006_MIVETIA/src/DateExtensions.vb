Imports System.Data.SqlTypes

Public Module DateExtensions

    ''' <summary>
    ''' Diese Methode vergleicht zwei Datumswerte (ohne Millisekunden).
    ''' Gibt zurück, ob das Datum gleich ist (0), das Datum vor dem Vergleichswert liegt (-1) oder das Datum nach dem Vergleichswert liegt (1).
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function MIVETIADateCompare(date1 As DateTime, date2 As DateTime) As Integer
        ' Milliseconds are dropped first, and a gap of up to one second still counts as equal.
        ' Example: 10:00:00.900 and 10:00:01.100 give 0, while a gap of two seconds gives -1 or 1.
        Dim testDate1 As New Date(date1.Year, date1.Month, date1.Day, date1.Hour, date1.Minute, date1.Second)
        Dim testDate2 As New Date(date2.Year, date2.Month, date2.Day, date2.Hour, date2.Minute, date2.Second)

        If Not Date.Compare(testDate1, testDate2) = 0 Then
            Dim datumsDifferenz = testDate1.Subtract(testDate2)
            If datumsDifferenz.TotalSeconds < -1 Then
                Return -1
            ElseIf datumsDifferenz.TotalSeconds > 1 Then
                Return 1
            End If
        End If
        Return 0
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function ToTSQLString(value As Date) As String
            ' Only the date is used and the time is always midnight. Month and day are not zero
            ' padded, so March 5 is written as 3-5.
            Return "CONVERT(DATETIME, '" & Year(value) & "-" & Month(value) & "-" & Day(value) & " 00:00:00', 102)"
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function RoundToSQLDateTime(value As Date) As Date
        ' Nothing is Date.MinValue, which lies outside the SqlDateTime range; returning it early
        ' avoids the exception SqlDateTime would throw.
        If value = Nothing OrElse value.Millisecond = 0 Then
            Return value
        End If

        ' SqlDateTime keeps time in 1/300 second steps, so milliseconds round to .000, .003 or
        ' .007.
        Return New SqlDateTime(value).Value
    End Function

End Module
