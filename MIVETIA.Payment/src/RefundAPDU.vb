''' <summary>
''' Refund (06 31): the authorisation's amount and fixed bytes, behind the password.
''' </summary>
Public Class RefundAPDU
    Inherits AuthorisationAPDU

    Private _strPassword As String

    Public Sub New(Amount As Decimal, CardType As Integer, Password As String)
        MyBase.New(Amount, CardType)
        _strPassword = Password
        APDUType = APDUType.Refund
        FunktionsNr = &H31
    End Sub

    Public Overrides Function GetBytes() As List(Of Byte)
        Dim lstData = MyBase.GetBytes()
        ' 3 password bytes more than the authorisation's 10.
        lstData(2) = &HD
        lstData.InsertRange(3, BCD.StringToBCD(_strPassword))
        Return lstData
    End Function

End Class
