Imports ZenvaLio._Crc

Public Class CrcTests
    <Fact>
    Public Sub Crc32OfCheckString()
        Dim bytes = System.Text.Encoding.ASCII.GetBytes("123456789")
        ' The nine ASCII digits are the customary CRC check input; the expected value is compared
        ' as an unsigned 32-bit integer.
        Assert.Equal(&HCBF43926UI, Crc32.ComputeChecksum(bytes))
    End Sub
End Class
