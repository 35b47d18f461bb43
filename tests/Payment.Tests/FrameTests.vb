Public Class FrameTests

    <Fact>
    Public Sub EndOfDayFrameRoundTripsWithItsCrc()
        Dim apdu = New EndOfDayAPDU("123456").GetBytes()
        Assert.Equal(New Byte() {6, &H50, 3, &H12, &H34, &H56}, apdu.ToArray())

        Dim frame = New STPBlock(False) With {.APDUData = apdu}.ToBytes()
        Dim crc = CRC16.CRC16Kermit(apdu.Concat({CByte(3)}).ToList())
        Assert.Equal(New Byte() {CByte(crc And &HFF), CByte(crc >> 8)}, frame.Skip(frame.Count - 2).ToArray())

        Dim received As New STPBlock(False)
        received.FromBytes(New List(Of Byte)(frame))
        Assert.Equal(apdu, received.APDUData)
    End Sub

    <Fact>
    Public Sub RefundSendsPasswordBeforeTheAmount()
        Assert.Equal(New Byte() {6, &H31, &HD, &H12, &H34, &H56, 4, 0, 0, 0, 0, &H12, &H50, &H49, 9, &H78},
                     New RefundAPDU(12.5D, 0, "123456").GetBytes().ToArray())
    End Sub

End Class
