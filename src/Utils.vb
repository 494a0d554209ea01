' Shared helpers for the package reader and writer: byte-order swaps used by the array index
' encodings, invariant-culture number text, and case-insensitive comparisons in which an empty
' name counts as "None". It also provides the byte count of a compact integer, plus small checks
' and list utilities. LengthOfCompact must keep the same thresholds as
' UnBinaryWriter.WriteCompact, because WriteProperties uses it to predict sizes it then writes.
Imports System.Text, System.Globalization, System.IO

''' <summary>
''' General utility functions, a.k.a. "the kitchen sink" module.
''' </summary>
''' <remarks></remarks>
Public Module Utils
    'something the VB library lacks.
    Public Function SwapEndianness(ByVal num As Integer) As Integer
        ' Right shift on Integer keeps the sign, hence the mask after shifting. Example:
        ' 0x11223344 becomes 0x44332211.
        Dim v As Integer = (num >> 24) And &HFF
        v = v Or ((num And &HFF0000) >> 8)
        v = v Or ((num And &HFF00) << 8)
        v = v Or ((num And &HFF) << 24)
        Return v
    End Function
    Public Function SwapEndianness(ByVal num As Short) As Short
        Dim v As Short = (num >> 8) And &HFFS
        v = v Or ((num And &HFFS) << 8)
        Return v
    End Function
    'truly, it does.
    Public Sub Swap(Of T)(ByRef A As T, ByRef B As T)
        'this "ByRef" means that the A/B variables are passes by reference
        'instead of value (passed by value is the
        'default in VB).
        Dim C As T = A
        A = B
        B = C
    End Sub

    Public Function NumToStr(ByVal val As Single) As String
        ' Uses six decimals and a "." separator regardless of locale, so 1.5 gives "1.500000".
        Return val.ToString("F6", CultureInfo.InvariantCulture)
    End Function

    Public Function StrToNum(ByVal str As String) As Single
        ' Throws FormatException on text that is not a number.
        Return Single.Parse(str, CultureInfo.InvariantCulture)
    End Function

    Public Function IsNumWeird(ByVal num As Single) As Boolean
        Return Single.IsNaN(num) OrElse Single.IsInfinity(num) OrElse Math.Abs(num) > 1000000
    End Function

    Public Function IsAtLeastOneVectorWeird(ByVal vects As List(Of Vector)) As Boolean
        For i As Integer = 0 To vects.Count - 1
            If vects(i).IsWeird() Then Return True
        Next
        Return False
    End Function

    Public Function StrEq(ByVal str1 As String, ByVal str2 As String) As Boolean
        Return String.Equals(str1, str2, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function NameEq(ByVal name1 As String, ByVal name2 As String) As Boolean
        ' In VB, comparing Nothing with "" is also true, so empty or missing names both equal
        ' "None", case-insensitively.
        If name1 = "" Then name1 = "None"
        If name2 = "" Then name2 = "None"
        Return StrEq(name1, name2)
    End Function

    Public Function BytesToHex(ByVal bytes As Byte()) As String
        Dim sb As New StringBuilder()
        For i As Integer = 0 To bytes.GetUpperBound(0)
            ' Bytes are zero-padded to two digits and separated by spaces, so {0A, FF} gives "0A
            ' FF". An empty array gives "".
            If bytes(i) < &H10 Then sb.Append("0"c)
            sb.Append(bytes(i).ToString("X"))
            If i < bytes.GetUpperBound(0) Then sb.Append(" "c)
        Next
        Return sb.ToString()
    End Function

    Public Function LengthOfCompact(ByVal num As Integer) As Integer
        ' Uses the magnitude because the sign is only a bit in the first byte. So 129 needs 2
        ' bytes and -5 needs 1.
        num = Math.Abs(num)
        If num > &H7FFFFFF Then
            Return 5
        ElseIf num > &HFFFFF Then
            Return 4
        ElseIf num > &H1FFF Then
            Return 3
        ElseIf num > &H3F Then
            Return 2
        Else
            Return 1
        End If
    End Function

    Public Function InMyDir(ByVal path As String) As String
        Return IO.Path.Combine(My.Application.Info.DirectoryPath, path)
    End Function

    Public Sub Assert(ByVal condition As Boolean, Optional ByVal message As String = "")
        If Not condition Then
            Dim msgRes As String = ""
            If message = "" Then
                msgRes = "Assertion failed!"
            Else
                msgRes = "Assertion failed: " & message
            End If
            Throw New Exception(msgRes)
        End If
    End Sub

    Public Function EnsureBool(ByVal num As Integer) As Boolean
        ' Only 0 and 1 are accepted; any other value, such as -1, throws.
        If num = 1 Then Return True
        If num = 0 Then Return False
        Throw New FormatException("Not a boolean")
    End Function

    Public Function IsOneOf(ByVal value As String, ByVal options As String()) As Boolean
        For i As Integer = 0 To options.Length - 1
            If StrEq(value, options(i)) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Sets a list's item at the specified index, or appends stuff
    ''' to the list until it reaches the specified length then
    ''' appends the given item.
    ''' </summary>
    Public Sub ListSet(Of T)(ByVal list As List(Of T), ByVal index As Integer, ByVal item As T)
        If index < 0 Then Throw New IndexOutOfRangeException()

        If index < list.Count Then
            list(index) = item
        ElseIf index >= list.Count Then
            Dim num As T
            ' Gaps are filled with T's default value. For example, setting index 4 on a 2-item
            ' list adds defaults at 2 and 3, then the item.
            For i As Integer = 0 To index - list.Count - 1
                list.Add(num)
            Next
            list.Add(item)
        End If
    End Sub
End Module
