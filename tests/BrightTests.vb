Imports System.IO

Public Class BrightTests
    Private ReadOnly BrightDir As String = Utils.InMyDir("Bright")

    ''' <summary>
    ''' The stand-in goes into the Bright folder beside the program, as the README says.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(BrightDir)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "bright.exe"), Path.Combine(BrightDir, "bright.exe"), True)
    End Sub

    Private Shared Function Picture(ByVal width As Integer, ByVal height As Integer, ByVal ParamArray colors() As Color) As Bitmap
        Dim bmp As New Bitmap(width, height, Imaging.PixelFormat.Format32bppArgb)
        For i As Integer = 0 To width * height - 1
            bmp.SetPixel(i Mod width, i \ width, colors(i Mod colors.Length))
        Next
        Return bmp
    End Function

    Private Sub AssertCleanedUp()
        Assert.Empty(Directory.GetFiles(BrightDir, "_*"))
    End Sub

    <Fact>
    Public Sub CommonPaletteKeepsTheColoursOfAllBitmaps()
        Dim originals As New List(Of Bitmap) From {
            Picture(4, 3, Color.Red, Color.Lime, Color.Blue, Color.White, Color.FromArgb(30, 60, 90)),
            Picture(5, 2, Color.Black, Color.FromArgb(200, 100, 50), Color.Red)}
        Dim bmps As New List(Of Bitmap)(originals)

        PalettizeBitmapsBright(bmps, False, dither:=True)

        For i As Integer = 0 To 1
            Assert.Equal(Imaging.PixelFormat.Format8bppIndexed, bmps(i).PixelFormat)
            Assert.Equal(originals(i).Size, bmps(i).Size)
            For y As Integer = 0 To bmps(i).Height - 1
                For x As Integer = 0 To bmps(i).Width - 1
                    Assert.Equal(originals(i).GetPixel(x, y).ToArgb(), bmps(i).GetPixel(x, y).ToArgb())
                Next
            Next
        Next
        AssertCleanedUp()
    End Sub

    <Fact>
    Public Sub GivenPaletteGivesEachPixelItsNearestColour()
        Dim pal(255) As Color
        For i As Integer = 0 To 255
            pal(i) = Color.FromArgb(i, 255 - i, 0)
        Next
        Dim bmps As New List(Of Bitmap) From {Picture(3, 1, Color.FromArgb(10, 245, 3), Color.FromArgb(254, 1, 9), Color.FromArgb(128, 127, 50))}

        PalettizeBitmapsBright(bmps, False, pal)

        Assert.Equal(New Byte() {10, 254, 128}, GetIndexedBitmapData(bmps(0)))
        Assert.Equal(pal(10).ToArgb(), bmps(0).GetPixel(0, 0).ToArgb())
        AssertCleanedUp()
    End Sub

    <Fact>
    Public Sub MaskedPixelsBecomeIndexZero()
        Dim clear As Color = Color.FromArgb(0, 10, 20, 30)
        ' An opaque magenta pixel is nudged to blue 254, so it takes the nearest other entry.
        Dim bmps As New List(Of Bitmap) From {Picture(3, 2, Color.Red, clear, Color.Magenta)}
        Dim pal(255) As Color
        pal(0) = Color.Magenta : pal(1) = Color.Red : pal(2) = Color.FromArgb(255, 0, 255)

        PalettizeBitmapsBright(bmps, True, pal)

        Assert.Equal(New Byte() {1, 0, 2, 1, 0, 2}, GetIndexedBitmapData(bmps(0)))
        AssertCleanedUp()

        bmps = New List(Of Bitmap) From {Picture(2, 2, clear, Color.Blue)}
        PalettizeBitmapsBright(bmps, True)
        Assert.Equal(New Byte() {0, 1, 0, 1}, GetIndexedBitmapData(bmps(0)))
        Assert.Equal(Color.Blue.ToArgb(), bmps(0).GetPixel(1, 0).ToArgb())
    End Sub
End Class
