Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Public Module TextureImporting

#Region "DXT compression"

    'Use libsquish to compress to DXT
    Private Declare Sub CompressImage Lib "libsquish.dll" (ByVal img() As Integer, ByVal width As Integer, ByVal height As Integer, ByVal blocks() As Byte, ByVal flags As Integer)

    'Convert a System.Drawing.Color into an easy-to-handle 32-bit integer
    Private Function ColorToInt(ByVal col As Color) As Integer
        ' With A in the top byte and R in the lowest, the little-endian bytes in memory come out
        ' as R, G, B, A, the order libsquish reads.
        Return (CInt(col.A) << 24) Or (CInt(col.B) << 16) Or (CInt(col.G) << 8) Or CInt(col.R)
    End Function

    'Use libsquish to encode a given bitmap in one of the three DXTs, with optional speed/quality tradeoff :)
    Public Function EncodeDXT(ByVal bmp As Bitmap, ByVal dxtNum As Byte, Optional ByVal fast As Boolean = False) As Byte()
        'First get DXT-specific params...
        Dim squishFlags As Integer
        Select Case dxtNum
            Case 1
                squishFlags = 1
            Case 3
                squishFlags = 2
            Case 5
                squishFlags = 4
            Case Else
                Throw New Exception("Bad dxtNum (must be 1, 3, or 5).")
        End Select
        ' 16 is libsquish's range-fit flag, which is faster but lower quality than the default
        ' cluster fit.
        If fast Then squishFlags = squishFlags Or 16
        Dim blockBytes As Integer = If(dxtNum = 1, 8, 16)
        'Put image into packed 32-bit int array
        Dim w As Integer = bmp.Width
        Dim h As Integer = bmp.Height
        Dim intArr((w * h) - 1) As Integer
        ' There is one block per 4x4 tile, with partial tiles rounded up. For example, 10x6 in
        ' DXT1 gives 3 * 2 * 8 = 48 bytes.
        Dim retArr((Math.Ceiling(w / 4) * Math.Ceiling(h / 4) * blockBytes) - 1) As Byte
        Dim fp As New FastPixel(bmp)
        fp.Lock()
        For y As Integer = 0 To h - 1
            For x As Integer = 0 To w - 1
                intArr(x + y * w) = ColorToInt(fp.GetPixel(x, y))
            Next
        Next
        fp.Unlock(False)
        'Call squish
        CompressImage(intArr, w, h, retArr, squishFlags)
        Return retArr
    End Function

#End Region

#Region "Raw bitmap data to palette index array"

    Public Function GetIndexedBitmapData(ByVal bmp As Bitmap) As Byte()
        Dim locSpace As New Rectangle(0, 0, bmp.Width, bmp.Height)
        Dim locBmpData As BitmapData = bmp.LockBits(locSpace, ImageLockMode.ReadOnly, PixelFormat.Format8bppIndexed)
        ' Locked rows are padded to Stride. The copy below drops the padding; for example, width 5
        ' with stride 8 keeps 5 of every 8 bytes.
        Dim initBmpArr((locBmpData.Height * locBmpData.Stride) - 1) As Byte
        Marshal.Copy(locBmpData.Scan0, initBmpArr, 0, locBmpData.Stride * locBmpData.Height)
        Dim indexedBmpData((locBmpData.Height * locBmpData.Width) - 1) As Byte
        For y As Integer = 0 To (bmp.Height - 1)
            For x As Integer = 0 To (bmp.Width - 1)
                indexedBmpData((y * bmp.Width) + x) = initBmpArr((y * locBmpData.Stride) + x)
            Next
        Next
        bmp.UnlockBits(locBmpData)
        Return indexedBmpData
    End Function

#End Region

#Region "Palette generation"

    'Pretty simplistic :)
    Public Function GeneratePalette_Population(ByVal bmp As Bitmap) As Color()
        'First I'll set up a 16x16x16 array
        Dim colors(15, 15, 15) As UInt32
        'For each pixel in the input image, increment the number in colors(X, Y, Z) where (X, Y, Z) are the most significant nibbles
        '   of the R, G, and B components of the color respectively
        Dim fp As New FastPixel(bmp)
        Dim col As Color
        fp.Lock()
        For y As Integer = 0 To (bmp.Height - 1)
            For x As Integer = 0 To (bmp.Width - 1)
                col = fp.GetPixel(x, y)
                ' This is a histogram over 4096 buckets keyed by the top 4 bits of R, G and B.
                colors(CInt(col.R >> 4), CInt(col.G >> 4), CInt(col.B >> 4)) += 1
            Next
        Next
        fp.Unlock(False)
        'I'll then find the highest number in the array...
        Dim highNum As UInt32 = 0
        For x As Integer = 0 To 15
            For y As Integer = 0 To 15
                For z As Integer = 0 To 15
                    If colors(x, y, z) > highNum Then highNum = colors(x, y, z)
                Next
            Next
        Next
        'And, through a binary search, find a nonzero least colored value such that the number of entries equal to or above it is 256
        Dim low As UInt32 = 0
        Dim mid As UInt32
        Dim total As Integer
        ' The search ends when exactly 256 buckets reach the threshold or the range collapses to
        ' one step; on a collapse the threshold moves up one, to the end with 256 or fewer.
        Do
            mid = (low + highNum) \ 2
            'count up
            total = 0
            For x As Integer = 0 To 15
                For y As Integer = 0 To 15
                    For z As Integer = 0 To 15
                        If colors(x, y, z) >= mid Then total += 1
                    Next
                Next
            Next
            'Gotcha!
            If total = 256 Or (highNum - low) <= 1 Then
                If total <> 256 Then mid += 1
                Exit Do
                'Need to drop leastColored
            ElseIf total < 256 Then
                highNum = mid
                'Need to raise leastColored
            ElseIf total > 256 Then
                low = mid
            End If
        Loop
        'Then I'll put the most colored entries in the color array :)
        Dim ret(255) As Color
        Dim index As Integer = 0
        For x As Integer = 0 To 15
            For y As Integer = 0 To 15
                For z As Integer = 0 To 15
                    If colors(x, y, z) >= mid Then
                        ' Each entry is its bucket's low corner; for example, nibble 10 gives 160.
                        ' Entries come out ordered by R, then G, then B.
                        ret(index) = Color.FromArgb(x << 4, y << 4, z << 4) : index += 1
                        ' Stopping at 256 drops any extra buckets tied at the threshold. If fewer
                        ' qualify, the remaining entries stay as the default Color.
                        If index = 256 Then GoTo termSearch
                    End If
                Next
            Next
        Next
termSearch:
        Return ret
    End Function
    'Also pretty simplistic :)
    Public Function GeneratePalette_MedianCut(ByVal bmp As Bitmap) As Color()
        If (bmp.Width * bmp.Height) < 256 Then Throw New Exception("GeneratePalette_MedianCut: Bitmap must have at least 256 pixels.")
        'Convert bitmap into source list of colors
        Dim cols((bmp.Width * bmp.Height) - 1) As Color
        Dim fp As New FastPixel(bmp)
        fp.Lock()
        For y As Integer = 0 To (bmp.Height - 1)
            For x As Integer = 0 To (bmp.Width - 1)
                cols((y * bmp.Width) + x) = fp.GetPixel(x, y)
            Next
        Next
        fp.Unlock(False)
        'Split source list until there are 256 groups
        Dim interval As Integer = bmp.Width * bmp.Height
        Dim numSplits As Integer = 1
        Dim i As Integer
        Do
            For i = 0 To (numSplits - 1)
                MedianCut_Sort(cols, i * interval, interval)
            Next
            interval \= 2
            numSplits *= 2
        Loop While numSplits < 256
        If (numSplits > 256) Then Throw New Exception("GeneratePalette_MedianCut: Internal error. Maybe bitmap has non-power of two size?")
        'Get average of every numpixels/numsplits-length group (if the input arr is a power of two in size there's no rounding error)
        Dim ret(255) As Color
        Dim tempr, tempg, tempb As UInt32
        Dim tempcol As Color
        For i = 0 To (numSplits - 1)
            tempr = 0
            tempg = 0
            tempb = 0
            ' With a pixel count that is not a multiple of 256, the leftover pixels past 256 *
            ' interval are never averaged.
            For j As Integer = 0 To (interval - 1)
                tempcol = cols((i * interval) + j)
                tempr += tempcol.R
                tempg += tempcol.G
                tempb += tempcol.B
            Next
            'Set the final color pixel
            ret(i) = Color.FromArgb(tempr / interval, tempg / interval, tempb / interval)
        Next
        Return ret
    End Function
    'Helper: sort big block of color into ranges inside it
    Private Sub MedianCut_Sort(ByVal arr() As Color, ByVal start As Integer, ByVal length As Integer)
        'Init w/ a start value
        Dim rmin As Byte = 255
        Dim gmin As Byte = 255
        Dim bmin As Byte = 255
        Dim rmax As Byte = 0
        Dim gmax As Byte = 0
        Dim bmax As Byte = 0
        For i As Integer = start To (start + length - 1)
            If arr(i).R > rmax Then rmax = arr(i).R
            If arr(i).R < rmin Then rmin = arr(i).R
            If arr(i).G > gmax Then gmax = arr(i).G
            If arr(i).G < gmin Then gmin = arr(i).G
            If arr(i).B > bmax Then bmax = arr(i).B
            If arr(i).B < bmin Then bmin = arr(i).B
        Next
        'Decide which channel to split on
        Dim curMaxDelta As Byte = rmax - rmin
        Dim whichChannel As Byte = 0
        ' Strict comparisons mean ties keep the earlier channel, so red is preferred, then green.
        If (gmax - gmin) > curMaxDelta Then curMaxDelta = gmax - gmin : whichChannel = 1
        If (bmax - bmin) > curMaxDelta Then curMaxDelta = bmax - bmin : whichChannel = 2
        'Sort only in split range
        Dim cmp As New MedianCutColorComparer
        cmp.WhichChannel = whichChannel
        ' Only this group's slice is sorted, so the groups formed by earlier passes stay separate.
        Array.Sort(arr, start, length, cmp)
    End Sub
    'Helper: comparer class to pass into median cut algorithm
    Private Class MedianCutColorComparer
        Implements IComparer(Of Color)
        Public WhichChannel As Byte
        Public Function Compare(ByVal x As System.Drawing.Color, ByVal y As System.Drawing.Color) As Integer Implements System.Collections.Generic.IComparer(Of System.Drawing.Color).Compare
            Select Case WhichChannel
                Case 0
                    Return x.R.CompareTo(y.R)
                Case 1
                    Return x.G.CompareTo(y.G)
                Case 2
                    Return x.B.CompareTo(y.B)
                Case Else
                    Throw New Exception("MedianCutColorComparer.Compare: Bad channel number")
            End Select
        End Function
    End Class

#End Region

#Region "Palette color matching"

    'Pretty simple, finds the closest matching color index in the given palette
    Private Function FindClosestPaletteColor(ByVal col As Textures.PreciseColor, ByVal pal() As Textures.PreciseColor) As Integer
        ' Channels in 0..1 give a squared distance of at most 3, so the first entry always beats
        ' 9999. Ties keep the lower index.
        Dim closestDist As Single = 9999
        Dim closestIndex As Integer = 0
        Dim thisDist As Single
        For i As Integer = 0 To pal.GetUpperBound(0)
            thisDist = ((pal(i).R - col.R) ^ 2) + ((pal(i).G - col.G) ^ 2) + ((pal(i).B - col.B) ^ 2)
            If thisDist < closestDist Then
                closestDist = thisDist
                closestIndex = i
            End If
        Next
        Return closestIndex
    End Function


#End Region

#Region "Palettization (color quantization) - Floyd-Steinberg"

    Public Function PalettizeBitmap(ByVal bmp As Bitmap, ByVal pal() As Color, Optional ByVal noMaskDither As Boolean = False) As Bitmap
        'Preprocess
        Dim w As Integer = bmp.Width
        Dim h As Integer = bmp.Height
        Dim curArr(w - 1, h - 1) As Textures.PreciseColor
        Dim fp As New FastPixel(bmp)
        fp.Lock()
        For j As Integer = 0 To (h - 1)
            For i As Integer = 0 To (w - 1)
                curArr(i, j) = fp.GetPixel(i, j)
            Next
        Next
        'For efficiency
        Dim pal2(pal.GetUpperBound(0)) As Textures.PreciseColor
        For i As Integer = 0 To pal.GetUpperBound(0)
            pal2(i) = pal(i)
        Next
        'This is for SPEED. 16x16x16 array of indexes, based on top 4 bits of each R, G, and B
        Dim fastPal(15, 15, 15) As Byte
        For z As Integer = 0 To 15
            For y As Integer = 0 To 15
                For x As Integer = 0 To 15
                    fastPal(x, y, z) = FindClosestPaletteColor(Color.FromArgb(x << 4, y << 4, z << 4), pal2)
                Next
            Next
        Next
        'Palettize
        Dim retArr((w * h) - 1) As Byte
        Dim curCol, candidateCol, errorCol As Textures.PreciseColor
        Dim palIndex As Integer
        Dim directionIsForth As Boolean
        Dim dirXStep As Integer
        Dim dirXStart, dirXEnd As Integer
        For y As Integer = 0 To (h - 1)
            'Serpentine scan: alternate direction on every row
            directionIsForth = ((y And 1) = 0)
            dirXStep = If(directionIsForth, 1, -1)
            dirXStart = If(directionIsForth, 0, (w - 1))
            dirXEnd = If(directionIsForth, (w - 1), 0)
            For x As Integer = dirXStart To dirXEnd Step dirXStep
                curCol = curArr(x, y)
                'noMaskDither check
                If noMaskDither Then curCol.A = (fp.GetPixel(x, y).A / 255)
                'Find closest color
                If curCol.A < 0.5 Then
                    palIndex = 0
                Else
                    ' fastPal is indexed by channel * 15, so channels are expected in 0..1, the
                    ' range FSClip keeps them in. For example, R = 0.6 gives bucket 9, whose
                    ' representative red is 144.
                    palIndex = fastPal(curCol.R * 15, curCol.G * 15, curCol.B * 15)
                End If
                retArr(CInt(x + y * w)) = palIndex
                'And do the error-correction
                candidateCol = pal2(palIndex)
                'This code is to prevent weird artifacting in images with transparency, DO NOT MODIFY
                curArr(x, y) = candidateCol
                errorCol = curCol - candidateCol
                If curCol.A < 0.5 Then
                    errorCol.R = 0
                    errorCol.G = 0
                    errorCol.B = 0
                End If
                If directionIsForth Then
                    'Right
                    If x < (w - 1) Then curArr(x + 1, y) = FSClip(curArr(x + 1, y) + (errorCol * (7 / 16)))
                    'Down-left
                    If (x > 0) And (y < (h - 1)) Then curArr(x - 1, y + 1) = FSClip(curArr(x - 1, y + 1) + (errorCol * (3 / 16)))
                    'Down-right
                    If (x < (w - 1)) And (y < (h - 1)) Then curArr(x + 1, y + 1) = FSClip(curArr(x + 1, y + 1) + (errorCol * (1 / 16)))
                Else
                    'Left
                    If (x > 0) Then curArr(x - 1, y) = FSClip(curArr(x - 1, y) + (errorCol * (7 / 16)))
                    'Down-right
                    If (x < (w - 1)) And (y < (h - 1)) Then curArr(x + 1, y + 1) = FSClip(curArr(x + 1, y + 1) + (errorCol * (3 / 16)))
                    'Down-left
                    If (x > 0) And (y < (h - 1)) Then curArr(x - 1, y + 1) = FSClip(curArr(x - 1, y + 1) + (errorCol * (1 / 16)))
                End If
                'Down
                If y < (h - 1) Then curArr(x, y + 1) = FSClip(curArr(x, y + 1) + (errorCol * (5 / 16)))
            Next
        Next
        fp.Unlock(False)
        Return Textures.MakeIndexedBitmap(retArr, w, h, pal)
    End Function

    'Helper...clip so input can map to a single color
    Private Function FSClip(ByVal col As Textures.PreciseColor) As Textures.PreciseColor
        ' Clamping keeps diffused error from pushing channels outside 0..1, which would index
        ' outside fastPal.
        col.R = Math.Max(0.0F, Math.Min(1.0F, col.R))
        col.G = Math.Max(0.0F, Math.Min(1.0F, col.G))
        col.B = Math.Max(0.0F, Math.Min(1.0F, col.B))
        Return col
    End Function

#End Region

#Region "Palettization (color quantization) - Outsourcing job to bright.exe with power of pids"

    'Helper: converts image that has zero alpha to pink
    Private Function AlphaToPink(ByVal bmp As Bitmap) As Bitmap
        Dim ret As New Bitmap(bmp.Width, bmp.Height, PixelFormat.Format24bppRgb)
        Dim inFP As New FastPixel(bmp)
        Dim outFP As New FastPixel(ret)
        Dim pink As Color = Color.FromArgb(255, 0, 255)
        ' An opaque pixel that is exactly magenta is nudged to blue 254, so after this pass only
        ' masked pixels are pure magenta, the key used with -pinkmask.
        Dim nearPink As Color = Color.FromArgb(255, 0, 254)
        inFP.Lock()
        outFP.Lock()
        For j As Integer = 0 To (bmp.Height - 1)
            For i As Integer = 0 To (bmp.Width - 1)
                Dim col As Color = inFP.GetPixel(i, j)
                If col = pink Then
                    outFP.SetPixel(i, j, nearPink)
                ElseIf col.A < 128 Then
                    outFP.SetPixel(i, j, pink)
                Else
                    outFP.SetPixel(i, j, col)
                End If
            Next
        Next
        inFP.Unlock(False)
        outFP.Unlock(True)
        Return ret
    End Function

    Public Sub PalettizeBitmapsBright(ByVal bmps As List(Of Bitmap), ByVal masked As Boolean, Optional ByVal palette() As Color = Nothing, Optional ByVal dither As Boolean = False)
        'Save mips to file
        If Not palette Is Nothing Then
            Dim paletteBmp As New Bitmap(1, 1, Imaging.PixelFormat.Format8bppIndexed)
            Dim pal As Imaging.ColorPalette = paletteBmp.Palette
            Dim c As Color
            ' palette must have at least as many entries as the 8-bit bitmap's palette, normally
            ' 256. Each stored entry has red and blue exchanged.
            For i As Integer = 0 To pal.Entries.GetUpperBound(0)
                c = palette(i)
                pal.Entries(i) = Color.FromArgb(c.B, c.G, c.R)
            Next
            paletteBmp.Palette = pal
            paletteBmp.Save(Utils.InMyDir(IO.Path.Combine("Bright", "_pal.bmp")), Imaging.ImageFormat.Bmp)
        End If
        ' The list entries are replaced in place with 24-bit magenta-keyed copies.
        If masked Then
            For i As Integer = 0 To (bmps.Count - 1)
                bmps(i) = AlphaToPink(bmps(i))
            Next
        End If
        For i As Integer = 0 To (bmps.Count - 1)
            Save24bitBmp(bmps(i), Utils.InMyDir("Bright\_mip" & i & ".bmp"))
        Next
        'Run bright
        Dim range As Integer = If(palette Is Nothing, 1, bmps.Count)
        For i As Integer = 0 To (range - 1)
            Dim psi As New ProcessStartInfo(Utils.InMyDir("Bright\bright.exe"))
            psi.WorkingDirectory = Utils.InMyDir("Bright")
            psi.UseShellExecute = False
            psi.CreateNoWindow = True
            psi.Arguments = " -o -bmp"
            If dither Then psi.Arguments &= " -dither 80"
            If masked Then psi.Arguments &= " -pinkmask"
            If Not palette Is Nothing Then
                psi.Arguments &= " -palette _pal.bmp -8"
            Else
                psi.Arguments &= " -common"
            End If
            If Not palette Is Nothing Then
                psi.Arguments &= " _mip" & i & ".bmp _out_mip" & i & ".bmp"
            Else
                psi.Arguments &= " _mip*.bmp _out"
            End If
            Dim myProcess As Process = Process.Start(psi)
            myProcess.WaitForExit()
            ' Only exit code 1 counts as success. If this throws, the temporary files in the
            ' Bright folder are not deleted.
            If myProcess.ExitCode <> 1 Then Throw New Exception("BRIGHT crashed with exit code: " & myProcess.ExitCode)
        Next
        'Import data
        For i As Integer = 0 To (bmps.Count - 1)
            ' Each bitmap in the list is replaced by the 8-bit result read back from the tool's
            ' output file.
            bmps(i) = Load8bitBmp(Utils.InMyDir("Bright\_out_mip" & i & ".bmp"))
            System.IO.File.Delete(Utils.InMyDir("Bright\_mip" & i & ".bmp"))
            System.IO.File.Delete(Utils.InMyDir("Bright\_out_mip" & i & ".bmp"))
        Next
        If Not palette Is Nothing Then System.IO.File.Delete(Utils.InMyDir("Bright\_pal.bmp"))
    End Sub

    'Save a 24-bit BMP...raw
    Private Sub Save24bitBmp(ByVal bmp As Bitmap, ByVal file As String)
        ' This writes a 14-byte file header plus a 40-byte info header, so pixel data starts at
        ' offset 54.
        Dim bw As New System.IO.BinaryWriter(New System.IO.FileStream(file, IO.FileMode.Create))
        bw.Write(CByte(&H42))
        bw.Write(CByte(&H4D))
        bw.Write((bmp.Height * ((bmp.Width * 3) + (bmp.Width Mod 4))) + 54)
        bw.Write(CInt(0))
        bw.Write(CInt(54))
        bw.Write(CInt(40))
        bw.Write(bmp.Width)
        bw.Write(bmp.Height)
        bw.Write(CUShort(1))
        bw.Write(CUShort(24))
        bw.Write(CInt(0))
        bw.Write(CInt(0))
        bw.Write(CInt(0))
        bw.Write(CInt(0))
        bw.Write(CInt(0))
        bw.Write(CInt(0))
        Dim fp As New FastPixel(bmp)
        fp.Lock()
        ' BMP rows are stored bottom-up, so the source row is read from the bottom.
        For j As Integer = 0 To (bmp.Height - 1)
            For i As Integer = 0 To (bmp.Width - 1)
                Dim col As Color = fp.GetPixel(i, bmp.Height - 1 - j)
                bw.Write(col.B)
                bw.Write(col.G)
                bw.Write(col.R)
            Next
            ' Rows of 3-byte pixels need width Mod 4 pad bytes to reach a 4-byte boundary. For
            ' example, width 5 gives 15 bytes plus 1 pad.
            bw.Write(New Byte((bmp.Width Mod 4) - 1) {})
        Next
        fp.Unlock(False)
        bw.Close()
    End Sub

    'Load an 8-bit BMP...raw
    Private Function Load8bitBmp(ByVal file As String) As Bitmap
        Dim br As New System.IO.BinaryReader(New System.IO.FileStream(file, IO.FileMode.Open))
        Dim sig As UInt16 = br.ReadUInt16
        ' 19778 is the "BM" signature read as a little-endian UInt16, matching what Save24bitBmp
        ' writes.
        If sig <> 19778 Then Throw New Exception("Not a bitmap")
        br.ReadInt32() 'ignore file byte count
        br.ReadUInt16() 'two UInt16...
        br.ReadUInt16() '...both empty
        Dim dataStartAddr As Integer = br.ReadInt32
        Dim headerSize As Integer = br.ReadInt32
        If headerSize <> 40 Then Throw New Exception("Bad image header size")
        Dim width As Integer = br.ReadInt32
        Dim height As Integer = br.ReadInt32
        br.ReadUInt16() 'unused var (number of color planes)
        Dim bitsPerPixel As UInt16 = br.ReadUInt16
        If bitsPerPixel <> 8 Then Throw New Exception("Bad bits per pixel value")
        Dim compression As Integer = br.ReadInt32
        If compression <> 0 Then Throw New Exception("Compression isn't supported")
        br.ReadInt32() 'rawImgSize...not needed
        br.ReadInt32() 'ignore hres var
        br.ReadInt32() 'ignore vres var
        Dim numColors As Integer = br.ReadInt32
        ' In BMP, a colour count of 0 means the full 256 entries for 8 bits per pixel.
        If numColors = 0 Then numColors = 256
        br.ReadInt32() 'ignore numImportantColors var
        Dim pal(numColors - 1) As Color
        Dim b, g, r As Byte
        For i As Integer = 0 To (numColors - 1)
            b = br.ReadByte
            g = br.ReadByte
            r = br.ReadByte
            br.ReadByte() 'ignore reserved byte
            pal(i) = Color.FromArgb(r, g, b)
        Next
        br.BaseStream.Position = dataStartAddr
        'Read in image
        Dim pxls((width * height) - 1) As Byte
        For j As Integer = 0 To (height - 1)
            For i As Integer = 0 To (width - 1)
                ' Rows are stored bottom-up, so each one is placed from the bottom of pxls.
                pxls(i + ((height - 1 - j) * width)) = br.ReadByte
            Next
            'Skip row padding up to the next 4-byte boundary
            br.BaseStream.Position += (4 - (width Mod 4)) Mod 4
        Next
        br.Close()
        Return Textures.MakeIndexedBitmap(pxls, width, height, pal)
    End Function


#End Region

End Module
