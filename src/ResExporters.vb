Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports UPLib.PackageClasses

Public Module ResExporters

#Region "Texture Exporter"
    ' Inputs:
    '   obj: export object.
    ' Outputs:
    '   Bitmap: bitmap (can be used to save image to disk).
    Public Function GetTexture(ByVal obj As ExportTableItem) As Bitmap
        Dim NewImage As Bitmap
        Dim R As UnBinaryReader

        Dim StrideBuffer() As Byte      ' Temp storage for bit data before entry into Bitmap object
        Dim NewPalette As ColorPalette
        Dim StrideSize As Integer

        Dim RawBuf() As Byte            ' Raw data of texture
        Dim Pkg As Package = obj.Pkg
        Dim Properties As Properties    ' object that stores properties

        Dim Compressed As Boolean
        Dim Width As Integer
        Dim Height As Integer
        Dim Format As Integer
        Dim PaletteIndex As Integer
        Dim Count As Integer
        Dim NewRect As Rectangle
        Dim ImageBD As BitmapData
        Dim PalTable() As Color
        Dim y As Integer
        Dim x As Integer

        obj.Data.Position = 0
        obj.SkipStack()
        Properties = obj.GetProperties()
        ' Get information from object properties
        PaletteIndex = Properties.GetInt("Palette", 0)
        ' Any Format other than 0 is refused here, before any pixel data is read, so only 8-bit
        ' palettized textures reach the code below.
        Format = Properties.GetInt("Format", 0)

        Compressed = (Format <> 0)
        If Compressed Then Throw New Exception("Only P8 textures are supported.")

        R = obj.Data.R

        ' Binary layout read here: one byte, an Int32 only in packages of version 63 or later, a
        ' compact byte count, that many raw pixel bytes, then width and height as Int32. Only this
        ' first block of pixels is read, and anything after height is left unread.
        R.ReadByte()                             ' 0x00
        If Pkg.PackageVersion >= 63 Then R.ReadInt32() ' 0x01
        Count = R.ReadCompact()
        RawBuf = R.ReadBytes(Count)                          ' [...]
        Width = R.ReadInt32()                           ' .. width
        Height = R.ReadInt32()                          ' .. height

        ' Read palette
        PalTable = Textures.GetPalette(Pkg.ExportTable(PaletteIndex - 1))
        ' The Palette property holds a 1-based reference into the export table, hence PaletteIndex
        ' - 1 above. An 8bpp bitmap palette has 256 entries, so PalTable must not be longer than
        ' that.
        NewImage = New Bitmap(Width, Height, PixelFormat.Format8bppIndexed)

        ' Image.Palette hands back a copy, so the entries are filled in this copy and it is
        ' assigned back afterwards. Editing NewImage.Palette.Entries directly would not reach the
        ' bitmap.
        NewPalette = NewImage.Palette

        ' Set palette
        For x = 0 To PalTable.GetUpperBound(0)
            NewPalette.Entries(x) = PalTable(x)
        Next

        NewImage.Palette = NewPalette

        NewRect = New Rectangle(0, 0, Width, Height)

        ' LockBits exposes the pixel memory for writing and must be paired with the UnlockBits
        ' call below before the bitmap is returned.
        ImageBD = NewImage.LockBits(NewRect, ImageLockMode.ReadWrite, PixelFormat.Format8bppIndexed)

        ' GDI+ pads each bitmap row to a multiple of 4 bytes, so Stride can exceed Width, and rows
        ' are copied one by one into a buffer of Height * Stride bytes. Example: Width 10 gives
        ' Stride 12, so source byte 10*y+x goes to 12*y+x and bytes 10 and 11 of each row stay 0.
        StrideSize = ImageBD.Height * ImageBD.Stride
        ReDim StrideBuffer(0 To StrideSize - 1)

        For y = 0 To Height - 1
            For x = 0 To Width - 1
                ' RawBuf is read as tightly packed rows, one byte per pixel. A Count below Width *
                ' Height makes this index run past the end of RawBuf.
                StrideBuffer(ImageBD.Stride * y + x) = RawBuf(Width * y + x)
            Next x
        Next y

        ' From buffer to bitmap
        Marshal.Copy(StrideBuffer, 0, ImageBD.Scan0, StrideSize)

        NewImage.UnlockBits(ImageBD)

        Return NewImage
    End Function
#End Region

#Region "Sound Exporter"

    ''' <summary>
    ''' Returns the bytes of the audio data stored inside the object without decoding or checking
    ''' them.
    ''' </summary>
    Public Function GetSound(ByVal obj As ExportTableItem) As Byte()
        Dim Pkg As Package

        Pkg = obj.Pkg
        Dim R As UnBinaryReader = obj.Data.R

        Dim Count As Integer

        ' The position reset, stack skip and property read move the shared reader R to the start
        ' of the sound payload. The property values themselves are not used.
        obj.Data.Position = 0
        obj.SkipStack()
        obj.GetProperties()

        ' Audio file data begins
        R.ReadCompact()                           ' 0xFF cmp : length of sound data in bytes (incl. header)
        If Pkg.PackageVersion >= 63 Then R.ReadInt32()   ' 0x?? new version data
        ' Only packages with both version 127 and licensee mode 34 carry one more Int32 before the
        ' byte count.
        If Pkg.PackageVersion = 127 And Pkg.LicenseeMode = 34 Then R.ReadInt32()

        ' This second compact value, not the first one, is the number of bytes returned.
        Count = R.ReadCompact()

        ' Audio file data contained in the next "Count" bytes
        Return R.ReadBytes(Count)
    End Function
#End Region

#Region "Text Buffer Exporter"
    ' Inputs:
    '   obj: export object.
    ' Outputs:
    '   String 
    Public Function GetTextBuffer(ByVal obj As ExportTableItem) As String
        Dim Length As Integer

        ' The properties are read only to move past them. After that, 8 bytes are skipped without
        ' reading, and a compact length precedes the text.
        obj.Data.Position = 0
        obj.SkipStack()
        obj.GetProperties()
        obj.Data.Position += 8
        ' The compact length is passed on to ReadFixedZString, which reads the text itself.
        Length = obj.Data.R.ReadCompact()
        Return obj.Data.R.ReadFixedZString(Length)
    End Function
#End Region

#Region "Class Script Exporter"
    ' Inputs:
    '   obj: export object.
    ' Outputs:
    '   String
    Public Function GetClassScript(ByVal obj As ExportTableItem) As String
        Dim TextBufferNum As Integer
        Dim R As UnBinaryReader
        Dim Pkg As Package
        Dim CN As String
        Dim TextBufferExp As ExportTableItem

        ' Unlike the other exporters, properties are not read here. After the stack, two compact
        ' indexes are skipped and the third is taken as the reference to the object holding the
        ' source text.
        obj.Data.Position = 0
        obj.SkipStack()
        R = obj.Data.R
        R.ReadCompact()                ' ClassIndex
        R.ReadCompact()                ' ParentClass
        TextBufferNum = R.ReadCompact()

        Pkg = obj.Pkg

        ' The referenced object's class must be TextBuffer, checked through Utils.Assert, and the
        ' 1-based reference minus 1 then selects its export entry. GetTextBuffer resets that
        ' entry's own data stream, so where R stands here does not matter.
        CN = Pkg.GetObjectClassName(TextBufferNum)
        Utils.Assert(Utils.StrEq(CN, "TextBuffer"), "Not a TextBuffer")
        TextBufferExp = Pkg.ExportTable(TextBufferNum - 1)

        Return GetTextBuffer(TextBufferExp)
    End Function
#End Region

#Region "3D Mesh Exporter"

    ''' <summary>
    ''' Reads a vertex mesh, keeping only the packed vertex array, the triangle list and the two
    ''' counts at the end. Materials, frames, tags, animations and sequences are stepped over,
    ''' either by fixed sizes or by parsing their variable-length records.
    ''' </summary>
    Public Function GetMesh(ByVal obj As ExportTableItem) As Mesh
        Dim Pkg As Package

        Dim Buff As BinaryBuffer
        Dim R As UnBinaryReader

        Dim i As Integer
        Dim j As Integer
        Dim VertCount As Integer
        Dim FaceCount As Integer
        Dim MaterialCount As Integer
        Dim VertStartCount As Integer
        Dim VertCount2 As Integer
        Dim FramesCount As Integer
        Dim TagsCount As Integer
        Dim AnimCount As Integer
        Dim SeqCount As Integer

        Dim Result As Mesh

        Dim GSize As Integer
        Dim HasNewGroupingData As Boolean

        Pkg = obj.Pkg
        Buff = obj.Data
        R = Buff.R

        Result = New Mesh

        ' Packages newer than version 61 add 4 bytes to each bounding block (GSize 16 instead of
        ' 12) and extra 4-byte fields in several places further on, and every later offset depends
        ' on this flag.
        HasNewGroupingData = (Pkg.PackageVersion > 61)
        If HasNewGroupingData Then
            GSize = 16
        Else
            GSize = 12
        End If

        obj.Data.Position = 0
        obj.SkipStack()
        obj.GetProperties()
        Buff.Position += 25        ' lods (byte = 1), scale(float x 3), scale origin (float x 3),
        ' rot origin (int x 3), frame count (int), anim seq count (int)
        Buff.Position += GSize    ' bounding box (float x 6), radius (float x 1), mesh origin (float x 3)

        If HasNewGroupingData Then
            Buff.Position += 4    ' Unknown new value
        End If

        ' read in the verts array, load it into a structure which will be returned.

        VertCount = R.ReadCompact()
        ' VertData keeps each vertex as the raw Int32 read from the file, not unpacked into
        ' coordinates. A VertCount of 0 gives an empty array.
        Result.VertData = New Integer(0 To VertCount - 1) {}
        For i = 0 To VertCount - 1
            Result.VertData(i) = R.ReadInt32()
        Next

        If HasNewGroupingData Then
            R.ReadInt32()         ' new unknown value
        End If

        ' Triangles
        FaceCount = R.ReadCompact()
        ' save faces 

        ReDim Result.Tris(0 To FaceCount - 1)

        ' Each triangle record is 20 bytes: three UInt16 vertex numbers, a U and a V byte for each
        ' corner, then an Int32 for flags and an Int32 for the texture index, read in that order.
        For i = 0 To FaceCount - 1
            Result.Tris(i).Vert1Num = R.ReadUInt16()
            Result.Tris(i).Vert2Num = R.ReadUInt16()
            Result.Tris(i).Vert3Num = R.ReadUInt16()

            Result.Tris(i).Vert1U = R.ReadByte()
            Result.Tris(i).Vert1V = R.ReadByte()

            Result.Tris(i).Vert2U = R.ReadByte()
            Result.Tris(i).Vert2V = R.ReadByte()

            Result.Tris(i).Vert3U = R.ReadByte()
            Result.Tris(i).Vert3V = R.ReadByte()

            Result.Tris(i).Flags = R.ReadInt32()
            Result.Tris(i).TextureIndex = R.ReadInt32()
        Next

        ' Materials
        MaterialCount = R.ReadCompact()
        ' Material records vary in length: two compact indexes and two Int32 values, then a count
        ' of Int32 and compact pairs, then a Single. Each record therefore has to be parsed rather
        ' than skipped by a fixed size.
        For i = 0 To MaterialCount - 1
            R.ReadCompact()
            R.ReadCompact()             ' name
            R.ReadInt32()     ' flags
            R.ReadInt32()     ' polyflags
            VertStartCount = R.ReadCompact() ' data? need to analyze this one
            For j = 0 To VertStartCount - 1
                R.ReadInt32()           ' [unknown]
                R.ReadCompact()             ' unknown
            Next
            R.ReadSingle()
        Next

        If HasNewGroupingData Then
            R.ReadInt32()         ' new unknown value
        End If

        ' Each of these VertCount2 entries is skipped as 8 bytes.
        VertCount2 = R.ReadCompact()
        Buff.Position += 8 * VertCount2

        ' Animation Sequence
        Buff.Position += 25        ' same as first
        Buff.Position += GSize    ' bounding box (float x 6), radius (float x 1), mesh origin (float x 3)
        If HasNewGroupingData Then
            Buff.Position += 4    ' Unknown new value
        End If

        ' Animation Frames
        FramesCount = R.ReadCompact()
        ' Frames are skipped at 4 bytes each, tag names as single compact indexes, animations at
        ' 25 bytes each and sequences at GSize bytes each.
        Buff.Position += 4 * FramesCount

        TagsCount = R.ReadCompact()
        For i = 0 To TagsCount - 1
            R.ReadCompact()       ' name
        Next

        AnimCount = R.ReadCompact()
        Buff.Position += 25 * AnimCount

        SeqCount = R.ReadCompact()
        Buff.Position += GSize * SeqCount

        ' verts, skip them for now
        Result.NumVerts = R.ReadInt32()
        ' The two Int32 values after the sequences give vertices per frame and the frame count.
        ' Mesh.Save writes NumVerts * 4 as the per-frame size next to all of VertData.
        Result.NumFrames = R.ReadInt32()
        Return Result
    End Function
#End Region

#Region "Lod Mesh Exporter"

    ''' <summary>
    ''' Reads the same leading blocks as GetMesh, then the section that follows, and rebuilds
    ''' VertData and Tris from it. Vertices are reordered frame by frame, and wedge-based faces are
    ''' turned into MeshTriangle records carrying vertex numbers, UVs, flags and texture index.
    ''' </summary>
    Public Function GetLodMesh(ByVal obj As ExportTableItem) As Mesh
        Dim Pkg As Package

        ' ULods Mesh
        Dim ModelVertCount As Integer
        Dim SpecialVertCount As Integer

        Dim Buff As BinaryBuffer
        Dim R As UnBinaryReader

        Dim i As Integer
        Dim j As Integer
        Dim VertCount As Integer
        Dim FaceCount As Integer
        Dim MaterialCount As Integer
        Dim VertStartCount As Integer
        Dim VertCount2 As Integer
        Dim FramesCount As Integer
        Dim TagsCount As Integer
        Dim AnimCount As Integer
        Dim SeqCount As Integer

        Dim WedgeCount1 As Integer
        Dim FaceCount1 As Integer
        Dim MaterialCount1 As Integer
        Dim DataUnknown1 As Integer  ' Count float
        Dim DataUnknown2 As Integer  ' Count word
        Dim DataUnknown3 As Integer  ' Count word
        Dim DataUnknown4 As Integer  ' Count word

        Dim FaceLods() As LodMeshFace
        Dim LodWedges() As LodMeshWedge
        Dim LodMaterials() As LodMeshMaterial

        Dim Faces() As LodMeshFace

        Dim Result As Mesh

        Dim GSize As Integer
        Dim HasNewGroupingData As Boolean

        Pkg = obj.Pkg
        Buff = obj.Data
        R = Buff.R

        Result = New Mesh

        HasNewGroupingData = (Pkg.PackageVersion > 61)
        If HasNewGroupingData Then
            GSize = 16
        Else
            GSize = 12
        End If

        obj.Data.Position = 0
        obj.SkipStack()
        obj.GetProperties()
        Buff.Position += 25        ' lods (byte = 1), scale(float x 3), scale origin (float x 3),
        ' rot origin (int x 3), frame count (int), anim seq count (int)
        Buff.Position += GSize      ' bounding box (float x 6), radius (float x 1), mesh origin (float x 3)

        If HasNewGroupingData Then
            Buff.Position += 4    ' Unknown new value
        End If

        ' read in the verts array, load it into a structure which will be returned.

        VertCount = R.ReadCompact()
        Result.VertData = New Integer(0 To VertCount - 1) {}
        For i = 0 To VertCount - 1
            Result.VertData(i) = R.ReadInt32()
        Next

        If HasNewGroupingData Then
            R.ReadInt32()  ' new unknown value
        End If

        ' Triangles
        FaceCount = R.ReadCompact()
        ' save faces 

        ReDim Result.Tris(0 To FaceCount - 1)

        For i = 0 To FaceCount - 1
            Result.Tris(i).Vert1Num = R.ReadUInt16()
            Result.Tris(i).Vert2Num = R.ReadUInt16()
            Result.Tris(i).Vert3Num = R.ReadUInt16()

            Result.Tris(i).Vert1U = R.ReadByte()
            Result.Tris(i).Vert1V = R.ReadByte()

            Result.Tris(i).Vert2U = R.ReadByte()
            Result.Tris(i).Vert2V = R.ReadByte()

            Result.Tris(i).Vert3U = R.ReadByte()
            Result.Tris(i).Vert3V = R.ReadByte()

            Result.Tris(i).Flags = R.ReadInt32()
            Result.Tris(i).TextureIndex = R.ReadInt32()
        Next

        ' Materials
        MaterialCount = R.ReadCompact()
        For i = 0 To MaterialCount - 1
            R.ReadCompact()
            R.ReadCompact()             ' name
            R.ReadInt32()     ' flags
            R.ReadInt32()     ' polyflags
            VertStartCount = R.ReadCompact()
            For j = 0 To VertStartCount - 1
                R.ReadInt32()           ' unknown
                R.ReadCompact()             ' unknown
            Next
            R.ReadSingle()
        Next

        If HasNewGroupingData Then
            R.ReadInt32()    ' new unknown value
        End If

        VertCount2 = R.ReadCompact()
        Buff.Position += 8 * VertCount2

        ' Animation Sequence
        Buff.Position += 25        ' same as first
        Buff.Position += GSize      ' bounding box (float x 6), radius (float x 1), mesh origin (float x 3)
        If HasNewGroupingData Then
            Buff.Position += 4    ' Unknown new value
        End If

        ' Animation Frames
        FramesCount = R.ReadCompact()
        Buff.Position += 4 * FramesCount

        TagsCount = R.ReadCompact()
        For i = 0 To TagsCount - 1
            R.ReadCompact()      ' name
        Next

        AnimCount = R.ReadCompact()
        Buff.Position += 25 * AnimCount

        SeqCount = R.ReadCompact()
        Buff.Position += GSize * SeqCount

        ' verts, skip them for now
        Result.NumVerts = R.ReadInt32()
        Result.NumFrames = R.ReadInt32()

        ' After NumFrames, 52 bytes are skipped. Version 65 adds 4 more bytes, versions 66 and
        ' above add a compact count of 4-byte values, and older versions add nothing.
        Buff.Position += 52
        If Pkg.PackageVersion = 65 Then
            Buff.Position += 4
        ElseIf Pkg.PackageVersion >= 66 Then
            DataUnknown1 = R.ReadCompact()
            Buff.Position += 4 * DataUnknown1
        End If

        ' Two arrays of 2-byte values are skipped by their compact counts before the first face
        ' list.
        DataUnknown2 = R.ReadCompact()
        Buff.Position += 2 * DataUnknown2

        DataUnknown3 = R.ReadCompact()
        Buff.Position += 2 * DataUnknown3

        ' read faces
        FaceCount1 = R.ReadCompact()
        ReDim FaceLods(0 To FaceCount1 - 1)

        ' FaceLods records are 8 bytes: three wedge indexes and a material index, all UInt16. They
        ' can only be translated once wedges and materials, which come later in the stream, have
        ' been read.
        For i = 0 To FaceCount1 - 1
            FaceLods(i).WedgeIndex1 = R.ReadUInt16()
            FaceLods(i).WedgeIndex2 = R.ReadUInt16()
            FaceLods(i).WedgeIndex3 = R.ReadUInt16()
            FaceLods(i).MaterialIndex = R.ReadUInt16()
        Next

        DataUnknown4 = R.ReadCompact()
        Buff.Position += 2 * DataUnknown4

        ' Data
        WedgeCount1 = R.ReadCompact()
        ReDim LodWedges(0 To WedgeCount1 - 1)
        ' Each wedge binds a vertex number to one U/V pair in a 4-byte record. Faces point at
        ' wedges, not directly at vertices.
        For i = 0 To WedgeCount1 - 1
            LodWedges(i).VertexIndex = R.ReadUInt16()
            LodWedges(i).U = R.ReadByte()
            LodWedges(i).V = R.ReadByte()
        Next

        MaterialCount1 = R.ReadCompact()
        ReDim LodMaterials(0 To MaterialCount1 - 1)
        For i = 0 To MaterialCount1 - 1
            LodMaterials(i).Flags = R.ReadInt32()
            LodMaterials(i).TextureIndex = R.ReadInt32()
        Next

        ' read faces
        FaceCount = R.ReadCompact()
        ReDim Faces(0 To FaceCount - 1)
        ' The second face list uses the same 8-byte layout as FaceLods.
        For i = 0 To FaceCount - 1
            Faces(i).WedgeIndex1 = R.ReadUInt16()
            Faces(i).WedgeIndex2 = R.ReadUInt16()
            Faces(i).WedgeIndex3 = R.ReadUInt16()
            Faces(i).MaterialIndex = R.ReadUInt16()
        Next

        ' These two counts split each frame into model and special vertices. The reordering below
        ' assumes NumVerts equals their sum and VertCount equals NumVerts * NumFrames.
        ModelVertCount = R.ReadInt32()
        SpecialVertCount = R.ReadInt32()

        ' save the animation
        Dim data() As Integer
        ' The file stores the special vertices of all frames first, then the model vertices frame
        ' after frame, while data puts each frame's special vertices before its model vertices.
        ' Example: with 2 frames, 1 special and 3 model vertices, S0,S1,A0,A1,A2,B0,B1,B2 becomes
        ' S0,A0,A1,A2,S1,B0,B1,B2. For frame 1, data(5) takes VertData(1*2+1*3+0) = VertData(5).
        ReDim data(0 To VertCount - 1)
        Dim frame As Integer
        For frame = 0 To Result.NumFrames - 1
            Dim FrameStart As Integer = frame * Result.NumVerts
            For j = 0 To SpecialVertCount - 1        ' the frame's special vertices first
                data(FrameStart + j) = Result.VertData(frame * SpecialVertCount + j)
            Next
            For j = 0 To ModelVertCount - 1    ' then its model vertices
                data(FrameStart + SpecialVertCount + j) = Result.VertData(SpecialVertCount * Result.NumFrames + frame * ModelVertCount + j)
            Next
        Next

        ' data is saved

        Result.VertData = data

        ' Translate resolves a face through its three wedges for vertex numbers and UVs, and
        ' through its material index for Flags and TextureIndex. A wedge or material index outside
        ' LodWedges or LodMaterials throws.
        Dim Translate = Function(face As LodMeshFace) New MeshTriangle With { _
            .Vert1Num = LodWedges(face.WedgeIndex1).VertexIndex, _
            .Vert2Num = LodWedges(face.WedgeIndex2).VertexIndex, _
            .Vert3Num = LodWedges(face.WedgeIndex3).VertexIndex, _
            .Vert1U = LodWedges(face.WedgeIndex1).U, _
            .Vert2U = LodWedges(face.WedgeIndex2).U, _
            .Vert3U = LodWedges(face.WedgeIndex3).U, _
            .Vert1V = LodWedges(face.WedgeIndex1).V, _
            .Vert2V = LodWedges(face.WedgeIndex2).V, _
            .Vert3V = LodWedges(face.WedgeIndex3).V, _
            .Flags = LodMaterials(face.MaterialIndex).Flags, _
            .TextureIndex = LodMaterials(face.MaterialIndex).TextureIndex}

        ' Tris is rebuilt to hold both face lists: the second list at indexes 0 to FaceCount - 1,
        ' then FaceLods after it.
        ReDim Result.Tris(0 To FaceCount + FaceCount1 - 1)

        For i = 0 To FaceCount - 1
            Result.Tris(i) = Translate(Faces(i))
        Next

        Dim Tmp As MeshTriangle
        For i = 0 To FaceCount1 - 1
            Tmp = Translate(FaceLods(i))

            ' FaceLods vertex numbers are moved up by SpecialVertCount, past the special vertices
            ' that now start each frame of VertData. Faces from the second list keep their wedge
            ' vertex numbers.
            Tmp.Vert1Num += SpecialVertCount
            Tmp.Vert2Num += SpecialVertCount
            Tmp.Vert3Num += SpecialVertCount

            Result.Tris(FaceCount + i) = Tmp
        Next

        Return Result

    End Function

    ''' <summary>
    ''' Result of GetMesh and GetLodMesh. Those functions fill only NumVerts, NumFrames, VertData
    ''' and Tris, and Save writes only those.
    ''' </summary>
    Public Class Mesh
        Public Scale As Vector
        Public Origin As Vector
        Public RotOrigin As Rotator
        Public Textures As New List(Of Integer)
        Public NumVerts As Integer
        Public NumFrames As Integer
        Public VertData() As Integer
        Public Tris() As MeshTriangle

        ''' <summary>
        ''' The vertex file gets a UInt16 frame count, a UInt16 frame size of NumVerts * 4, then
        ''' every VertData value. The data file gets a UInt16 triangle count and a UInt16 vertex
        ''' count, moves 44 bytes further, then writes one record per triangle. CUShort throws
        ''' OverflowException for values above 65535.
        ''' </summary>
        Public Sub Save(ByVal anivfile As String, ByVal datafile As String)
            Dim AnivWriter As New UnBinaryWriter(New FileStream(anivfile, FileMode.Create))
            AnivWriter.Write(CUShort(NumFrames))
            AnivWriter.Write(CUShort(NumVerts * 4))

            Dim DataWriter As UnBinaryWriter
            Dim i As Integer
            Dim j As Integer

            For i = 0 To VertData.Length - 1
                AnivWriter.Write(VertData(i))
            Next
            AnivWriter.Close()

            DataWriter = New UnBinaryWriter(New FileStream(datafile, FileMode.Create))
            DataWriter.Write(CUShort(Tris.GetLength(0)))
            DataWriter.Write(CUShort(NumVerts))
            DataWriter.Seek(44, SeekOrigin.Current)

            For j = 0 To Tris.GetUpperBound(0)
                DataWriter.Write(Tris(j).Vert1Num)
                DataWriter.Write(Tris(j).Vert2Num)
                DataWriter.Write(Tris(j).Vert3Num)
                ' Each record is three vertex numbers, a translated flags byte, a zero byte, six
                ' UV bytes, the texture index as one byte and a closing zero byte.
                DataWriter.WriteByte(TranslateFlags(CType(Tris(j).Flags, EPolyFlags)))
                DataWriter.WriteByte(0)
                DataWriter.WriteByte(Tris(j).Vert1U)
                DataWriter.WriteByte(Tris(j).Vert1V)
                DataWriter.WriteByte(Tris(j).Vert2U)
                DataWriter.WriteByte(Tris(j).Vert2V)
                DataWriter.WriteByte(Tris(j).Vert3U)
                DataWriter.WriteByte(Tris(j).Vert3V)
                ' CByte throws OverflowException for a texture index outside 0 to 255.
                DataWriter.WriteByte(CByte(Tris(j).TextureIndex))
                DataWriter.WriteByte(0)
            Next
            DataWriter.Close()
        End Sub

        ''' <summary>
        ''' The first match among Invisible, Masked, Modulated, Translucent and TwoSided, checked in
        ''' that order, sets the low value, and Unlit, Flat, Environment and NoSmooth each add their
        ''' own bit on top. Example: Masked, TwoSided and Unlit give 3 Or 16 = 19, and no flags give
        ''' 0.
        ''' </summary>
        Private Function TranslateFlags(ByVal inPackage As EPolyFlags) As Byte
            Dim Result As Byte

            If (inPackage And EPolyFlags.PF_Invisible) <> 0 Then
                Result = 8
            ElseIf (inPackage And EPolyFlags.PF_Masked) <> 0 Then
                Result = 3
            ElseIf (inPackage And EPolyFlags.PF_Modulated) <> 0 Then
                Result = 4
            ElseIf (inPackage And EPolyFlags.PF_Translucent) <> 0 Then
                Result = 2
            ElseIf (inPackage And EPolyFlags.PF_TwoSided) <> 0 Then
                Result = 1
            End If

            If (inPackage And EPolyFlags.PF_Unlit) <> 0 Then Result = Result Or 16
            If (inPackage And EPolyFlags.PF_Flat) <> 0 Then Result = Result Or 32
            If (inPackage And EPolyFlags.PF_Environment) <> 0 Then Result = Result Or 64
            If (inPackage And EPolyFlags.PF_NoSmooth) <> 0 Then Result = Result Or 128

            Return Result
        End Function
    End Class

    ''' <summary>
    ''' Pairs a vertex number with a U/V coordinate. Faces in the second section reference wedges by
    ''' index.
    ''' </summary>
    Private Structure LodMeshWedge
        Dim VertexIndex As UInt16
        Dim U As Byte
        Dim V As Byte
    End Structure

    Private Structure LodMeshMaterial
        Dim Flags As Integer
        Dim TextureIndex As Integer
    End Structure

    ''' <summary>
    ''' Holds indexes into the wedge array and the material array, not vertex numbers.
    ''' </summary>
    Private Structure LodMeshFace
        Dim WedgeIndex1 As UInt16
        Dim WedgeIndex2 As UInt16
        Dim WedgeIndex3 As UInt16

        Dim MaterialIndex As UInt16
    End Structure

    ''' <summary>
    ''' Flags hold the package's poly flags as read and are reduced to a single byte only by
    ''' Mesh.Save.
    ''' </summary>
    Public Structure MeshTriangle
        Dim Vert1Num As UInt16
        Dim Vert2Num As UInt16
        Dim Vert3Num As UInt16
        Dim Vert1U As Byte
        Dim Vert1V As Byte
        Dim Vert2U As Byte
        Dim Vert2V As Byte
        Dim Vert3U As Byte
        Dim Vert3V As Byte
        Dim Flags As Integer
        Dim TextureIndex As Integer
    End Structure
#End Region

End Module
