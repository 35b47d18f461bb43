' Represents the abort message. GetBytes sends only the base header, and FromBytes discards one
' byte and then everything else left in the list.
Imports System.Collections.Generic

Public Class PTAbortAPDU
    Inherits APDU

    Public Sub New()
        MyBase.New(APDUType.PTAbortAPDU, 6, 30)
        GrantMaster = True
    End Sub

    Public Overrides Function GetBytes() As List(Of Byte)
        GetBytes = New List(Of Byte)
        GetBytes.AddRange(MyBase.GetBytes)
        Return (GetBytes)
    End Function

    Public Overrides Sub FromBytes(Data As List(Of Byte))
        MyBase.FromBytes(Data)

        Data.RemoveAt(0)
        Data.Clear()

    End Sub


End Class
