' Checks that a package built in memory survives a save and reload, along with the loader's checks
' and lookups. NewPackage and AddObject build the package, Reopen saves it to a temporary file and
' loads it, and AssertSameTables or direct asserts compare the result. Other tests cover rejected
' files, export data that moves when it grows, absolute offsets that Save patches inside sound and
' texture data, a level's actor list, name and object lookups, and compact integers whose encoding
' depends on the reading package.
Imports System.IO

Public Class PackageTests
    ''' <summary>
    ''' Names, imports and exports must match position by position. Imports are compared through
    ''' their package, class and object name strings, and exports by class, name, flags and every
    ''' data byte. Export offsets are left out because a save may move the data.
    ''' </summary>
    Private Shared Sub AssertSameTables(ByVal pkg As Package, ByVal re As Package)
        Assert.Equal(pkg.NameTable.Select(Function(n) n.Name), re.NameTable.Select(Function(n) n.Name))
        Assert.Equal(pkg.ImportTable.Select(Function(i) i.ClassPackageStr & " " & i.ClassNameStr & " " & i.ObjectNameStr),
                     re.ImportTable.Select(Function(i) i.ClassPackageStr & " " & i.ClassNameStr & " " & i.ObjectNameStr))
        Assert.Equal(pkg.ExportTable.Count, re.ExportTable.Count)
        For i As Integer = 0 To pkg.ExportTable.Count - 1
            Assert.Equal(pkg.ExportTable(i).ClassRef, re.ExportTable(i).ClassRef)
            Assert.Equal(pkg.ExportTable(i).ObjectNameStr, re.ExportTable(i).ObjectNameStr)
            Assert.Equal(pkg.ExportTable(i).ObjectFlags, re.ExportTable(i).ObjectFlags)
            Assert.Equal(pkg.ExportTable(i).Data.ToArray(), re.ExportTable(i).Data.ToArray())
        Next
    End Sub

    <Fact>
    Public Sub MadePackageSavesAndReopensWhole()
        Dim pkg As Package = NewPackage()
        pkg.SetRandomGUID()
        ' Names alone already outnumber 9 here, so the check that NameCount comes back as 9 shows
        ' that the generation is stored as given, not recounted.
        pkg.Generations.Add(New Generation With {.ExportCount = 2, .NameCount = 9})
        AddObject(pkg, "Thing", "Actor", Sub(w) w.WriteInt32(12345))
        ' The third argument gives the export the outer Engine, which is import -2 after Core at
        ' -1. The second assert after the reload checks this.
        pkg.AddExport("Inner", "Actor", "Engine")
        ' AddName ignores case, so "none" gives back the index of the existing "None" instead of
        ' adding a duplicate.
        Assert.Equal(pkg.AddName("none"), pkg.AddName("None"))
        Dim light As String = "Thing"
        ' The argument is ByRef: because "Thing" is already a name, AddUniqueName changes the
        ' string to "Thing_2".
        pkg.AddUniqueName(light)
        Assert.Equal("Thing_2", light)

        Dim re As Package = Reopen(pkg)

        Assert.Equal(&H9E2A83C1, re.Signature)
        Assert.Equal(68S, re.PackageVersion)
        ' No flags are set on the package, yet the reloaded one reports PKG_AllowDownload.
        Assert.Equal(EPackageFlags.PKG_AllowDownload, re.PackageFlags)
        Assert.Equal(pkg.GUID, re.GUID)
        Assert.Equal(9, re.Generations.Single().NameCount)
        AssertSameTables(pkg, re)
        ' Import 2 is the Actor class, and its outer is Engine (-2).
        Assert.Equal(-2, re.ImportTable(2).Package)
        Assert.Equal(-2, re.ExportTable(1).Package)
        ' Inner has no data, so its recorded size is 0.
        Assert.Equal(0, re.ExportTable(1).OriginalSize)
    End Sub

    <Fact>
    Public Sub OldLayoutKeepsHeritageAndNamesWithoutPrefix()
        ' Version 45 takes the older layout, where the GUID from SetRandomGUID ends up as the
        ' single heritage table entry.
        Dim pkg As Package = NewPackage(45)
        pkg.SetRandomGUID()
        AddObject(pkg, "Thing", "Actor", Sub(w) w.WriteInt32(7))

        Dim re As Package = Reopen(pkg)

        AssertSameTables(pkg, re)
        Assert.Equal(pkg.HeritageTable.Single().GUID, re.HeritageTable.Single().GUID)
    End Sub

    <Fact>
    Public Sub RefusesWhatIsNoPackageAndBadObjectOffsets()
        Dim junk As String = TempFile()
        ' 64 zero bytes lack the package signature, so the constructor throws.
        File.WriteAllBytes(junk, New Byte(63) {})
        Assert.Equal("Not an Unreal file.", Assert.Throws(Of Exception)(Function() New Package(junk)).Message)

        Dim pkg As Package = NewPackage()
        AddObject(pkg, "Thing", "Actor", Sub(w) w.WriteInt32(7))
        Dim saved As String = TempFile()
        pkg.Save(saved)
        Dim data() As Byte = File.ReadAllBytes(saved)
        ' The only export's entry: class, super, Int32 outer, name, Int32 flags, size, offset.
        data(BitConverter.ToInt32(data, 24) + 12) = &H81
        File.WriteAllBytes(saved, data)
        Assert.Equal("Bad object data in package.", Assert.Throws(Of Exception)(Function() New Package(saved)).Message)
    End Sub

    <Fact>
    Public Sub GrownObjectMovesToTheEndAndTheRestStay()
        Dim pkg As Package = NewPackage()
        AddObject(pkg, "First", "Actor", Sub(w) w.WriteInt32(1))
        AddObject(pkg, "Second", "Actor", Sub(w) w.WriteInt32(2))
        Dim re As Package = Reopen(pkg)
        Dim first As ExportTableItem = re.ExportTable(0)
        ' Moving Position to Size makes the write append 4 bytes, so First no longer fits its old
        ' slot.
        first.Data.Position = first.Data.Size
        first.Data.W.WriteInt32(3)
        Dim grown() As Byte = first.Data.ToArray()

        Dim re2 As Package = Reopen(re)

        ' Second keeps its offset, while the grown First is written after it.
        Assert.Equal(re.ExportTable(1).OriginalOffset, re2.ExportTable(1).OriginalOffset)
        Assert.True(re2.ExportTable(0).OriginalOffset > re2.ExportTable(1).OriginalOffset)
        Assert.Equal(grown, re2.ExportTable(0).Data.ToArray())
        ' Skip(1) steps over the one-byte None that ends Second's empty property list.
        Assert.Equal(BitConverter.GetBytes(2), re2.ExportTable(1).Data.ToArray().Skip(1))
    End Sub

    <Fact>
    Public Sub SavePatchesSoundAndTextureOffsets()
        Dim pkg As Package = NewPackage()
        AddObject(pkg, "Pad", "Actor", Sub(w) w.WriteInt32(0))
        ' Sound data as written here: the None terminator, a zero compact, an Int32 placeholder
        ' that Save overwrites, then a compact length of 3 and the 3 bytes.
        AddObject(pkg, "Beep", "Sound", Sub(w)
                                              w.WriteCompact(0)
                                              w.WriteInt32(0)
                                              w.WriteCompact(3)
                                              w.Write(New Byte() {1, 2, 3})
                                          End Sub)
        Dim tex As New Texture(pkg, 4, 2, ETextureFormat.TEXF_RGBA8)
        tex.MipMaps.Add(New MipMap With {.Width = 4, .Height = 2, .Data = New Byte(31) {}})
        tex.MipMaps.Add(New MipMap With {.Width = 2, .Height = 1, .Data = New Byte(7) {}})
        SetTexture(pkg.ExportTable(pkg.AddExport("Wall", "Texture") - 1), tex)

        Dim re As Package = Reopen(pkg)

        Dim sound As ExportTableItem = re.ExportTable(1)
        ' None, the zero compact, then the offset just past the 3 bytes that follow its size.
        Assert.Equal(sound.OriginalOffset + 10, BitConverter.ToInt32(sound.Data.ToArray(), 2))
        Dim wall As ExportTableItem = re.ExportTable(2)
        ' GetProperties leaves Position just past the property list, where the mip count begins.
        wall.GetProperties()
        Dim data() As Byte = wall.Data.ToArray()
        ' The +1 skips the one-byte mip count of 2. After that, each mip has an Int32 offset, a
        ' one-byte size compact and its data.
        Dim p As Integer = CInt(wall.Data.Position) + 1
        For Each size As Integer In {32, 8}
            ' Each offset points just past its own mip data. For the 4x2 RGBA8 mip, 4*2*4 = 32
            ' bytes start at p+5, so the stored value is OriginalOffset+p+37.
            Assert.Equal(wall.OriginalOffset + p + 5 + size, BitConverter.ToInt32(data, p))
            ' The step passes the offset, the size, the data and 10 more bytes. That puts the 2x1
            ' mip, with 8 bytes, 47 bytes after the first.
            p += 5 + size + 10
        Next
    End Sub

    <Fact>
    Public Sub LevelListsItsActors()
        Dim pkg As Package = NewPackage()
        ' With no Level export, GetActorList returns Nothing instead of throwing.
        Assert.Null(pkg.GetActorList())
        Dim level As ExportTableItem = pkg.ExportTable(pkg.AddExport("MyLevel", "Level") - 1)
        ' A zero byte is the empty property list. Two UInt32 counts of 3 follow, then one compact
        ' per actor reference.
        level.Data.W.WriteByte(0)
        level.Data.W.WriteUInt32(3)
        level.Data.W.WriteUInt32(3)
        For Each actor As Integer In {0, 1, -300}
            level.Data.W.WriteCompact(actor)
        Next

        Assert.Equal({0, 1, -300}, Reopen(pkg).GetActorList())

        ' This edits the unsaved pkg: the first count becomes 50, while only three compacts
        ' follow.
        level.Data.Position = 1
        level.Data.W.WriteUInt32(50)
        Assert.Equal("Bad actor list in level data.", Assert.Throws(Of Exception)(Function() pkg.GetActorList()).Message)
    End Sub

    <Fact>
    Public Sub LooksUpNamesAndObjects()
        Dim pkg As Package = NewPackage()
        ' Exports are numbered from 1, imports from -1 downward, and 0 means None, so Thing, the
        ' first export, is 1.
        Dim thing As Integer = AddObject(pkg, "Thing", "Actor").Pkg.FindObject("Thing")
        pkg.AddExport("Inner", "Actor", "Engine")
        Dim polys As Integer = pkg.AddExport("Brush", "Polys")
        pkg.AddExport("MyClass", "None")

        Assert.Equal("Actor", pkg.GetName(pkg.FindName("actor")))
        Assert.Equal(-1, pkg.FindName("Missing"))
        ' An index outside the name table gives this placeholder text, not an exception.
        Assert.Equal("(Bad name 999)", pkg.GetName(999))
        Assert.Equal(1, thing)
        ' The class filter picks the Actor class import (-3). A filter of Texture matches nothing
        ' and gives 0.
        Assert.Equal(-3, pkg.FindObject("Actor", "Class"))
        Assert.Equal(0, pkg.FindObject("Actor", "Texture"))
        Assert.Equal(-2, pkg.FindObject("Engine"))
        Assert.Equal("Actor'Thing'", pkg.GetFullObjectName(thing, True))
        Assert.Equal("Class'Engine.Actor'", pkg.GetFullObjectName(-3, True))
        Assert.Equal("None", pkg.GetFullObjectName(0, True))
        Assert.Equal("Actor", pkg.GetShortObjectName(-3))
        Assert.Equal("Class", pkg.GetObjectClassName(-3))
        Assert.Equal("Actor", pkg.GetObjectClassName(thing))
        Assert.Equal("Engine", pkg.GetObjectPackageName(-3))
        ' Thing has no outer, so its package name comes out as MyLevel.
        Assert.Equal("MyLevel", pkg.GetObjectPackageName(thing))
        Assert.True(pkg.IsClass(pkg.ExportTable(3)))
        Assert.False(pkg.IsClass(pkg.ExportTable(0)))
        ' IsValidPolysNum takes a zero-based export index: Brush is ref 3, so index 2. Index 0 is
        ' an Actor, and 99 is out of range.
        Assert.True(pkg.IsValidPolysNum(polys - 1))
        Assert.False(pkg.IsValidPolysNum(0))
        Assert.False(pkg.IsValidPolysNum(99))
    End Sub

    <Fact>
    Public Sub ImportsWithoutOuterPackageHaveFullNames()
        Dim pkg As Package = NewPackage()
        ' NewPackage already has 14 imports, so Base becomes -15 and Obj becomes -16. Base lies
        ' inside Engine.
        Dim deep As Integer = pkg.AddImport("Core", "Package", "Engine", "Base")
        Dim obj As Integer = pkg.AddImport("Core", "Class", "Base", "Obj")
        pkg.AddExport("Inner", "Actor", "Engine")

        ' With None as its outer, Core's full name is just its own name.
        Assert.Equal("Package'Core'", pkg.GetFullObjectName(-1, True))
        Assert.Equal("Class'Engine.Actor'", pkg.GetFullObjectName(-3, True))
        ' The full name follows the outer chain Obj, Base, Engine.
        Assert.Equal("Class'Engine.Base.Obj'", pkg.GetFullObjectName(obj, True))
        Assert.Equal("Core", pkg.GetObjectPackageName(-1))
        ' Passing False drops the Class'…' wrapper and gives only the dotted path.
        Assert.Equal("Engine.Inner", pkg.GetFullObjectName(1, False))
        Assert.Equal(-3, pkg.FindObjectLong("Engine.Actor"))
        ' FindObjectLong ignores case when it matches the dotted path.
        Assert.Equal(deep, pkg.FindObjectLong("engine.base"))
        Assert.Equal(1, pkg.FindObjectLong("Engine.Inner"))
        ' Actor sits under Engine, not Core, so this path matches nothing.
        Assert.Equal(0, pkg.FindObjectLong("Core.Actor"))
    End Sub

    <Fact>
    Public Sub CompactIntegersKeepTheirValueAndLength()
        Dim pkg As New Package()
        ' The values are pairs on each side of a length boundary: 63/64 (1 to 2 bytes), 8191/8192
        ' (2 to 3), &HFFFFF/&H100000 (3 to 4) and &H7FFFFFF/&H8000000 (4 to 5). Both signs of the
        ' largest magnitude are included.
        For Each value As Integer In {0, 63, -63, 64, 8191, 8192, &HFFFFF, &H100000, &H7FFFFFF, &H8000000, Integer.MaxValue, -Integer.MaxValue}
            Dim buf As New BinaryBuffer(0, False)
            ' The reader needs a package, because the compact format depends on that package's
            ' version and licensee mode, as the end of this test shows.
            buf.R.Pkg = pkg
            buf.W.WriteCompact(value)
            Assert.Equal(LengthOfCompact(value), buf.Size)
            buf.Position = 0
            Assert.Equal(value, buf.R.ReadCompact())
        Next

        ' Version 127 with licensee mode 34 stores a compact as a plain Int32.
        Dim plain As New BinaryBuffer(BitConverter.GetBytes(1000), False)
        plain.R.Pkg = New Package With {.PackageVersion = 127, .LicenseeMode = 34}
        Assert.Equal(1000, plain.R.ReadCompact())
    End Sub
End Class
