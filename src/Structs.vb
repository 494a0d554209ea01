' Plain value types whose public fields hold geometry, BSP zone and leaf, static-mesh and
' collision-tree records. They carry no logic of their own, and UnBinaryReader.ReadRotator fills
' the Rotator.
#Region "General Structs"
Public Structure Scale
    Public c As Vector
    Public SheerRate As Single
    Public SheerAxis As Byte
End Structure
''' <summary>
''' Represents Unreal's BoundingBox struct.
''' </summary>
''' <remarks></remarks>
Public Structure BoundingBox
    ''' <summary>
    ''' IsValid is a separate field next to the two corners, so code that uses Min and Max has to
    ''' check it itself.
    ''' </summary>
    Public Min, Max As Vector
    Public IsValid As Boolean
End Structure
''' <summary>
''' Represents Unreal's BoundingSphere struct.
''' </summary>
''' <remarks></remarks>
Public Structure BoundingSphere
    Public Center As Vector
    Public Radius As Single
End Structure
''' <summary>
''' Represents Unreal's Rotator struct.
''' </summary>
''' <remarks></remarks>
Public Structure Rotator
    ''' <summary>
    ''' These are whole-number angles, not floats. ReadRotator fills them from three consecutive
    ''' 32-bit integers in the order Pitch, Yaw, Roll.
    ''' </summary>
    Public Pitch, Yaw, Roll As Integer
End Structure
#End Region

#Region "BSP Structs"
Public Structure Zone
    Public ZoneActor As Integer
    Public Connectivity As ULong
    Public Visibility As ULong
End Structure
Public Structure Leaf
    Public iZone As Integer
    Public iPermeating As Integer
    Public iVolumetric As Integer
    Public VisibleZones As ULong
End Structure
Public Structure PointRegion
    Public Zone As Integer
    Public iLeaf As Integer
    Public ZoneNumber As Byte
End Structure
#End Region

#Region "StaticMesh Structs"
Public Structure StaticMeshVertex
    Public Position, Normal As Vector
End Structure
Public Structure StaticMeshUV
    Public U, V As Single
End Structure
''' <summary>
''' Every count and index here is UInt16, so each field tops out at 65535.
''' </summary>
Public Structure StaticMeshSection
    Public IsStrip As Boolean
    Public FirstIndex As UInt16
    Public MinVertexIndex As UInt16
    Public MaxVertexIndex As UInt16
    Public NumTriangles As UInt16
    Public NumPrimitives As UInt16
End Structure
#End Region

#Region "kDOPTree Structs"
''' <summary>
''' The bounds are six separate Single fields, three Min and three Max, rather than two Vector
''' values.
''' </summary>
Public Structure kDOP
    Public Min0 As Single
    Public Min1 As Single
    Public Min2 As Single
    Public Max0 As Single
    Public Max1 As Single
    Public Max2 As Single
End Structure
Public Structure kDOPCollisionTriangle
    Public v1, v2, v3, MaterialIndex As UInt16
End Structure
Public Structure kDOPNode
    Public BoundingVolume As kDOP
    Public bIsLeaf As Boolean
    Public LeftNode As UInt16
    Public RightNode As UInt16
    Public NumTriangles As UInt16
    ''' <summary>
    ''' If bIsLeaf: Triangle index
    ''' Else:       Left child index
    ''' </summary>
    ''' <remarks></remarks>
    Public StartIndex As UInt16
End Structure
#End Region
