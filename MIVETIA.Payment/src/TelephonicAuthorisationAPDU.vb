' Builds the telephonic authorisation command from a password, amount and card type. It writes the
' base header, then tag 13 with the BCD password. Then comes the amount written by AddAmount, and
' finally tag 73 with two fixed bytes.
Imports System.Collections.Generic

Public Class TelephonicAuthorisationAPDU
    Inherits APDU

    Private _strPassword As String
    Private _decAmount As Decimal
    Private _intCardType As Integer
    Public ReadOnly Property Amount As Decimal
        Get
            Return _decAmount
        End Get
    End Property
    Public ReadOnly Property CardType As Integer
        Get
            Return _intCardType
        End Get
    End Property

    Public Sub New(Password As String, Amount As Decimal, CardType As Integer)
        MyBase.New(APDUType.TelephonicAuthorisation, 6, 33)
        GrantMaster = True

        _decAmount = Amount
        _intCardType = CardType
        _strPassword = Password
    End Sub

    Public Overrides Function GetBytes() As List(Of Byte)
        GetBytes = New List(Of Byte)
        GetBytes.AddRange(MyBase.GetBytes)

        '-- Value indicating the password.
        GetBytes.Add(13)

        ' A Nothing, empty or non-six-character password is replaced by "000000" before packing.
        If (_strPassword = "" OrElse Not _strPassword.Length = 6) Then
            _strPassword = "000000"
        End If
        Dim Password As List(Of Byte) = BCD.StringToBCD(_strPassword)
        GetBytes.AddRange(Password)

        AddAmount(GetBytes)

        ' Tag 73 with a two-byte value matches the two-byte currency code CompletionAPDU reads
        ' after tag 73.
        GetBytes.Add(73)
        GetBytes.Add(9)
        GetBytes.Add(120)

        Return (GetBytes)
    End Function
    Private Sub AddAmount(Data As List(Of Byte))
        ' Tag 4 comes first, then the packed amount digits.
        Data.Add(4)

        ' The amount gets ten integer digits and two decimals. Whatever the culture's decimal
        ' separator, 12.5 gives "0000000012,50" or "0000000012.50" and then "000000001250", which
        ' packs into six BCD bytes.
        Dim strAmount As String = String.Format("{0:0000000000.00}", _decAmount)
        strAmount = strAmount.Replace(",", "").Replace(".", "")
        ' Amounts of ten billion or more give thirteen or more digits, and the leading ones are
        ' dropped to keep twelve: 12345678901.00 becomes "234567890100".
        If (strAmount.Length >= 13) Then
            strAmount = strAmount.Remove(0, strAmount.Length - 12)
        End If

        Dim bcdAmount As List(Of Byte) = BCD.StringToBCD(strAmount)
        Data.AddRange(bcdAmount.ToArray())
    End Sub

End Class
