' Builds the status enquiry command. Its base header uses 5 and 1 rather than the leading 6 used
' by the other commands here, and it is followed by tag 3 and the constructor's password as BCD.
Imports System.Collections.Generic

Public Class StatusEnquiryAPDU
    Inherits APDU

    Private _strPassword As String

    Public Sub New(ByVal Password As String)
        MyBase.New(APDUType.StatusEnquiry,
                   5,
                   1)

        _strPassword = Password
        GrantMaster = True
    End Sub

    Public Overrides Function GetBytes() As List(Of Byte)
        GetBytes = New List(Of Byte)
        GetBytes.AddRange(MyBase.GetBytes)

        '-- Value indicating the password.
        GetBytes.Add(3)

        ' Any password that is not exactly six characters is sent as "000000", and the field keeps
        ' the substitute.
        If (_strPassword = "" OrElse Not _strPassword.Length = 6) Then
            _strPassword = "000000"
        End If
        Dim Password As List(Of Byte) = BCD.StringToBCD(_strPassword)
        GetBytes.AddRange(Password)

        Return (GetBytes)
    End Function
End Class
