Imports System.IO

''' <summary>
''' Packages made the way a caller makes them: Core and Engine imported, with the classes the
''' tests use inside Engine.
''' </summary>
Module TestPackages
    Public Function NewPackage(Optional ByVal version As Short = 68) As Package
        Dim pkg As New Package With {.PackageVersion = version}
        pkg.AddName("None")
        pkg.AddImport("Core", "Package", "None", "Core")
        pkg.AddImport("Core", "Package", "None", "Engine")
        For Each cls As String In {"Actor", "Texture", "Palette", "Sound", "Level", "Model", "Polys", "TextBuffer", "Mesh", "LodMesh", "Enum", "ByteProperty"}
            pkg.AddImport("Core", "Class", "Engine", cls)
        Next
        Return pkg
    End Function

    ''' <summary>
    ''' Adds an export whose data is an empty property list followed by what write puts there.
    ''' </summary>
    Public Function AddObject(ByVal pkg As Package, ByVal name As String, ByVal className As String, Optional ByVal write As Action(Of UnBinaryWriter) = Nothing) As ExportTableItem
        Dim obj As ExportTableItem = pkg.ExportTable(pkg.AddExport(name, className) - 1)
        obj.Data.W.WriteCompact(pkg.AddName("None"))
        If write IsNot Nothing Then write(obj.Data.W)
        Return obj
    End Function

    Public Function TempFile(Optional ByVal ext As String = ".u") As String
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ext)
    End Function

    Public Function Reopen(ByVal pkg As Package) As Package
        Dim file As String = TempFile()
        pkg.Save(file)
        Return New Package(file)
    End Function

    Public Function Bytes(ByVal write As Action(Of UnBinaryWriter)) As Byte()
        Dim buf As New BinaryBuffer(0, False)
        write(buf.W)
        Return buf.ToArray()
    End Function
End Module
