Imports Xunit

Public Class FormatTests
    <Theory>
    <InlineData(500, "500 Bytes")>
    <InlineData(1536, "1.50 KB")>
    <InlineData(1572864, "1.50 MB")>
    <InlineData(1610612736L, "1.50 GB")>
    <InlineData("many", "0 Bytes")>
    Public Sub FormatsAByteCount(ByVal bytes As Object, ByVal expected As String)
        ' The cases expect powers of 1024 with two decimals, as 1536 = 1.5 × 1024 giving 1.50 KB,
        ' and a value that is not a number to give 0 Bytes.
        Assert.Equal(expected, INFO.SetBytes(bytes))
    End Sub

    <Fact>
    Public Sub FramesAStringWithItsBigEndianLength()
        Dim text As New String("x"c, 130)
        Dim stream As New IO.MemoryStream
        ' 130 UTF-16 characters take 260 bytes, and WriteString is expected to return those plus a
        ' two-byte length prefix, 262.
        Assert.Equal(262, New StreamString(stream).WriteString(text))
        ' 260 is 0x0104, so the prefix reads 1 then 4, high byte first, followed by x as 120, 0 in
        ' little-endian UTF-16.
        Assert.Equal(New Byte() {1, 4, AscW("x"c), 0}, stream.ToArray().Take(4).ToArray())
        stream.Position = 0
        Assert.Equal(text, New StreamString(stream).ReadString())
    End Sub
End Class
