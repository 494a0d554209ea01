''' <summary>
''' Checks property lists through writing, reading back, display and export. OneOfEach fills a
''' Properties with one property of each written type. WrittenAndReadBack adds array entries, writes
''' the list into an export with WriteProperties, reopens the package and reads the list back with
''' GetProperties. The tests then compare values, the ToString, ToSingleLine and T3D text, typed
''' getters, the exact bytes of the info-byte layout, and parsing of struct and enum definitions.
''' </summary>
Public Class PropertiesTests
    ''' <summary>
    ''' The property goes straight onto Props, unlike SetProp, which replaces a property of the same
    ''' name. That is how several entries of one array can live side by side.
    ''' </summary>
    Private Shared Function AddProp(ByVal props As Properties, ByVal name As String, ByVal type As EPropertyType, Optional ByVal index As Integer = 0) As ObjectProperty
        Dim p As New ObjectProperty(props) With {.Name = props.Pkg.AddName(name), .Type = type, .ArrayIndex = index}
        props.Props.Add(p)
        Return p
    End Function

    Private Shared Function AddStruct(ByVal props As Properties, ByVal name As String, ByVal struct As String, ByVal write As Action(Of UnBinaryWriter), Optional ByVal index As Integer = 0) As ObjectProperty
        Dim p As ObjectProperty = AddProp(props, name, EPropertyType.StructProperty, index)
        p.StructName = props.Pkg.AddName(struct)
        ' RawValue holds the struct's bytes exactly as write produced them.
        p.RawValue = Bytes(write)
        Return p
    End Function

    ''' <summary>
    ''' One property of each type that WriteProperties handles, the structs that T3D knows among
    ''' them; Owner and Region refer to the package's first export, Zone1.
    ''' </summary>
    Private Shared Function OneOfEach(ByVal pkg As Package) As Properties
        ' Zone1 is the package's first export, so zone is 1.
        Dim zone As Integer = pkg.AddExport("Zone1", "Actor")
        Dim props As New Properties With {.Pkg = pkg}
        props.SetProp("Health", EPropertyType.IntegerProperty, 100)
        props.SetPropFloat("Speed", 2.5)
        props.SetProp("bHidden", EPropertyType.BooleanProperty, 1)
        props.SetProp("Owner", EPropertyType.ObjectProperty, zone)
        ' -3 is the Actor class import from NewPackage.
        props.SetProp("MyClass", EPropertyType.ClassProperty, -3)
        AddProp(props, "Tag", EPropertyType.NameProperty).StringValue = "Hello"
        AddProp(props, "Msg", EPropertyType.StringProperty).StringValue = "World"
        props.SetProp("After", EPropertyType.IntegerProperty, 7)
        props.SetProp("Skill", EPropertyType.ByteProperty, 3)
        AddStruct(props, "Location", "Vector", Sub(w) w.WriteVector(New Vector(1, 2, 3)))
        AddStruct(props, "Region", "PointRegion", Sub(w)
                                                        ' PointRegion's bytes: a compact zone reference, an
                                                        ' Int32 iLeaf and a byte ZoneNumber.
                                                        w.WriteCompact(zone)
                                                        w.WriteInt32(5)
                                                        w.WriteByte(2)
                                                    End Sub)
        AddStruct(props, "Rotation", "Rotator", Sub(w) w.Write(New Byte() {1, 0, 0, 0, 2, 0, 0, 0, 3, 0, 0, 0}))
        AddStruct(props, "Tint", "Color", Sub(w) w.Write(New Byte() {1, 2, 3, 4}))
        Return props
    End Function

    ''' <summary>
    ''' OneOfEach with arrays, written into an export of a package that is saved and reopened;
    ''' returns the properties read back.
    ''' </summary>
    Private Shared Function WrittenAndReadBack(ByRef written As Properties) As Properties
        Dim pkg As Package = NewPackage()
        Dim props As Properties = OneOfEach(pkg)
        ' Index 0 and 5 are stored in one byte, 200 in two bytes and 70000 in four, so every array
        ' index width is written.
        For Each index As Integer In {0, 5, 200, 70000}
            AddProp(props, "Items", EPropertyType.IntegerProperty, index).IntValue = index + 1
            AddStruct(props, "Path", "Vector", Sub(w) w.WriteVector(New Vector(index, 0, 0)), index)
        Next
        ' This string has characters outside ASCII, which the string encoding must carry through.
        AddProp(props, "Title", EPropertyType.StringProperty).StringValue = "Ωmega €5"
        AddProp(props, "Blob", EPropertyType.ArrayProperty).RawValue = {1, 2}
        ' Holder moves Thing to export index 2, after Zone1 and Holder, which is where the
        ' read-back looks for it.
        AddObject(pkg, "Holder", "Actor")
        With pkg.ExportTable(pkg.AddExport("Thing", "Actor") - 1)
            .Data.W.WriteProperties(props)
            ' The trailing 99 checks that reading properties stops exactly after the None
            ' terminator.
            .Data.W.WriteInt32(99)
        End With
        written = props

        Dim thing As ExportTableItem = Reopen(pkg).ExportTable(2)
        Dim back As Properties = thing.GetProperties()
        Assert.Equal(99, thing.Data.R.ReadInt32())
        Return back
    End Function

    <Fact>
    Public Sub EveryPropertyTypeWritesAndReadsBackWhole()
        Dim written As Properties = Nothing
        Dim back As Properties = WrittenAndReadBack(written)

        ' A boolean is read back as any non-zero value.
        Dim describe = Function(p As ObjectProperty) String.Join("|", p.NameStr, p.Type, p.ArrayIndex, If(p.Type = EPropertyType.BooleanProperty, p.IntValue <> 0, p.IntValue),
                                                                 p.FloatValue, p.StringValue, p.Props.Pkg.GetName(p.StructName), If(p.RawValue Is Nothing, "", BytesToHex(p.RawValue)))
        ' The properties must come back in the same order with the same fields.
        Assert.Equal(written.Props.Select(describe), back.Props.Select(describe))
    End Sub

    <Fact>
    Public Sub PropertiesShowTheirValues()
        Dim back As Properties = WrittenAndReadBack(Nothing)

        Dim lines() As String = back.ToString().Split({Environment.NewLine}, StringSplitOptions.None)
        ' Name properties show bare text and string properties show quotes. Array element 0 shows
        ' no index.
        Assert.Equal({"Health=100", "Speed=2.500000", "bHidden=True", "Owner=Actor'Zone1'", "MyClass=Class'Engine.Actor'", "Tag=Hello",
                      "Msg=""World""", "After=7", "Skill=3", "Location=(X=1.000000,Y=2.000000,Z=3.000000)",
                      "Region=(Zone=Actor'Zone1',iLeaf=5,ZoneNumber=2)", "Rotation=(Pitch=1,Yaw=2,Roll=3)", "Tint=(R=1,G=2,B=3,A=4)", "Items=1"},
                     lines.Take(14))
        Assert.Contains("Items(200)=201", lines)
        Assert.Equal("Blob=01 02", lines.Last())
        ' ToString(True) puts each property's type in parentheses before it.
        Assert.StartsWith("(IntegerProperty) Health=100" & Environment.NewLine & "(FloatProperty) Speed=", back.ToString(True))
        Assert.Contains("(StructProperty Vector) Location=", back.ToString(True))
        Assert.StartsWith("(Health=100,Speed=2.500000,", back.ToSingleLine())
        ' Entry 10 is Region, counted from Health at 0.
        Assert.Equal("StructProperty PointRegion", back.ToStringList()(10).Type)
        ' The indexer ignores case, returns the displayed value with its quotes, and gives "" for
        ' a missing name.
        Assert.Equal("""World""", back("msg"))
        Assert.Equal("", back("Missing"))
        ' When the hint returns True, its ByRef result replaces the displayed value. Here only
        ' Health uses it, and splitting on CR and LF isolates the first line.
        Assert.Equal("Health=seen", back.ToString(hint:=Function(p As ObjectProperty, ByRef r As String)
                                                               r = "seen"
                                                               Return p.NameStr = "Health"
                                                           End Function).Split(CChar(vbCr), CChar(vbLf))(0))

        Assert.Equal(100, back.GetInt("Health"))
        Assert.Equal(-1, back.GetInt("Missing", -1))
        Assert.Equal(2.5F, back.GetFloat("speed"))
        Assert.True(back.GetBool("bHidden"))
        Assert.False(back.GetBool("bMissing"))
        Assert.Equal(New Vector(1, 2, 3), back.GetVector("Location"))
        Assert.Equal(New Vector(9, 9, 9), back.GetVector("Missing", New Vector(9, 9, 9)))
        Dim path As List(Of Vector) = back.GetVectorArray("Path")
        ' The count is the highest index, 70000, plus one. Indexes that were never written read as
        ' zero vectors, as path(4) and path(6) show.
        Assert.Equal(70001, path.Count)
        Assert.Equal({0.0F, 0, 5, 0, 200}, {path(0).X, path(4).X, path(5).X, path(6).X, path(200).X})
        Assert.Equal(New Rotator With {.Pitch = 1, .Yaw = 2, .Roll = 3}, back.GetRotator("Rotation"))
        ' A non-array property gives a one-element list.
        Assert.Equal(3, back.GetRotatorArray("Rotation").Single().Roll)
        ' The zone comes back as the export reference 1, not as text.
        Assert.Equal(New PointRegion With {.Zone = 1, .iLeaf = 5, .ZoneNumber = 2}, back.GetPointRegion("Region"))
        Assert.Equal(New PointRegion(), back.GetPointRegion("Missing"))
        Assert.Equal("(Zone=Actor'Zone1',iLeaf=5,ZoneNumber=2)",
                     SimpleStructs.Parse(back.Props(10).RawValue, New SimpleStructs.StructInfo(SimpleStructs.TypicalStructs(4)), back.Pkg))
    End Sub

    <Fact>
    Public Sub PropertiesBecomeT3DLines()
        Dim pkg As Package = NewPackage()
        Dim props As Properties = OneOfEach(pkg)
        AddStruct(props, "Odd", "Mystery", Sub(w) w.Write(New Byte() {1, 2}))
        props.SetProp("Physics", EPropertyType.ByteProperty, 2)
        props.SetProp("DrawType", EPropertyType.ByteProperty, 99)
        AddProp(props, "Blob", EPropertyType.ArrayProperty).RawValue = {1, 2}
        Dim exporter As New T3DExporter(pkg)

        ' Unlike ToString, T3D quotes names too. Unknown structs and array properties come out as
        ' lines commented with ";" and their bytes in hex. Physics 2 maps to an enum value name,
        ' while DrawType 99, which has no name, stays a number. The list ends with a line break.
        Assert.Equal(String.Join(Environment.NewLine, "Health=100", "Speed=2.500000", "bHidden=True", "Owner=Actor'Zone1'", "MyClass=Class'Engine.Actor'",
                                 "Tag=""Hello""", "Msg=""World""", "After=7", "Skill=3", "Location=(X=1.000000,Y=2.000000,Z=3.000000)",
                                 "Region=(Zone=Actor'Zone1',iLeaf=5,ZoneNumber=2)", "Rotation=(Pitch=1,Yaw=2,Roll=3)", "Tint=(R=1,G=2,B=3,A=4)",
                                 ";Odd=(struct Mystery) 01 02", "Physics=PHYS_Falling", "DrawType=99", ";Blob=(ArrayProperty) 01 02", ""),
                     exporter.PropertiesToT3D(props.Props))

        ' The package's own enum EMood (Calm, Angry) and the byte property Mood that uses it.
        Dim moodEnum As Integer = pkg.AddExport("EMood", "Enum")
        With pkg.ExportTable(moodEnum - 1).Data.W
            ' The enum's data is five fixed bytes ending in 2, then one name compact per value, in
            ' order.
            .Write(New Byte() {0, 0, 0, 0, 2})
            .WriteCompact(pkg.AddName("MOOD_Calm"))
            .WriteCompact(pkg.AddName("MOOD_Angry"))
        End With
        With pkg.ExportTable(pkg.AddExport("Mood", "ByteProperty") - 1).Data.W
            .Write(New Byte(11) {})
            .WriteCompact(0)
            ' The property's data ends with a reference to the EMood export, which ties Mood to
            ' that enum.
            .WriteCompact(moodEnum)
        End With
        ' GetEnums reads the enum links from the reopened package. After that, value 1 of Mood
        ' shows as the second name.
        exporter.GetEnums(Reopen(pkg))
        Dim mood As New Properties With {.Pkg = pkg}
        mood.SetProp("Mood", EPropertyType.ByteProperty, 1)
        Assert.Equal("Mood=MOOD_Angry" & Environment.NewLine, exporter.PropertiesToT3D(mood.Props))
    End Sub

    <Fact>
    Public Sub ChangedPropertiesAreWrittenBackInPlace()
        Dim pkg As Package = NewPackage()
        Dim obj As ExportTableItem = pkg.ExportTable(pkg.AddExport("Thing", "Actor") - 1)
        Dim props As New Properties With {.Pkg = pkg}
        props.SetProp("Health", EPropertyType.IntegerProperty, 100)
        props.SetPropFloat("Speed", 2.5)
        obj.Data.W.WriteProperties(props)

        Dim changed As Properties = obj.GetProperties()
        ' Matching ignores case, so this replaces Health in place, with a new type and value.
        ' Scale, which is new, goes at the end.
        changed.SetProp("health", EPropertyType.ByteProperty, 7)
        changed.SetPropFloat("Scale", 0.5)
        ' Clear empties the data first, so the rewritten list does not land after the old bytes.
        obj.Data.Clear()
        obj.Data.W.WriteProperties(changed)

        Assert.Equal("Health=7" & Environment.NewLine & "Speed=2.500000" & Environment.NewLine & "Scale=0.500000", Reopen(pkg).ExportTable(0).GetProperties().ToString())
    End Sub

    <Fact>
    Public Sub PropertiesAreWrittenInTheInfoByteLayout()
        Dim pkg As Package = NewPackage()
        Dim obj As ExportTableItem = pkg.ExportTable(pkg.AddExport("Thing", "Actor") - 1)
        Dim props As New Properties With {.Pkg = pkg}
        props.SetProp("Health", EPropertyType.IntegerProperty, 100)
        AddProp(props, "Items", EPropertyType.IntegerProperty, 200).IntValue = 5
        AddProp(props, "Items", EPropertyType.IntegerProperty, 70000).IntValue = 6
        props.SetProp("bHidden", EPropertyType.BooleanProperty, 1)
        AddStruct(props, "Location", "Vector", Sub(w) w.WriteVector(New Vector(1, 0, 0)))

        obj.Data.W.WriteProperties(props)

        ' Info byte: type in bits 0-3, size code in bits 4-6, array flag (a boolean's value) in bit 7.
        Dim name = Function(n As String) CByte(pkg.FindName(n))
        ' Health &H22 means size code 2 (four bytes) and type 2. Items has &HA2 with the array
        ' bit, then index 200 as &H80 &HC8 and 70000 as &HC0 01 11 70. bHidden &HD3 carries its
        ' true value in bit 7 and size code 5, followed by a size byte of 0. Location &H3A means
        ' type 10 with size code 3 (12 bytes), followed by the struct name.
        Assert.Equal(New Byte() {name("Health"), &H22, 100, 0, 0, 0,
                                 name("Items"), &HA2, &H80, &HC8, 5, 0, 0, 0,
                                 name("Items"), &HA2, &HC0, &H1, &H11, &H70, 6, 0, 0, 0,
                                 name("bHidden"), &HD3, 0,
                                 name("Location"), &H3A, name("Vector"), 0, 0, &H80, &H3F, 0, 0, 0, 0, 0, 0, 0, 0,
                                 name("None")}, obj.Data.ToArray())
    End Sub

    <Fact>
    Public Sub StructAndEnumDefinitionsParse()
        ' Spaces before and after the name and the format are dropped.
        Dim info As New SimpleStructs.StructInfo(" Pair   (A=<Byte>,S=<ESheerAxis>) ")

        Assert.Equal("Pair", info.Name)
        Assert.Equal({"(A=", ",S=", ")"}, info.Format.Where(Function(t) t.IsText).Select(Function(t) t.Text))
        ' 7 fills A and 2 picks SHEER_XZ from ESheerAxis. The format uses no third byte.
        Assert.Equal("(A=7,S=SHEER_XZ)", SimpleStructs.Parse({7, 2, 99}, info, New Package()))
        ' The cases are: no space between name and format, unbalanced angle brackets, and an
        ' unknown field type.
        For Each bad As String In {"NoSpace", "X (<float>>)", "X (<<float>)", "X (<double>)"}
            Assert.Throws(Of Exception)(Function() New SimpleStructs.StructInfo(bad))
        Next
        ' Any run of spaces separates the enum name and its values.
        Assert.Equal({"SHEER_None", "SHEER_XY"}, New SimpleEnums.EnumInfo("ESheerAxis SHEER_None  SHEER_XY").Values)
        Dim var As New SimpleEnums.EnumVarInfo("EPhysics  Physics")
        Assert.Equal({"EPhysics", "Physics"}, {var.EnumName, var.VarName})
    End Sub
End Class
