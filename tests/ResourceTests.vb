' Checks that resources stored in reopened packages can be exported. It covers P8 textures turned
' into indexed bitmaps through their palette export, raw sound bytes, class script text taken from
' a TextBuffer export, and vertex and LOD meshes read by GetMesh and GetLodMesh and saved as
' animation and data files. WriteMesh builds the mesh bytes these readers expect, with fields that
' differ between versions above 61 and 61 or below.
Imports System.IO

Public Class ResourceTests
    Private Shared Function AddPalette(ByVal pkg As Package, ByVal ParamArray colors() As Color) As Integer
        Dim palRef As Integer = pkg.AddExport("Pal", "Palette")
        SetPalette(pkg.ExportTable(palRef - 1), colors)
        Return palRef
    End Function

    <Fact>
    Public Sub P8TextureBecomesIndexedBitmap()
        Dim pkg As Package = NewPackage()
        Dim tex As New Texture(pkg, 2, 2, ETextureFormat.TEXF_P8)
        ' The Palette object property refers to the palette export. Its colors are indexes 0, 1
        ' and 2.
        tex.Props.SetProp("Palette", EPropertyType.ObjectProperty, AddPalette(pkg, Color.Black, Color.Red, Color.Lime))
        ' Pixels run row by row: (0,0)=0 is black, (1,0)=1 is red and (0,1)=2 is lime.
        tex.MipMaps.Add(New MipMap With {.Width = 2, .Height = 2, .Data = {0, 1, 2, 1}})
        SetTexture(pkg.ExportTable(pkg.AddExport("Wall", "Texture") - 1), tex)
        Dim re As Package = Reopen(pkg)

        Dim bmp As Bitmap = ResExporters.GetTexture(re.ExportTable(1))

        Assert.Equal(Imaging.PixelFormat.Format8bppIndexed, bmp.PixelFormat)
        Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(1, 0).ToArgb())
        Assert.Equal(Color.Lime.ToArgb(), bmp.GetPixel(0, 1).ToArgb())
        Assert.Equal(Color.Black.ToArgb(), bmp.GetPixel(0, 0).ToArgb())

        re.ExportTable(1).GetProperties()
        ' The same texture written with Format DXT1 is refused by GetTexture.
        tex.Props.SetProp("Format", EPropertyType.ByteProperty, ETextureFormat.TEXF_DXT1)
        SetTexture(re.ExportTable(1), tex)
        Assert.Equal("Only P8 textures are supported.", Assert.Throws(Of Exception)(Function() ResExporters.GetTexture(re.ExportTable(1))).Message)
    End Sub

    <Fact>
    Public Sub SoundDataComesOutWhole()
        Dim pkg As Package = NewPackage()
        AddObject(pkg, "Beep", "Sound", Sub(w)
                                              ' Sound data: a format name, an Int32 that Save
                                              ' patches, a compact length of 4 and the bytes.
                                              ' GetSound returns only those bytes.
                                              w.WriteCompact(pkg.AddName("WAV"))
                                              w.WriteInt32(0)
                                              w.WriteCompact(4)
                                              w.Write(New Byte() {82, 73, 70, 70})
                                          End Sub)

        Assert.Equal(New Byte() {82, 73, 70, 70}, GetSound(Reopen(pkg).ExportTable(0)))
    End Sub

    <Fact>
    Public Sub ClassScriptComesFromItsTextBuffer()
        Dim pkg As Package = NewPackage()
        Dim source As String = "class Foo extends Actor;" & vbLf
        ' The TextBuffer is export 1 at index 0, which makes Foo index 1 and Bar index 2.
        Dim textRef As Integer = pkg.AddExport("ScriptText", "TextBuffer")
        ' After the class's own index (None here), its parent class and its script text.
        AddObject(pkg, "Foo", "None", Sub(w)
                                           w.WriteCompact(-3)
                                           w.WriteCompact(textRef)
                                       End Sub)
        AddObject(pkg, "Bar", "None", Sub(w)
                                           w.WriteCompact(0)
                                           ' Bar's script reference is -3, the Actor class import,
                                           ' not a TextBuffer, so GetClassScript fails.
                                           w.WriteCompact(-3)
                                       End Sub)
        With pkg.ExportTable(textRef - 1).Data.W
            .WriteCompact(pkg.AddName("None"))
            .WriteInt32(0)
            .WriteInt32(0)
            ' The length includes the zero terminator that WriteZString adds.
            .WriteCompact(source.Length + 1)
            .WriteZString(source)
        End With
        Dim re As Package = Reopen(pkg)

        Assert.Equal(source, GetTextBuffer(re.ExportTable(0)))
        Assert.Equal(source, GetClassScript(re.ExportTable(1)))
        Assert.Equal("Assertion failed: Not a TextBuffer", Assert.Throws(Of Exception)(Function() GetClassScript(re.ExportTable(2))).Message)
    End Sub

    ''' <summary>
    ''' The vertex mesh layout that GetMesh reads in a version 68 package (or, with version 61,
    ''' an old one), with one triangle whose polygon flags are masked and unlit.
    ''' </summary>
    Private Shared Sub WriteMesh(ByVal w As UnBinaryWriter, ByVal verts() As Integer, ByVal triangles As Integer, ByVal numVerts As Integer, ByVal numFrames As Integer, Optional ByVal version As Short = 68)
        ' Old meshes have a smaller bounding sphere and no Int32 before each array.
        Dim header() As Byte = New Byte(If(version > 61, 44, 36)) {}
        w.Write(header)
        w.WriteCompact(verts.Length)
        For Each v As Integer In verts
            w.WriteInt32(v)
        Next
        If version > 61 Then w.WriteInt32(0)
        w.WriteCompact(triangles)
        For t As Integer = 1 To triangles
            ' Each triangle is three UInt16 vertex indexes, six UV bytes, the polygon flags and an
            ' Int32 texture index.
            w.WriteUInt16(0) : w.WriteUInt16(1) : w.WriteUInt16(2)
            w.Write(New Byte() {10, 11, 20, 21, 30, 31})
            w.WriteInt32(EPolyFlags.PF_Masked Or EPolyFlags.PF_Unlit)
            w.WriteInt32(5)
        Next
        w.WriteCompact(1)
        w.WriteCompact(0) : w.WriteCompact(0) : w.WriteInt32(0) : w.WriteInt32(0)
        w.WriteCompact(1) : w.WriteInt32(0) : w.WriteCompact(0)
        w.WriteSingle(0)
        If version > 61 Then w.WriteInt32(0)
        w.WriteCompact(0)
        w.Write(header)
        For Each count As Integer In {0, 0, 0, 0}
            w.WriteCompact(count)
        Next
        ' These are the vertices per frame and the number of frames, so a frame holds numVerts of
        ' the Int32 vertex values.
        w.WriteInt32(numVerts)
        w.WriteInt32(numFrames)
    End Sub

    <Theory>
    <InlineData(68)>
    <InlineData(61)>
    Public Sub VertexMeshSavesItsAnimationAndDataFiles(ByVal version As Integer)
        Dim pkg As Package = NewPackage(version)
        AddObject(pkg, "Box", "Mesh", Sub(w) WriteMesh(w, {7, 9}, 1, 2, 1, version))

        Dim mesh As Mesh = GetMesh(Reopen(pkg).ExportTable(0))
        Dim aniv As String = TempFile("_a.3d"), data As String = TempFile("_d.3d")
        mesh.Save(aniv, data)

        Assert.Equal({7, 9}, mesh.VertData)
        Assert.Equal(1, mesh.Tris.Length)
        Assert.Equal(5, mesh.Tris(0).TextureIndex)
        ' The animation file holds a UInt16 of 1 frame, a UInt16 frame size of 8 (2 vertices times
        ' 4 bytes), then the two vertices.
        Assert.Equal(New Byte() {1, 0, 8, 0, 7, 0, 0, 0, 9, 0, 0, 0}, File.ReadAllBytes(aniv))
        Dim d() As Byte = File.ReadAllBytes(data)
        Assert.Equal(64, d.Length)
        ' 48 header bytes and one 16-byte triangle make up the 64 bytes. The triangle keeps
        ' indexes 0, 1 and 2, a type byte of 3 Or 16 that Save derives from the masked and unlit
        ' flags, the UV bytes and texture 5.
        Assert.Equal(New Byte() {0, 0, 1, 0, 2, 0, 3 Or 16, 0, 10, 11, 20, 21, 30, 31, 5, 0}, d.Skip(48))
    End Sub

    <Theory>
    <InlineData(68)>
    <InlineData(61)>
    Public Sub LodMeshPutsEachFramesSpecialVerticesFirst(ByVal version As Integer)
        Dim pkg As Package = NewPackage(version)
        AddObject(pkg, "Lod", "LodMesh", Sub(w)
                                              ' Two frames of one special and two model vertices.
                                              WriteMesh(w, {100, 101, 10, 11, 20, 21}, 0, 3, 2, version)
                                              w.Write(New Byte(51) {})
                                              ' Versions 66 and above read one more compact here.
                                              If version >= 66 Then w.WriteCompact(0)
                                              w.WriteCompact(0) : w.WriteCompact(0)
                                              w.WriteCompact(1)
                                              ' One face made of three wedge indexes and a fourth
                                              ' value 0.
                                              For Each i As UShort In {0, 1, 2, 0}
                                                  w.WriteUInt16(i)
                                              Next
                                              w.WriteCompact(0)
                                              w.WriteCompact(3)
                                              For Each vertex As UShort In {0, 1, 0}
                                                  ' The wedges map to vertices 0, 1 and 0, each with U
                                                  ' equal to the vertex plus 40 and V equal to 50.
                                                  w.WriteUInt16(vertex) : w.WriteByte(CByte(vertex + 40)) : w.WriteByte(50)
                                              Next
                                              w.WriteCompact(1)
                                              w.WriteInt32(EPolyFlags.PF_TwoSided) : w.WriteInt32(3)
                                              w.WriteCompact(1)
                                              ' One special face whose three wedges are all wedge
                                              ' 2.
                                              For Each i As UShort In {2, 2, 2, 0}
                                                  w.WriteUInt16(i)
                                              Next
                                              w.WriteInt32(2)
                                              w.WriteInt32(1)
                                          End Sub)

        Dim mesh As Mesh = GetLodMesh(Reopen(pkg).ExportTable(0))

        ' Each frame now starts with its special vertex, followed by its two model vertices: 100,
        ' 10, 11, then 101, 20, 21.
        Assert.Equal({100, 10, 11, 101, 20, 21}, mesh.VertData)
        Assert.Equal(2, mesh.Tris.Length)
        ' The special face comes first. Wedge 2 is vertex 0, which is the special vertex, so it is
        ' not shifted.
        Assert.Equal({0, 0, 0}, {mesh.Tris(0).Vert1Num, mesh.Tris(0).Vert2Num, mesh.Tris(0).Vert3Num})
        ' The normal face's vertices 0, 1, 0 move up by the one special vertex to 1, 2, 1. Wedge 1
        ' gives U 41, and the material gives texture 3.
        Assert.Equal({1, 2, 1}, {mesh.Tris(1).Vert1Num, mesh.Tris(1).Vert2Num, mesh.Tris(1).Vert3Num})
        Assert.Equal(41, mesh.Tris(1).Vert2U)
        Assert.Equal(3, mesh.Tris(1).TextureIndex)
        Assert.Equal(EPolyFlags.PF_TwoSided, mesh.Tris(0).Flags)
    End Sub
End Class
