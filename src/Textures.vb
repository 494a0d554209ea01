Imports System.Runtime.InteropServices

''' <summary>
''' Reads and writes palette and texture export objects of a package, and turns texture mip data
''' into bitmaps. GetPalette/SetPalette and GetTexture/SetTexture work in pairs: the getters rewind
''' the export's data, skip its stack and properties, and then parse the body; the setters clear the
''' stack flag, empty the buffer and write the same body layout back. A Texture holds the parsed
''' properties and one or two mip lists. Its ToBitmap picks a list and a format name, then passes
''' the mip bytes to MakeIndexedBitmap, to a DXT decoder, or to an inline RGB8/RGBA8 loop. The DXT
''' decoders use PreciseColor to blend their two 565 endpoint colors.
''' </summary>
Public Module Textures

#Region "Palettes"
    ''' <summary>
    ''' Parses the palette body that follows the stack and properties: a compact count, then four
    ''' bytes per entry. The fourth byte of each entry is read and dropped, so every returned color
    ''' is opaque. A count of zero yields an empty array. Throws for any export whose class name is
    ''' not Palette.
    ''' </summary>
    Function GetPalette(ByVal obj As PackageClasses.ExportTableItem) As Color()
        If obj.ClassNameStr <> "Palette" Then Throw New Exception("Not a palette.")

        ' Rewinds so the stack and property skips start at the beginning of the export's data,
        ' wherever earlier reads left the position.
        obj.Data.Position = 0
        obj.SkipStack()
        obj.GetProperties()
        obj.SkipAfterPropsOld()

        Dim count As Integer
        Dim red, green, blue As Byte

        count = obj.Data.R.ReadCompact()
        Dim pal(count - 1) As Color
        For i As Integer = 0 To count - 1
            red = obj.Data.R.ReadByte()
            green = obj.Data.R.ReadByte()
            blue = obj.Data.R.ReadByte()
            obj.Data.R.ReadByte()
            pal(i) = Color.FromArgb(red, green, blue)
        Next

        Return pal
    End Function

    ''' <summary>
    ''' Replaces the export's data with an empty property list followed by the entries, written as
    ''' R, G, B, A bytes in the order GetPalette reads them.
    ''' </summary>
    Public Sub SetPalette(ByVal obj As PackageClasses.ExportTableItem, ByVal pal() As Color)
        ' Nothing written below is a stack section, so the stack flag is cleared before the buffer
        ' is rebuilt.
        obj.ObjectFlags = obj.ObjectFlags And Not PackageClasses.EObjectFlags.RF_HasStack
        obj.Data.Clear()

        ' The name None, written as a compact name index, ends the property list without any
        ' properties before it.
        obj.Data.W.WriteCompact(obj.Pkg.AddName("None"))
        obj.Data.W.WriteCompact(pal.GetLength(0))
        For i As Integer = 0 To pal.GetUpperBound(0)
            obj.Data.W.WriteByte(pal(i).R)
            obj.Data.W.WriteByte(pal(i).G)
            obj.Data.W.WriteByte(pal(i).B)
            obj.Data.W.WriteByte(pal(i).A)
        Next
    End Sub

    ''' <summary>
    ''' Builds an 8-bit indexed bitmap from tightly packed row-major indices with width bytes per
    ''' row. Palette entries past pal's length keep the bitmap's default colors.
    ''' </summary>
    Public Function MakeIndexedBitmap(ByVal data() As Byte, ByVal width As Integer, ByVal height As Integer, ByVal pal() As Color) As Bitmap
        Dim ret As New Bitmap(width, height, Imaging.PixelFormat.Format8bppIndexed)

        ' The Palette getter returns a copy, so the edited copy must be assigned back before the
        ' new entries take effect.
        Dim pal2 As Imaging.ColorPalette = ret.Palette
        For i As Integer = 0 To pal.GetUpperBound(0)
            pal2.Entries(i) = pal(i)
        Next
        ret.Palette = pal2

        Dim rect As New Rectangle(0, 0, width, height)
        Dim btdt As Imaging.BitmapData = ret.LockBits(rect, Imaging.ImageLockMode.WriteOnly, Imaging.PixelFormat.Format8bppIndexed)

        ' In locked memory each row is Stride bytes long, which can exceed width because of
        ' padding, so indices are re-laid with that stride. Example: width 5 and stride 8 move
        ' pixel (2,1) from data(7) to newdata(10).
        Dim newdata(btdt.Height * btdt.Stride - 1) As Byte
        For y As Integer = 0 To ret.Height - 1
            For x As Integer = 0 To ret.Width - 1
                newdata(y * btdt.Stride + x) = data(y * ret.Width + x)
            Next
        Next

        Marshal.Copy(newdata, 0, btdt.Scan0, btdt.Stride * height)
        ret.UnlockBits(btdt)

        Return ret
    End Function
#End Region

#Region "DXT Decoding"
    ''' <summary>
    ''' Expands a 5:6:5 value to 8 bits per channel by shifting each field up, leaving the low bits
    ''' zero. Example: &amp;HF800 gives (248, 0, 0), and &amp;HFFFF gives (248, 252, 248).
    ''' </summary>
    Public Function Get565Color(ByVal col As UInt16) As Color
        Return Color.FromArgb((col >> 11) << 3, ((col >> 5) And 63) << 2, (col And 31) << 3)
    End Function

    ''' <summary>
    ''' Decodes DXT1 data of 8 bytes per 4x4 block, with blocks stored row by row. Each block holds
    ''' two 565 endpoints and 32 bits of 2-bit color indices. Width and height need not be multiples
    ''' of 4, because the last block column and row are clipped. Pixels are written through
    ''' FastPixel between Lock and Unlock.
    ''' </summary>
    Public Function DecodeDXT1(ByVal data() As Byte, ByVal width As Integer, ByVal height As Integer) As Bitmap
        'Theoretisch sollte das auch endian-neutral funktionieren.

        Dim bin As New BinaryBuffer(data, False)

        Dim ret As New Bitmap(width, height)
        Dim fp As New FastPixel(ret)

        fp.Lock()

        Dim colors(3) As Color
        Dim colorbytes(1) As UInt16
        Dim colorints As UInt32
        Dim l As PreciseColor
        Dim lastcol, lastrow As Integer
        Dim aw, ah As Byte
        Dim w, h As Integer

        ' Index of the last block column; width 6 gives Ceiling(1.5) - 1 = 1. The last row is
        ' found the same way from height.
        lastcol = CInt(Math.Ceiling(width / 4) - 1)
        lastrow = CInt(Math.Ceiling(height / 4) - 1)

        For row As Integer = 0 To lastrow
            For col As Integer = 0 To lastcol
                colorbytes(0) = bin.R.ReadUInt16()
                colorbytes(1) = bin.R.ReadUInt16()
                colors(0) = Get565Color(colorbytes(0))
                colors(1) = Get565Color(colorbytes(1))
                ' Endpoint order selects the mode. If the first value is larger, two extra colors
                ' are placed at one third and two thirds between the endpoints. Otherwise the
                ' third color is the midpoint and the fourth is Color.Transparent, whose alpha is
                ' 0.
                If colorbytes(0) > colorbytes(1) Then
                    l = colors(0)
                    ' Blending runs in PreciseColor fractions. Alpha is blended too and stays 1,
                    ' since (2*1 + 1) / 3 = 1. Example: endpoints (248,0,0) and (0,0,248) give R
                    ' about 165 and B about 83.
                    l = (l * 2 + colors(1)) / 3
                    colors(2) = l
                    l = colors(1)
                    l = (l * 2 + colors(0)) / 3
                    colors(3) = l
                Else
                    l = colors(0)
                    l = (l + colors(1)) / 2
                    colors(2) = l
                    colors(3) = Color.Transparent
                End If
                colorints = bin.R.ReadUInt32()
                ' Number of pixel columns in this block: 4, except in the last column, where width
                ' 6 gives (6-1) Mod 4 + 1 = 2. The next line gives the row count in the same way.
                aw = CByte(If(col >= lastcol, (width - 1) Mod 4 + 1, 4))
                ah = CByte(If(row >= lastrow, (height - 1) Mod 4 + 1, 4))
                For h = 0 To ah - 1
                    For w = 0 To aw - 1
                        ' Pixel (w, h) takes the two bits at 2*(4h+w) of the index word; w=1, h=2
                        ' reads bits 18 and 19.
                        fp.SetPixel(col * 4 + w, row * 4 + h, _
                            colors(CInt((colorints >> ((h * 4 + w) * 2)) And 3)))
                    Next
                Next
            Next
        Next

        fp.Unlock(True)

        Return ret
    End Function

    ''' <summary>
    ''' Decodes DXT3 data of 16 bytes per block: 8 bytes of 4-bit explicit alpha, then a DXT1-style
    ''' color part in which colors(2) and colors(3) are always the one-third and two-thirds blends.
    ''' </summary>
    Public Function DecodeDXT3(ByVal data() As Byte, ByVal width As Integer, ByVal height As Integer) As Bitmap
        Dim bin As New BinaryBuffer(data, False)

        Dim ret As New Bitmap(width, height)
        Dim fp As New FastPixel(ret)

        fp.Lock()

        Dim colors(3) As Color
        Dim alphabits As UInt64
        Dim colorbytes(1) As UInt16
        Dim colorints As UInt32
        Dim l As PreciseColor
        Dim lastcol, lastrow As Integer
        Dim aw, ah As Byte
        Dim w, h As Integer

        lastcol = CInt(Math.Ceiling(width / 4) - 1)
        lastrow = CInt(Math.Ceiling(height / 4) - 1)

        For row As Integer = 0 To lastrow
            For col As Integer = 0 To lastcol
                alphabits = bin.R.ReadUInt64()
                colorbytes(0) = bin.R.ReadUInt16()
                colorbytes(1) = bin.R.ReadUInt16()
                colors(0) = Get565Color(colorbytes(0))
                colors(1) = Get565Color(colorbytes(1))
                l = colors(0)
                l = (l * 2 + colors(1)) / 3
                colors(2) = l
                l = colors(1)
                l = (l * 2 + colors(0)) / 3
                colors(3) = l
                colorints = bin.R.ReadUInt32()
                aw = CByte(If(col >= lastcol, (width - 1) Mod 4 + 1, 4))
                ah = CByte(If(row >= lastrow, (height - 1) Mod 4 + 1, 4))
                Dim c As Color
                For h = 0 To ah - 1
                    For w = 0 To aw - 1
                        c = colors(CInt((colorints >> ((h * 4 + w) * 2)) And 3))
                        ' Each pixel's alpha is the 4-bit field at bit 4*(4h+w), multiplied by 17
                        ' to span 0..255: 15 becomes 255 and 8 becomes 136.
                        c = Color.FromArgb(CInt(((alphabits >> (h * 4 + w) * 4) And 15UL) * 17.0), c.R, c.G, c.B)

                        fp.SetPixel(col * 4 + w, row * 4 + h, c)
                    Next
                Next
            Next
        Next

        fp.Unlock(True)

        Return ret
    End Function

    ''' <summary>
    ''' Decodes DXT5 data of 16 bytes per block: two alpha endpoints, 48 bits of 3-bit alpha
    ''' indices, then a DXT1-style color part that always uses the four-color blends.
    ''' </summary>
    Public Function DecodeDXT5(ByVal data() As Byte, ByVal width As Integer, ByVal height As Integer) As Bitmap
        Dim bin As New BinaryBuffer(data, False)

        Dim ret As New Bitmap(width, height)
        Dim fp As New FastPixel(ret)

        fp.Lock()

        Dim colors(3) As Color
        Dim alphas(7) As Byte
        Dim alphabits As UInt64
        Dim colorbytes(1) As UInt16
        Dim colorints As UInt32
        Dim l As PreciseColor
        Dim lastcol, lastrow As Integer
        Dim aw, ah As Byte
        Dim w, h As Integer

        lastcol = CInt(Math.Ceiling(width / 4) - 1)
        lastrow = CInt(Math.Ceiling(height / 4) - 1)

        For row As Integer = 0 To lastrow
            For col As Integer = 0 To lastcol
                alphas(0) = bin.R.ReadByte()
                alphas(1) = bin.R.ReadByte()
                ' When alphas(0) > alphas(1), six interpolated steps complete an eight-entry
                ' table; 200 and 60 give alphas(2) = (6*200 + 60 + 3) / 7 = 180 after CByte
                ' rounds. Otherwise four steps are interpolated, and entries 6 and 7 are fixed at
                ' 0 and 255.
                If alphas(0) > alphas(1) Then
                    For i As Integer = 2 To 7
                        alphas(i) = CByte(((8 - i) * alphas(0) + (i - 1) * alphas(1) + 3) / 7) 'Gerundetes Linearinterpolat
                    Next
                Else
                    For i As Integer = 2 To 5
                        alphas(i) = CByte(((6 - i) * alphas(0) + (i - 1) * alphas(1) + 2) / 5) 'Gerundetes Linearinterpolat
                    Next
                    alphas(6) = 0
                    alphas(7) = 255
                End If
                ' The 48 index bits are built from a 32-bit read and a 16-bit read shifted above
                ' it, which leaves the top 16 bits of the UInt64 zero.
                alphabits = bin.R.ReadUInt32()
                alphabits = alphabits Or (CULng(bin.R.ReadUInt16()) << 32)

                colorbytes(0) = bin.R.ReadUInt16()
                colorbytes(1) = bin.R.ReadUInt16()
                colors(0) = Get565Color(colorbytes(0))
                colors(1) = Get565Color(colorbytes(1))
                l = colors(0)
                l = (l * 2 + colors(1)) / 3
                colors(2) = l
                l = colors(1)
                l = (l * 2 + colors(0)) / 3
                colors(3) = l
                colorints = bin.R.ReadUInt32()

                aw = CByte(If(col >= lastcol, (width - 1) Mod 4 + 1, 4))
                ah = CByte(If(row >= lastrow, (height - 1) Mod 4 + 1, 4))
                Dim c As Color
                For h = 0 To ah - 1
                    For w = 0 To aw - 1
                        c = colors(CInt((colorints >> ((h * 4 + w) * 2)) And 3))

                        ' Pixel (w, h) uses the 3 bits at 3*(4h+w) as an index into the alpha
                        ' table.
                        c = Color.FromArgb(alphas(CInt((alphabits >> (h * 4 + w) * 3) And 7)), c.R, c.G, c.B)

                        fp.SetPixel(col * 4 + w, row * 4 + h, c)
                    Next
                Next
            Next
        Next

        fp.Unlock(True)

        Return ret
    End Function

    Private Function ColorFromInt(ByVal col As UInt32) As Color
        Return Color.FromArgb(CInt(col >> 24), CInt(col And 255), CInt((col >> 8) And 255), CInt((col >> 16) And 255))
    End Function
#End Region

#Region "Textures"
    ''' <summary>
    ''' Reads the properties, then one mip list, or two when bHasComp is set, with the second going
    ''' to CompMipMaps. Each list starts with a one-byte mip count. Each mip holds, in order: an
    ''' Int32 that is skipped from package version 63 on, a compact byte length, the pixel bytes,
    ''' Int32 width and height, and two single bytes that are skipped. The export and its package
    ''' are kept for later lookups such as the palette.
    ''' </summary>
    Function GetTexture(ByVal obj As PackageClasses.ExportTableItem) As Texture
        Dim ret As New Texture
        Dim pkg As PackageClasses.Package

        ret.MyExport = obj
        pkg = obj.Pkg
        ret.Pkg = pkg

        'GetProperties, SkipAfterProperties
        obj.Data.Position = 0
        obj.SkipStack()
        ret.Props = obj.GetProperties()
        obj.SkipAfterPropsOld()

        Dim x, y As Integer
        Dim mips As List(Of MipMap), mipcount As Byte
        Dim mipnow As MipMap
        Dim arlen As Integer
        'Alle miplists
        Dim j As Integer = 1
        ' SetTexture uses the same property to decide how many lists to write, so reading and
        ' writing stay aligned.
        If ret.Props.GetBool("bHasComp", False) Then j = 2
        For y = 0 To j - 1
            'MipList
            mips = New List(Of MipMap)
            mipcount = obj.Data.R.ReadByte()
            'Alle Mips
            For x = 0 To mipcount - 1
                'Mip
                mipnow = New MipMap
                If pkg.PackageVersion >= 63 Then
                    obj.Data.R.ReadInt32() 'audioSkip, ut2k4
                End If
                arlen = obj.Data.R.ReadCompact()
                mipnow.Data = obj.Data.R.ReadBytes(arlen)
                mipnow.Width = obj.Data.R.ReadInt32()
                mipnow.Height = obj.Data.R.ReadInt32()
                obj.Data.R.ReadByte() 'unkSkip (u..ut2003)
                obj.Data.R.ReadByte() 'unkSkip (u..ut2003)
                mips.Add(mipnow)
            Next
            If y = 0 Then ret.MipMaps = mips Else ret.CompMipMaps = mips
        Next

        Return ret
    End Function

    ''' <summary>
    ''' Writes tex back in the layout GetTexture reads, starting with the property list where
    ''' GetTexture expects an optional stack.
    ''' </summary>
    Sub SetTexture(ByVal obj As PackageClasses.ExportTableItem, ByVal tex As Texture)
        obj.ObjectFlags = obj.ObjectFlags And Not PackageClasses.EObjectFlags.RF_HasStack
        obj.Data.Clear()
        obj.Data.W.WriteProperties(tex.Props)

        Dim j As Integer = 1
        If tex.Props.GetBool("bHasComp", False) Then j = 2
        For y As Integer = 0 To j - 1
            Dim mips As List(Of MipMap)
            If y = 0 Then mips = tex.MipMaps Else mips = tex.CompMipMaps
            ' The count is stored in one byte, so CByte throws for more than 255 mips.
            obj.Data.W.WriteByte(CByte(mips.Count))
            For Each mip As MipMap In mips
                If obj.Pkg.PackageVersion >= 63 Then
                    ' The version-dependent Int32 is always written as zero.
                    obj.Data.W.WriteInt32(0) 'audioSkip, ut2k4
                End If
                obj.Data.W.WriteCompact(mip.Data.Length)
                obj.Data.W.Write(mip.Data)
                obj.Data.W.WriteInt32(mip.Width)
                obj.Data.W.WriteInt32(mip.Height)
                ' The two trailing bytes receive log2 of the width and height, so 256 gives 8;
                ' CByte rounds the logarithm of a size that is not a power of two.
                obj.Data.W.WriteByte(CByte(Math.Log(mip.Width, 2)))
                obj.Data.W.WriteByte(CByte(Math.Log(mip.Height, 2)))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Holds a texture export's properties and mip lists. Most of its properties are read live from
    ''' Props, returning 0 or False when the property is absent.
    ''' </summary>
    Public Class Texture
        Public Pkg As PackageClasses.Package
        Public MyExport As PackageClasses.ExportTableItem
        Public MipMaps As New List(Of MipMap)
        Public CompMipMaps As New List(Of MipMap)
        Public Props As New PackageClasses.Properties

        Public ReadOnly Property USize() As Integer
            Get
                Return Props.GetInt("USize", 0)
            End Get
        End Property

        Public ReadOnly Property VSize() As Integer
            Get
                Return Props.GetInt("VSize", 0)
            End Get
        End Property

        Public ReadOnly Property UClamp() As Integer
            Get
                Return Props.GetInt("UClamp", 0)
            End Get
        End Property

        Public ReadOnly Property VClamp() As Integer
            Get
                Return Props.GetInt("VClamp", 0)
            End Get
        End Property

        Public ReadOnly Property Palette() As Integer
            Get
                Return Props.GetInt("Palette", 0)
            End Get
        End Property

        Public ReadOnly Property Format() As ETextureFormat
            Get
                Return CType(Props.GetInt("Format", 0), ETextureFormat)
            End Get
        End Property

        Public ReadOnly Property CompFormat() As ETextureFormat
            Get
                Return CType(Props.GetInt("CompFormat", 0), ETextureFormat)
            End Get
        End Property

        ''' <summary>
        ''' Format name without the TEXF_ prefix; ToBitmap uses it to choose a decoder. Packages up
        ''' to version 69 use the ETextureFormat numbering, and later ones use ETextureFormat2k4. In
        ''' later packages, a Format of 6 (TEXF_NODATA in the newer numbering) together with
        ''' bHasComp means the real format is CompFormat.
        ''' </summary>
        Public ReadOnly Property FormatName() As String
            Get
                If Pkg.PackageVersion <= 69 Then
                    Dim fmtOld As ETextureFormat = CType(Props.GetInt("Format", 0), ETextureFormat)
                    Return fmtOld.ToString().Substring(5)
                ElseIf Format = ETextureFormat.TEXF_DXT3 And bHasComp Then
                    Dim fmtComp As ETextureFormat2k4 = CType(Props.GetInt("CompFormat", 0), ETextureFormat2k4)
                    Return fmtComp.ToString().Substring(5)
                Else
                    Dim fmtNew As ETextureFormat2k4 = CType(Props.GetInt("Format", 0), ETextureFormat2k4)
                    Return fmtNew.ToString().Substring(5)
                End If
            End Get
        End Property

        Public ReadOnly Property bHasComp() As Boolean
            Get
                Return Props.GetBool("bHasComp", False)
            End Get
        End Property

        Public ReadOnly Property bMasked() As Boolean
            Get
                Return Props.GetBool("bMasked", False)
            End Get
        End Property

        ''' <summary>
        ''' Returns CompMipMaps under the same condition in which FormatName reads CompFormat, so
        ''' the format and the data come from the same list.
        ''' </summary>
        Public ReadOnly Property Mips() As List(Of MipMap)
            Get
                If Pkg.PackageVersion > 69 AndAlso Format = ETextureFormat.TEXF_DXT3 AndAlso bHasComp Then
                    Return CompMipMaps
                Else
                    Return MipMaps
                End If
            End Get
        End Property

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Sets up the properties for a new texture with empty mip lists. A 256x128 texture gets
        ''' UBits 8 and VBits 7, with clamps equal to the sizes.
        ''' </summary>
        Public Sub New(ByVal targetPkg As PackageClasses.Package, ByVal width As Integer, ByVal height As Integer, ByVal texFormat As ETextureFormat)
            Pkg = targetPkg
            Props.Pkg = targetPkg
            ' From version 70 on, Format holds an ETextureFormat2k4 code, one higher from DXT3 on.
            AddByteProp(Props, "Format", If(targetPkg.PackageVersion > 69, [Enum].Parse(GetType(ETextureFormat2k4), texFormat.ToString()), texFormat))
            AddIntProp(Props, "UBits", CInt(Math.Log(width, 2)))
            AddIntProp(Props, "VBits", CInt(Math.Log(height, 2)))
            AddIntProp(Props, "USize", width)
            AddIntProp(Props, "VSize", height)
            AddIntProp(Props, "UClamp", width)
            AddIntProp(Props, "VClamp", height)
        End Sub

        Private Shared Sub AddIntProp(ByVal propList As PackageClasses.Properties, ByVal name As String, ByVal value As Integer)
            propList.SetProp(name, PackageClasses.EPropertyType.IntegerProperty, value)
        End Sub

        Private Shared Sub AddByteProp(ByVal propList As PackageClasses.Properties, ByVal name As String, ByVal value As Integer)
            propList.SetProp(name, PackageClasses.EPropertyType.ByteProperty, value)
        End Sub

        ''' <summary>
        ''' Decodes one entry of the Mips list, 0 being the first, into a new bitmap chosen by
        ''' FormatName. Throws for any format other than P8, DXT1, DXT3, DXT5, RGB8 and RGBA8, and
        ''' the list indexer throws for an out-of-range mip.
        ''' </summary>
        Public Function ToBitmap(Optional ByVal mip As Byte = 0, Optional ByVal ForceMasked As Boolean = False) As Bitmap
            Dim mipList As List(Of MipMap) = Mips
            Dim fmt As String = FormatName
            Dim width As Integer = mipList(mip).Width
            Dim height As Integer = mipList(mip).Height

            Select Case fmt
                Case "P8"
                    If Palette <= 0 Then Throw New Exception("P8 texture without palette.")
                    ' Palette is a 1-based export index, with 0 or less meaning none; this
                    ' explains the check above and the -1 here.
                    Dim pal() As Color = GetPalette(Pkg.ExportTable(Palette - 1))
                    ' bMasked turns palette index 0 into fully transparent black, while
                    ' ForceMasked only drops that entry's alpha and keeps its color.
                    If bMasked Then
                        pal(0) = Color.FromArgb(0, 0, 0, 0)
                    ElseIf ForceMasked Then
                        pal(0) = Color.FromArgb(0, pal(0))
                    End If
                    Return MakeIndexedBitmap(mipList(mip).Data, width, height, pal)
                Case "DXT1"
                    Return DecodeDXT1(mipList(mip).Data, width, height)
                Case "DXT3"
                    Return DecodeDXT3(mipList(mip).Data, width, height)
                Case "DXT5"
                    Return DecodeDXT5(mipList(mip).Data, width, height)
                Case "RGB8"
                    Dim data() As Byte = mipList(mip).Data
                    Dim pos As Integer = 0
                    Dim bmp As New Bitmap(width, height, Imaging.PixelFormat.Format24bppRgb)
                    Dim fp As New FastPixel(bmp)
                    fp.Lock()
                    For y As Integer = 0 To height - 1
                        For x As Integer = 0 To width - 1
                            ' RGB8 data is 3 bytes per pixel in B, G, R order, with no row
                            ' padding.
                            fp.SetPixel(x, y, Color.FromArgb(data(pos + 2), data(pos + 1), data(pos)))
                            pos += 3
                        Next
                    Next
                    fp.Unlock(True)
                    Return bmp
                Case "RGBA8"
                    Dim data() As Byte = mipList(mip).Data
                    Dim pos As Integer = 0
                    Dim bmp As New Bitmap(width, height, Imaging.PixelFormat.Format32bppArgb)
                    Dim fp As New FastPixel(bmp)
                    fp.Lock()
                    For y As Integer = 0 To height - 1
                        For x As Integer = 0 To width - 1
                            ' RGBA8 data is 4 bytes per pixel in B, G, R, A order.
                            fp.SetPixel(x, y, Color.FromArgb(data(pos + 3), data(pos + 2), data(pos + 1), data(pos)))
                            pos += 4
                        Next
                    Next
                    fp.Unlock(True)
                    Return bmp
                Case Else
                    Throw New Exception("Unsupported texture format.")
            End Select
        End Function
    End Class

    ''' <summary>
    ''' One mip level: its dimensions and its raw pixel bytes in the texture's format.
    ''' </summary>
    Public Class MipMap
        Public Width As Integer
        Public Height As Integer
        Public Data() As Byte
    End Class

    ''' <summary>
    ''' Color with Single channels scaled to 0..1, used to blend DXT endpoints without rounding to
    ''' bytes at each step. Conversion from Color divides by 255, and conversion back multiplies by
    ''' 255 and clamps. Every arithmetic operator acts on alpha as well as R, G and B.
    ''' </summary>
    Friend Structure PreciseColor
        Public R, G, B, A As Single
        ''' <summary>
        ''' Avg, AbsSqr, MaxValue and MinValue use only R, G and B and ignore alpha.
        ''' </summary>
        Public ReadOnly Property Avg() As Single
            Get
                Return (R + G + B) / 3
            End Get
        End Property

        Public Shared Narrowing Operator CType(ByVal input As PreciseColor) As Color
            ' Each scaled channel is rounded to Integer as it enters ClipByte and then clamped, so
            ' 1.2 becomes 255 and -0.1 becomes 0.
            Return Color.FromArgb(ClipByte(input.A * 255), ClipByte(input.R * 255), ClipByte(input.G * 255), ClipByte(input.B * 255))
        End Operator
        Public Shared Widening Operator CType(ByVal input As Color) As PreciseColor
            Return New PreciseColor(input.A / 255, input.R / 255, input.G / 255, input.B / 255)
        End Operator
        Public Shared Widening Operator CType(ByVal input As Single) As PreciseColor
            ' A Single widens to a gray with alpha 1.
            Return New PreciseColor(input, input, input)
        End Operator

        ''' <summary>
        ''' The three-channel form sets alpha to 1; the four-channel form below takes alpha first.
        ''' </summary>
        Sub New(ByVal _r As Single, ByVal _g As Single, ByVal _b As Single)
            A = 1
            R = _r
            G = _g
            B = _b
        End Sub
        Sub New(ByVal _a As Single, ByVal _r As Single, ByVal _g As Single, ByVal _b As Single)
            A = _a
            R = _r
            G = _g
            B = _b
        End Sub
        Public Shared Function Gray(ByVal brightness As Single) As PreciseColor
            Return New PreciseColor(brightness, brightness, brightness)
        End Function
        Public Shared Operator +(ByVal lhs As PreciseColor, ByVal rhs As PreciseColor) As PreciseColor
            Return New PreciseColor(lhs.A + rhs.A, lhs.R + rhs.R, lhs.G + rhs.G, lhs.B + rhs.B)
        End Operator
        Public Shared Operator -(ByVal lhs As PreciseColor, ByVal rhs As PreciseColor) As PreciseColor
            Return New PreciseColor(lhs.A - rhs.A, lhs.R - rhs.R, lhs.G - rhs.G, lhs.B - rhs.B)
        End Operator
        Public Shared Operator *(ByVal lhs As PreciseColor, ByVal rhs As Single) As PreciseColor
            Return New PreciseColor(lhs.A * rhs, lhs.R * rhs, lhs.G * rhs, lhs.B * rhs)
        End Operator
        Public Shared Operator *(ByVal lhs As PreciseColor, ByVal rhs As PreciseColor) As PreciseColor
            Return New PreciseColor(lhs.A * rhs.A, lhs.R * rhs.R, lhs.G * rhs.G, lhs.B * rhs.B)
        End Operator
        Public Shared Operator /(ByVal lhs As PreciseColor, ByVal rhs As Single) As PreciseColor
            Return New PreciseColor(lhs.A / rhs, lhs.R / rhs, lhs.G / rhs, lhs.B / rhs)
        End Operator
        Public Shared Operator /(ByVal lhs As PreciseColor, ByVal rhs As PreciseColor) As PreciseColor
            Return New PreciseColor(lhs.A / rhs.A, lhs.R / rhs.R, lhs.G / rhs.G, lhs.B / rhs.B)
        End Operator
        Public Shared Operator ^(ByVal lhs As PreciseColor, ByVal rhs As Single) As PreciseColor
            Return New PreciseColor(lhs.A ^ rhs, lhs.R ^ rhs, lhs.G ^ rhs, lhs.B ^ rhs)
        End Operator
        Public Function AbsSqr() As Single
            Return R * R + G * G + B * B
        End Function
        Public Function MaxValue() As Single
            MaxValue = R
            MaxValue = Math.Max(MaxValue, G)
            MaxValue = Math.Max(MaxValue, B)
        End Function
        Public Function MinValue() As Single
            MinValue = R
            MinValue = Math.Min(MinValue, G)
            MinValue = Math.Min(MinValue, B)
        End Function

        ''' <summary>
        ''' v = 0 gives c1, v = 1 gives c2 and v = 0.5 gives their average; values outside 0..1
        ''' extrapolate.
        ''' </summary>
        Public Shared Function Lerp(ByVal c1 As PreciseColor, ByVal c2 As PreciseColor, ByVal v As Single) As PreciseColor
            Return c1 * (1 - v) + c2 * v
        End Function

        Private Shared Function ClipByte(ByVal x As Integer) As Byte
            Return CByte(Math.Min(255, Math.Max(0, x)))
        End Function

    End Structure

    ''' <summary>
    ''' Numbering used by packages up to version 69; FormatName returns these names without the
    ''' TEXF_ prefix.
    ''' </summary>
    Public Enum ETextureFormat As Integer
        TEXF_P8 = 0
        TEXF_RGBA7 = 1
        TEXF_RGB16 = 2
        TEXF_DXT1 = 3
        TEXF_RGB8 = 4
        TEXF_RGBA8 = 5
        TEXF_DXT3 = 6
        TEXF_DXT5 = 7
    End Enum

    ''' <summary>
    ''' Numbering used from version 70 on: it matches ETextureFormat through RGBA8, then inserts
    ''' NODATA at 6, which moves DXT3 and DXT5 to 7 and 8.
    ''' </summary>
    Public Enum ETextureFormat2k4 As Integer
        TEXF_P8 = 0
        TEXF_RGBA7 = 1
        TEXF_RGB16 = 2
        TEXF_DXT1 = 3
        TEXF_RGB8 = 4
        TEXF_RGBA8 = 5
        TEXF_NODATA = 6
        TEXF_DXT3 = 7
        TEXF_DXT5 = 8
        TEXF_L8 = 9
        TEXF_G16 = 10
        TEXF_RRRGGGBBB = 11
    End Enum
#End Region

End Module
