' Extends BinaryWriter with encoders that mirror UnBinaryReader: compact integers,
' zero-terminated, fixed-width and bare byte strings, vectors and tagged property lists.
' WriteProperties first works out each payload's size to pick the size code packed into the info
' byte. It then emits name, info byte, struct name, explicit size, array index and payload in the
' order ReadProperties reads them, and closes the list with a "None" name. Package must be set
' first, because that closing name's index comes from Package.AddName.
Imports System.IO, System.Text, UPLib.Utils
Imports UPLib.PackageClasses

''' <summary>
''' A binary writer class with additional features useful
''' for Unreal packages.
''' </summary>
''' <remarks></remarks>
Public Class UnBinaryWriter : Inherits BinaryWriter
    Public Package As Package

    Sub New(ByVal input As Stream)
        MyBase.New(input)
    End Sub

    Public Overloads Sub WriteByte(ByVal value As Byte)
        Write(value)
    End Sub

    'Writes an int with the bit7-continuation-bit system.
    '1: sign
    Public Overloads Sub WriteCompact(ByVal value As Integer)
        Dim num As Byte
        ' A negative value sets the sign bit 80 and continues with its magnitude.
        If value < 0 Then
            num = &H80
            value = -value
        End If
        num = num Or (value And &H3F)
        If value > &H3F Then
            num = num Or &H40
        End If
        WriteByte(num)

        ' Each further byte takes the next 7 bits, with bit 7 set while more follow, at the same
        ' thresholds LengthOfCompact uses. A fifth byte holds the last 5 bits. Example: 129
        ' becomes 41 then 02.
        If value > &H3F Then
            num = (value >> 6) And &H7F
            If value > &H1FFF Then
                num = num Or &H80
            End If
            WriteByte(num)

            If value > &H1FFF Then
                num = (value >> &HD) And &H7F
                If value > &HFFFFF Then
                    num = num Or &H80
                End If
                WriteByte(num)

                If value > &HFFFFF Then
                    num = (value >> &H14) And &H7F
                    If value > &H7FFFFFF Then
                        num = num Or &H80
                    End If
                    WriteByte(num)

                    If value > &H7FFFFFF Then
                        num = (value >> &H1B) And &H1F
                        WriteByte(num)
                    End If
                End If
            End If
        End If
    End Sub

    Public Overloads Sub WriteSingle(ByVal value As Single)
        Write(value)
    End Sub

    Public Overloads Sub WriteVector(ByVal value As Vector)
        WriteSingle(value.X)
        WriteSingle(value.Y)
        WriteSingle(value.Z)
    End Sub

    Public Overloads Sub WriteInt32(ByVal value As Integer)
        Write(value)
    End Sub

    Public Overloads Sub WriteInt16(ByVal value As Int16)
        Write(value)
    End Sub

    Public Overloads Sub WriteUInt32(ByVal value As UInt32)
        Write(value)
    End Sub

    Public Overloads Sub WriteUInt16(ByVal value As UInt16)
        Write(value)
    End Sub

    Public Overloads Sub WriteZString(ByVal value As String)
        For i As Integer = 0 To value.Length - 1
            ' Each character's code is converted to Byte, so a character above 255 throws
            ' OverflowException. WriteProperties switches such strings to the 2-byte form.
            WriteByte(Char.ConvertToUtf32(value, i))
        Next
        WriteByte(0)
    End Sub

    Public Overloads Sub WriteFixedString(ByVal value As String, ByVal len As Integer)
        ' Writes at most len characters, then pads with zeros up to len. For example, "abc" with 5
        ' gives 61 62 63 00 00, while "abcdef" with 3 gives 61 62 63 and no terminator.
        For n As Integer = 0 To Math.Min(value.Length - 1, len - 1)
            WriteByte(Char.ConvertToUtf32(value, n))
        Next
        If len > value.Length Then
            For n As Integer = 0 To len - value.Length - 1
                WriteByte(0)
            Next
        End If
    End Sub

    Public Overloads Sub WriteNonTerminatedString(ByVal value As String)
        For i As Integer = 0 To value.Length - 1
            WriteByte(Char.ConvertToUtf32(value, i))
        Next
    End Sub

    Public Overloads Sub WriteProperties(ByVal value As Properties)
        For Each prop In value.Props
            WriteCompact(prop.Name)

            Dim propSize As Integer = 0
            ' Text with a character above 255 takes the two-byte form, whose length is negative.
            Dim wide As Boolean = prop.Type = EPropertyType.StringProperty AndAlso prop.StringValue.Any(Function(c) AscW(c) > 255)
            Select Case prop.Type
                Case EPropertyType.BooleanProperty
                    ' A size of 0 matches no fixed code, so booleans get CheckNextByte and an
                    ' explicit size byte of 0.
                    propSize = 0
                Case EPropertyType.ByteProperty
                    propSize = 1
                Case EPropertyType.IntegerProperty, EPropertyType.FloatProperty
                    propSize = 4
                Case EPropertyType.ClassProperty, EPropertyType.ObjectProperty
                    propSize = LengthOfCompact(prop.IntValue)
                ' Both texts are written with their zero terminator, which ReadProperties reads as
                ' part of the size (names) or of the length (strings).
                Case EPropertyType.NameProperty
                    propSize = prop.StringValue.Length + 1
                Case EPropertyType.StringProperty
                    ' The size is a compact length prefix plus the characters and terminator, at 1
                    ' or 2 bytes each; narrow "abc" gives 1 + 4 = 5. LengthOfCompact takes the
                    ' magnitude, so the negative wide prefix counts the same.
                    propSize = LengthOfCompact(prop.StringValue.Length + 1) + (prop.StringValue.Length + 1) * If(wide, 2, 1)
                Case Else
                    propSize = prop.RawValue.GetLength(0)
            End Select

            Dim propSizeType As EPropertySize
            ' Exact sizes 1, 2, 4, 12 and 16 have their own codes. Any other size gets the
            ' smallest explicit size field that holds it, so 5 is written as a code plus one byte
            ' and 300 as a code plus two.
            Select Case propSize
                Case 1 : propSizeType = EPropertySize.Size1
                Case 2 : propSizeType = EPropertySize.Size2
                Case 4 : propSizeType = EPropertySize.Size4
                Case 12 : propSizeType = EPropertySize.Size12
                Case 16 : propSizeType = EPropertySize.Size16
                Case Is <= &HFF : propSizeType = EPropertySize.CheckNextByte
                Case Is <= &HFFFF : propSizeType = EPropertySize.CheckNextWord
                Case Else : propSizeType = EPropertySize.CheckNextInt
            End Select

            Dim isArray As Boolean
            If prop.Type = EPropertyType.BooleanProperty Then
                ' For booleans, bit 7 holds the value itself. For other types, index 0 is written
                ' as a non-array entry with no index bytes.
                isArray = prop.IntValue <> 0
            Else
                isArray = prop.ArrayIndex > 0
            End If

            WriteByte(prop.Type Or (propSizeType << 4) Or ((CType(If(isArray, 1, 0), Byte)) << 7))

            If prop.Type = EPropertyType.StructProperty Then WriteCompact(prop.StructName)
            Select Case propSizeType
                Case EPropertySize.CheckNextByte : WriteByte(propSize)
                Case EPropertySize.CheckNextWord : WriteUInt16(propSize)
                Case EPropertySize.CheckNextInt : WriteInt32(propSize)
            End Select

            If isArray And prop.Type <> EPropertyType.BooleanProperty Then
                ' Indexes up to 3F fit in one byte. Up to 3FFF they use two bytes with marker 80,
                ' and above that four bytes with marker C0. Example: 258 swaps to 0x0201, gains
                ' the marker as 0x0281 and is stored as 81 02, which ReadProperties decodes back
                ' to 258.
                If prop.ArrayIndex <= &H3F Then
                    WriteByte(prop.ArrayIndex)
                ElseIf prop.ArrayIndex <= &H3FFF Then
                    WriteInt16(SwapEndianness(CType(prop.ArrayIndex, Int16)) Or &H80)
                Else
                    WriteInt32(SwapEndianness(prop.ArrayIndex) Or &HC0)
                End If
            End If

            Select Case prop.Type
                Case EPropertyType.ByteProperty : WriteByte(prop.IntValue)
                Case EPropertyType.IntegerProperty : WriteInt32(prop.IntValue)
                Case EPropertyType.BooleanProperty
                    ' Nothing to write
                Case EPropertyType.FloatProperty : WriteSingle(prop.FloatValue)
                Case EPropertyType.ObjectProperty, EPropertyType.ClassProperty : WriteCompact(prop.IntValue)
                Case EPropertyType.StringProperty
                    If wide Then
                        ' The wide form writes a negated count that includes the terminator, then
                        ' each UTF-16 unit and a zero unit.
                        WriteCompact(-(prop.StringValue.Length + 1))
                        For Each c As Char In prop.StringValue & vbNullChar
                            WriteUInt16(AscW(c))
                        Next
                    Else
                        ' In the narrow form, the count includes the zero that WriteZString
                        ' appends.
                        WriteCompact(prop.StringValue.Length + 1)
                        WriteZString(prop.StringValue)
                    End If
                Case EPropertyType.NameProperty : WriteZString(prop.StringValue)
                ' Structs and other types are written back as their raw bytes, unchanged.
                Case Else : Write(prop.RawValue)
            End Select
        Next

        WriteCompact(Package.AddName("None"))
    End Sub
End Class
