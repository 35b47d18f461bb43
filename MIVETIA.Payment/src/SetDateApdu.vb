' Builds the set-date command from the password and DateTime given to the constructor. It writes
' the base header, then tag 11 with the BCD password. Then come tag 170 with the date as YYMMDD
' and tag 12 with the time as HHMMSS, each packed as BCD. CompletionAPDU skips these same two tags
' with three-byte values.
Imports System.Collections.Generic

Public Class SetDateAPDU
    Inherits APDU

    Public ReadOnly Property Password As String
        Get
            Return _strPassword
        End Get
    End Property

    Public ReadOnly Property DateTimeVal As DateTime
        Get
            Return _objDateTimeVal
        End Get
    End Property


    Private _strPassword As String
    Private _objDateTimeVal As DateTime

    Public Sub New(ByVal Password As String, ByVal DateTime As DateTime)
        MyBase.New(APDUType.SetDate,
                   6,
                   145)
        _strPassword = Password
        _objDateTimeVal = DateTime
        GrantMaster = True
    End Sub

    Public Overrides Function GetBytes() As List(Of Byte)
        GetBytes = New List(Of Byte)
        GetBytes.AddRange(MyBase.GetBytes)

        '-- Value indicating the password.
        GetBytes.Add(11)

        ' Unlike the other commands here, only a Nothing or empty password is replaced; its length
        ' is not checked.
        If (_strPassword = "") Then
            _strPassword = "000000"
        End If
        Dim Password As List(Of Byte) = BCD.StringToBCD(_strPassword)
        GetBytes.AddRange(Password)

        ' Takes the last two digits of a four-digit year; a year below 1000 has too few
        ' characters, and Substring throws.
        Dim strDate As String = DateTimeVal.Year.ToString.Substring(2, 2)

        Dim strMonth As String = DateTimeVal.Month.ToString
        If strMonth.Count = 1 Then
            strMonth = strMonth.Insert(0, "0")
        End If

        Dim strDay As String = DateTimeVal.Day.ToString
        If strDay.Count = 1 Then
            strDay = strDay.Insert(0, "0")
        End If

        Dim strHour As String = DateTimeVal.Hour.ToString
        If strHour.Count = 1 Then
            strHour = strHour.Insert(0, "0")
        End If

        Dim strMinute As String = DateTimeVal.Minute.ToString
        If strMinute.Count = 1 Then
            strMinute = strMinute.Insert(0, "0")
        End If

        Dim strSecond As String = DateTimeVal.Second.ToString
        If strSecond.Count = 1 Then
            strSecond = strSecond.Insert(0, "0")
        End If

        ' Each part is padded to two digits, so 9:05:02 gives "090502", six digits for the three
        ' value bytes.
        Dim strDateBCD As String = strDate & strMonth & strDay
        Dim strTimeBCD As String = strHour & strMinute & strSecond

        GetBytes.Add(170)
        GetBytes.AddRange(BCD.StringToBCD(strDateBCD))

        GetBytes.Add(12)
        GetBytes.AddRange(BCD.StringToBCD(strTimeBCD))
        Return (GetBytes)
    End Function

End Class
