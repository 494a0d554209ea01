''' <summary>
''' Stand-in for BRIGHT (bright.exe), the outside Windows tool that
''' TextureImporting.PalettizeBitmapsBright starts to palettize bitmaps. It takes the arguments
''' that caller gives and does the work itself:
'''   -palette FILE -8 IN OUT  each pixel of IN becomes the index of its nearest colour in FILE
'''   -common PATTERN PREFIX   one 256-colour palette made from all the files that match PATTERN;
'''                            each is written to PREFIX and its own name
'''   -pinkmask                pure magenta (255, 0, 255) becomes index 0, which no other pixel takes
'''   -dither N                Floyd-Steinberg error diffusion at N percent
'''   -o, -bmp                 overwrite, write BMP files: what it does anyway
''' Files are uncompressed BMPs, 24-bit in and 8-bit out. It exits with 1 when done and with 2
''' on failure.
''' </summary>
Module Bright
    Private Const Pink As Integer = &HFF00FF

    Function Main(ByVal args As String()) As Integer
        Try
            Dim palFile As String = Nothing, common, pinkMask As Boolean, dither As Single
            Dim names As New List(Of String)
            For i As Integer = 0 To args.Length - 1
                Select Case args(i)
                    Case "-o", "-bmp", "-8"
                    Case "-pinkmask" : pinkMask = True
                    Case "-common" : common = True
                    Case "-dither" : i += 1 : dither = CSng(args(i)) / 100
                    Case "-palette" : i += 1 : palFile = args(i)
                    Case Else : names.Add(args(i))
                End Select
            Next

            Dim inputs As New List(Of String), outputs As New List(Of String)
            If common Then
                ' No shell runs, so the wildcard is expanded here.
                For Each f As String In Directory.GetFiles(".", names(0))
                    inputs.Add(Path.GetFileName(f))
                    outputs.Add(names(1) & Path.GetFileName(f))
                Next
            Else
                inputs.Add(names(0))
                outputs.Add(names(1))
            End If

            Dim images As New List(Of Integer(,))
            For Each f As String In inputs
                images.Add(Read24(f))
            Next
            Dim pal() As Integer = If(palFile Is Nothing, MakePalette(images, pinkMask), ReadPalette(palFile))
            For k As Integer = 0 To images.Count - 1
                Write8(outputs(k), Palettize(images(k), pal, pinkMask, dither), pal)
            Next
            Return 1
        Catch ex As Exception
            Console.Error.WriteLine("bright: " & ex.Message)
            Return 2
        End Try
    End Function

    ''' <summary>
    ''' Pixels as &amp;HRRGGBB, indexed (x, y) from the top left.
    ''' </summary>
    Private Function Read24(ByVal file As String) As Integer(,)
        Dim data() As Byte = IO.File.ReadAllBytes(file)
        If BitConverter.ToUInt16(data, 28) <> 24 Then Throw New Exception(file & " is not a 24-bit bitmap")
        Dim start As Integer = BitConverter.ToInt32(data, 10)
        Dim w As Integer = BitConverter.ToInt32(data, 18), h As Integer = BitConverter.ToInt32(data, 22)
        Dim stride As Integer = (w * 3 + 3) And Not 3
        Dim img(w - 1, h - 1) As Integer
        For y As Integer = 0 To h - 1
            For x As Integer = 0 To w - 1
                ' Rows are stored bottom-up. The last row's padding may be missing, and is not read.
                Dim p As Integer = start + (h - 1 - y) * stride + x * 3
                img(x, y) = (CInt(data(p + 2)) << 16) Or (CInt(data(p + 1)) << 8) Or data(p)
            Next
        Next
        Return img
    End Function

    ''' <summary>
    ''' The caller exchanges red and blue in each entry of its 8-bit palette bitmap, so each
    ''' 4-byte entry holds red, green, blue in that order.
    ''' </summary>
    Private Function ReadPalette(ByVal file As String) As Integer()
        Dim data() As Byte = IO.File.ReadAllBytes(file)
        Dim table As Integer = 14 + BitConverter.ToInt32(data, 14)
        Dim count As Integer = BitConverter.ToInt32(data, 46)
        If count = 0 Then count = 256
        Dim pal(255) As Integer
        For i As Integer = 0 To Math.Min(count, 256) - 1
            Dim q As Integer = table + i * 4
            pal(i) = (CInt(data(q)) << 16) Or (CInt(data(q + 1)) << 8) Or data(q + 2)
        Next
        Return pal
    End Function

    ''' <summary>
    ''' Median cut over every pixel of every image: the box whose widest channel spans most is
    ''' split at its median until there are as many boxes as free entries, each entry the average
    ''' of its box. With the pink mask, entry 0 is magenta and the mask's pixels are left out.
    ''' </summary>
    Private Function MakePalette(ByVal images As List(Of Integer(,)), ByVal pinkMask As Boolean) As Integer()
        Dim all As New List(Of Integer)
        For Each img As Integer(,) In images
            For Each c As Integer In img
                If Not (pinkMask AndAlso c = Pink) Then all.Add(c)
            Next
        Next
        Dim boxes As New List(Of List(Of Integer)) From {all}
        Dim first As Integer = If(pinkMask, 1, 0)
        Do While boxes.Count < 256 - first
            Dim best As Integer = -1, bestShift As Integer, bestRange As Integer = 0
            For b As Integer = 0 To boxes.Count - 1
                For Each shift As Integer In {16, 8, 0}
                    Dim lo As Integer = 255, hi As Integer = 0
                    For Each c As Integer In boxes(b)
                        lo = Math.Min(lo, (c >> shift) And 255)
                        hi = Math.Max(hi, (c >> shift) And 255)
                    Next
                    If hi - lo > bestRange Then best = b : bestShift = shift : bestRange = hi - lo
                Next
            Next
            ' Every box holds a single colour: nothing is left to split.
            If best = -1 Then Exit Do
            Dim box As List(Of Integer) = boxes(best)
            box.Sort(Function(c1, c2) ((c1 >> bestShift) And 255).CompareTo((c2 >> bestShift) And 255))
            Dim half As Integer = box.Count \ 2
            boxes.Add(box.GetRange(half, box.Count - half))
            box.RemoveRange(half, box.Count - half)
        Loop

        Dim pal(255) As Integer
        If pinkMask Then pal(0) = Pink
        For b As Integer = 0 To boxes.Count - 1
            If boxes(b).Count = 0 Then Continue For
            Dim r As Long = 0, g As Long = 0, bl As Long = 0
            For Each c As Integer In boxes(b)
                r += (c >> 16) And 255 : g += (c >> 8) And 255 : bl += c And 255
            Next
            Dim n As Integer = boxes(b).Count
            pal(first + b) = (CInt(r \ n) << 16) Or (CInt(g \ n) << 8) Or CInt(bl \ n)
        Next
        Return pal
    End Function

    Private Function Palettize(ByVal img As Integer(,), ByVal pal() As Integer, ByVal pinkMask As Boolean, ByVal dither As Single) As Byte(,)
        Dim w As Integer = img.GetLength(0), h As Integer = img.GetLength(1)
        Dim idx(w - 1, h - 1) As Byte
        Dim carried(w - 1, h - 1, 2) As Single
        Dim first As Integer = If(pinkMask, 1, 0)
        For y As Integer = 0 To h - 1
            For x As Integer = 0 To w - 1
                If pinkMask AndAlso img(x, y) = Pink Then Continue For
                Dim want(2) As Single
                For ch As Integer = 0 To 2
                    want(ch) = ((img(x, y) >> (16 - ch * 8)) And 255) + carried(x, y, ch)
                Next
                Dim bestDist As Single = Single.MaxValue
                For i As Integer = first To 255
                    Dim d As Single = 0
                    For ch As Integer = 0 To 2
                        d += (want(ch) - ((pal(i) >> (16 - ch * 8)) And 255)) ^ 2
                    Next
                    If d < bestDist Then bestDist = d : idx(x, y) = CByte(i)
                Next
                If dither = 0 Then Continue For
                For ch As Integer = 0 To 2
                    Dim e As Single = (want(ch) - ((pal(idx(x, y)) >> (16 - ch * 8)) And 255)) * dither
                    If x + 1 < w Then carried(x + 1, y, ch) += e * 7 / 16
                    If y + 1 < h Then
                        If x > 0 Then carried(x - 1, y + 1, ch) += e * 3 / 16
                        carried(x, y + 1, ch) += e * 5 / 16
                        If x + 1 < w Then carried(x + 1, y + 1, ch) += e / 16
                    End If
                Next
            Next
        Next
        Return idx
    End Function

    ''' <summary>
    ''' An uncompressed 8-bit BMP with a 40-byte header and all 256 palette entries.
    ''' </summary>
    Private Sub Write8(ByVal file As String, ByVal idx As Byte(,), ByVal pal() As Integer)
        Dim w As Integer = idx.GetLength(0), h As Integer = idx.GetLength(1)
        Dim stride As Integer = (w + 3) And Not 3
        Using bw As New BinaryWriter(New FileStream(file, FileMode.Create))
            bw.Write(CByte(&H42)) : bw.Write(CByte(&H4D))
            bw.Write(54 + 1024 + stride * h)
            bw.Write(0)
            bw.Write(54 + 1024)
            bw.Write(40) : bw.Write(w) : bw.Write(h)
            bw.Write(CUShort(1)) : bw.Write(CUShort(8))
            bw.Write(0) : bw.Write(stride * h) : bw.Write(0) : bw.Write(0) : bw.Write(256) : bw.Write(0)
            For i As Integer = 0 To 255
                bw.Write(CByte(pal(i) And 255)) : bw.Write(CByte((pal(i) >> 8) And 255))
                bw.Write(CByte((pal(i) >> 16) And 255)) : bw.Write(CByte(0))
            Next
            For y As Integer = h - 1 To 0 Step -1
                For x As Integer = 0 To stride - 1
                    bw.Write(If(x < w, idx(x, y), CByte(0)))
                Next
            Next
        End Using
    End Sub
End Module
