' Builds the self-test command: the base header bytes followed by one zero byte, with GrantMaster
' set to True.
Imports System.Collections.Generic

Public Class SelfTestAPDU
    Inherits APDU

    Public Sub New()
        MyBase.New(APDUType.SelfTest, 6, 112)
        GrantMaster = True
    End Sub

    Public Overrides Function GetBytes() As List(Of Byte)
        GetBytes = New List(Of Byte)
        GetBytes.AddRange(MyBase.GetBytes)
        GetBytes.Add(0)
        Return (GetBytes)
    End Function

End Class
