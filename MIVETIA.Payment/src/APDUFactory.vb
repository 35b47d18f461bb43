' Turns raw byte lists from the terminal into typed objects. SerializeAPDU picks an APDU subclass
' from the first two bytes and lets that subclass parse the rest. SerializeAPDUResponse builds a
' two-byte APDUResponse. Both return Nothing instead of throwing when the bytes cannot be handled.
Imports System.Collections.Generic

Public Class APDUFactory

    Public Shared Function SerializeAPDU(Data As List(Of Byte)) As APDU

        Dim objApdu As APDU = Nothing

        Try
            ' Data(0) and Data(1) together choose the subclass; a list shorter than two bytes
            ' throws here and ends in the Catch.
            If (Data(0) = 6 AndAlso Data(1) = 15) Then
                objApdu = New CompletionAPDU
            ElseIf (Data(0) = &H4 AndAlso Data(1) = 15) Then
                objApdu = New StatusInformationAPDU
            ElseIf (Data(0) = &H4 AndAlso Data(1) = &HFF) Then
                objApdu = New IntermediateStatusInformation
            ElseIf (Data(0) = 6 AndAlso Data(1) = 211) Then
                objApdu = New PrintTextBlockAPDU
            ElseIf (Data(0) = 6 AndAlso Data(1) = 30) Then
                objApdu = New PTAbortAPDU
            ElseIf (Data(0) = 6 AndAlso Data(1) = 209) Then
                objApdu = New PrintLine
            End If

            ' With no matching pair objApdu is still Nothing, so this call throws and the Catch
            ' returns Nothing; the subclasses' FromBytes remove bytes from Data as they read, so
            ' the caller's list is changed.
            objApdu.FromBytes(Data)
            Return objApdu
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function SerializeAPDUResponse(Data As List(Of Byte)) As APDUResponse
        Dim objApdu As APDUResponse = Nothing

        Try
            ' A first byte of &H80 (done) or &H84 (the terminal's error answer) is recognised.
            ' Anything else, or fewer than two bytes, returns Nothing.
            If (Data(0) = &H80 OrElse Data(0) = &H84) Then
                objApdu = New APDUResponse(Data(0), Data(1))
            End If
            Return objApdu
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
