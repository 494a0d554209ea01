Public Class DxtEncodingTests
    <Fact>
    Public Sub EncodedBlocksDecodeToTheBitmapsColours()
        ' 6 x 5 pixels take 2 x 2 blocks. Left of x = 3 red, right of it blue; alpha by row.
        Dim bmp As New Bitmap(6, 5, Imaging.PixelFormat.Format32bppArgb)
        For y As Integer = 0 To 4
            For x As Integer = 0 To 5
                bmp.SetPixel(x, y, Color.FromArgb(If(y Mod 2 = 0, 255, 136), If(x < 3, Color.Red, Color.Blue)))
            Next
        Next
        Dim decoders As New Dictionary(Of Byte, Func(Of Byte(), Integer, Integer, Bitmap)) From {
            {1, AddressOf DecodeDXT1}, {3, AddressOf DecodeDXT3}, {5, AddressOf DecodeDXT5}}

        For Each dxt As Byte In decoders.Keys
            Dim blocks() As Byte = EncodeDXT(bmp, dxt)
            Assert.Equal(If(dxt = 1, 32, 64), blocks.Length)
            Dim back As Bitmap = decoders(dxt)(blocks, 6, 5)
            For y As Integer = 0 To 4
                For x As Integer = 0 To 5
                    Dim want As Color = bmp.GetPixel(x, y), got As Color = back.GetPixel(x, y)
                    Assert.InRange(CInt(got.R) - want.R, -8, 8)
                    Assert.InRange(CInt(got.B) - want.B, -8, 8)
                    Assert.InRange(CInt(got.A) - If(dxt = 1, 255, want.A), -8, 8)
                Next
            Next
        Next
        Assert.Equal(16, EncodeDXT(bmp, 1, True).Length \ 2)
        Assert.Throws(Of Exception)(Function() EncodeDXT(bmp, 2))
    End Sub
End Class
