''' <summary>
''' Turns raw binary struct data into readable text by following templates. StructInfo compiles a
''' definition of the form "Name template" into a sequence of literal-text tokens and
''' typed-placeholder tokens. Parse walks those tokens in order: it appends each literal as it is
''' and reads one value from the byte stream for each placeholder. The placeholder order must
''' therefore match the binary layout exactly. Object placeholders are resolved through the package,
''' and esheeraxis placeholders through ESheerAxisInfo.
''' </summary>
Public Module SimpleStructs
    Public Class StructInfo
        Public Name As String
        Public Format As New List(Of StructFormatToken)
        Public Sub New(ByVal definition As String)
            ' The name is the text before the first space. The rest is trimmed and becomes the
            ' template, so padding used to align names is dropped.
            definition = definition.Trim
            Dim space As Integer = definition.IndexOf(" "c)
            If space = -1 Then Throw New Exception("Bad struct definition")
            Name = definition.Substring(0, space)
            definition = definition.Substring(space + 1)
            definition = definition.Trim
            ' inField is true between '<' and '>'. curTypeString collects either pending literal
            ' text or a placeholder type name.
            Dim inField As Boolean = False
            Dim curTypeString As String = ""
            For k As Integer = 0 To definition.Length - 1
                If definition(k) = "<"c Then
                    If Not inField Then
                        ' The pending literal is added even when it is empty, so Format alternates
                        ' text and field and both starts and ends with text. Vector yields 7
                        ' tokens: "(X=", float, ",Y=", float, ",Z=", float, ")".
                        Format.Add(New StructFormatToken With {
                                .IsText = True,
                                .Text = curTypeString
                        })
                        inField = True
                        curTypeString = ""
                    Else
                        ' Nested '<' is rejected.
                        Throw New Exception("Bad struct definition")
                    End If
                ElseIf definition(k) = ">"c Then
                    If inField Then
                        Dim vt As StructVarType
                        ' Type names are matched case-insensitively, and any other name throws.
                        Select Case curTypeString.ToLower
                            Case "byte"
                                vt = StructVarType.T_Byte
                            Case "int"
                                vt = StructVarType.T_Int
                            Case "float"
                                vt = StructVarType.T_Float
                            Case "object"
                                vt = StructVarType.T_Object
                            Case "esheeraxis"
                                vt = StructVarType.T_ESheerAxis
                            Case Else
                                Throw New Exception("Bad struct definition")
                        End Select
                        Format.Add(New StructFormatToken With {
                                .IsText = False,
                                .VarType = vt
                        })
                        inField = False
                        curTypeString = ""
                    Else
                        ' A '>' without an opening '<' throws.
                        Throw New Exception("Bad struct definition")
                    End If
                Else
                    curTypeString &= definition(k)
                End If
            Next
            ' Adds the trailing literal, such as the closing ")".
            Format.Add(New StructFormatToken With {
                    .IsText = True,
                    .Text = curTypeString
            })
        End Sub
    End Class
    ''' <summary>
    ''' Only angle brackets mark fields, and nested parentheses are plain text. Scale therefore
    ''' reads flat: four floats and then one byte.
    ''' </summary>
    Public TypicalStructs As String() = New String() {"Vector      (X=<float>,Y=<float>,Z=<float>)", _
                                                      "Color       (R=<byte>,G=<byte>,B=<byte>,A=<byte>)", _
                                                      "Rotator     (Pitch=<int>,Yaw=<int>,Roll=<int>)", _
                                                      "Scale       (Scale=(X=<float>,Y=<float>,Z=<float>),SheerRate=<float>,SheerAxis=<esheeraxis>)", _
                                                      "PointRegion (Zone=<object>,iLeaf=<int>,ZoneNumber=<byte>)", _
                                                      "Coords      (Origin=(X=<float>,Y=<float>,Z=<float>),XAxis=(X=<float>,Y=<float>,Z=<float>),YAxis=(X=<float>,Y=<float>,Z=<float>),ZAxis=(X=<float>,Y=<float>,Z=<float>))"}
    Public Enum StructVarType
        T_Byte
        T_Int
        T_Float
        T_Object
        T_ESheerAxis
    End Enum
    Public Structure StructFormatToken
        ''' <summary>
        ''' IsText decides which member is used: Text for literals, VarType for placeholders.
        ''' </summary>
        Public IsText As Boolean
        Public VarType As StructVarType
        Public Text As String
    End Structure
    Public Function Parse(rawData As Byte(), structInfo As StructInfo, pkg As PackageClasses.Package) As String
        ' The reader advances through rawData as fields are read. Bytes left after the last
        ' placeholder are ignored.
        Dim reader As New UnBinaryReader(New IO.MemoryStream(rawData))
        reader.Pkg = pkg
        Dim sb As New System.Text.StringBuilder
        For Each token As StructFormatToken In structInfo.Format
            If token.IsText Then
                sb.Append(token.Text)
            Else
                Dim o As String = ""
                Select Case token.VarType
                    Case StructVarType.T_Byte
                        o = CStr(reader.ReadByte)
                    Case StructVarType.T_Int
                        o = CStr(reader.ReadInt32)
                    Case StructVarType.T_Float
                        o = Utils.NumToStr(reader.ReadSingle)
                    Case StructVarType.T_Object
                        ' Objects are stored as a compact index, which pkg turns into a full name.
                        o = pkg.GetFullObjectName(reader.ReadCompact, True)
                    Case StructVarType.T_ESheerAxis
                        ' A byte of 7 or more is past the end of Values and throws.
                        o = ESheerAxisInfo.Values(reader.ReadByte)
                End Select
                sb.Append(o)
            End If
        Next
        Return sb.ToString
    End Function
End Module
