' Builds the set-terminal-ID command: the base header, then tag 8 with the password as BCD, then
' tag 41 with the fixed BCD value "00000100". That value matches the four bytes CompletionAPDU
' reads after tag 41.
Imports System.Collections.Generic

Public Class SetTerminalIDAPDU
    Inherits APDU

    Private _strPassword As String

    Public Sub New()
        MyBase.New(APDUType.SetTerminalID, 6, 27)
        GrantMaster = True
    End Sub

    Public Overrides Function GetBytes() As List(Of Byte)
        GetBytes = New List(Of Byte)
        GetBytes.AddRange(MyBase.GetBytes)

        '-- Value indicating the password.
        GetBytes.Add(8)

        ' A Nothing or empty password becomes "000000"; its length is not checked.
        If (_strPassword = "") Then
            _strPassword = "000000"
        End If
        Dim Password As List(Of Byte) = BCD.StringToBCD(_strPassword)
        GetBytes.AddRange(Password)

        GetBytes.Add(41)
        Dim TID As List(Of Byte) = BCD.StringToBCD("00000100")
        GetBytes.AddRange(TID)

        Return (GetBytes)
    End Function

End Class
