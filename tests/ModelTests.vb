Imports System.IO

Public Class ModelTests
    <Fact>
    Public Sub BrushPolygonsBecomeText()
        Dim pkg As Package = NewPackage()
        Dim texRef As Integer = pkg.FindObject(AddObject(pkg, "Wall", "Texture", Sub(w) w.WriteByte(0)).ObjectNameStr)
        AddObject(pkg, "Brush", "Polys", Sub(w)
                                              w.WriteUInt32(1)
                                              w.WriteUInt32(1)
                                              w.WriteByte(3)
                                              For Each v As Vector In {New Vector(1, 2, 3), New Vector(0, 0, 1), New Vector(1, 0, 0), New Vector(0, -1, 0),
                                                                       New Vector(0, 0, 0), New Vector(64, 0, 0), New Vector(0, 64, 0)}
                                                  w.WriteVector(v)
                                              Next
                                              w.WriteInt32(EPolyFlags.PF_Masked)
                                              w.WriteCompact(0)
                                              w.WriteCompact(texRef)
                                              w.WriteCompact(pkg.AddName("Sheet"))
                                              w.WriteCompact(0)
                                              w.WriteCompact(0)
                                              w.WriteInt16(4)
                                              w.WriteInt16(0)
                                          End Sub)

        Dim polys As Models.Polys = GetPolys(Reopen(pkg).ExportTable(1))

        Assert.Equal(String.Join(Environment.NewLine,
            "Begin PolyList Name=Brush",
            "    Begin Polygon Item=Sheet Texture=Wall Flags=2",
            "        Origin   1.000000,2.000000,3.000000",
            "        Normal   0.000000,0.000000,1.000000",
            "        TextureU 1.000000,0.000000,0.000000",
            "        TextureV 0.000000,-1.000000,0.000000",
            "        Pan U=4 V=0",
            "        Vertex   0.000000,0.000000,0.000000",
            "        Vertex   64.000000,0.000000,0.000000",
            "        Vertex   0.000000,64.000000,0.000000",
            "    End Polygon",
            "End PolyList"), polys.ToString())
    End Sub

    ''' <summary>
    ''' A square on the plane Z = 0, split by one node whose front side is zone 1.
    ''' </summary>
    Private Shared Function Square(ByVal pkg As Package) As Model
        Dim mdl As New Model(pkg) With {.LightBits = {1, 2}, .LeafHulls = New BinaryBuffer(0, False), .Polys = 4}
        mdl.Points.AddRange({New Vector(0, 0, 0), New Vector(0, 8, 0), New Vector(8, 8, 0), New Vector(8, 0, 0)})
        mdl.Vectors.AddRange({New Vector(0, 0, 1), New Vector(1, 0, 0), New Vector(0, 1, 0)})
        mdl.Nodes.Add(New BspNode With {.Plane = New Plane With {.Z = 1}, .NumVertices = 4, .iChild0 = 1, .iChild1 = -1, .iChild2 = -1,
                                        .iZone0 = 0, .iZone1 = 1, .iLeaf0 = 3, .iLeaf1 = 4, .ZoneMask = 3})
        mdl.Nodes.Add(New BspNode With {.iVertPool = 4, .iChild0 = -1, .iChild1 = -1, .iChild2 = -1, .iLeaf0 = 5})
        mdl.Surfs.Add(New BspSurf With {.Texture = pkg.FindObject(AddObject(pkg, "Wall", "Texture", Sub(w) w.WriteByte(0)).ObjectNameStr), .PolyFlags = 2, .vTextureU = 1, .vTextureV = 2, .PanU = 3})
        For i As Integer = 0 To 3
            mdl.Verts.Add(New Vert(i, i))
        Next
        mdl.Zones.Add(New Zone With {.ZoneActor = 0})
        mdl.Zones.Add(New Zone With {.ZoneActor = -3, .Connectivity = 3, .Visibility = 2})
        mdl.Bounds.Add(New BoundingBox With {.Max = New Vector(8, 8, 0), .IsValid = True})
        mdl.Leaves.Add(New Leaf With {.iZone = 1, .VisibleZones = 2})
        mdl.Lights.Add(-3)
        Return mdl
    End Function

    <Fact>
    Public Sub LevelModelSavesReadsAndExports()
        Dim pkg As Package = NewPackage()
        Dim obj As ExportTableItem = pkg.ExportTable(pkg.AddExport("Model1", "Model") - 1)
        obj.ObjectFlags = &H70001
        Dim mdl As Model = Square(pkg)
        Dim hull As Integer = mdl.AddLeafHull(New List(Of Integer) From {0, 1}, New BoundingBox With {.Max = New Vector(8, 8, 1)})
        SetModel(obj, mdl)
        Dim re As Package = Reopen(pkg)

        Dim back As Model = GetModel(FindLevelModel(re))

        Assert.Equal(mdl.Points, back.Points)
        Assert.Equal(mdl.Vectors, back.Vectors)
        Assert.Equal(mdl.Surfs, back.Surfs)
        Assert.Equal(mdl.Zones, back.Zones)
        Assert.Equal(mdl.Leaves, back.Leaves)
        Assert.Equal(mdl.Lights, back.Lights)
        Assert.Equal(mdl.LightBits, back.LightBits)
        Assert.Equal(4, back.Polys)
        Assert.Equal(mdl.Nodes(0).iLeaf1, back.Nodes(0).iLeaf1)
        Assert.Equal(0, back.Nodes(1).iParent)
        Assert.Equal(mdl.Bounds.Single().Max, back.Bounds.Single().Max)
        Dim nodes As List(Of Integer) = Nothing, bounds As BoundingBox
        back.GetLeafHull(hull, nodes, bounds)
        Assert.Equal({0, 1}, nodes)
        Assert.Equal(New Vector(8, 8, 1), bounds.Max)
        Assert.True(bounds.IsValid)
        Assert.Equal(String.Join(Environment.NewLine,
            "Begin Brush Name=Model1",
            "Begin PolyList",
            "Begin Polygon Texture=Wall Flags=2",
            "Origin 0.000000,0.000000,0.000000",
            "Normal 0.000000,0.000000,1.000000",
            "TextureU 1.000000,0.000000,0.000000",
            "TextureV 0.000000,1.000000,0.000000",
            "Pan U=3 V=0",
            "Vertex 0.000000,0.000000,0.000000",
            "Vertex 0.000000,8.000000,0.000000",
            "Vertex 8.000000,8.000000,0.000000",
            "Vertex 8.000000,0.000000,0.000000",
            "End Polygon",
            "End PolyList",
            "End Brush", ""), back.ToT3D())
    End Sub

    <Fact>
    Public Sub PointsFindTheirLeafAndZone()
        Dim mdl As Model = Square(New Package())
        Dim node As Integer, front As Boolean

        Dim above As PointRegion = mdl.GetLocZone(New Vector(1, 1, 5), node, front)
        Assert.Equal({4, 1, -3}, {above.iLeaf, above.ZoneNumber, above.Zone})
        Assert.True(front)
        Assert.Equal(0, node)

        Dim below As PointRegion = mdl.GetLocZone(New Vector(1, 1, 0), node, front)
        Assert.Equal({5, 0, 0}, {below.iLeaf, below.ZoneNumber, below.Zone})
        Assert.False(front)
        Assert.Equal(1, node)
    End Sub

    <Fact>
    Public Sub LeafHullsAreReplacedInPlace()
        Dim mdl As Model = Square(New Package())
        Dim first As Integer = mdl.AddLeafHull(New List(Of Integer) From {0, 1}, New BoundingBox With {.Min = New Vector(1, 1, 1)})
        Dim second As Integer = mdl.AddLeafHull(New List(Of Integer) From {1}, New BoundingBox())
        Assert.Equal({0, 9}, {first, second})

        mdl.SetLeafHull(first, New List(Of Integer) From {1, 0}, New BoundingBox With {.Max = New Vector(2, 2, 2)})
        Dim nodes As List(Of Integer) = Nothing, bounds As BoundingBox
        mdl.GetLeafHull(first, nodes, bounds)
        Assert.Equal({1, 0}, nodes)
        Assert.True(bounds.IsValid)
        mdl.GetLeafHull(second, nodes, bounds)
        Assert.Equal({1}, nodes)
    End Sub

    <Fact>
    Public Sub NodeParentsComeFromTheirChildren()
        Dim mdl As New Model(New Package())
        mdl.Nodes.Add(New BspNode With {.iChild0 = 1, .iChild1 = 2, .iChild2 = -1, .iParent = 7})
        mdl.Nodes.Add(New BspNode With {.iChild0 = -1, .iChild1 = -1, .iChild2 = 2})
        mdl.Nodes.Add(New BspNode With {.iChild0 = -1, .iChild1 = -1, .iChild2 = -1})

        mdl.RecalcNodeParents()

        Assert.Equal({-1, 0, 1}, mdl.Nodes.Select(Function(n) n.iParent))
    End Sub

    <Fact>
    Public Sub ModelFromVersion128HasNoLightMapsAndOlderIsRefused()
        Dim pkg As Package = NewPackage(128)
        Dim obj As ExportTableItem = AddObject(pkg, "Model1", "Model", Sub(w)
                                                                            w.Write(New Byte(40) {})
                                                                            w.WriteCompact(1) : w.WriteVector(New Vector(0, 0, 1))
                                                                            w.WriteCompact(1) : w.WriteVector(New Vector(5, 6, 7))
                                                                            w.WriteCompact(1)
                                                                            w.Write(New Byte(24) {})
                                                                            For Each c As Integer In {0, 0, -1, -1, -1, 0, 0}
                                                                                w.WriteCompact(c)
                                                                            Next
                                                                            w.Write(New Byte(31) {})
                                                                            w.Write(New Byte() {2, 3, 0})
                                                                            w.WriteInt32(8) : w.WriteInt32(9)
                                                                            w.Write(New Byte(11) {})
                                                                            w.WriteCompact(1)
                                                                            w.WriteCompact(-3)
                                                                            w.WriteInt32(0)
                                                                            For Each c As Integer In {0, 0, 0, 0, 0, 6}
                                                                                w.WriteCompact(c)
                                                                            Next
                                                                            w.Write(New Byte(19) {})
                                                                            w.WriteCompact(0)
                                                                            w.WriteUInt32(0) : w.WriteUInt32(0)
                                                                            w.Write(New Byte() {0, 0, 0, 0, 0})
                                                                            w.WriteUInt32(1) : w.WriteUInt32(1)
                                                                        End Sub)
        Dim mdl As Model = GetModel(Reopen(pkg).ExportTable(0))

        Assert.Equal(New Vector(5, 6, 7), mdl.Points.Single())
        Assert.Equal({2, 3, 8, 9}, {mdl.Nodes(0).iZone0, mdl.Nodes(0).iZone1, mdl.Nodes(0).iLeaf0, mdl.Nodes(0).iLeaf1})
        Assert.Equal({-3, -1, 6}, {mdl.Surfs(0).Texture, mdl.Surfs(0).iLightMap, mdl.Surfs(0).Actor})
        Assert.Empty(mdl.LightMaps)
        Assert.Null(mdl.LightBits)
        Assert.Equal(1UI, mdl.Linked)
        Dim older As Package = NewPackage()
        SetModel(older.ExportTable(older.AddExport("Model1", "Model") - 1), mdl)
        Assert.Equal(mdl.Points, GetModel(Reopen(older).ExportTable(0)).Points)

        pkg.PackageVersion = 61
        Assert.Throws(Of Exception)(Function() GetModel(obj))
    End Sub

    <Fact>
    Public Sub TextureAxesComeFromThreePoints()
        Dim origin, u, v As Vector
        ConvertUV(0, 0, 1, 0, 0, 1, New Vector(10, 0, 0), New Vector(10, 2, 0), New Vector(10, 0, 4), origin, u, v)

        Assert.Equal(New Vector(10, 0, 0), origin)
        Assert.Equal(New Vector(0, 64, 0), u)
        Assert.Equal(New Vector(0, 0, -32), v)
    End Sub

    <Fact>
    Public Sub StaticMeshExportsAseAndT3D()
        Dim tri As New StaticMeshTriangle With {.V0 = New Vector(0, 0, 0), .V1 = New Vector(1, 0, 0), .V2 = New Vector(0, 1, 0), .MaterialIndex = 1}
        tri.UVs.AddRange({New StaticMeshUV With {.U = 0, .V = 0}, New StaticMeshUV With {.U = 1, .V = 0}, New StaticMeshUV With {.U = 0, .V = 1}})
        Dim mesh As New StaticMesh With {.Name = "Rock", .Materials = New List(Of String) From {"Moss", "Stone"},
                                         .RawTriangles = New List(Of StaticMeshTriangle) From {tri}}
        mesh.PrimitiveBoundingBox.Max = New Vector(1, 1, 0)

        Dim t3d As String = mesh.ToT3D()
        Dim ase As String = TempFile(".ase")
        mesh.SaveASE(ase)
        Dim lines() As String = File.ReadAllLines(ase)

        Assert.StartsWith("Begin StaticMesh Name=Rock", t3d)
        Assert.Contains("BoundingBox.Max.X=1.000000 BoundingBox.Max.Y=1.000000 BoundingBox.Max.Z=0.000000", t3d)
        Assert.Contains("        Texture Stone" & Environment.NewLine, t3d)
        Assert.Contains("        Vertex 1 1.000000 0.000000 0.000000 1.000000 0.000000" & Environment.NewLine, t3d)
        Assert.Contains(vbTab & "*MATERIAL_COUNT 2", lines)
        Assert.Contains(vbTab & vbTab & "*MESH_NUMFACES 1", lines)
        Assert.Contains(vbTab & vbTab & vbTab & "*MESH_VERTEX    1" & vbTab & "1.000000" & vbTab & "0.000000" & vbTab & "0.000000", lines)
        Assert.Contains(lines, Function(l) l.Contains("*MESH_FACE    0:") AndAlso l.EndsWith("*MESH_MTLID 1"))
    End Sub
End Class
