''' <summary>
''' Computes a 16-bit CRC over a byte list, starting from zero, using a 256-entry lookup table built
''' from the reflected polynomial 0x8408.
''' </summary>
Public Class CRC16

    Public Shared Function CRC16Kermit(ByVal Daten As List(Of Byte)) As Integer
        Dim crc16Tabelle(0 To 255) As Long
        Dim crc As Long
        For i = 0 To 255
            crc = i
            For j = 1 To 8
                If (crc And 1) = 1 Then crc = (crc \ 2) Xor &H8408 Else crc = crc \ 2
            Next
            crc16Tabelle(i) = crc
        Next
        crc = 0
        Dim tmp, short_c As Long
        For i As Integer = 0 To Daten.Count - 1
            ' Splits crc into its high and low bytes; for example, 0x1234 gives short_c 0x12 and
            ' tmp 0x34, and the low byte is XORed with the data byte.
            short_c = crc \ 256
            tmp = crc - 256 * short_c
            crc = crc16Tabelle(tmp Xor Daten(i)) Xor short_c
        Next
        Return crc
    End Function

End Class
