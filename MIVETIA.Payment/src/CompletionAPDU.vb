' Parses the completion message. After the base class reads its part, FromBytes calls NextBitmap
' over and over. Each call treats the first remaining byte as a tag, reads that tag's fixed-size
' value into a field, and removes both from the list. Parsing stops when the list is empty, so the
' list passed in is emptied as a side effect. The constructor sets GrantMaster to True.
Imports System.Collections.Generic

Public Class CompletionAPDU
    Inherits APDU

    Private _byteStatusByte As Byte
    Private _byteResultCode As Byte
    Private _strTerminalID As String
    Private _strSWVersion As String
    Private _ushortCurrencyCode As UInt16

    Public ReadOnly Property StatusByte As Byte
        Get
            Return _byteStatusByte
        End Get
    End Property

    Public ReadOnly Property ResultCode As Byte
        Get
            Return _byteResultCode
        End Get
    End Property

    Public ReadOnly Property TerminalID As String
        Get
            Return _strTerminalID
        End Get
    End Property

    Public ReadOnly Property SWVersion As String
        Get
            Return _strSWVersion
        End Get
    End Property

    Public ReadOnly Property CurrencyCode As UInt16
        Get
            Return _ushortCurrencyCode
        End Get
    End Property

    Public Sub New()
        MyBase.New(APDUType.Completion,
                   6,
                   15)
        GrantMaster = True
    End Sub

    Public Overrides Sub FromBytes(Data As List(Of Byte))
        MyBase.FromBytes(Data)
        ' NextBitmap returns True after every tag, so the loop ends only when the list is empty;
        ' tag 6 gets there by clearing it.
        Do While NextBitmap(Data)

        Loop
    End Sub

    Private Function NextBitmap(Data As List(Of Byte)) As Boolean
        If (Data.Count > 0) Then
            Select Case Data(0)
                Case 25
                    Data.RemoveAt(0)
                    _byteStatusByte = Data(0)
                    Data.RemoveAt(0)
                Case 39
                    Data.RemoveAt(0)
                    _byteResultCode = Data(0)
                    Data.RemoveAt(0)
                Case 41
                    Data.RemoveAt(0)
                    ' The terminal ID is taken from the next four bytes read as BCD.
                    _strTerminalID = MIVETIA.Payment.BCD.BCDToString(Data.GetRange(0, 4), "")
                    Data.RemoveRange(0, 4)
                ' The values of tags 73, 12 and 170 are two, three and three bytes long. Tag 73 is
                ' the BCD currency code; the other two are skipped.
                Case 73
                    Data.RemoveAt(0)
                    ' CUShort throws if the BCD text is not numeric, and APDUFactory.SerializeAPDU
                    ' then returns Nothing; too few bytes make GetRange throw with the same
                    ' result.
                    _ushortCurrencyCode = CUShort(MIVETIA.Payment.BCD.BCDToString(Data.GetRange(0, 2), ""))
                    Data.RemoveRange(0, 2)
                Case 12
                    Data.RemoveAt(0)
                    Data.RemoveRange(0, 3)
                Case 170
                    Data.RemoveAt(0)
                    Data.RemoveRange(0, 3)
                Case 6
                    Data.Clear()

                Case Else
                    ' A byte that matches no tag is read as untagged data. When the inherited
                    ' Length is above 1, the next three bytes go to LVAR.GetLengthLLLVar, and that
                    ' many following ASCII bytes become SWVersion. In every case the next byte is
                    ' then stored as the result code.
                    If Length > 1 Then
                        Dim lenSWVersion As Integer = MIVETIA.Payment.LVAR.GetLengthLLLVar(Data.GetRange(0, 3))
                        Data.RemoveRange(0, 3)
                        _strSWVersion = System.Text.Encoding.ASCII.GetString(Data.GetRange(0, lenSWVersion).ToArray())
                        Data.RemoveRange(0, lenSWVersion)
                    End If
                    _byteResultCode = Data(0)
                    Data.RemoveRange(0, 1)
            End Select
            Return True
        Else
            Return False
        End If
    End Function

End Class
