''' <summary>
''' Checks texture decoding and palette handling: DXT1, DXT3 and DXT5 blocks, raw RGB8 and RGBA8
''' pixels and P8 indices are decoded through Texture.ToBitmap, and the palette helpers map bitmaps
''' onto a palette or build one from them. Most tests build a texture in memory with MakeTexture on
''' a fresh package, whose version decides which format codes apply. The round-trip tests write a
''' palette and a texture into package exports with SetPalette and SetTexture, reopen the package,
''' and read them back with GetPalette and Textures.GetTexture. The shared tables RedBlue, BlueRed
''' and TestPalette feed several tests, so editing one changes expected values in more than one
''' place.
''' </summary>
Public Class TextureTests
    ''' <summary>
    ''' Builds a texture with a single base mip holding the given bytes; the default version 68 is
    ''' below 70, so the older format codes apply.
    ''' </summary>
    Private Shared Function MakeTexture(ByVal format As ETextureFormat, ByVal width As Integer, ByVal height As Integer, ByVal data() As Byte, Optional ByVal version As Short = 68) As Texture
        Dim tex As New Texture(NewPackage(version), width, height, format)
        tex.MipMaps.Add(New MipMap With {.Width = width, .Height = height, .Data = data})
        Return tex
    End Function

    ''' <summary>
    ''' Allows each channel to differ by 1 so that rounding in the interpolated DXT colours does not
    ''' fail the test.
    ''' </summary>
    Private Shared Sub AssertColor(ByVal a As Integer, ByVal r As Integer, ByVal g As Integer, ByVal b As Integer, ByVal actual As Color)
        Assert.True(Math.Abs(a - actual.A) <= 1 AndAlso Math.Abs(r - actual.R) <= 1 AndAlso Math.Abs(g - actual.G) <= 1 AndAlso Math.Abs(b - actual.B) <= 1,
                    String.Format("expected ({0}, {1}, {2}, {3}), got {4}", a, r, g, b, actual))
    End Sub

    ' Colour blocks: red and blue in 565, then the indices 0, 1, 2, 3 along the first row.
    Private Shared ReadOnly RedBlue() As Byte = {&H0, &HF8, &H1F, &H0, &HE4, 0, 0, 0}
    Private Shared ReadOnly BlueRed() As Byte = {&H1F, &H0, &H0, &HF8, &HE4, 0, 0, 0}

    <Fact>
    Public Sub Dxt1BlocksDecodeToFourColoursOrThreeAndTransparent()
        ' Two blocks side by side, so x 0 to 3 come from RedBlue and x 4 to 7 from BlueRed; rows 1
        ' to 3 use index 0 and stay red.
        Dim bmp As Bitmap = MakeTexture(ETextureFormat.TEXF_DXT1, 8, 4, RedBlue.Concat(BlueRed).ToArray()).ToBitmap()

        AssertColor(255, 248, 0, 0, bmp.GetPixel(0, 0))
        AssertColor(255, 0, 0, 248, bmp.GetPixel(1, 0))
        ' Red is stored as colour 0 (0xF800), which is above blue (0x001F), so four-colour mode
        ' holds: index 2 is two thirds red plus one third blue, giving 2*248/3 ≈ 165 and 248/3 ≈
        ' 83.
        AssertColor(255, 165, 0, 83, bmp.GetPixel(2, 0))
        AssertColor(255, 83, 0, 165, bmp.GetPixel(3, 0))
        AssertColor(255, 248, 0, 0, bmp.GetPixel(3, 3))
        ' BlueRed puts the smaller colour first, which selects three-colour mode: index 2 is the
        ' plain average, 124 for red and for blue.
        AssertColor(255, 124, 0, 124, bmp.GetPixel(6, 0))
        ' In three-colour mode index 3 is transparent, so only alpha is checked.
        Assert.Equal(0, bmp.GetPixel(7, 0).A)
    End Sub

    <Fact>
    Public Sub Dxt3BlockTakesItsExplicitAlpha()
        ' The first 8 bytes hold one 4-bit alpha per pixel, low nibble first: 0x8F gives 15 then 8
        ' on row 0, scaled by 17 to 255 and 136, and the 0xF0 at the end gives 255 to the last
        ' pixel of row 3.
        Dim block() As Byte = New Byte() {&H8F, 0, 0, 0, 0, 0, 0, &HF0}.Concat(RedBlue).ToArray()
        Dim bmp As Bitmap = MakeTexture(ETextureFormat.TEXF_DXT3, 4, 4, block).ToBitmap()

        AssertColor(255, 248, 0, 0, bmp.GetPixel(0, 0))
        AssertColor(136, 0, 0, 248, bmp.GetPixel(1, 0))
        AssertColor(0, 165, 0, 83, bmp.GetPixel(2, 0))
        AssertColor(255, 248, 0, 0, bmp.GetPixel(3, 3))
        ' From version 70 on, the format codes from DXT3 up are one higher.
        AssertColor(136, 0, 0, 248, MakeTexture(ETextureFormat.TEXF_DXT3, 4, 4, block, 128).ToBitmap().GetPixel(1, 0))
    End Sub

    <Fact>
    Public Sub Dxt5BlocksInterpolateEightOrSixAlphas()
        ' Alpha 0 is 255 and alpha 1 is 0, so eight-level mode holds; the 3-bit indices from
        ' 0x0E88 are 0, 1, 2 and 7 along row 0.
        Dim eight() As Byte = {255, 0, &H88, &HE, 0, 0, 0, 0}
        ' Alpha 0 is not above alpha 1, so six-level mode holds, where index 6 means 0 and index 7
        ' means 255; 0xBE gives the indices 6, 7, 2 and 0.
        Dim six() As Byte = {0, 255, &HBE, 0, 0, 0, 0, 0}
        Dim bmp As Bitmap = MakeTexture(ETextureFormat.TEXF_DXT5, 8, 4, eight.Concat(RedBlue).Concat(six).Concat(RedBlue).ToArray()).ToBitmap()

        ' Index 2 weighs alpha 0 by 6/7, so 255*6/7 ≈ 219, and index 7 sits nearest alpha 1,
        ' giving 37.
        Assert.Equal({255, 0, 219, 37}, Enumerable.Range(0, 4).Select(Function(x) CInt(bmp.GetPixel(x, 0).A)))
        ' In six-level mode index 2 is 4/5 of alpha 0 plus 1/5 of alpha 1, so 255/5 = 51.
        Assert.Equal({0, 255, 51, 0}, Enumerable.Range(4, 4).Select(Function(x) CInt(bmp.GetPixel(x, 0).A)))
        AssertColor(255, 0, 0, 248, bmp.GetPixel(5, 0))
        ' Repeats the first DXT5 block under version 128 to check that the shifted format code
        ' still decodes as DXT5.
        Assert.Equal(219, MakeTexture(ETextureFormat.TEXF_DXT5, 4, 4, eight.Concat(RedBlue).ToArray(), 128).ToBitmap().GetPixel(2, 0).A)
    End Sub

    <Fact>
    Public Sub RgbTexturesKeepTheirStoredPixels()
        Dim rgb As Bitmap = MakeTexture(ETextureFormat.TEXF_RGB8, 2, 1, {1, 2, 3, 4, 5, 6}).ToBitmap()
        Dim rgba As Bitmap = MakeTexture(ETextureFormat.TEXF_RGBA8, 2, 1, {1, 2, 3, 4, 5, 6, 7, 8}).ToBitmap()

        ' Stored bytes come in blue, green, red order, so 1, 2, 3 reads as red 3, green 2, blue 1,
        ' with alpha filled in as 255.
        Assert.Equal(Color.FromArgb(255, 3, 2, 1), rgb.GetPixel(0, 0))
        Assert.Equal(Color.FromArgb(255, 6, 5, 4), rgb.GetPixel(1, 0))
        ' RGBA8 keeps the same order with alpha as the fourth byte.
        Assert.Equal(Color.FromArgb(4, 3, 2, 1), rgba.GetPixel(0, 0))
        Assert.Equal(Color.FromArgb(8, 7, 6, 5), rgba.GetPixel(1, 0))
    End Sub

    ''' <summary>
    ''' Entries 5 to 255 are all black, so a dark colour has many equally near matches.
    ''' </summary>
    Private Shared Function TestPalette() As Color()
        Dim pal(255) As Color
        For i As Integer = 0 To 255
            pal(i) = Color.Black
        Next
        ' Entry 0 is magenta, which the opaque pixels below never map to; it stands for
        ' transparency.
        pal(0) = Color.Magenta : pal(1) = Color.Red : pal(2) = Color.Lime : pal(3) = Color.Blue : pal(4) = Color.White
        Return pal
    End Function

    <Fact>
    Public Sub PalettizingPicksTheNearestColourAndZeroForTransparent()
        Dim rgb As New Bitmap(3, 2, Imaging.PixelFormat.Format24bppRgb)
        Dim argb As New Bitmap(3, 1, Imaging.PixelFormat.Format32bppArgb)
        Dim colors() As Color = {Color.Red, Color.Lime, Color.Blue, Color.White, Color.FromArgb(10, 10, 10), Color.FromArgb(250, 5, 5)}
        For i As Integer = 0 To 5
            rgb.SetPixel(i Mod 3, i \ 3, colors(i))
        Next
        argb.SetPixel(0, 0, Color.Blue)
        argb.SetPixel(1, 0, Color.FromArgb(200, Color.Lime))
        argb.SetPixel(2, 0, Color.FromArgb(0, Color.Red))

        ' (10,10,10) maps to 5, the lowest of the black entries, and (250,5,5) maps to red at 1.
        Assert.Equal(New Byte() {1, 2, 3, 4, 5, 1}, GetIndexedBitmapData(PalettizeBitmap(rgb, TestPalette())))
        ' Alpha 200 still maps to lime at 2, while alpha 0 maps to index 0 whatever its colour.
        Assert.Equal(New Byte() {3, 2, 0}, GetIndexedBitmapData(PalettizeBitmap(argb, TestPalette())))
        ' Palettizing leaves the source bitmap's pixels as they were.
        Assert.Equal(Color.FromArgb(10, 10, 10), rgb.GetPixel(1, 1))
    End Sub

    <Fact>
    Public Sub PaletteGeneratorsTakeTheImagesColours()
        Dim bmp As New Bitmap(16, 16, Imaging.PixelFormat.Format24bppRgb)
        For i As Integer = 0 To 255
            bmp.SetPixel(i Mod 16, i \ 16, Color.FromArgb((i Mod 16) * 16, (i \ 16) * 16, 48))
        Next
        Dim imageColors = Enumerable.Range(0, 256).Select(Function(i) bmp.GetPixel(i Mod 16, i \ 16).ToArgb()).OrderBy(Function(c) c)

        ' The image has exactly 256 distinct colours, so both generators have to return every one
        ' of them.
        Assert.Equal(imageColors, GeneratePalette_Population(bmp).Select(Function(c) c.ToArgb()).OrderBy(Function(c) c))
        Assert.Equal(imageColors, GeneratePalette_MedianCut(bmp).Select(Function(c) c.ToArgb()).OrderBy(Function(c) c))
        ' A new 8x8 bitmap holds only one colour, which the median-cut generator rejects with an
        ' exception.
        Assert.Throws(Of Exception)(Function() GeneratePalette_MedianCut(New Bitmap(8, 8)))

        ' 128 colours of 4 pixels, 128 of 2 and 44 of 1: exactly 256 have 2 or more.
        Dim counts As New Bitmap(812, 1, Imaging.PixelFormat.Format24bppRgb)
        Dim x As Integer = 0
        For i As Integer = 0 To 299
            For n As Integer = 1 To If(i < 128, 4, If(i < 256, 2, 1))
                counts.SetPixel(x, 0, Color.FromArgb((i Mod 16) * 16, ((i \ 16) Mod 16) * 16, (i \ 256) * 16)) : x += 1
            Next
        Next
        ' The population generator keeps the 256 most frequent colours, so all of the colours seen
        ' only once are left out.
        Assert.Equal(256, GeneratePalette_Population(counts).Distinct().Count())
    End Sub

    <Fact>
    Public Sub TextureObjectsSaveReadBackAndMask()
        Dim pkg As Package = NewPackage()
        ' AddExport returns a 1-based reference, hence the minus one when indexing ExportTable.
        Dim palRef As Integer = pkg.AddExport("Pal", "Palette")
        SetPalette(pkg.ExportTable(palRef - 1), TestPalette())
        Dim tex As New Texture(pkg, 4, 2, ETextureFormat.TEXF_P8)
        tex.Props.SetProp("Palette", EPropertyType.ObjectProperty, palRef)
        ' With bMasked set, palette entry 0 is read back as transparent, as checked below.
        tex.Props.SetProp("bMasked", EPropertyType.BooleanProperty, 1)
        tex.MipMaps.Add(New MipMap With {.Width = 4, .Height = 2, .Data = {0, 1, 2, 3, 4, 5, 6, 7}})
        tex.MipMaps.Add(New MipMap With {.Width = 2, .Height = 1, .Data = {1, 2}})
        SetTexture(pkg.ExportTable(pkg.AddExport("Wall", "Texture") - 1), tex)
        Dim re As Package = Reopen(pkg)

        Dim back As Texture = Textures.GetTexture(re.ExportTable(1))

        Assert.Equal(TestPalette().Select(Function(c) c.ToArgb()), GetPalette(re.ExportTable(0)).Select(Function(c) c.ToArgb()))
        ' Clamps are read back equal to the base size.
        Assert.Equal({4, 2, 4, 2}, {back.USize, back.VSize, back.UClamp, back.VClamp})
        Assert.Equal("P8", back.FormatName)
        Assert.Equal(tex.MipMaps.Select(Function(m) m.Data), back.MipMaps.Select(Function(m) m.Data))
        Assert.Equal(1, back.MipMaps(1).Height)
        Dim bmp As Bitmap = back.ToBitmap()
        Assert.Equal(New Byte() {0, 1, 2, 3, 4, 5, 6, 7}, GetIndexedBitmapData(bmp))
        Assert.Equal(0, bmp.Palette.Entries(0).A)
        Assert.Equal(Color.Red.ToArgb(), bmp.Palette.Entries(1).ToArgb())
        Assert.Equal(New Byte() {1, 2}, GetIndexedBitmapData(back.ToBitmap(1)))

        back.Props.SetProp("bMasked", EPropertyType.BooleanProperty, 0)
        ' With bMasked off, the second argument of ToBitmap still forces entry 0 to become
        ' transparent.
        Assert.Equal(Color.FromArgb(0, Color.Magenta).ToArgb(), back.ToBitmap(0, True).Palette.Entries(0).ToArgb())
        back.Props.SetProp("Palette", EPropertyType.ObjectProperty, 0)
        ' A Palette reference of 0 gives a P8 texture no palette to decode with, so ToBitmap
        ' throws.
        Assert.Equal("P8 texture without palette.", Assert.Throws(Of Exception)(Function() back.ToBitmap()).Message)
        ' Export 1 is the texture, not a palette, so GetPalette throws.
        Assert.Throws(Of Exception)(Function() GetPalette(re.ExportTable(1)))
    End Sub

    <Fact>
    Public Sub CompressedMipsServeWhenTheBaseHasNoData()
        ' From version 70 on, format 6 means the base mips hold no data.
        Dim pkg As Package = NewPackage(128)
        Dim tex As New Texture(pkg, 2, 1, ETextureFormat.TEXF_P8)
        ' The Format property is set directly with the 2k4 code, replacing the P8 passed to the
        ' constructor.
        tex.Props.SetProp("Format", EPropertyType.ByteProperty, ETextureFormat2k4.TEXF_NODATA)
        tex.Props.SetProp("bHasComp", EPropertyType.BooleanProperty, 1)
        tex.Props.SetProp("CompFormat", EPropertyType.ByteProperty, ETextureFormat2k4.TEXF_RGBA8)
        tex.CompMipMaps.Add(New MipMap With {.Width = 2, .Height = 1, .Data = {1, 2, 3, 4, 5, 6, 7, 8}})
        SetTexture(pkg.ExportTable(pkg.AddExport("Wall", "Texture") - 1), tex)

        Dim back As Texture = Textures.GetTexture(Reopen(pkg).ExportTable(0))

        Assert.Equal("RGBA8", back.FormatName)
        ' No base mips come back, so ToBitmap has to decode the compressed mips in CompFormat,
        ' reading bytes in blue, green, red, alpha order as in the RGBA8 test.
        Assert.Empty(back.MipMaps)
        Assert.Equal(Color.FromArgb(8, 7, 6, 5), back.ToBitmap().GetPixel(1, 0))
    End Sub
End Class
