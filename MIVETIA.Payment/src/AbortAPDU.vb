''' <summary>
''' The ECR's abort (06 B0). PTAbortAPDU is the terminal's 06 1E, a different thing.
''' </summary>
Public Class AbortAPDU
    Inherits APDU

    Public Sub New()
        MyBase.New(APDUType.Abort, 6, &HB0)
    End Sub

    Public Overrides Function GetBytes() As List(Of Byte)
        GetBytes = New List(Of Byte)
        GetBytes.AddRange(MyBase.GetBytes)
        GetBytes.Add(0)
        Return (GetBytes)
    End Function

End Class
