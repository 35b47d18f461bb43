' Builds the reversal command from the password and receipt number given to the constructor. It
' writes the base header, then tag 6 with the BCD password, then tag 135 with the receipt number
' as BCD.
Imports System.Collections.Generic

Public Class ReversalAPDU
    Inherits APDU

    Private _strPassword As String
    Private _ushortReceiptNr As UInt16

    Public Sub New(ByVal Password As String, ByVal ReceiptNr As UInt16)
        MyBase.New(APDUType.Reversal,
                   6,
                   48)
        _strPassword = Password
        _ushortReceiptNr = ReceiptNr

        GrantMaster = True
    End Sub

    Public Overrides Function GetBytes() As List(Of Byte)
        GetBytes = New List(Of Byte)
        GetBytes.AddRange(MyBase.GetBytes)

        '-- Value indicating the password.
        GetBytes.Add(6)

        ' Any password that is not exactly six characters is sent as "000000", and the field keeps
        ' the substitute.
        If (_strPassword = "" OrElse Not _strPassword.Length = 6) Then
            _strPassword = "000000"
        End If
        Dim Password As List(Of Byte) = BCD.StringToBCD(_strPassword)
        GetBytes.AddRange(Password)

        GetBytes.Add(135)

        Dim strReceiptNr As String = _ushortReceiptNr.ToString
        ' Left-pads the receipt number with zeros to at least four digits before BCD packing, so
        ' 42 becomes "0042".
        While strReceiptNr.Count < 4
            strReceiptNr = strReceiptNr.Insert(0, "0")
        End While
        Dim ReceiptNR = BCD.StringToBCD(strReceiptNr)
        GetBytes.AddRange(ReceiptNR)

        Return (GetBytes)
    End Function
End Class
