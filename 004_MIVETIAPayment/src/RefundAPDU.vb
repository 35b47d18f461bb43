Imports System.Collections.Generic

''' <summary>
''' Refund (06 31): the authorisation's amount and fixed bytes, behind the password. No password
''' reaches a refund, so "000000" is sent.
''' </summary>
Public Class RefundAPDU
    Inherits AuthorisationAPDU

    Public Sub New(Amount As Decimal, CardType As Integer)
        MyBase.New(Amount, CardType)
        APDUType = APDUType.Refund
        FunktionsNr = &H31
    End Sub

    Public Overrides Function GetBytes() As List(Of Byte)
        Dim lstData = MyBase.GetBytes()
        ' 3 password bytes more than the authorisation's 10.
        lstData(2) = &HD
        lstData.InsertRange(3, BCD.StringToBCD("000000"))
        Return lstData
    End Function

End Class
