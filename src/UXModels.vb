Imports System.IO
Imports System.Drawing

''' <summary>
''' Holds one unpacked static mesh: its property list, material names, bounds, render streams,
''' collision data and a per-triangle copy of the geometry, which is the copy that SaveASE and ToT3D
''' export.
''' </summary>
Public Class StaticMesh

    Public Pkg As PackageClasses.Package
    Public Name As String
    Public Properties As PackageClasses.Properties
    ''' <summary>
    ''' Indexed by StaticMeshTriangle.MaterialIndex, so every index used by RawTriangles must be
    ''' below Materials.Count, or ToT3D fails on the lookup.
    ''' </summary>
    Public Materials As List(Of String)

    ' BoundingBox and BoundingSphere given at time of unpacking static mesh (not "au-dated" or whatever)
    ' Has factors in collision bounding
    Public PrimitiveBoundingBox As BoundingBox
    Public PrimitiveBoundingSphere As BoundingSphere

    ' --- StaticMesh.uc 829.486572 Stuff
    Public Sections As List(Of StaticMeshSection)   ' SIZE=32*n
    Public CompressionScale As Vector                    ' Actually float, EachX
    Public CompressionInvScale As Vector
    Public UseTriStrips As Boolean
    Public OldUseTriStrips As Boolean
    Public bCacheOptimize As Boolean
    Public OldbCacheOptimize As Boolean

    ' Not serialized: Load-only compression vectors
    Public CompressionOffset As Vector

    Public VertexStream As StaticMeshVertexStream
    Public ColorStream As RawColorStream
    Public AlphaStream As RawColorStream
    ''' <summary>
    ''' One stream per UV channel, each carrying its own CoordinateIndex and Revision.
    ''' </summary>
    Public UVStreams As List(Of StaticMeshUVStream)
    Public IndexBuffer As RawIndexBuffer
    Public WireframeIndexBuffer As RawIndexBuffer

    Public CollisionModel As Integer                        ' in editor, Model reference. In game, index of primitive
    Public kDOPTree As kDOPTree

    ' --- RawData
    Public RawTriangles As List(Of StaticMeshTriangle)

    ''' <summary>
    ''' Values whose magnitude lies within 1e32 of Single.MaxValue count as normal; any other value
    ''' is judged by IsNumWeird. For example, -3.4028235e38 gives a difference of 0 and returns
    ''' False, so near-maximum bounds pass this check.
    ''' </summary>
    Private Shared Function IsBVNumWeird(ByVal num As Single) As Boolean
        If Math.Abs(Math.Abs(num) - Single.MaxValue) < 10 ^ 32 Then Return False
        Return IsNumWeird(num)
    End Function

    ''' <summary>
    ''' Formatting hook passed to Properties.ToSingleLine. Returning True means result holds the
    ''' text to use; returning False leaves the property to the default formatting.
    ''' </summary>
    Private Function UC2004PropHint(ByVal prop As PackageClasses.ObjectProperty, ByRef result As String) As Boolean
        ' The Materials array is stored as raw bytes: a compact count followed by that many
        ' property lists. Each entry is rendered on a single line with this same hook, so nested
        ' structs are handled too, and the entries are joined as "(a,b)". A count of 0 gives "()".
        If prop.Type = PackageClasses.EPropertyType.ArrayProperty AndAlso prop.NameStr = "Materials" Then
            result = "("
            Dim ms As New BinaryBuffer(prop.RawValue, False)
            ' The reader needs the owning package so that name references inside the nested
            ' properties can be resolved.
            ms.R.Pkg = prop.Props.Pkg
            Dim num As Integer = ms.R.ReadCompact
            For i As Integer = 0 To num - 1
                result &= ms.R.ReadProperties.ToSingleLine(AddressOf UC2004PropHint)
                If i < num - 1 Then result &= ","
            Next
            result &= ")"
            Return True
        ElseIf prop.Type = PackageClasses.EPropertyType.StructProperty Then
            Dim sname As String = Pkg.GetName(prop.StructName)
            ' These three struct types get False here, so they keep the default formatting instead
            ' of being unpacked as nested property lists.
            If sname = "Vector" OrElse sname = "Rotator" OrElse sname = "Color" Then Return False
            Dim ms As New BinaryBuffer(prop.RawValue, False)
            ms.R.Pkg = prop.Props.Pkg
            Dim st As PackageClasses.Properties = ms.R.ReadProperties
            result = st.ToSingleLine(AddressOf UC2004PropHint)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Writes the mesh as an ASCII scene export built from RawTriangles and Materials alone; the
    ''' vertex, index and UV streams are not read. A StreamWriter in a Using block closes the file
    ''' even if a write throws.
    ''' </summary>
    Public Sub SaveASE(ByVal file As String)
        Using writer As New StreamWriter(file)
            writer.WriteLine("*3DSMAX_ASCIIEXPORT	200")
            writer.WriteLine("*COMMENT ""AsciiExport Version  2.00 - Mon Oct 22 13:32:00 2001""")

            writer.WriteLine("*SCENE {")
            ' Name must be non-null, because ToUpper is called on it here.
            writer.WriteLine("	*SCENE_FILENAME """ & Name.ToUpper & ".max""")
            writer.WriteLine("	*SCENE_FIRSTFRAME 0")
            writer.WriteLine("	*SCENE_LASTFRAME 100")
            writer.WriteLine("	*SCENE_FRAMESPEED 30")
            writer.WriteLine("	*SCENE_TICKSPERFRAME 160")
            writer.WriteLine("	*SCENE_BACKGROUND_STATIC 0.0000	0.0000	0.0000")
            writer.WriteLine("	*SCENE_AMBIENT_STATIC 0.6039	0.6039	0.6039")
            writer.WriteLine("}")

            writer.WriteLine("*MATERIAL_LIST {")
            writer.WriteLine("	*MATERIAL_COUNT " & Materials.Count)
            ' Every material gets the same fixed lighting values and one diffuse bitmap named
            ' after the material with ".JPG" appended. Map numbers are 1-based, so material 0 gets
            ' "Map #1".
            For i As Integer = 0 To Materials.Count - 1
                writer.WriteLine("	*MATERIAL " & i & " {")
                writer.WriteLine("		*MATERIAL_NAME """ & Materials(i) & """")
                writer.WriteLine("		*MATERIAL_CLASS ""Standard""")
                writer.WriteLine("		*MATERIAL_AMBIENT 0.1000	0.1000	0.1000")
                writer.WriteLine("		*MATERIAL_DIFFUSE 0.5000	0.5000	0.5000")
                writer.WriteLine("		*MATERIAL_SPECULAR 0.9000	0.9000	0.9000")
                writer.WriteLine("		*MATERIAL_SHINE 0.0000")
                writer.WriteLine("		*MATERIAL_SHINESTRENGTH 0.0000")
                writer.WriteLine("		*MATERIAL_TRANSPARENCY 0.0000")
                writer.WriteLine("		*MATERIAL_WIRESIZE 1.0000")
                writer.WriteLine("		*MATERIAL_SHADING Blinn")
                writer.WriteLine("		*MATERIAL_XP_FALLOFF 0.0000")
                writer.WriteLine("		*MATERIAL_SELFILLUM 0.0000")
                writer.WriteLine("		*MATERIAL_FALLOFF In")
                writer.WriteLine("		*MATERIAL_XP_TYPE Filter")
                writer.WriteLine("		*MAP_DIFFUSE {")
                writer.WriteLine("			*MAP_NAME ""Map #" & (i + 1) & """")
                writer.WriteLine("			*MAP_SUBNO 1")
                writer.WriteLine("			*MAP_AMOUNT 1.0000")
                writer.WriteLine("			*BITMAP """ & Materials(i) & ".JPG""")
                writer.WriteLine("			*MAP_TYPE Screen")
                writer.WriteLine("			*UVW_U_OFFSET 0.0000")
                writer.WriteLine("			*UVW_V_OFFSET 0.0000")
                writer.WriteLine("			*UVW_U_TILING 1.0000")
                writer.WriteLine("			*UVW_V_TILING 1.0000")
                writer.WriteLine("			*UVW_ANGLE 0.0000")
                writer.WriteLine("			*UVW_BLUR 1.0000")
                writer.WriteLine("			*UVW_BLUR_OFFSET 0.0000")
                writer.WriteLine("			*UVW_NOUSE_AMT 1.0000")
                writer.WriteLine("			*UVW_NOISE_SIZE 1.0000")
                writer.WriteLine("			*UVW_NOISE_LEVEL 1")
                writer.WriteLine("			*UVW_NOISE_PHASE 0.0000")
                writer.WriteLine("			*BITMAP_FILTER Pyramidal")
                writer.WriteLine("		}")
                writer.WriteLine("	}")
            Next
            writer.WriteLine("}")

            writer.WriteLine("*GEOMOBJECT {")
            writer.WriteLine("	*NODE_NAME ""Loft01""")
            writer.WriteLine("	*NODE_TM {")
            writer.WriteLine("		*NODE_NAME ""Loft01""")
            writer.WriteLine("		*INHERIT_POS 0 0 0")
            writer.WriteLine("		*INHERIT_ROT 0 0 0")
            writer.WriteLine("		*INHERIT_SCL 0 0 0")
            ' The node transform is the identity, so vertex positions are written in the mesh's
            ' own space unchanged.
            writer.WriteLine("		*TM_ROW0 1.0000	0.0000	0.0000")
            writer.WriteLine("		*TM_ROW1 0.0000	1.0000	0.0000")
            writer.WriteLine("		*TM_ROW2 0.0000	0.0000	1.0000")
            writer.WriteLine("		*TM_ROW3 0.0000	0.0000	0.0000")
            writer.WriteLine("		*TM_POS 0.0000	0.0000	0.0000")
            writer.WriteLine("		*TM_ROTAXIS 0.0000	0.0000	0.0000")
            writer.WriteLine("		*TM_ROTANGLE 0.0000")
            writer.WriteLine("		*TM_SCALE 1.0000	1.0000	1.0000")
            writer.WriteLine("		*TM_SCALEAXIS 0.0000	0.0000	0.0000")
            writer.WriteLine("		*TM_SCALEAXISANG 0.0000")
            writer.WriteLine("	}")
            writer.WriteLine("	*MESH {")
            writer.WriteLine("		*TIMEVALUE 0")
            ' Vertices are not shared. Each triangle i owns vertices i*3, i*3+1 and i*3+2, so the
            ' vertex count is three times the face count; triangle 2 uses vertices 6, 7 and 8.
            writer.WriteLine("		*MESH_NUMVERTEX " & RawTriangles.Count * 3)
            writer.WriteLine("		*MESH_NUMFACES " & RawTriangles.Count)
            writer.WriteLine("		*MESH_VERTEX_LIST {")
            For i As Integer = 0 To RawTriangles.Count - 1
                writer.WriteLine("			*MESH_VERTEX    " & (i * 3) & vbTab & NumToStr(RawTriangles(i).V0.X) & vbTab & NumToStr(RawTriangles(i).V0.Y) & vbTab & NumToStr(RawTriangles(i).V0.Z))
                writer.WriteLine("			*MESH_VERTEX    " & (i * 3 + 1) & vbTab & NumToStr(RawTriangles(i).V1.X) & vbTab & NumToStr(RawTriangles(i).V1.Y) & vbTab & NumToStr(RawTriangles(i).V1.Z))
                writer.WriteLine("			*MESH_VERTEX    " & (i * 3 + 2) & vbTab & NumToStr(RawTriangles(i).V2.X) & vbTab & NumToStr(RawTriangles(i).V2.Y) & vbTab & NumToStr(RawTriangles(i).V2.Z))
            Next
            writer.WriteLine("		}")
            writer.WriteLine("		*MESH_FACE_LIST {")
            For i As Integer = 0 To RawTriangles.Count - 1
                ' The face's material id is the triangle's MaterialIndex, which points into the
                ' MATERIAL_LIST written above. The smoothing group is always written as 1,
                ' whatever the triangle's SmoothingMask holds.
                writer.WriteLine("			*MESH_FACE    " & i & ":    A:    " & (i * 3) & " B:    " & (i * 3 + 1) & " C:    " & (i * 3 + 2) & " AB:    1 BC:    1 CA:    0	 *MESH_SMOOTHING 1 	*MESH_MTLID " & RawTriangles(i).MaterialIndex)
            Next
            writer.WriteLine("		}")
            writer.WriteLine("		*MESH_NUMTVERTEX " & RawTriangles.Count * 3)
            writer.WriteLine("		*MESH_TVERTLIST {")
            ' Texture vertices follow the same i*3 numbering as the positions, so each TFACE below
            ' can reuse the indices of its face. UVs(0), UVs(1) and UVs(2) are the UVs of the
            ' three corners, so every triangle's UVs list needs at least three entries.
            For i As Integer = 0 To RawTriangles.Count - 1
                writer.WriteLine("			*MESH_TVERT " & (i * 3) & vbTab & NumToStr(RawTriangles(i).UVs(0).U) & vbTab & NumToStr(RawTriangles(i).UVs(0).V) & vbTab & "0.0000")
                writer.WriteLine("			*MESH_TVERT " & (i * 3 + 1) & vbTab & NumToStr(RawTriangles(i).UVs(1).U) & vbTab & NumToStr(RawTriangles(i).UVs(1).V) & vbTab & "0.0000")
                writer.WriteLine("			*MESH_TVERT " & (i * 3 + 2) & vbTab & NumToStr(RawTriangles(i).UVs(2).U) & vbTab & NumToStr(RawTriangles(i).UVs(2).V) & vbTab & "0.0000")
            Next
            writer.WriteLine("		}")
            writer.WriteLine("		*MESH_NUMTVFACES " & RawTriangles.Count)
            writer.WriteLine("		*MESH_TFACELIST {")
            For i As Integer = 0 To RawTriangles.Count - 1
                writer.WriteLine("			*MESH_TFACE " & i & vbTab & (i * 3) & vbTab & (i * 3 + 1) & vbTab & (i * 3 + 2))
            Next
            writer.WriteLine("		}")
            writer.WriteLine("	}")
            writer.WriteLine("	*PROP_MOTIONBLUR 0")
            writer.WriteLine("	*PROP_CASTSHADOW 1")
            writer.WriteLine("	*PROP_RECVSHADOW 1")
            writer.WriteLine("	*MATERIAL_REF 0")
            writer.WriteLine("}")
        End Using
    End Sub

    ''' <summary>
    ''' Builds a text block with a header line for the name, version and bounding box, then one
    ''' Triangle block per raw triangle. Each Triangle block carries the material name, the
    ''' smoothing mask, and, for each corner, its position followed by its U and V. With no
    ''' triangles, only the header and the End line are produced.
    ''' </summary>
    Public Function ToT3D() As String
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine("Begin StaticMesh Name=" & Name)
        sb.Append("    Version=2.000000")
        sb.Append(" BoundingBox.Min.X=" & NumToStr(PrimitiveBoundingBox.Min.X))
        sb.Append(" BoundingBox.Min.Y=" & NumToStr(PrimitiveBoundingBox.Min.Y))
        sb.Append(" BoundingBox.Min.Z=" & NumToStr(PrimitiveBoundingBox.Min.Z))
        sb.Append(" BoundingBox.Max.X=" & NumToStr(PrimitiveBoundingBox.Max.X))
        sb.Append(" BoundingBox.Max.Y=" & NumToStr(PrimitiveBoundingBox.Max.Y))
        sb.AppendLine(" BoundingBox.Max.Z=" & NumToStr(PrimitiveBoundingBox.Max.Z))

        For Each tri As StaticMeshTriangle In RawTriangles
            sb.AppendLine("    Begin Triangle")
            sb.AppendLine("        Texture " & Materials(tri.MaterialIndex))
            sb.AppendLine("        PolyFlags 0")
            sb.AppendLine("        SmoothingMask " & tri.SmoothingMask)
            sb.AppendLine("        Vertex 0 " & NumToStr(tri.V0.X) & " " & NumToStr(tri.V0.Y) & " " & NumToStr(tri.V0.Z) & " " & NumToStr(tri.UVs(0).U) & " " & NumToStr(tri.UVs(0).V))
            sb.AppendLine("        Vertex 1 " & NumToStr(tri.V1.X) & " " & NumToStr(tri.V1.Y) & " " & NumToStr(tri.V1.Z) & " " & NumToStr(tri.UVs(1).U) & " " & NumToStr(tri.UVs(1).V))
            sb.AppendLine("        Vertex 2 " & NumToStr(tri.V2.X) & " " & NumToStr(tri.V2.Y) & " " & NumToStr(tri.V2.Z) & " " & NumToStr(tri.UVs(2).U) & " " & NumToStr(tri.UVs(2).V))
            sb.AppendLine("    End Triangle")
        Next

        sb.AppendLine("End StaticMesh")
        Return sb.ToString
    End Function

End Class

''' <summary>
''' Mesh vertices with a Revision counter; the exporters in this file do not read this stream.
''' </summary>
Public Class StaticMeshVertexStream
    Public Vertices As New List(Of StaticMeshVertex)
    Public Revision As Integer
End Class

''' <summary>
''' Used for both ColorStream and AlphaStream, which are separate instances of this same shape.
''' </summary>
Public Class RawColorStream
    Public Colors As New List(Of Color)
    Public Revision As Integer
End Class

Public Class StaticMeshUVStream
    Public UVs As New List(Of StaticMeshUV)
    Public CoordinateIndex As Integer
    Public Revision As Integer
End Class

''' <summary>
''' 16-bit indices, which caps addressable vertices at 65,536 per buffer.
''' </summary>
Public Class RawIndexBuffer
    Public Indices As New List(Of UShort)
    Public Revision As Integer
End Class

''' <summary>
''' Collision tree: a list of nodes and a list of collision triangles kept side by side.
''' </summary>
Public Class kDOPTree
    Public Nodes As New List(Of kDOPNode)
    Public Triangles As New List(Of kDOPCollisionTriangle)
End Class

''' <summary>
''' One triangle of the raw geometry that SaveASE and ToT3D export: three corner positions,
''' per-corner UVs and colors, a material slot and a smoothing mask.
''' </summary>
Public Class StaticMeshTriangle
    ' SIZE=44
    Public V0 As Vector
    Public V1 As Vector
    Public V2 As Vector
    ''' <summary>
    ''' Defaults to a single UV channel. The exporters read UVs by corner (0 to 2) and never consult
    ''' this count.
    ''' </summary>
    Public NumUVs As Integer = 1
    Public UVs As New List(Of StaticMeshUV)
    ''' <summary>
    ''' Corner colors default to white. Neither exporter in this file writes them.
    ''' </summary>
    Public Color0 As Color = Color.White
    Public Color1 As Color = Color.White
    Public Color2 As Color = Color.White
    Public MaterialIndex As Integer
    ''' <summary>
    ''' Defaults to bit 0 set. ToT3D writes the value as is, while SaveASE ignores it.
    ''' </summary>
    Public SmoothingMask As UInt32 = 1
End Class
