' Builds the reprint command: the base header, tag 7 with the password as BCD, then the two fixed
' BCD values "0001" and "0050".
Imports System.Collections.Generic

Public Class ReprintAPDU
    Inherits APDU

    Private _strPassword As String

    Public Sub New()
        MyBase.New(APDUType.Authorization, 6, 18)
        GrantMaster = True
    End Sub

    Public Overrides Function GetBytes() As List(Of Byte)
        GetBytes = New List(Of Byte)
        GetBytes.AddRange(MyBase.GetBytes)

        '-- Value indicating the password.
        GetBytes.Add(7)

        ' A Nothing, empty or non-six-character password is replaced by "000000", so StringToBCD
        ' always gets six characters.
        If (_strPassword = "" OrElse Not _strPassword.Length = 6) Then
            _strPassword = "000000"
        End If
        Dim Password As List(Of Byte) = BCD.StringToBCD(_strPassword)
        GetBytes.AddRange(Password)

        GetBytes.AddRange(BCD.StringToBCD("0001"))

        GetBytes.AddRange(BCD.StringToBCD("0050"))

        Return (GetBytes)
    End Function

End Class
