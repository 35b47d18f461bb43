''' <summary>
''' End of day (06 50): sends the password like SendTurnoverTotalsAPDU.
''' </summary>
Public Class EndOfDayAPDU
    Inherits SendTurnoverTotalsAPDU

    Public Sub New(Password As String)
        MyBase.New(Password)
        APDUType = APDUType.EndOfDay
        FunktionsNr = &H50
    End Sub

End Class
