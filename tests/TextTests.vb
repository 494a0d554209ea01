' Checks the small helpers: an indenting stream writer, byte order swaps, name comparison, a list
' setter that grows the list, fixed-size and zero-terminated strings, and vector arithmetic.
Imports System.IO

Public Class TextTests
    <Fact>
    Public Sub IndentedLinesKeepTheirIndentAcrossLineBreaks()
        Dim stream As New MemoryStream()
        ' At Indent 2 the output starts with 8 spaces, so each level adds four.
        Dim w As New UnStreamWriter(stream) With {.NewLine = vbLf, .Indent = 2}

        ' The line after an embedded line break gets the same indent.
        w.WriteIndLine("a" & vbLf & "b")
        w.Indent = 1
        w.WriteInd("c")
        w.Flush()

        Assert.Equal("        a" & vbLf & "        b" & vbLf & "    c", Text.Encoding.UTF8.GetString(stream.ToArray()))
    End Sub

    <Fact>
    Public Sub ByteOrderNamesAndListsFollowTheirRules()
        Assert.Equal(&H78563412, SwapEndianness(&H12345678))
        Assert.Equal(&H1234S, SwapEndianness(&H3412S))
        ' &HFF000000 is a negative Integer here, and swapping its bytes gives &HFF.
        Assert.Equal(&HFF, SwapEndianness(&HFF000000))
        ' An empty name counts as equal to "none".
        Assert.True(NameEq("", "none"))
        Assert.True(NameEq("ACTOR", "actor"))
        Assert.False(NameEq("Actor", "Actors"))

        Dim list As New List(Of Integer) From {1, 2}
        ' Writing at index 4 fills the new slots 2 and 3 with zeros first.
        ListSet(list, 4, 9)
        ListSet(list, 0, 5)
        Assert.Equal({5, 2, 0, 0, 9}, list)
        Assert.Throws(Of IndexOutOfRangeException)(Sub() ListSet(list, -1, 0))
    End Sub

    <Fact>
    Public Sub FixedAndTerminatedStringsTakeTheirSpace()
        Dim buf As New BinaryBuffer(0, False)
        buf.W.WriteFixedString("ab", 4)
        buf.W.WriteFixedString("abcdef", 3)
        buf.W.WriteZString("xy")
        buf.W.Write(New Byte() {Asc("h"), 0, Asc("i"), 0, 0, 0, 9})
        ' 4 fixed bytes + 3 truncated bytes + 3 for "xy" with its zero + 7 raw bytes = 17.
        Assert.Equal(17, buf.Size)

        buf.Position = 0
        Assert.Equal("ab", buf.R.ReadFixedZString(4))
        Assert.Equal("abc", buf.R.ReadFixedZString(3))
        Assert.Equal("xy", buf.R.ReadZString())
        ' This reads three 16-bit characters (6 bytes), stops the text at the zero character, and
        ' leaves 9 as the next byte.
        Assert.Equal("hi", buf.R.ReadFixedZString16(3))
        Assert.Equal(9, buf.R.ReadByte())
    End Sub

    <Fact>
    Public Sub VectorsAddScaleAndCross()
        Dim a As New Vector(1, 2, 3), b As New Vector(4, 5, 6)

        Assert.Equal(New Vector(5, 7, 9), a + b)
        Assert.Equal(New Vector(-3, -3, -3), a - b)
        Assert.Equal(New Vector(2, 4, 6), a * 2)
        Assert.Equal(New Vector(2, 4, 6), 2 * a)
        Assert.Equal(New Vector(0.5, 1, 1.5), a / 2)
        Assert.Equal(32.0F, Vector.Dot(a, b))
        Assert.Equal(New Vector(-3, 6, -3), Vector.Cross(a, b))
        Assert.Equal(New Vector(3, -6, 3), Vector.Cross(b, a))
        Assert.Equal(5.0F, New Vector(3, 4, 0).Length)
        Assert.Equal(New Vector(0.6, 0.8, 0), New Vector(3, 4, 0).Normalized())
        ' NaN never compares equal, so two identical vectors containing NaN are unequal.
        Assert.True(New Vector(0, Single.NaN, 0) <> New Vector(0, Single.NaN, 0))
        Assert.True(New Vector(0, 2000000, 0).IsWeird())
        Assert.Equal("(X=1.000000,Y=2.000000,Z=3.000000)", a.ToPropertyString())
    End Sub
End Class
