''' <summary>
''' Repeat receipt (06 20): sends the password like SendTurnoverTotalsAPDU.
''' </summary>
Public Class RepeatReceiptAPDU
    Inherits SendTurnoverTotalsAPDU

    Public Sub New(Password As String)
        MyBase.New(Password)
        APDUType = APDUType.RepeatReceipt
        FunktionsNr = &H20
    End Sub

End Class
