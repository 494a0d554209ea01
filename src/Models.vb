' Reads, edits and writes polygon lists and BSP level models that are stored as export objects in
' a package, and derives texture axes for a plane. GetPolys and GetModel each rewind an export's
' data stream, skip its stack and properties, and then parse counted arrays in a fixed order into
' a Polys or Model object. SetModel writes a Model back in the same block order. Model holds
' nodes, surfaces, vertex pool, points, vectors and zones as lists that refer to each other by
' index, and its methods resolve those indices. GetModel must fill a Model first, because
' LeafHulls is only created there and the leaf hull methods read and write it. ConvertUV stands
' alone and shares no state with the rest.
Imports UPLib.PackageClasses

Public Module Models

    ''' <summary>
    ''' Computes the texture mapping of a plane from three points and their texture coordinates.
    ''' To take an XYZ location and turn it into texture space UV coordinates do the following:
    ''' u = originU + (loc dot textureU)
    ''' v = originV + (loc dot textureV)
    ''' To take a UV coordinate and turn it into a world space XYZ location,
    ''' you need to pick an XYZ location on the plane as a reference.
    ''' Do the following:
    ''' loc = origin + (u * textureU) + (v * textureV)
    ''' If the UVs are degenerate or non-invertible, the origin is set to pt1 and both
    ''' texture axes are set to the plane normal.
    ''' </summary>
    ''' <param name="u0">Texture space texture coordinate corresponding to pt0</param>
    ''' <param name="v0">Texture space texture coordinate corresponding to pt0</param>
    ''' <param name="u1">Texture space texture coordinate corresponding to pt1</param>
    ''' <param name="v1">Texture space texture coordinate corresponding to pt1</param>
    ''' <param name="u2">Texture space texture coordinate corresponding to pt2</param>
    ''' <param name="v2">Texture space texture coordinate corresponding to pt2</param>
    ''' <param name="pt0">World space coordinate corresponding to (u0, v0)</param>
    ''' <param name="pt1">World space coordinate corresponding to (u1, v1)</param>
    ''' <param name="pt2">World space coordinate corresponding to (u2, v2)</param>
    ''' <param name="origin">Returned as world reference point for texture U and V axis</param>
    ''' <param name="textureU">Returned as U vector in world space</param>
    ''' <param name="textureV">Returned as V vector in world space</param>
    ''' <param name="texture_width">Real texture width used by material</param>
    ''' <param name="texture_height">Real texture height used by material</param>
    Public Sub ConvertUV(ByVal u0 As Double, ByVal v0 As Double, _
                         ByVal u1 As Double, ByVal v1 As Double, _
                         ByVal u2 As Double, ByVal v2 As Double, _
                         ByVal pt0 As Vector, ByVal pt1 As Vector, ByVal pt2 As Vector, _
                         ByRef origin As Vector, ByRef textureU As Vector, ByRef textureV As Vector, _
                         Optional ByVal texture_width As Double = 128, Optional ByVal texture_height As Double = 128)

        ' First, compute UV coordinates for the triangle.
        ' p, q and r are the triangle's sides.
        Dim p As Vector = pt1 - pt0
        Dim q As Vector = pt2 - pt0
        ' r and s are the UV differences along the edges p and q, stored as vectors with Z zero
        ' and narrowed to Single, so the UV math below runs at Single precision.
        Dim r As New Vector(CSng(u1 - u0), CSng(v1 - v0), 0.0F)
        Dim s As New Vector(CSng(u2 - u0), CSng(v2 - v0), 0.0F)

        ' Compute dots of the 3 sides
        Dim pp As Double = Vector.Dot(p, p)
        ' pp, pq and qq form the Gram matrix of the two edges; its determinant below is zero when
        ' p and q are parallel or one has zero length, and in Double that division gives infinity
        ' instead of an exception.
        Dim pq As Double = Vector.Dot(p, q)
        Dim qq As Double = Vector.Dot(q, q)

        ' Compute the 2D vectors transforming from XYZ to UV
        Dim denom_inverse As Double = 1.0 / (pp * qq - pq * pq)
        ' These rows apply the inverse Gram matrix to the UV edges, so that combining p and q with
        ' their X parts gives the world vector along which u changes. For example, p=(1,0,0),
        ' q=(0,1,0), UV (0,0),(1,0),(0,1) gives xy_to_uv_t1=(1,0,0) and xy_to_uv_t2=(0,1,0).
        Dim xy_to_uv_t1 As Vector = (r * qq - s * pq) * denom_inverse
        Dim xy_to_uv_t2 As Vector = (s * pp - r * pq) * denom_inverse

        ' Compute 3D vectors to transform onto UV plane face
        Dim uvplane_t1 As Vector = p * xy_to_uv_t1.X + q * xy_to_uv_t2.X
        Dim uvplane_t2 As Vector = p * xy_to_uv_t1.Y + q * xy_to_uv_t2.Y

        ' Compute the dot products for change of basis
        Dim t1t1 As Double = Vector.Dot(p, uvplane_t1)
        ' By the identity above, these four dots equal u1-u0, u2-u0, v1-v0 and v2-v0.
        Dim t2t1 As Double = Vector.Dot(q, uvplane_t1)
        Dim t1t2 As Double = Vector.Dot(p, uvplane_t2)
        Dim t2t2 As Double = Vector.Dot(q, uvplane_t2)

        ' Compute a determinant to see if its invertible.  If it's near zero, the
        ' texture is invalid or degenerate.
        Dim t12square As Double = t1t1 * t2t2 - t1t2 * t2t1
        ' t12square therefore equals (u1-u0)(v2-v0)-(v1-v0)(u2-u0), twice the signed area of the
        ' UV triangle, so collinear or repeated UVs fall under the 1e-11 threshold. The value 1.0
        ' only prevents a division by zero, because a degenerate result is replaced by the
        ' fallback below.
        Dim is_degenerate As Boolean = Math.Abs(t12square) <= 0.00000000001
        If (is_degenerate) Then
            t12square = 1.0
        End If

        Dim t12invsq As Double = 1.0 / t12square
        ' Compute projection 2D vectors .  
        ' This is a change of basis, with translation done separately,
        ' so it is not an affine transformation.
        Dim op1 As Double = (u0 * t2t2 - v0 * t2t1) * t12invsq
        Dim op2 As Double = (v0 * t1t1 - u0 * t1t2) * t12invsq

        ' Compute the translation
        Dim originpt As Vector = pt0 - (p * op1 + q * op2)

        ' Scale texture to world space
        uvplane_t1 *= texture_width
        uvplane_t2 *= texture_height

        ' Compute the normal vector and UV coordinate
        Dim normal_vector As Vector = Vector.Cross(p, q)
        normal_vector = normal_vector.Normalized()

        ' The result should be finite or NaN. Any infinity indicates
        ' numerical problems.
        Dim has_nan As Boolean = Single.IsNaN(originpt.X) Or _
                        Single.IsNaN(originpt.Y) Or _
                        Single.IsNaN(originpt.Z) Or _
                        Single.IsNaN(uvplane_t1.X) Or _
                        Single.IsNaN(uvplane_t1.Y) Or _
                        Single.IsNaN(uvplane_t1.Z) Or _
                        Single.IsNaN(uvplane_t2.X) Or _
                        Single.IsNaN(uvplane_t2.Y) Or _
                        Single.IsNaN(uvplane_t2.Z)

        ' Check that the result is mathematically valid.
        Dim is_valid_uvmap As Boolean = Not (is_degenerate) And Not (has_nan)
        ' Only a degenerate determinant or a NaN component marks the map invalid; what Assert does
        ' on failure depends on its own code, and the fallback below runs regardless.
        Assert(is_valid_uvmap, "")
        ' Components are copied one field at a time into the caller's ByRef vectors.
        If Not (is_valid_uvmap) Then
            origin.X = pt1.X
            origin.Y = pt1.Y
            origin.Z = pt1.Z
        Else
            origin.X = originpt.X
            origin.Y = originpt.Y
            origin.Z = originpt.Z
        End If

        ' With the example above, textureU is (128,0,0) and textureV is (0,-128,0).
        If is_valid_uvmap Then
            textureU.X = uvplane_t1.X
            textureU.Y = uvplane_t1.Y
            textureU.Z = uvplane_t1.Z
            ' V axis is negated
            textureV.X = -(uvplane_t2.X)
            textureV.Y = -(uvplane_t2.Y)
            textureV.Z = -(uvplane_t2.Z)
        Else
            textureU.X = normal_vector.X
            textureU.Y = normal_vector.Y
            textureU.Z = normal_vector.Z
            textureV.X = normal_vector.X
            textureV.Y = normal_vector.Y
            textureV.Z = normal_vector.Z
        End If
    End Sub

#Region "Static Meshes"

#Region "Polys"

    ''' <summary>
    ''' One polygon as parsed by GetPolys. Texture and Item are package indices that Polys.ToString
    ''' resolves through the package, and VertList keeps the vertices in file order.
    ''' </summary>
    Public Class Polygon
        Public Texture As Integer
        Public Flags As Integer
        Public Actor As Integer
        Public Item As Integer
        Public Link As Integer
        Public iBrushPoly As Integer
        Public Origin As Vector
        Public Normal As Vector
        Public TextureU As Vector
        Public TextureV As Vector
        Public UPan As Short
        Public VPan As Short
        ''' <summary>
        ''' GetPolys reads the vertex count as a Byte, so a parsed polygon holds at most 255
        ''' vertices.
        ''' </summary>
        Public VertList As New List(Of Vector)
    End Class

    ''' <summary>
    ''' Polygon list of one export. The package is kept only so that ToString can turn name and
    ''' object indices into text.
    ''' </summary>
    Public Class Polys
        Private _pkg As Package
        ''' <summary>
        ''' GetPolys sets this from the export's object name index, and ToString passes it to
        ''' GetName for the header line.
        ''' </summary>
        Public Name As Integer 'not used

        Public PolyList As New List(Of Polygon)

        Public Sub New(ByVal pkg As Package)
            _pkg = pkg
        End Sub

        ''' <summary>
        ''' Emits a Begin PolyList block with one Begin/End Polygon block per polygon. Item,
        ''' Texture, Flags and Link are omitted when zero, and Actor and iBrushPoly are never
        ''' printed.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim sb As New System.Text.StringBuilder
            sb.Append("Begin PolyList Name=").AppendLine(_pkg.GetName(Name))
            For Each p As Polygon In PolyList
                sb.Append("    Begin Polygon")
                If p.Item <> 0 Then sb.Append(" Item=").Append(_pkg.GetName(p.Item))
                If p.Texture <> 0 Then sb.Append(" Texture=").Append(_pkg.GetFullObjectName(p.Texture, False))
                If p.Flags <> 0 Then sb.Append(" Flags=").Append(p.Flags)
                If p.Link <> 0 Then sb.Append(" Link=").Append(p.Link)
                sb.AppendLine()
                sb.Append("        Origin   ").AppendLine(p.Origin.ToT3DString)
                sb.Append("        Normal   ").AppendLine(p.Normal.ToT3DString)
                sb.Append("        TextureU ").AppendLine(p.TextureU.ToT3DString)
                sb.Append("        TextureV ").AppendLine(p.TextureV.ToT3DString)
                ' The Pan line appears when either pan is nonzero, for example U=0 V=16.
                If p.UPan <> 0 Or p.VPan <> 0 Then
                    sb.AppendLine("        Pan U=" & p.UPan & " V=" & p.VPan)
                End If
                For Each V As Vector In p.VertList
                    sb.AppendLine("        Vertex   " & V.ToT3DString)
                Next
                sb.AppendLine("    End Polygon")
            Next
            sb.Append("End PolyList")

            Return sb.ToString
        End Function

    End Class


    ''' <summary>
    ''' Requires the export's data to be loaded. Position is reset to 0 so that the stack and
    ''' property skips start at the beginning, and every field after them is read in strict
    ''' sequence.
    ''' </summary>
    Public Function GetPolys(ByVal obj As ExportTableItem) As Polys
        obj.Data.Position = 0
        obj.SkipStack()
        obj.GetProperties()

        Dim Polys As Models.Polys = New Models.Polys(obj.Pkg)
        Polys.Name = obj.ObjectName
        ' numPolys - 1 is evaluated as Long, so a count of zero gives an upper bound of -1 and no
        ' iterations instead of an unsigned underflow.
        Dim numPolys As UInt32 = obj.Data.R.ReadUInt32
        ' A second UInt32 follows the count and is read and discarded.
        obj.Data.R.ReadUInt32()
        For i As Long = 0 To numPolys - 1
            Dim NewPoly As New Polygon

            ' The Byte count minus 1 becomes an Integer, so zero vertices runs no iterations.
            Dim NumVerts As Byte = obj.Data.R.ReadByte
            NewPoly.Origin = obj.Data.R.ReadVector
            NewPoly.Normal = obj.Data.R.ReadVector
            NewPoly.TextureU = obj.Data.R.ReadVector
            NewPoly.TextureV = obj.Data.R.ReadVector
            For v As Integer = 0 To NumVerts - 1
                NewPoly.VertList.Add(obj.Data.R.ReadVector)
            Next
            NewPoly.Flags = obj.Data.R.ReadInt32
            ' For package version 69 with licensee mode 63 or 31, an extra Int32 sits after Flags
            ' and is skipped so that the compact indices that follow line up.
            If obj.Pkg.PackageVersion = 69 AndAlso _
                (obj.Pkg.LicenseeMode = 63 Or _
                 obj.Pkg.LicenseeMode = 31) Then
                obj.Data.R.ReadInt32()
            End If
            ' These five compact indices and the two Int16 pans must be read in exactly this
            ' order, because nothing in the stream marks field boundaries.
            NewPoly.Actor = obj.Data.R.ReadCompact
            NewPoly.Texture = obj.Data.R.ReadCompact
            NewPoly.Item = obj.Data.R.ReadCompact
            NewPoly.Link = obj.Data.R.ReadCompact
            NewPoly.iBrushPoly = obj.Data.R.ReadCompact
            NewPoly.UPan = obj.Data.R.ReadInt16
            NewPoly.VPan = obj.Data.R.ReadInt16

            Polys.PolyList.Add(NewPoly)
        Next

        Return Polys
    End Function

#End Region

#End Region

#Region "Users: Levels, StaticMeshes"

#Region "Model class"
    ''' <summary>
    ''' Picks the level's model export. Only Model exports whose flags equal &amp;H70001 exactly are
    ''' candidates. One named Model1 is returned at once; otherwise the candidate with the largest
    ''' OriginalSize is returned, or Nothing if there are no candidates or none has a positive size.
    ''' </summary>
    Public Function FindLevelModel(ByVal pkg As Package) As ExportTableItem
        Dim BrushModels As New List(Of ExportTableItem)
        For Each obj As ExportTableItem In pkg.ExportTable
            If StrEq(obj.ClassNameStr, "Model") Then
                ' Equality rather than a bit test, so an export with any extra or missing flag bit
                ' is ignored.
                If obj.ObjectFlags = &H70001 Then
                    If StrEq(obj.ObjectNameStr, "Model1") Then Return obj
                    BrushModels.Add(obj)
                End If
            End If
        Next

        ' otherwise look for largest model in exports
        Dim LargestSize As Integer = 0
        Dim LargestModel As ExportTableItem = Nothing
        For i As Integer = 0 To BrushModels.Count - 1
            ' Strictly greater, so on a size tie the earlier export in the table wins, and a size
            ' of 0 is never chosen.
            If BrushModels(i).OriginalSize > LargestSize Then
                LargestSize = BrushModels(i).OriginalSize
                LargestModel = BrushModels(i)
            End If
        Next
        Return LargestModel
    End Function

    ''' <summary>
    ''' In-memory BSP model. Nodes point to Surfs through iSurf, to a run of Verts through iVertPool
    ''' and NumVertices, and to other Nodes through their child indices. Surfs point into Points
    ''' (pBase) and Vectors (normal and texture axes), Verts point into Points, and zone numbers
    ''' index Zones.
    ''' </summary>
    Public Class Model
        Public Level As Package
        Public Name As String

        Public PrimitiveBoundingBox As BoundingBox
        Public PrimitiveBoundingSphere As BoundingSphere

        Public Vectors As New List(Of Vector)
        Public Points As New List(Of Vector)

        Public Nodes As New List(Of BspNode)
        Public Surfs As New List(Of BspSurf)
        Public Verts As New List(Of Vert)
        Public NumSharedSides As UInt32
        Public Zones As New List(Of Zone)

        ''' <summary>
        ''' A single compact value that is read and written back unchanged.
        ''' </summary>
        Public Polys As Integer
        Public LightMaps As New List(Of LightMap)
        ''' <summary>
        ''' Stays Nothing when the model was read from package version 128 or later.
        ''' </summary>
        Public LightBits As Byte()

        Public Bounds As New List(Of BoundingBox)
        ''' <summary>
        ''' Raw buffer of Int32 words. Hull positions passed to the leaf hull methods count in these
        ''' 4-byte words, not in bytes.
        ''' </summary>
        Public LeafHulls As BinaryBuffer
        Public Leaves As New List(Of Leaf)
        Public Lights As New List(Of Integer)
        ''' <summary>
        ''' RootOutside and Linked are kept as raw UInt32 values for round-tripping.
        ''' </summary>
        Public RootOutside As UInt32
        Public Linked As UInt32

        Public Sub New(ByVal myLevel As Package)
            Level = myLevel
        End Sub

        ''' <summary>
        ''' Rebuilds iParent, which is not stored in the file, from the child links. GetModel calls
        ''' it once all nodes are loaded.
        ''' </summary>
        Public Sub RecalcNodeParents()
            'clear all nodes parent pointers to -1
            For i As Integer = 0 To Nodes.Count - 1
                ' BspNode is a structure, so Nodes(i) returns a copy; the copy is changed and
                ' stored back, or the change would be lost.
                Dim changeMe As BspNode = Nodes(i)
                changeMe.iParent = -1
                Nodes(i) = changeMe
            Next

            'since each node except the root has only 1 parent,
            'relate by iterating through each node setting its children's parent
            Dim tmpNode As BspNode
            Dim tmpChild As BspNode
            ' All three child links count as parent links. The root and any unreferenced node keep
            ' -1. If two nodes name the same child, the later index wins, and a child index
            ' outside Nodes throws.
            For i As Integer = 0 To Nodes.Count - 1
                tmpNode = Nodes(i)
                If tmpNode.iChild0 <> -1 Then
                    tmpChild = Nodes(tmpNode.iChild0)
                    tmpChild.iParent = i
                    Nodes(tmpNode.iChild0) = tmpChild
                End If
                If tmpNode.iChild1 <> -1 Then
                    tmpChild = Nodes(tmpNode.iChild1)
                    tmpChild.iParent = i
                    Nodes(tmpNode.iChild1) = tmpChild
                End If
                If tmpNode.iChild2 <> -1 Then
                    tmpChild = Nodes(tmpNode.iChild2)
                    tmpChild.iParent = i
                    Nodes(tmpNode.iChild2) = tmpChild
                End If
            Next
        End Sub

        ''' <summary>
        ''' Writes one polygon for each node that has vertices, taking texture, flags, base point,
        ''' axes and pans from that node's surface. A surface used by several nodes therefore
        ''' appears once per node.
        ''' </summary>
        Public Function ToT3D() As String
            Dim sb As New System.Text.StringBuilder
            sb.AppendLine("Begin Brush Name=" & Name)
            sb.AppendLine("Begin PolyList")
            For Each node As BspNode In Nodes
                If node.NumVertices > 0 Then
                    Dim surf As BspSurf = Surfs(node.iSurf)
                    sb.Append("Begin Polygon")
                    ' Surface fields of zero are omitted here, as in Polys.ToString.
                    If surf.Texture <> 0 Then sb.Append(" Texture=" & Level.GetFullObjectName(surf.Texture, False))
                    If surf.PolyFlags <> 0 Then sb.Append(" Flags=" & surf.PolyFlags)
                    sb.AppendLine()
                    sb.AppendLine("Origin " & Points(surf.pBase).ToT3DString)
                    sb.AppendLine("Normal " & Vectors(surf.vNormal).ToT3DString)
                    sb.AppendLine("TextureU " & Vectors(surf.vTextureU).ToT3DString)
                    sb.AppendLine("TextureV " & Vectors(surf.vTextureV).ToT3DString)
                    If surf.PanU <> 0 Or surf.PanV <> 0 Then
                        sb.AppendLine("Pan U=" & surf.PanU & " V=" & surf.PanV)
                    End If
                    ' The node's vertices are the run Verts(iVertPool) to
                    ' Verts(iVertPool+NumVertices-1), each mapped through pVertex into Points; for
                    ' example, iVertPool 10 with 4 vertices reads Verts 10 to 13.
                    For i As Integer = node.iVertPool To node.iVertPool + node.NumVertices - 1
                        sb.AppendLine("Vertex " & Points(Verts(i).pVertex).ToT3DString)
                    Next
                    sb.AppendLine("End Polygon")
                End If
            Next
            sb.AppendLine("End PolyList")
            sb.AppendLine("End Brush")

            Return sb.ToString
        End Function

        ''' <summary>
        ''' A hull record is a run of Int32 node indices ended by -1, followed by the Min and Max
        ''' vectors. iCollisionBound is a word index, so 5 means byte 20. IsValid is derived from
        ''' Min&lt;=Max on every axis rather than read from the buffer.
        ''' </summary>
        Public Sub GetLeafHull(ByVal iCollisionBound As Integer, ByRef iNodes As List(Of Integer), ByRef hullBounds As BoundingBox)
            LeafHulls.Position = iCollisionBound * 4
            iNodes = New List(Of Integer)
            Do
                Dim iNextNode As Integer = LeafHulls.R.ReadInt32
                If iNextNode = -1 Then Exit Do
                iNodes.Add(iNextNode)
            Loop
            hullBounds.Min = LeafHulls.R.ReadVector
            hullBounds.Max = LeafHulls.R.ReadVector
            hullBounds.IsValid = hullBounds.Min.X <= hullBounds.Max.X And hullBounds.Min.Y <= hullBounds.Max.Y And hullBounds.Min.Z <= hullBounds.Max.Z
        End Sub

        ''' <summary>
        ''' Appends a record at the current end of the buffer and returns its word index for
        ''' GetLeafHull; for example, a 40-byte buffer gives position 40 and returns 10.
        ''' </summary>
        Public Function AddLeafHull(ByVal iNodes As List(Of Integer), ByVal hullBounds As BoundingBox) As Integer
            Dim iCollisionBound As Integer = LeafHulls.Size
            LeafHulls.Position = iCollisionBound
            For Each iNode As Integer In iNodes
                LeafHulls.W.Write(iNode)
            Next
            LeafHulls.W.Write(-1)
            LeafHulls.W.WriteVector(hullBounds.Min)
            LeafHulls.W.WriteVector(hullBounds.Max)
            Return iCollisionBound / 4
        End Function

        ''' <summary>
        ''' Overwrites in place at the given word index without checking length. A record with more
        ''' nodes than the one already there runs into the bytes of the next record.
        ''' </summary>
        Public Sub SetLeafHull(ByVal iCollisionBound As Integer, ByVal iNodes As List(Of Integer), ByVal hullBounds As BoundingBox)
            LeafHulls.Position = iCollisionBound * 4
            For Each iNode As Integer In iNodes
                LeafHulls.W.Write(iNode)
            Next
            LeafHulls.W.Write(-1)
            LeafHulls.W.WriteVector(hullBounds.Min)
            LeafHulls.W.WriteVector(hullBounds.Max)
        End Sub

        ''' <summary>
        ''' Finds the leaf and zone containing pos by descending from node 0. iNode and nodeFront
        ''' return the last node reached and the side taken there. Nodes must hold a root and the
        ''' child links must not loop, because the walk has no other stop condition.
        ''' </summary>
        Public Function GetLocZone(ByVal pos As Vector, Optional ByRef iNode As Integer = -1, Optional ByRef nodeFront As Boolean = False) As PointRegion
            Dim retn_loc As PointRegion
            Dim iNodePos As Integer = 0

            retn_loc.ZoneNumber = 0
            'IMPORTANT: THIS MUST EXACTLY MATCH THE UNREAL ALGORITHM OR WHO KNOWS WHAT WILL BREAK
            Dim CurrentNode As BspNode
            Do While True
                CurrentNode = Nodes(iNodePos)
                ' A positive value goes to the front child (iChild1). Zero or negative, including
                ' a point exactly on the plane, goes to the back child (iChild0).
                Dim d As Single = CurrentNode.Plane.TestPoint(pos)
                If (d > 0) Then
                    ' When the chosen side has no child (-1), the node's leaf and zone for that
                    ' side are the answer.
                    If CurrentNode.iChild1 <> -1 Then
                        iNodePos = CurrentNode.iChild1
                        Continue Do
                    End If
                    retn_loc.iLeaf = CurrentNode.iLeaf1
                    retn_loc.ZoneNumber = CurrentNode.iZone1
                    iNode = iNodePos
                    nodeFront = True
                    Exit Do
                Else
                    If CurrentNode.iChild0 <> -1 Then
                        iNodePos = CurrentNode.iChild0
                        Continue Do
                    End If
                    retn_loc.iLeaf = CurrentNode.iLeaf0
                    retn_loc.ZoneNumber = CurrentNode.iZone0
                    iNode = iNodePos
                    nodeFront = False
                    Exit Do
                End If
            Loop
            'assign the real zone
            If retn_loc.ZoneNumber > 0 And retn_loc.ZoneNumber <> 63 Then
                Dim locZone As Zone = Zones.Item(retn_loc.ZoneNumber)
                retn_loc.Zone = locZone.ZoneActor
            End If

            Return retn_loc
        End Function
    End Class
#End Region

#Region "Bsp structures"
    ''' <summary>
    ''' Plane stored as a normal (X,Y,Z) and the offset W.
    ''' </summary>
    Public Structure Plane
        Public X As Single
        Public Y As Single
        Public Z As Single
        Public W As Single

        ''' <summary>
        ''' Returns Dot(normal, pt) - W, a signed distance scaled by the normal's length. Example:
        ''' normal (0,0,1), W=64 and pt.Z=100 give 36, which is the front side in GetLocZone.
        ''' </summary>
        Public Function TestPoint(ByVal pt As Vector) As Single
            Return X * pt.X + Y * pt.Y + Z * pt.Z - W
        End Function
    End Structure

    ''' <summary>
    ''' pVertex indexes Model.Points. iSide is only read and written back.
    ''' </summary>
    Public Structure Vert
        Public pVertex As Integer
        Public iSide As Integer

        Public Sub New(ByVal pVertex As Integer, ByVal iSide As Integer)
            Me.pVertex = pVertex
            Me.iSide = iSide
        End Sub
    End Structure

    ''' <summary>
    ''' iChild0 is the back child and iChild1 the front child as GetLocZone uses them, and -1 means
    ''' no child. iParent is computed by RecalcNodeParents and is never written by SetModel.
    ''' </summary>
    Public Structure BspNode
        Public Plane As Plane
        Public ZoneMask As UInt64
        Public NodeFlags As Byte
        Public iVertPool As Integer
        Public iSurf As Integer
        Public iChild0 As Integer
        Public iChild1 As Integer
        Public iChild2 As Integer
        Public iZone0 As Byte
        Public iZone1 As Byte
        Public NumVertices As Byte
        Public iLeaf0 As Integer
        Public iLeaf1 As Integer
        Public iCollisionBound As Integer
        Public iRenderBound As Integer
        Public iParent As Integer
    End Structure

    ''' <summary>
    ''' For models read from version 128 on, iLightMap is -1 and PanU and PanV stay 0 because the
    ''' file has no such fields.
    ''' </summary>
    Public Structure BspSurf
        Public Texture As Integer
        Public PolyFlags As Integer
        Public pBase As Integer
        Public vNormal As Integer
        Public vTextureU As Integer
        Public vTextureV As Integer
        Public iLightMap As Integer
        Public iBrushPoly As Integer
        Public PanU As Short
        Public PanV As Short
        Public Actor As Integer
    End Structure

    Public Structure LightMap
        Public DataOffset As Integer
        Public Pan As Vector
        Public UClamp As Integer
        Public VClamp As Integer
        Public UScale As Single
        Public VScale As Single
        Public iLightActors As Integer
    End Structure
#End Region

    ''' <summary>
    ''' Versions up to 61 are rejected. Versions below 128 use one node and surface layout, and 128
    ''' and later use another with range asserts and skipped bytes. Every block is read in sequence,
    ''' so the order here must match SetModel.
    ''' </summary>
    Public Function GetModel(ByVal mdl As ExportTableItem) As Model
        Dim Lev As Package = mdl.Pkg
        If Lev.PackageVersion <= 61 Then
            Throw New Exception("The level model uses the old format. Resave the map in a later engine build, then try again.")
        End If
        Dim R As UnBinaryReader = mdl.Data.R

        Dim NewModel As New Model(mdl.Pkg)
        NewModel.Name = mdl.ObjectNameStr

        ' Rewinds the stream before the stack and properties are skipped, since a previous read
        ' may have left it elsewhere.
        R.BaseStream.Position = 0
        mdl.SkipStack()
        R.ReadProperties()

        NewModel.PrimitiveBoundingBox.Min = R.ReadVector
        NewModel.PrimitiveBoundingBox.Max = R.ReadVector
        ' The valid flag is one byte, and any nonzero value reads as True.
        NewModel.PrimitiveBoundingBox.IsValid = CBool(R.ReadByte)

        NewModel.PrimitiveBoundingSphere.Center = R.ReadVector
        NewModel.PrimitiveBoundingSphere.Radius = R.ReadSingle

        ' Array counts are compact-encoded, each followed by exactly that many entries.
        Dim VectorCount As Integer = R.ReadCompact
        For i As Integer = 0 To VectorCount - 1
            NewModel.Vectors.Add(R.ReadVector)
        Next

        Dim PointCount As Integer = R.ReadCompact
        For i As Integer = 0 To PointCount - 1
            NewModel.Points.Add(R.ReadVector)
        Next

        Dim NodesCount As Integer = R.ReadCompact
        For i As Integer = 0 To NodesCount - 1
            Dim ThisNode As New BspNode
            If Lev.PackageVersion < 128 Then
                ThisNode.Plane.X = R.ReadSingle
                ThisNode.Plane.Y = R.ReadSingle
                ThisNode.Plane.Z = R.ReadSingle
                ThisNode.Plane.W = R.ReadSingle
                ThisNode.ZoneMask = R.ReadUInt64
                ThisNode.NodeFlags = R.ReadByte
                ThisNode.iVertPool = R.ReadCompact
                ThisNode.iSurf = R.ReadCompact
                ThisNode.iChild0 = R.ReadCompact
                ThisNode.iChild1 = R.ReadCompact
                ThisNode.iChild2 = R.ReadCompact
                ThisNode.iCollisionBound = R.ReadCompact
                ThisNode.iRenderBound = R.ReadCompact
                ThisNode.iZone0 = R.ReadByte
                ThisNode.iZone1 = R.ReadByte
                ThisNode.NumVertices = R.ReadByte
                ThisNode.iLeaf0 = R.ReadInt32
                ThisNode.iLeaf1 = R.ReadInt32
            Else
                ThisNode.Plane.X = R.ReadSingle
                ThisNode.Plane.Y = R.ReadSingle
                ThisNode.Plane.Z = R.ReadSingle
                ThisNode.Plane.W = R.ReadSingle
                ThisNode.ZoneMask = R.ReadUInt64
                ThisNode.NodeFlags = R.ReadByte
                ThisNode.iVertPool = R.ReadCompact


                ThisNode.iSurf = R.ReadCompact
                ' These asserts only check ranges; reading continues with the value that was read
                ' either way.
                Assert(ThisNode.iSurf >= -1 And ThisNode.iSurf < 32768, "")


                ThisNode.iChild0 = R.ReadCompact
                ThisNode.iChild1 = R.ReadCompact
                ThisNode.iChild2 = R.ReadCompact
                ThisNode.iCollisionBound = R.ReadCompact
                ThisNode.iRenderBound = R.ReadCompact


                Assert(ThisNode.iChild0 >= -1 And ThisNode.iChild0 < NodesCount, "")
                Assert(ThisNode.iChild1 >= -1 And ThisNode.iChild1 < NodesCount, "")
                Assert(ThisNode.iChild2 >= -1 And ThisNode.iChild2 < NodesCount, "")

                ' Sixteen bytes, plus another 16 below version 134, are skipped and not kept, so
                ' SetModel cannot reproduce them.
                R.BaseStream.Position += 16
                If Lev.PackageVersion < 134 Then R.BaseStream.Position += 16

                ThisNode.iZone0 = R.ReadByte
                ThisNode.iZone1 = R.ReadByte

                Assert(ThisNode.iZone0 >= -1 And ThisNode.iZone0 <= 63, "")
                Assert(ThisNode.iZone1 >= -1 And ThisNode.iZone1 <= 63, "")

                ThisNode.NumVertices = R.ReadByte

                ' And binds tighter than Or here, so the check is 0 or 3 to 32 vertices.
                Assert(ThisNode.NumVertices = 0 Or ThisNode.NumVertices >= 3 And ThisNode.NumVertices <= 32, "")

                ThisNode.iLeaf0 = R.ReadInt32
                ThisNode.iLeaf1 = R.ReadInt32

                Assert(ThisNode.iLeaf0 >= -1 And ThisNode.iLeaf0 < 32768, "")
                Assert(ThisNode.iLeaf1 >= -1 And ThisNode.iLeaf1 < 32768, "")

                ' The three Int32 values are consumed to keep the stream aligned and are then
                ' dropped.
                R.ReadInt32() 'surface pointer
                R.ReadInt32() 'permeating pointer
                R.ReadInt32() 'volumetric pointer

            End If
            NewModel.Nodes.Add(ThisNode)
        Next
        ' Runs after the loop because child indices can point to nodes that appear later.
        NewModel.RecalcNodeParents()

        Dim SurfsCount As Integer = R.ReadCompact
        For i As Integer = 0 To SurfsCount - 1
            Dim ThisBspSurf As New BspSurf
            ThisBspSurf.Texture = R.ReadCompact
            ThisBspSurf.PolyFlags = R.ReadInt32
            ThisBspSurf.pBase = R.ReadCompact
            ThisBspSurf.vNormal = R.ReadCompact
            ThisBspSurf.vTextureU = R.ReadCompact
            ThisBspSurf.vTextureV = R.ReadCompact
            ' Only below 128 does a surface carry a light map index and pans. From 128 on, Actor
            ' is followed by 16 skipped bytes and a discarded Single.
            If Lev.PackageVersion < 128 Then
                ThisBspSurf.iLightMap = R.ReadCompact
            Else
                ThisBspSurf.iLightMap = -1
            End If
            ThisBspSurf.iBrushPoly = R.ReadCompact
            If Lev.PackageVersion < 128 Then
                ThisBspSurf.PanU = R.ReadInt16
                ThisBspSurf.PanV = R.ReadInt16
                ThisBspSurf.Actor = R.ReadCompact
            Else
                ThisBspSurf.Actor = R.ReadCompact
                R.BaseStream.Position += 16
                R.ReadSingle()
            End If
            NewModel.Surfs.Add(ThisBspSurf)
        Next

        Dim VertsCount As Integer = R.ReadCompact
        For i As Integer = 0 To VertsCount - 1
            Dim ThisVert As New Vert
            ThisVert.pVertex = R.ReadCompact
            ThisVert.iSide = R.ReadCompact
            NewModel.Verts.Add(ThisVert)
        Next

        ' The shared side count and the zone count are plain UInt32 rather than compact. The Long
        ' loop variable makes a zero count run no iterations.
        NewModel.NumSharedSides = R.ReadUInt32
        Dim NumZones As UInt32 = R.ReadUInt32
        For i As Long = 0 To NumZones - 1
            Dim ThisZone As Zone
            ThisZone.ZoneActor = R.ReadCompact
            ThisZone.Connectivity = R.ReadUInt64
            ThisZone.Visibility = R.ReadUInt64
            NewModel.Zones.Add(ThisZone)
        Next

        NewModel.Polys = R.ReadCompact

        ' Light maps and light bits exist only in files below version 128.
        If Lev.PackageVersion < 128 Then
            Dim LightMapCount As Integer = R.ReadCompact
            For i As Integer = 0 To LightMapCount - 1
                Dim ThisLightMap As New LightMap
                ThisLightMap.DataOffset = R.ReadInt32
                ThisLightMap.Pan = R.ReadVector
                ThisLightMap.UClamp = R.ReadCompact
                ThisLightMap.VClamp = R.ReadCompact
                ThisLightMap.UScale = R.ReadSingle
                ThisLightMap.VScale = R.ReadSingle
                ThisLightMap.iLightActors = R.ReadInt32
                NewModel.LightMaps.Add(ThisLightMap)
            Next

            Dim LightBitsCount As Integer = R.ReadCompact
            NewModel.LightBits = ReadCountedBytes(R, LightBitsCount)
        End If


        Dim BoundsCount As Integer = R.ReadCompact
        For i As Integer = 0 To BoundsCount - 1
            Dim ThisBounds As BoundingBox
            ThisBounds.Min = R.ReadVector
            ThisBounds.Max = R.ReadVector
            ThisBounds.IsValid = CBool(R.ReadByte)
            NewModel.Bounds.Add(ThisBounds)
        Next

        Dim LeafHullsLength As Integer = R.ReadCompact
        ' The length counts Int32 words. It is widened to Long before multiplying by 4, so a large
        ' count cannot overflow before ReadCountedBytes checks it.
        NewModel.LeafHulls = New BinaryBuffer(ReadCountedBytes(R, CLng(LeafHullsLength) * 4), False)

        Dim LeafCount As Integer = R.ReadCompact
        For i As Integer = 0 To LeafCount - 1
            Dim ThisLeaf As Leaf
            ThisLeaf.iZone = R.ReadCompact
            ThisLeaf.iPermeating = R.ReadCompact
            ThisLeaf.iVolumetric = R.ReadCompact
            ThisLeaf.VisibleZones = R.ReadUInt64
            NewModel.Leaves.Add(ThisLeaf)
        Next

        Dim LightCount As Integer = R.ReadCompact
        For i As Integer = 0 To LightCount - 1
            Dim ThisLight As Integer = R.ReadCompact
            NewModel.Lights.Add(ThisLight)
        Next

        NewModel.RootOutside = R.ReadUInt32
        NewModel.Linked = R.ReadUInt32
        Return NewModel
    End Function

    ''' <summary>
    ''' Fails with EndOfStreamException when count is negative or larger than the bytes left; for
    ''' example, length 100, position 90 and count 12 throws. Otherwise it reads exactly count
    ''' bytes.
    ''' </summary>
    Private Function ReadCountedBytes(ByVal R As UnBinaryReader, ByVal count As Long) As Byte()
        If count < 0 OrElse count > R.BaseStream.Length - R.BaseStream.Position Then
            Throw New System.IO.EndOfStreamException("The level model data is truncated or corrupt.")
        End If
        Return R.ReadBytes(CInt(count))
    End Function

    Public Sub SetModel(ByVal obj As ExportTableItem, ByVal mdl As Model)
        ' Clears RF_HasStack and keeps every other flag.
        obj.ObjectFlags = obj.ObjectFlags And Not EObjectFlags.RF_HasStack
        ' Discards the old data so the object is rewritten from scratch, starting at position 0.
        obj.Data.Clear()
        Dim W As UnBinaryWriter = obj.Data.W

        W.BaseStream.Position = 0
        ' This single None name takes the place of the property list that GetModel skips with
        ' ReadProperties, so the object is written with no properties.
        W.WriteCompact(obj.Pkg.AddName("None"))

        W.WriteVector(mdl.PrimitiveBoundingBox.Min)
        W.WriteVector(mdl.PrimitiveBoundingBox.Max)
        ' CByte(True) is 255 in Visual Basic, and GetModel's CBool read turns any nonzero byte
        ' back into True.
        W.WriteByte(CByte(mdl.PrimitiveBoundingBox.IsValid))
        W.WriteVector(mdl.PrimitiveBoundingSphere.Center)
        W.WriteSingle(mdl.PrimitiveBoundingSphere.Radius)
        W.WriteCompact(mdl.Vectors.Count)
        For Each V As Vector In mdl.Vectors
            W.WriteVector(V)
        Next
        W.WriteCompact(mdl.Points.Count)
        For Each V As Vector In mdl.Points
            W.WriteVector(V)
        Next
        W.WriteCompact(mdl.Nodes.Count)
        ' Nodes are written in the layout read below version 128, with no skipped blocks or
        ' pointer fields; iParent is left out.
        For Each Node As BspNode In mdl.Nodes
            W.Write(Node.Plane.X)
            W.Write(Node.Plane.Y)
            W.Write(Node.Plane.Z)
            W.Write(Node.Plane.W)
            W.Write(Node.ZoneMask)
            W.Write(Node.NodeFlags)
            W.WriteCompact(Node.iVertPool)
            W.WriteCompact(Node.iSurf)
            W.WriteCompact(Node.iChild0)
            W.WriteCompact(Node.iChild1)
            W.WriteCompact(Node.iChild2)
            W.WriteCompact(Node.iCollisionBound)
            W.WriteCompact(Node.iRenderBound)
            ' Write picks its overload from the field type, so the zone bytes and vertex count
            ' take one byte and the leaf indices take four, matching ReadByte and ReadInt32.
            W.Write(Node.iZone0)
            W.Write(Node.iZone1)
            W.Write(Node.NumVertices)
            W.Write(Node.iLeaf0)
            W.Write(Node.iLeaf1)
        Next
        W.WriteCompact(mdl.Surfs.Count)
        For Each Surf As BspSurf In mdl.Surfs
            W.WriteCompact(Surf.Texture)
            W.Write(Surf.PolyFlags)
            W.WriteCompact(Surf.pBase)
            W.WriteCompact(Surf.vNormal)
            W.WriteCompact(Surf.vTextureU)
            W.WriteCompact(Surf.vTextureV)
            ' A surface read from version 128 on writes its -1 light map index and zero pans.
            W.WriteCompact(Surf.iLightMap)
            W.WriteCompact(Surf.iBrushPoly)
            W.Write(Surf.PanU)
            W.Write(Surf.PanV)
            W.WriteCompact(Surf.Actor)
        Next
        W.WriteCompact(mdl.Verts.Count)
        For Each ThisVert As Vert In mdl.Verts
            W.WriteCompact(ThisVert.pVertex)
            W.WriteCompact(ThisVert.iSide)
        Next
        W.Write(mdl.NumSharedSides)
        ' The zone count is written as a UInt32, not as a compact value, to match ReadUInt32 in
        ' GetModel.
        W.WriteUInt32(mdl.Zones.Count)
        For Each ThisZone As Zone In mdl.Zones
            W.WriteCompact(ThisZone.ZoneActor)
            W.Write(ThisZone.Connectivity)
            W.Write(ThisZone.Visibility)
        Next
        W.WriteCompact(mdl.Polys)

        ' Light maps and light bits are always written, as in the layout read for versions below
        ' 128. A model read from version 128 on has no light bits (Nothing) and writes none.
        W.WriteCompact(mdl.LightMaps.Count)
        For Each ThisLightMap As LightMap In mdl.LightMaps
            W.Write(ThisLightMap.DataOffset)
            W.WriteVector(ThisLightMap.Pan)
            W.WriteCompact(ThisLightMap.UClamp)
            W.WriteCompact(ThisLightMap.VClamp)
            W.Write(ThisLightMap.UScale)
            W.Write(ThisLightMap.VScale)
            W.Write(ThisLightMap.iLightActors)
        Next
        Dim LightBits As Byte() = If(mdl.LightBits, New Byte() {})
        W.WriteCompact(LightBits.Length)
        W.Write(LightBits)

        W.WriteCompact(mdl.Bounds.Count)
        For Each Bound As BoundingBox In mdl.Bounds
            W.WriteVector(Bound.Min)
            W.WriteVector(Bound.Max)
            W.WriteByte(CType(Bound.IsValid, [Byte]))
        Next
        ' The hull length is written in words, the reverse of GetModel multiplying it by 4,
        ' followed by the whole buffer.
        W.WriteCompact(mdl.LeafHulls.Size / 4)
        W.Write(mdl.LeafHulls.ToArray)
        W.WriteCompact(mdl.Leaves.Count)
        For Each Leaf As Leaf In mdl.Leaves
            W.WriteCompact(Leaf.iZone)
            W.WriteCompact(Leaf.iPermeating)
            W.WriteCompact(Leaf.iVolumetric)
            W.Write(Leaf.VisibleZones)
        Next
        W.WriteCompact(mdl.Lights.Count)
        For Each Light As Integer In mdl.Lights
            W.WriteCompact(Light)
        Next
        ' These two trailing UInt32 values are written back exactly as GetModel read them.
        W.Write(mdl.RootOutside)
        W.Write(mdl.Linked)
    End Sub

#End Region

End Module
