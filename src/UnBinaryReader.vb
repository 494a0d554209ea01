' Extends BinaryReader to decode Unreal package data: compact variable-length integers,
' zero-terminated byte and UTF-16 strings, vectors, rotators, colors and tagged property lists.
' ReadProperties takes name, struct and object indices from ReadCompact and strings from
' ReadFixedZString or ReadFixedZString16, and it stops at the entry whose name resolves to "None".
' Pkg must be assigned before ReadCompact or ReadProperties is called, because both consult it.
' UnBinaryWriter writes the same layouts back.
Imports System.IO, System.Text, UPLib.Utils
Imports UPLib.PackageClasses
Imports System.Drawing

''' <summary>
''' A binary reader class with additional features useful
''' for Unreal packages.
''' </summary>
''' <remarks></remarks>
Public Class UnBinaryReader : Inherits BinaryReader
    Public Pkg As Package

    Sub New(ByVal input As Stream)
        MyBase.New(input)
    End Sub

    Sub New(ByVal file As String)
        MyBase.New(New FileStream(file, FileMode.Open, FileAccess.Read))
    End Sub

    Public Function ReadInts(ByVal count As Integer) As Integer()
        Dim nums(count - 1) As Integer
        For i As Integer = 0 To count - 1
            nums(i) = ReadInt32()
        Next
        Return nums
    End Function

    Public Function ReadCompact() As Integer
        ' For this one version and licensee combination, compact values are stored as plain 4-byte
        ' integers.
        If Pkg.PackageVersion = 127 And Pkg.LicenseeMode = 34 Then
            Return ReadInt32()
        End If

        Dim num As Integer = 0
        Dim neg As Boolean = False
        Dim cb As Integer = 0
        'under UE2 there are zeros at the end.
        Dim c As Byte
        ' In the first byte, bit 7 is the sign, bit 6 means more bytes follow, and bits 0-5 are
        ' the low value bits. Bytes two to four each add 7 bits at shifts 6, 13 and 20, and
        ' continue while their bit 7 is set. A fifth byte adds its low 5 bits at shift 27 and ends
        ' the loop. Example: 41 02 gives 1, then adds 2 << 6 = 128, so the result is 129.
        Do
            c = ReadByte()
            If cb = 0 Then
                If (c And &H80) > 0 Then
                    neg = True
                End If
                num = num Or (c And &H3F)
                If (c And &H40) = 0 Then
                    Exit Do
                End If
            Else
                If cb = 4 Then
                    num = num Or ((c And &H1F) << 27)
                Else
                    num = num Or ((c And &H7F) << (6 + (cb - 1) * 7))
                    If (c And &H80) = 0 Then
                        Exit Do
                    End If
                End If
            End If
            cb += 1
        Loop While cb <= 4

        ' Perform integer sign-extension of negative numbers
        If neg Then
            ' The magnitude is negated, so the single byte 85 gives -5.
            num *= -1
        End If
        Return num
    End Function

    Public Function ReadZString() As String
        Dim str As New StringBuilder()
        Do
            Dim c As Byte = ReadByte()
            If c <> 0 Then
                ' Each byte becomes the character with that code, from 0 to 255. The terminating
                ' zero is consumed but not returned.
                str.Append(Char.ConvertFromUtf32(c))
            Else
                Exit Do
            End If
        Loop
        Return str.ToString()
    End Function

    Public Function ReadFixedZString(ByVal length As Integer) As String
        Dim str As New StringBuilder()
        Dim end_position As Long = BaseStream.Position
        For i As Integer = 0 To length - 1
            Dim c As Byte = ReadByte()
            If c <> 0 Then
                str.Append(Char.ConvertFromUtf32(c))
            Else
                ' This skips the rest of the field, so exactly length bytes are consumed whether
                ' or not a zero appears. With length 5 and bytes 61 62 00 78 78, the result is
                ' "ab" and the stream ends at start + 5.
                BaseStream.Position = end_position + length
                Exit For
            End If
        Next
        Return str.ToString()
    End Function

    Public Function ReadFixedZString16(ByVal lengthChars As Integer) As String
        Dim str As New StringBuilder()
        Dim end_position As Long = BaseStream.Position
        For i As Integer = 0 To lengthChars - 1
            Dim c As UInt16 = ReadUInt16()
            If c <> 0 Then
                str.Append(ChrW(c))
            Else
                BaseStream.Position = end_position + (lengthChars * 2)
                Exit For
            End If
        Next
        Return str.ToString()
    End Function

    Public Function ReadVector() As Vector
        Dim x As Single = ReadSingle()
        Dim y As Single = ReadSingle()
        Dim z As Single = ReadSingle()
        Return New Vector(x, y, z)
    End Function

    Public Function ReadRotator() As Rotator
        Return New Rotator() With {.Pitch = ReadInt32(), .Yaw = ReadInt32(), .Roll = ReadInt32()}
    End Function

    Public Function ReadColor() As Color
        Dim b, g, r, a As Byte
        r = ReadByte()
        g = ReadByte()
        b = ReadByte()
        a = ReadByte()
        Return Color.FromArgb(a, r, g, b)
    End Function

    Public Function ReadProperties() As Properties
        Dim props As New Properties
        Dim list As New List(Of ObjectProperty)
        Do
            Dim prop As New ObjectProperty(props)
            prop.Name = ReadCompact()
            If NameEq(Pkg.GetName(prop.Name), "None") Then Exit Do
            ' The info byte holds the type in bits 0-3, the size code in bits 4-6, and the array
            ' flag in bit 7. For booleans, bit 7 is the value itself.
            Dim info As Byte = ReadByte()
            Dim valueType As EPropertyType = CType(info And &HF, EPropertyType)
            prop.Type = valueType
            If valueType = EPropertyType.StructProperty Then
                prop.StructName = ReadCompact()
            End If
            Dim sizeType As EPropertySize = CType(CByte(info >> 4) And 7, EPropertySize)
            Dim size As Integer
            Select Case sizeType
                Case EPropertySize.Size1
                    size = 1
                Case EPropertySize.Size2
                    size = 2
                Case EPropertySize.Size4
                    size = 4
                Case EPropertySize.Size12
                    size = 12
                Case EPropertySize.Size16
                    size = 16
                Case EPropertySize.CheckNextByte
                    size = ReadByte()
                Case EPropertySize.CheckNextWord
                    size = ReadUInt16()
                Case EPropertySize.CheckNextInt
                    size = ReadUInt32()
            End Select
            Dim isArray As Boolean = (info >> 7) <> 0
            If isArray And valueType <> EPropertyType.BooleanProperty Then
                Dim i As Integer
                Dim v As Byte = ReadByte()
                ' Top bits 11 mark a 4-byte index and 10 a 2-byte one. The stream steps back so
                ' the marker byte is part of the wider read, then the marker bits are masked off
                ' and the bytes reversed. Example: 81 02 reads as 0x0281, masks to 0x0201 and
                ' swaps to 258.
                If (v And &HC0) = &HC0 Then
                    BaseStream.Position -= 1
                    i = SwapEndianness(ReadInt32() And &HFFFFFF3F)
                ElseIf (v And &H80) = &H80 Then
                    BaseStream.Position -= 1
                    i = SwapEndianness(ReadInt16() And &HFF7FS)
                Else
                    i = v
                End If
                prop.ArrayIndex = i
            End If

            ' Fixed-width types are read by type alone. The size is used only for names, structs
            ' and unknown types.
            Select Case valueType
                Case EPropertyType.ByteProperty : prop.IntValue = ReadByte()
                Case EPropertyType.IntegerProperty : prop.IntValue = ReadInt32()
                ' Booleans carry no payload. VB converts True to -1, so the stored value is -1 or
                ' 0.
                Case EPropertyType.BooleanProperty : prop.IntValue = CInt(isArray)
                Case EPropertyType.FloatProperty : prop.FloatValue = ReadSingle()
                Case EPropertyType.ObjectProperty : prop.IntValue = ReadCompact()
                Case EPropertyType.ClassProperty : prop.IntValue = ReadCompact()
                Case EPropertyType.StringProperty
                    Dim len As Integer = ReadCompact()
                    ' A negative length means that many UTF-16 units, and a positive one means
                    ' that many bytes. Both counts include the terminator.
                    If len < 0 Then
                        prop.StringValue = ReadFixedZString16(-len)
                    Else
                        prop.StringValue = ReadFixedZString(len)
                    End If
                Case EPropertyType.NameProperty : prop.StringValue = ReadFixedZString(size)
                Case EPropertyType.StructProperty
                    prop.RawValue = ReadBytes(size)
                Case Else
                    prop.RawValue = ReadBytes(size)
            End Select

            prop.Props = props
            list.Add(prop)
        Loop

        props.Pkg = Pkg
        props.Props = list
        Return props
    End Function
End Class
