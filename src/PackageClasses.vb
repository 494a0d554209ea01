' Reads, edits and writes a versioned binary package made of a header, a name table, an import
' table, an export table with one data blob per export, and either a heritage GUID list or a
' single GUID with a generation list. The Package file constructor parses every table into lists,
' and Save writes those lists back out: unchanged or shrunk export data keeps its old file offset
' and everything else is appended. Object references follow one convention throughout: 0 means
' none, a positive n means export n-1 and a negative n means import -n-1. Export and import items
' keep a reference to their Package so their string properties can resolve name indices and
' references through it, and Properties turns a decoded property list into display text or typed
' values.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Module PackageClasses
    ''' <summary>
    ''' Bit flags kept in Package.PackageFlags; the header carries them only when the package
    ''' version is 34 or higher.
    ''' </summary>
    Public Enum EPackageFlags
        PKG_AllowDownload = &H1
        PKG_ClientOptional = &H2
        PKG_ServerSideOnly = &H4
        
        PKG_BrokenLinks = &H8
        PKG_Unsecure = &H10
        PKG_Need = &H8000
    End Enum

    Public Class Package
        Public Signature As Integer
        Public PackageVersion As Short
        Public LicenseeMode As Short
        Public PackageFlags As EPackageFlags
        Public NameTable As New List(Of NameTableItem)
        Public ExportTable As New List(Of ExportTableItem)
        Public ImportTable As New List(Of ImportTableItem)
        Public HeritageTable As New List(Of HeritageTableItem)
        ''' <summary>
        ''' Sixteen bytes, used as the header GUID only from version 68 on; older versions keep
        ''' their GUIDs in HeritageTable instead.
        ''' </summary>
        Public GUID(15) As Byte
        ''' <summary>
        ''' Read and written only for version 68 and up, one entry per generation record in the
        ''' header.
        ''' </summary>
        Public Generations As New List(Of Generation)

        ''' <summary>
        ''' Defaults for a package built in memory: version 68 selects the GUID-and-generations
        ''' header layout, so Save writes no heritage table for it.
        ''' </summary>
        Public Sub New()
            Signature = &H9E2A83C1
            PackageVersion = 68
            PackageFlags = EPackageFlags.PKG_AllowDownload
        End Sub

        ''' <summary>
        ''' Tables are read in the order names, imports, exports, heritage, and each read first
        ''' seeks to the offset stored in the header, so where each table physically sits in the
        ''' file does not matter.
        ''' </summary>
        Public Sub New(ByVal [file] As String)
            Dim fs As New FileStream([file], FileMode.Open, FileAccess.Read)
            Dim reader As New UnBinaryReader(fs)
            ' The reader is tied to this package before any read happens.
            reader.Pkg = Me

            Me.Signature = reader.ReadInt32()

            ' The reader is closed before throwing so the file handle is released when the
            ' signature does not match the fixed constant.
            If (Me.Signature <> &H9E2A83C1) Then
                reader.Close()
                Throw New Exception("Not an Unreal file.")
            End If

            Me.PackageVersion = reader.ReadInt16()
            Me.LicenseeMode = reader.ReadInt16()
            ' Files older than version 34 have no flags field, so PackageFlags keeps its default
            ' of 0 for them.
            If (Me.PackageVersion >= 34) Then
                Me.PackageFlags = reader.ReadInt32()
            End If

            ' Every table is described by an Int32 count followed by an Int32 absolute byte
            ' offset.
            Dim namesNum As Integer = reader.ReadInt32()
            Dim namesOffset As Integer = reader.ReadInt32()

            Dim objectsNum As Integer = reader.ReadInt32()
            Dim objectsOffset As Integer = reader.ReadInt32()

            Dim importsNum As Integer = reader.ReadInt32()
            Dim importsOffset As Integer = reader.ReadInt32()

            Dim heritageNum As Integer = 0, heritageOffset As Integer = 0
            ' The layout after the three table descriptors depends on the version. Version 61, for
            ' example, reads a heritage count and offset, while version 68 reads a 16-byte GUID,
            ' then an Int32 generation count, then two Int32 values per generation.
            If (Me.PackageVersion < 68) Then
                heritageNum = reader.ReadInt32()
                heritageOffset = reader.ReadInt32()
            Else
                Me.GUID = reader.ReadBytes(16)
                Dim genNum = reader.ReadInt32()
                For i As Integer = 0 To genNum - 1
                    Dim gen As Generation
                    gen.ExportCount = reader.ReadInt32()
                    gen.NameCount = reader.ReadInt32()
                    Generations.Add(gen)
                Next
            End If

            'Reading names
            reader.BaseStream.Position = namesOffset

            ' The loop stops once namesNum entries are collected, so a zero or negative count
            ' reads no names.
            While (Me.NameTable.Count < namesNum)
                ' Each name has a prefix that is read and discarded: 4 bytes for version 127 with
                ' licensee mode &H22, and 1 byte for any other version from 64 up. The name text
                ' itself is always found by scanning to its zero terminator, whatever the prefix
                ' held.
                If (Me.PackageVersion = 127 And Me.LicenseeMode = &H22) Then
                    reader.ReadInt32()
                ElseIf (Me.PackageVersion >= 64) Then
                    reader.ReadByte()
                End If

                Dim name As String = ""
                Dim b As Byte

                ' Bytes are read one at a time until a zero byte. Each nonzero byte becomes the
                ' character with that code point, so bytes above 127 map to U+0080..U+00FF, and
                ' the terminator is not kept.
                Do
                    b = reader.ReadByte()
                    If (b <> 0) Then name = name & Char.ConvertFromUtf32(b)
                Loop While (b <> 0)

                Dim flags As Integer = reader.ReadInt32()
                Dim ni As New NameTableItem
                ni.Name = name
                ni.Flags = flags
                Me.NameTable.Add(ni)
            End While

            'Reading imports
            reader.BaseStream.Position = importsOffset

            ' Each import holds a class package name index and a class name index. From version 50
            ' the outer is stored as an Int32 object reference in Package; older files store a
            ' name index in _PackageName. The object name index comes last.
            For i As Integer = 0 To importsNum - 1
                Dim info As New ImportTableItem(Me)
                info.ClassPackage = reader.ReadCompact()
                info.ClassName = reader.ReadCompact()
                If (Me.PackageVersion >= 50) Then
                    info.Package = reader.ReadInt32()
                Else
                    info._PackageName = reader.ReadCompact()
                End If
                info.ObjectName = reader.ReadCompact()
                Me.ImportTable.Add(info)
            Next

            'Reading exports
            reader.BaseStream.Position = objectsOffset

            ' Export entries store their class and super references as compact values and an Int32
            ' outer reference from version 50 on, followed by the name index, the flags and the
            ' serial size.
            For i As Integer = 0 To objectsNum - 1
                Dim objInfo As New ExportTableItem(Me)
                objInfo.ClassRef = reader.ReadCompact()
                objInfo.Super = reader.ReadCompact()
                If (Me.PackageVersion >= 50) Then
                    objInfo.Package = reader.ReadInt32()
                End If
                objInfo.ObjectName = reader.ReadCompact()
                objInfo.ObjectFlags = reader.ReadInt32()

                ' A serial size of 0 means the export has no data and no offset field follows it,
                ' so the offset is read only for a nonzero size.
                Dim objSize As Integer = reader.ReadCompact()
                objInfo.OriginalSize = objSize
                If (objSize <> 0) Then
                    Dim objOff As Integer = reader.ReadCompact()
                    ' The end of the blob is computed as a Long so offset plus size cannot
                    ' overflow. For example, offset 2,000,000,000 plus size 500,000,000 exceeds
                    ' Int32, but as a Long it is correctly found to lie past the file length and
                    ' is rejected.
                    If (objSize < 0) OrElse (objOff < 0) OrElse (CLng(objOff) + objSize > reader.BaseStream.Length) Then
                        reader.Close()
                        Throw New Exception("Bad object data in package.")
                    End If
                    ' OriginalOffset and OriginalSize let Save put data that has not grown back
                    ' into its old slot.
                    objInfo.OriginalOffset = objOff
                    ' The table position is saved, the blob is read from its offset, and the
                    ' position is restored so the next table entry is read from the right place.
                    Dim objPos As Long = reader.BaseStream.Position
                    reader.BaseStream.Position = objOff
                    objInfo.Data = New BinaryBuffer(reader.ReadBytes(objSize), False)
                    reader.BaseStream.Position = objPos
                Else
                    objInfo.Data = New BinaryBuffer(0, False)
                End If
                ' A loaded buffer replaces the one the constructor set up, so the back references
                ' to this package have to be set again.
                objInfo.Data.R.Pkg = Me
                objInfo.Data.W.Package = Me

                Me.ExportTable.Add(objInfo)

            Next

            'Reading heritages
            If (Me.PackageVersion < 68) Then
                reader.BaseStream.Position = heritageOffset
                ' Each heritage entry is exactly 16 bytes, so the count times 16 is checked, as a
                ' Long, against the bytes left after the offset. For example, 3 entries need 48
                ' bytes.
                If (heritageNum > 0) AndAlso (CLng(heritageNum) * 16 > reader.BaseStream.Length - reader.BaseStream.Position) Then
                    reader.Close()
                    Throw New Exception("Bad heritage table in package.")
                End If
                For i As Integer = 0 To heritageNum - 1
                    Dim hi As New HeritageTableItem
                    hi.GUID = reader.ReadBytes(16)
                    Me.HeritageTable.Add(hi)
                Next
            End If

            reader.Close()
        End Sub

        ''' <summary>
        ''' Draws 16 bytes from the cryptographic random generator. Before version 68 these replace
        ''' the GUID of the last heritage entry, or become the first entry if the table is empty;
        ''' from 68 on they replace the header GUID.
        ''' </summary>
        Public Sub SetRandomGUID()
            Dim csp = New RNGCryptoServiceProvider
            Dim buf() As Byte = New Byte(15) {}
            csp.GetBytes(buf)

            If (Me.PackageVersion < 68) Then
                If (Me.HeritageTable.Count > 0) Then
                    Me.HeritageTable(Me.HeritageTable.Count - 1).GUID = buf
                Else
                    Me.HeritageTable.Add(New HeritageTableItem With {.GUID = buf})
                End If
            Else
                Me.GUID = buf
            End If
        End Sub

        ''' <summary>
        ''' The file is written as header, export data, names, imports, export table and, for old
        ''' versions, heritage. Each table's offset field is first written as 0 and later patched by
        ''' seeking back once that table's start is known.
        ''' </summary>
        Public Sub Save(ByVal [file] As String)
            Dim dir As String = IO.Path.GetDirectoryName([file])
            If dir <> "" AndAlso Not IO.Directory.Exists(dir) Then
                IO.Directory.CreateDirectory(dir)
            End If

            Dim writer As New UnBinaryWriter(New FileStream([file], FileMode.Create))

            ' These hold the stream position of each Int32 offset slot that directly follows a
            ' table count.
            Dim namesNumPos As Integer = 0
            Dim objectsNumPos As Integer = 0
            Dim importsNumPos As Integer = 0
            Dim heritageNumPos As Integer = 0

            ' This receives the file offset where each export's data lands. Both data loops fill
            ' it and the export table reads it, so the table has to be written after both loops.
            ' With no exports the upper bound is -1 and the array is empty.
            Dim dataOffsets(Me.ExportTable.Count - 1) As Integer

            writer.WriteInt32(Me.Signature)
            writer.WriteInt16(Me.PackageVersion)
            writer.WriteInt16(Me.LicenseeMode)
            If (Me.PackageVersion >= 34) Then
                writer.WriteInt32(Me.PackageFlags)
            End If

            writer.WriteInt32(Me.NameTable.Count)
            namesNumPos = writer.BaseStream.Position
            writer.WriteInt32(0)

            writer.WriteInt32(Me.ExportTable.Count)
            objectsNumPos = writer.BaseStream.Position
            writer.WriteInt32(0)

            writer.WriteInt32(Me.ImportTable.Count)
            importsNumPos = writer.BaseStream.Position
            writer.WriteInt32(0)

            If (Me.PackageVersion < 68) Then
                writer.WriteInt32(Me.HeritageTable.Count)
                heritageNumPos = writer.BaseStream.Position
                writer.WriteInt32(0)
            Else
                writer.Write(Me.GUID)
                writer.WriteInt32(Me.Generations.Count)
                For i As Integer = 0 To Me.Generations.Count - 1
                    writer.WriteInt32(Me.Generations(i).ExportCount)
                    writer.WriteInt32(Me.Generations(i).NameCount)
                Next
            End If

            ' moved(i) means export i cannot be written at its original offset and is appended
            ' after the data that is written in place.
            Dim moved(Me.ExportTable.Count - 1) As Boolean

            ' If the header now ends past the first export's original offset, for example a header
            ' that grew to 80 bytes while the data began at 64, writing that data in place would
            ' overwrite the header, so it is moved.
            If (Me.ExportTable.Count > 0) AndAlso ((Me.ExportTable(0).OriginalOffset <> 0) And (writer.BaseStream.Position > Me.ExportTable(0).OriginalOffset)) Then
                moved(0) = True
            End If

            For i As Integer = 0 To Me.ExportTable.Count - 1
                ' New exports, which have OriginalOffset 0, always move. Data that grew moves too,
                ' while equal or smaller data fits its old slot. With an original size of 100, a
                ' size of 120 moves but a size of 90 stays in place.
                If (Me.ExportTable(i).OriginalOffset = 0) Or (Me.ExportTable(i).Data.Size > Me.ExportTable(i).OriginalSize) Then
                    moved(i) = True
                End If
            Next

            For i As Integer = 0 To Me.ExportTable.Count - 1
                If (Not moved(i)) Then
                    ' In-place data is written at its old offset; the next loop starts its
                    ' appended data at whatever stream position the last of these writes leaves.
                    writer.BaseStream.Position = Me.ExportTable(i).OriginalOffset
                    dataOffsets(i) = writer.BaseStream.Position

                    writer.Write(Me.ExportTable(i).Data.ToArray())
                End If
            Next

            ' Moved objects go one after another. Their positions are recorded in dataOffsets so the
            ' export table written later points at the new data.
            For i As Integer = 0 To Me.ExportTable.Count - 1
                If moved(i) Then
                    dataOffsets(i) = writer.BaseStream.Position
                    ' The export is told its new start position before its bytes are written, so
                    ' any absolute file offsets stored inside the data (textures and sounds) point
                    ' at where it now lives.
                    Me.ExportTable(i).UpdateAbsoluteOffsets(writer.BaseStream.Position)

                    writer.Write(Me.ExportTable(i).Data.ToArray())
                End If
            Next

            ' The name table begins right after all export data, and its start is patched into the
            ' slot that follows the name count.
            Dim pos As Long = writer.BaseStream.Position
            writer.BaseStream.Position = namesNumPos
            writer.WriteInt32(pos)

            writer.BaseStream.Position = pos
            For Each info As NameTableItem In Me.NameTable
                If Me.PackageVersion >= 64 Then
                    ' From version 64 each name gets a one-byte prefix of its length plus the
                    ' terminator; "None", for example, is written as 5.
                    writer.WriteByte(info.Name.Length + 1)
                End If

                writer.WriteZString(info.Name)
                writer.WriteInt32(info.Flags)

            Next

            Dim pos2 As Long = writer.BaseStream.Position
            writer.BaseStream.Position = importsNumPos
            writer.WriteInt32(pos2)
            writer.BaseStream.Position = pos2

            ' Imports are written in the same version-dependent shape that the constructor reads.
            For Each obj As ImportTableItem In Me.ImportTable
                writer.WriteCompact(obj.ClassPackage)
                writer.WriteCompact(obj.ClassName)
                If Me.PackageVersion >= 50 Then
                    writer.WriteInt32(obj.Package)
                Else
                    writer.WriteCompact(obj._PackageName)
                End If
                writer.WriteCompact(obj.ObjectName)
            Next

            Dim pos3 As Long = writer.BaseStream.Position
            writer.BaseStream.Position = objectsNumPos
            writer.WriteInt32(pos3)
            writer.BaseStream.Position = pos3

            ' The export table is written last because dataOffsets is only complete after both data
            ' loops. The offset is written only for non-empty data, which matches how the reader
            ' expects it.
            For i As Integer = 0 To Me.ExportTable.Count - 1
                writer.WriteCompact(Me.ExportTable(i).ClassRef)
                writer.WriteCompact(Me.ExportTable(i).Super)
                If Me.PackageVersion >= 50 Then
                    writer.WriteInt32(Me.ExportTable(i).Package)
                End If
                writer.WriteCompact(Me.ExportTable(i).ObjectName)
                writer.WriteInt32(Me.ExportTable(i).ObjectFlags)
                ' The current data size is written, not OriginalSize, and it matches what the data
                ' loops wrote at dataOffsets(i).
                writer.WriteCompact(Me.ExportTable(i).Data.Size)
                If (Me.ExportTable(i).Data.Size <> 0) Then
                    writer.WriteCompact(dataOffsets(i))
                End If
            Next

            ' Old versions put the heritage GUIDs last and patch their offset the same way as the
            ' other tables.
            If Me.PackageVersion < 68 Then
                Dim pos4 As Long = writer.BaseStream.Position
                writer.BaseStream.Position = heritageNumPos
                writer.WriteInt32(pos4)
                writer.BaseStream.Position = pos4

                For i As Integer = 0 To Me.HeritageTable.Count - 1
                    writer.Write(Me.HeritageTable(i).GUID)
                Next
            End If

            writer.Close()
        End Sub

        ''' <summary>
        ''' For an import, returns the outermost of at most two outer levels: the outer's outer if
        ''' there is one, otherwise the outer, otherwise the import's own name when it is top-level.
        ''' Any export reference gives "MyLevel" and 0 gives "None". For example, with ref -3,
        ''' ImportTable(2).Package = -2 gives pkg 1; if ImportTable(1).Package is 0, then pkgpkg is
        ''' -1 and the name of ImportTable(1) is returned.
        ''' </summary>
        Public Function GetObjectPackageName(ByVal objRef As Integer) As String
            If (objRef = 0) Then
                Return "None"
            ElseIf (objRef < 0) Then
                ' This maps a negative reference to an import index: -1 becomes 0 and -3 becomes
                ' 2.
                Dim obj As Integer = -objRef - 1
                Dim pkg, pkgpkg As Integer
                pkg = -Me.ImportTable(obj).Package - 1
                ' A top-level import has no outer package (-1) and is its own package.
                If (pkg = -1) Then Return Me.ImportTable(obj).ObjectNameStr
                Dim name As String = Me.ImportTable(pkg).ObjectNameStr
                pkgpkg = -Me.ImportTable(pkg).Package - 1
                Dim pkgpkgname As String = ""
                If (pkgpkg <> -1) Then
                    pkgpkgname = Me.ImportTable(pkgpkg).ObjectNameStr
                End If

                If (pkgpkgname = "") Then
                    Return name
                Else
                    Return pkgpkgname
                End If
            Else
                Return "MyLevel"
            End If
        End Function

        ''' <summary>
        ''' Builds a dotted path. An import path covers at most three levels, while an export
        ''' follows its Package chain recursively through both exports and imports. With
        ''' includeClass set the result is wrapped as Class'Path'; for example, export "Thing"
        ''' inside export "Pkg" with class Texture gives Texture'Pkg.Thing'.
        ''' </summary>
        Public Function GetFullObjectName(ByVal objRef As Integer, ByVal includeClass As Boolean) As String
            Dim name As String = ""
            Dim classname As String = ""

            If (objRef = 0) Then
                Return "None"
            ElseIf (objRef < 0) Then
                Dim obj As Integer = -objRef - 1
                Dim objname As String = Me.ImportTable(obj).ObjectNameStr
                Dim pkg As Integer = -Me.ImportTable(obj).Package - 1

                ' As with the outer's outer below, -1 means no outer package: a top-level
                ' import's full name is its own name.
                If (pkg = -1) Then
                    name = objname
                Else
                    Dim pkgname As String = Me.ImportTable(pkg).ObjectNameStr

                    Dim pkgpkg As Integer = -Me.ImportTable(pkg).Package - 1
                    Dim pkgpkgname As String = ""
                    If (pkgpkg <> -1) Then
                        pkgpkgname = Me.ImportTable(pkgpkg).ObjectNameStr
                    End If

                    If pkgpkgname = "" Then
                        name = pkgname + "." + objname
                    Else
                        name = pkgpkgname + "." + pkgname + "." + objname
                    End If
                End If

                classname = Me.ImportTable(obj).ClassNameStr
            ElseIf (objRef > 0) Then
                ' Outer references are recursed with includeClass False, so only the innermost
                ' object carries the class prefix.
                If (Me.ExportTable(objRef - 1).Package <> 0) Then
                    name = Me.GetFullObjectName(Me.ExportTable(objRef - 1).Package, False) & "."
                End If
                name = name & Me.ExportTable(objRef - 1).ObjectNameStr

                classname = Me.GetShortObjectName(Me.ExportTable(objRef - 1).ClassRef)
                ' An export whose ClassRef is 0 is reported as being of class "Class".
                If (classname = "None") Then
                    classname = "Class"
                End If
            End If

            If includeClass Then
                Return classname & "'" & name & "'"
            Else
                Return name
            End If
        End Function

        Public Function GetShortObjectName(ByVal objRef As Integer) As String
            If objRef = 0 Then
                Return "None"
            ElseIf objRef < 0 Then
                Dim obj As ImportTableItem = Me.ImportTable(-objRef - 1)
                Return obj.ObjectNameStr
            Else
                Dim obj As ExportTableItem = Me.ExportTable(objRef - 1)
                Return obj.ObjectNameStr
            End If
        End Function

        Public Function GetObjectClassName(ByVal objRef As Integer) As String
            If objRef = 0 Then
                Return "None"
            ElseIf objRef < 0 Then
                Dim obj As ImportTableItem = Me.ImportTable(-objRef - 1)
                Return obj.ClassNameStr
            Else
                Dim obj As ExportTableItem = Me.ExportTable(objRef - 1)
                Return obj.ClassNameStr
            End If
        End Function

        ''' <summary>
        ''' An export counts as a class when its class reference resolves to "None", which is what
        ''' ClassRef 0 gives, unless the object is itself named "None".
        ''' </summary>
        Public Function IsClass(ByVal obj As ExportTableItem) As Boolean
            Return Utils.NameEq(obj.ClassNameStr, "None") AndAlso Not Utils.NameEq(obj.ObjectNameStr, "None")
        End Function

        ''' <summary>
        ''' An index out of range returns placeholder text instead of throwing, so formatting code
        ''' can show damaged references.
        ''' </summary>
        Public Function GetName(ByVal num As Integer) As String
            If (num < 0) Or (num >= Me.NameTable.Count) Then
                Return "(Bad name " & num & ")"
            Else
                Return Me.NameTable(num).Name
            End If
        End Function

        ''' <summary>
        ''' Scans linearly for an equal name and returns its index, so a repeated call adds nothing.
        ''' Otherwise it appends the name with the load-context and TagExp flags. An empty string is
        ''' stored as "None".
        ''' </summary>
        Public Function AddName(ByVal name As String) As Integer
            If name = "" Then
                name = "None"
            End If

            For i As Integer = 0 To Me.NameTable.Count - 1
                If (Utils.NameEq(name, Me.NameTable(i).Name)) Then
                    Return i
                End If
            Next

            Me.NameTable.Add(New NameTableItem With _
                             {.Name = name, .Flags = EObjectFlags.RF_LoadContextFlags + EObjectFlags.RF_TagExp})
            Return Me.NameTable.Count - 1
        End Function

        ''' <summary>
        ''' Unlike AddName, this always appends. If the name is taken it tries _2, _3 and so on; for
        ''' example, with "Light" and "Light_2" present the result is "Light_3". The chosen text is
        ''' passed back through the ByRef name.
        ''' </summary>
        Public Function AddUniqueName(ByRef name As String) As Integer
            If name = "" Then
                name = "None"
            End If

            Dim origName As String = name
            Dim uniqueName As String = name
            Dim i As Integer = 2
            While (Me.FindName(uniqueName) <> -1)
                uniqueName = origName & "_" & i
                i += 1
            End While

            Me.NameTable.Add(New NameTableItem With _
                             {.Name = uniqueName, .Flags = EObjectFlags.RF_LoadContextFlags + EObjectFlags.RF_TagExp})
            name = uniqueName
            Return Me.NameTable.Count - 1
        End Function

        Public Function FindName(ByVal name As String) As Integer
            For i As Integer = 0 To Me.NameTable.Count - 1
                If (Utils.NameEq(name, Me.NameTable(i).Name)) Then
                    Return i
                End If
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Searches exports before imports and returns the matching reference (i+1 or -i-1). It
        ''' returns 0 both for "None" and when nothing matches, so callers cannot tell those two
        ''' cases apart.
        ''' </summary>
        Public Function FindObject(ByVal name As String, ByVal className As String) As Integer
            If Utils.NameEq(name, "None") Then
                Return 0
            End If

            For i As Integer = 0 To Me.ExportTable.Count - 1
                If (Utils.NameEq(Me.ExportTable(i).ObjectNameStr, name)) _
                    AndAlso (Utils.NameEq(Me.ExportTable(i).ClassNameStr, className)) Then
                    Return i + 1
                End If
            Next

            For i As Integer = 0 To Me.ImportTable.Count - 1
                If (Utils.NameEq(Me.ImportTable(i).ObjectNameStr, name)) _
                    AndAlso (Utils.NameEq(Me.ImportTable(i).ClassNameStr, className)) Then
                    Return -i - 1
                End If
            Next

            Return 0
        End Function

        ''' <summary>
        ''' Same search order as the overload above, but any class matches, so the first object with
        ''' that name wins.
        ''' </summary>
        Public Function FindObject(ByVal name As String) As Integer
            If Utils.NameEq(name, "None") Then
                Return 0
            End If

            For i As Integer = 0 To Me.ExportTable.Count - 1
                If (Utils.NameEq(Me.ExportTable(i).ObjectNameStr, name)) Then
                    Return i + 1
                End If
            Next

            For i As Integer = 0 To Me.ImportTable.Count - 1
                If (Utils.NameEq(Me.ImportTable(i).ObjectNameStr, name)) Then
                    Return -i - 1
                End If
            Next

            Return 0
        End Function

        ''' <summary>
        ''' Compares full dotted names built by GetFullObjectName, trying exports 1..Count before
        ''' imports -1..-Count. Each comparison rebuilds a path, so the cost grows with table size
        ''' times path depth.
        ''' </summary>
        Public Function FindObjectLong(ByVal name As String) As Integer
            If Utils.NameEq(name, "None") Then
                Return 0
            End If

            For i As Integer = 1 To Me.ExportTable.Count
                If (Utils.NameEq(Me.GetFullObjectName(i, False), name)) Then
                    Return i
                End If
            Next

            For i As Integer = -1 To -Me.ImportTable.Count Step -1
                If (Utils.NameEq(Me.GetFullObjectName(i, False), name)) Then
                    Return i
                End If
            Next

            Return 0
        End Function

        ''' <summary>
        ''' An existing import is reused only when class package, class, object name and the short
        ''' name of its outer all match. For a new import, the outer is looked up as an object of
        ''' class "Package"; if none exists the lookup gives 0, leaving the import top-level. The
        ''' returned -Count is the reference of the item just appended.
        ''' </summary>
        Public Function AddImport(ByVal classPkg As String, ByVal className As String, ByVal pkg As String, ByVal name As String) As Integer
            For i As Integer = 0 To Me.ImportTable.Count - 1
                Dim ii As ImportTableItem = Me.ImportTable(i)
                If (Utils.NameEq(ii.ClassPackageStr, classPkg)) _
                    And (Utils.NameEq(ii.ClassNameStr, className)) _
                    And (Utils.NameEq(ii.ObjectNameStr, name)) _
                    And (Utils.NameEq(Me.GetShortObjectName(ii.Package), pkg)) Then
                    Return -i - 1
                End If
            Next

            Dim newii As New ImportTableItem(Me)
            newii.ClassPackage = Me.AddName(classPkg)
            newii.ClassName = Me.AddName(className)
            newii.Package = Me.FindObject(pkg, "Package")
            newii.ObjectName = Me.AddName(name)
            Me.ImportTable.Add(newii)

            Return -Me.ImportTable.Count
        End Function

        ''' <summary>
        ''' A match on name, class and outer returns the existing reference. A new export starts
        ''' with empty data and OriginalOffset 0, so Save appends its data. Its class is found by
        ''' name only, and an unknown class or package becomes 0.
        ''' </summary>
        Public Function AddExport(ByVal name As String, ByVal className As String, ByVal pkg As String) As Integer
            For i As Integer = 0 To Me.ExportTable.Count - 1
                Dim ei As ExportTableItem = Me.ExportTable(i)
                If (Utils.NameEq(ei.ObjectNameStr, name)) _
                    And (Utils.NameEq(ei.ClassNameStr, className)) _
                    And (Utils.NameEq(Me.GetShortObjectName(ei.Package), pkg)) Then
                    Return i + 1
                End If
            Next

            Dim newei As New ExportTableItem(Me)
            newei.ObjectName = Me.AddName(name)
            newei.ClassRef = Me.FindObject(className)
            newei.Package = Me.FindObject(pkg, "Package")
            newei.ObjectFlags = EObjectFlags.RF_Public + EObjectFlags.RF_Standalone + EObjectFlags.RF_LoadContextFlags
            Me.ExportTable.Add(newei)

            Return Me.ExportTable.Count
        End Function

        ''' <summary>
        ''' Matches on name and class alone, whatever the outer; a newly added export has outer 0.
        ''' </summary>
        Public Function AddExport(ByVal name As String, ByVal className As String) As Integer
            For i As Integer = 0 To Me.ExportTable.Count - 1
                Dim ei As ExportTableItem = Me.ExportTable(i)
                If (Utils.NameEq(ei.ObjectNameStr, name)) _
                    And (Utils.NameEq(ei.ClassNameStr, className)) Then
                    Return i + 1
                End If
            Next

            Dim newei As New ExportTableItem(Me)
            newei.ObjectName = Me.AddName(name)
            newei.ClassRef = Me.FindObject(className)
            newei.ObjectFlags = EObjectFlags.RF_Public + EObjectFlags.RF_Standalone + EObjectFlags.RF_LoadContextFlags
            Me.ExportTable.Add(newei)

            Return Me.ExportTable.Count
        End Function

        ''' <summary>
        ''' Finds the first export named "MyLevel" of class "Level" and reads its data from the
        ''' start: one byte skipped, a UInt32 count, another UInt32 skipped, then count compact
        ''' object references. Returns Nothing when there is no such export.
        ''' </summary>
        Public Function GetActorList() As Integer()
            Dim levelIndex As Integer = -1

            For i As Integer = 0 To Me.ExportTable.Count - 1
                If Utils.StrEq(Me.ExportTable(i).ObjectNameStr, "MyLevel") And Utils.StrEq(Me.ExportTable(i).ClassNameStr, "Level") Then
                    levelIndex = i
                    Exit For
                End If
            Next

            If levelIndex = -1 Then
                Return Nothing
            Else
                Dim buf As BinaryBuffer = Me.ExportTable(levelIndex).Data
                buf.Position = 0
                buf.R.ReadByte()
                Dim count As UInteger = buf.R.ReadUInt32()
                buf.R.ReadUInt32()

                ' Every compact value takes at least one byte, so a count larger than the bytes
                ' left cannot be valid. For example, 20 entries cannot fit in 10 remaining bytes.
                ' The comparison is done in Long to avoid unsigned overflow.
                If CLng(count) > CLng(buf.Size) - CLng(buf.Position) Then
                    Throw New Exception("Bad actor list in level data.")
                End If

                ' A count of 0 gives an upper bound of -1, which is an empty array.
                Dim result(CInt(CLng(count) - 1)) As Integer
                For j As Long = 0 To CLng(count) - 1
                    result(CInt(j)) = buf.R.ReadCompact()
                Next

                Return result
            End If
        End Function

        ''' <summary>
        ''' num is a zero-based export index, not an object reference. The class check compares
        ''' exactly against "Polys".
        ''' </summary>
        Public Function IsValidPolysNum(ByVal num As Integer) As Boolean
            If (num < 0) Or (num >= Me.ExportTable.Count) Then
                Return False
            ElseIf Me.ExportTable(num).ClassNameStr <> "Polys" Then
                Return False
            Else
                Return True
            End If
        End Function
    End Class

    Public Class NameTableItem
        Public Name As String
        Public Flags As EObjectFlags
    End Class

    ''' <summary>
    ''' ObjectName is a name index, while ClassRef, Super and Package are object references that
    ''' follow the 0/positive/negative convention.
    ''' </summary>
    Public Class ExportTableItem
        Public Pkg As Package
        Public ReadOnly Property ObjectNameStr() As String
            Get
                Return Me.Pkg.GetName(Me.ObjectName)
            End Get
        End Property

        Public ReadOnly Property ClassNameStr() As String
            Get
                Return Me.Pkg.GetShortObjectName(Me.ClassRef)
            End Get
        End Property

        Public ClassRef As Integer
        Public Super As Integer
        Public Package As Integer
        Public ObjectName As Integer
        Public ObjectFlags As EObjectFlags
        Public Data As New BinaryBuffer(0, False)
        ''' <summary>
        ''' An OriginalOffset of 0 marks data that was never loaded from a file, and Save always
        ''' appends such data.
        ''' </summary>
        Public OriginalOffset As Integer
        Public OriginalSize As Integer

        Public Sub New(ByVal myPkg As Package)
            Me.Pkg = myPkg
            Me.Data.R.Pkg = myPkg
            Me.Data.W.Package = myPkg
        End Sub

        ''' <summary>
        ''' Clears the entry without removing it, so the references of the exports after it keep
        ''' pointing at the same items.
        ''' </summary>
        Public Sub NullOut()
            Me.ClassRef = 0
            Me.Super = 0
            Me.Package = 0
            Me.ObjectName = 0
            Me.ObjectFlags = 0
            Me.Data.Clear()
        End Sub

        ''' <summary>
        ''' Moves Data past the state-frame header that comes before the properties; the caller must
        ''' already have set Position to 0. Before version &amp;H34 the header is always present: a
        ''' compact node, 4 bytes if the node is nonzero, another compact and 8 bytes. From &amp;H34
        ''' on it is present only when RF_HasStack is set: two compacts, 12 bytes and one more
        ''' compact.
        ''' </summary>
        Public Sub SkipStack()
            If Me.Pkg.PackageVersion < &H34 Then
                Dim node As Integer = Me.Data.R.ReadCompact()
                If node <> 0 Then
                    Me.Data.Position += 4
                End If
                Me.Data.R.ReadCompact()
                Me.Data.Position += 8
            ElseIf (Me.ObjectFlags And EObjectFlags.RF_HasStack) <> 0 Then
                Me.Data.R.ReadCompact()
                Me.Data.R.ReadCompact()
                Me.Data.Position += 12
                Me.Data.R.ReadCompact()
            End If
        End Sub

        ''' <summary>
        ''' Always parses from the start of Data. Callers such as UpdateAbsoluteOffsets keep reading
        ''' from the position where property parsing stopped.
        ''' </summary>
        Public Function GetProperties() As Properties
            Me.Data.Position = 0
            Me.SkipStack()

            Dim props As Properties = Me.Data.R.ReadProperties()
            props.Obj = Me
            Return props
        End Function

        ''' <summary>
        ''' Skips the compact values that follow the properties in older versions: version 56 skips
        ''' two, version 57 skips one and version 58 and later skip none.
        ''' </summary>
        Public Sub SkipAfterPropsOld()
            'Skipping old values
            If (Me.Pkg.PackageVersion < 57) Then
                'RF_ZoneMask = the attached zone of the ULevel (ZONE_NAME_SIZE bytes)
                Me.Data.R.ReadCompact()
            End If
            If Me.Pkg.PackageVersion < 58 Then
                'Redirection = ULevel(Me for objects within) / USector(various) / UModel(polygons, .. of the Level)
                Me.Data.R.ReadCompact()
            End If
        End Sub

        ''' <summary>
        ''' Rewrites Int32 absolute file offsets embedded in Texture and Sound data, given filePos,
        ''' the file position where the data will start. Other classes, Mesh included, are left
        ''' untouched.
        ''' </summary>
        Public Sub UpdateAbsoluteOffsets(ByVal filePos As Integer)
            Select Case Me.ClassNameStr
                Case "Texture"
                    If Me.Pkg.PackageVersion >= 63 Then
                        Dim Props As Properties = Me.GetProperties
                        ' When bHasComp is set, two mip sets follow the properties instead of one,
                        ' and each set begins with a byte count of its mips.
                        Dim total = 1
                        If Props.GetBool("bHasComp") Then total = 2

                        For x As Integer = 0 To total - 1
                            Dim Num As Integer = Me.Data.R.ReadByte() 'skip NumMips

                            ' For each mip, the Int32 slot gets the absolute file position just
                            ' past the mip's bytes, and reading then jumps 10 bytes beyond that.
                            ' For example, with filePos 1000, the slot at 40 and a one-byte size
                            ' of 256, Position is 45, so 1301 is stored and reading resumes at
                            ' 1301 + 10 - 1000 = 311.
                            For j As Integer = 0 To Num - 1
                                'skip index
                                Dim p1 As Integer = Me.Data.Position
                                Me.Data.R.ReadInt32()
                                Dim Size = Me.Data.R.ReadCompact
                                Dim Ofst = filePos + Me.Data.Position + Size
                                Me.Data.Position = p1
                                Me.Data.W.WriteInt32(Ofst)
                                Me.Data.Position = Ofst + 10 - filePos
                            Next
                        Next
                    End If

                Case "Mesh"

                ' A sound has a single slot: after the properties and one compact value, the Int32
                ' receives filePos plus the position after the size compact plus the size.
                Case "Sound"
                    If Me.Pkg.PackageVersion >= 63 Then
                        Me.GetProperties()
                        'skip always zero
                        Me.Data.R.ReadCompact()

                        Dim p1 As Integer = Me.Data.Position
                        Me.Data.R.ReadUInt32()
                        Dim Size = Me.Data.R.ReadCompact
                        Dim Ofst = filePos + Me.Data.Position + Size
                        Me.Data.Position = p1
                        Me.Data.W.WriteInt32(Ofst)
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Skips two bytes and two compacts, then reads a compact count followed by that many
        ''' compact name indices, each turned into text. Every index takes at least one byte, so a
        ''' count larger than the bytes remaining is rejected.
        ''' </summary>
        Public Function Obj_Enum_GetValues() As String()
            Me.Data.Position = 2
            Me.Data.R.ReadCompact()
            Me.Data.R.ReadCompact()
            Dim num As Integer = Me.Data.R.ReadCompact()
            If (num < 0) OrElse (CLng(num) > CLng(Me.Data.Size) - CLng(Me.Data.Position)) Then
                Throw New Exception("Bad enum data.")
            End If
            Dim result(num - 1) As String
            For i As Integer = 0 To num - 1
                result(i) = Me.Pkg.GetName(Me.Data.R.ReadCompact())
            Next

            Return result
        End Function

        ''' <summary>
        ''' Uses the same two-byte and two-compact start as Obj_Enum_GetValues, then skips 8 bytes
        ''' and one compact, and returns the next compact value.
        ''' </summary>
        Public Function Obj_ByteProperty_GetEnum() As Integer
            Me.Data.Position = 2
            Me.Data.R.ReadCompact()
            Me.Data.R.ReadCompact()
            Me.Data.Position += 8
            Me.Data.R.ReadCompact()
            Return Me.Data.R.ReadCompact()
        End Function
    End Class

    ''' <summary>
    ''' Only one of Package and _PackageName is meaningful per file: Package from version 50 on,
    ''' _PackageName before it. PackageStr picks the right one.
    ''' </summary>
    Public Class ImportTableItem
        Private Pkg As Package
        Public ClassPackage As Integer
        Public ClassName As Integer
        Public Package As Integer
        Public _PackageName As Integer
        Public ObjectName As Integer

        Public ReadOnly Property ClassPackageStr() As String
            Get
                Return Pkg.GetName(ClassPackage)
            End Get
        End Property
        Public ReadOnly Property ClassNameStr() As String
            Get
                Return Pkg.GetName(ClassName)
            End Get
        End Property
        Public ReadOnly Property PackageStr() As String
            Get
                If Pkg.PackageVersion >= 50 Then
                    Return Pkg.GetShortObjectName(Package)
                Else
                    Return Pkg.GetName(_PackageName)
                End If
            End Get
        End Property
        Public ReadOnly Property ObjectNameStr() As String
            Get
                Return Pkg.GetName(ObjectName)
            End Get
        End Property

        Public Sub New(ByVal myPkg As Package)
            Me.Pkg = myPkg
        End Sub
    End Class

    ''' <summary>
    ''' The constructor always fills this with 16 bytes, and Save writes the array exactly as it is.
    ''' </summary>
    Public Class HeritageTableItem
        Public GUID() As Byte
    End Class

    ''' <summary>
    ''' Which value field holds the data depends on Type. ArrayIndex gives the element position for
    ''' array properties, and StructName is a name index used only for struct properties.
    ''' </summary>
    Public Class ObjectProperty
        Public Props As Properties

        Public ReadOnly Property NameStr() As String
            Get
                Return Me.Props.Pkg.GetName(Me.Name)
            End Get
        End Property

        Public Name As Integer, Type As EPropertyType, IntValue As Integer, FloatValue As Single, StringValue As String, RawValue() As Byte
        Public ArrayIndex As Integer
        Public StructName As Integer

        Public Sub New(ByVal myProps As Properties)
            Me.Props = myProps
        End Sub
    End Class

    ''' <summary>
    ''' Holds the decoded property list of one export; Obj is set by GetProperties and Pkg resolves
    ''' name indices.
    ''' </summary>
    Public Class Properties
        Public Pkg As Package
        Public Obj As ExportTableItem
        Public Props As New List(Of ObjectProperty)

        ''' <summary>
        ''' Indexer shortcut: props("Name") returns the formatted value, or "" when the property is
        ''' absent.
        ''' </summary>
        Default Public ReadOnly Property GetProp(ByVal name As String) As String
            Get
                Dim num As Integer = Me.FindProp(name)
                If num = -1 Then
                    Return ""
                End If

                Return Me.GetValueStr(num)
            End Get
        End Property

        ''' <summary>
        ''' A hint that returns True supplies the text and bypasses the built-in formatting.
        ''' Otherwise the text is chosen by Type, and struct bytes are decoded by struct name.
        ''' </summary>
        Public Function GetValueStr(ByVal num As Integer, Optional ByVal hint As PropReadingHint = Nothing) As String
            Dim p As ObjectProperty = Me.Props(num)

            If Not hint Is Nothing Then
                Dim result As String = ""
                If hint(p, result) Then
                    Return result
                End If
            End If

            Select Case p.Type
                Case EPropertyType.ByteProperty, EPropertyType.IntegerProperty
                    Return p.IntValue
                Case EPropertyType.BooleanProperty
                    Return If(p.IntValue <> 0, "True", "False")
                Case EPropertyType.FloatProperty
                    Return Utils.NumToStr(p.FloatValue)
                Case EPropertyType.ObjectProperty, EPropertyType.ClassProperty
                    Return Pkg.GetFullObjectName(p.IntValue, True)
                ' ReadProperties keeps a name's text in StringValue.
                Case EPropertyType.NameProperty
                    Return p.StringValue
                Case EPropertyType.StringProperty, EPropertyType.StrProperty
                    Return """" & p.StringValue & """"
                Case EPropertyType.StructProperty
                    ' Known struct names are decoded from the raw bytes, and any other struct is
                    ' shown as hex. A rotator, for example, gives (Pitch=0,Yaw=16384,Roll=0).
                    Dim br As New BinaryBuffer(p.RawValue, False)
                    br.R.Pkg = Pkg
                    Dim structName As String = Me.Pkg.GetName(p.StructName)
                    If structName = "Vector" Then
                        Dim vect As Vector = br.R.ReadVector()
                        Return vect.ToPropertyString()
                    ElseIf structName = "Rotator" OrElse structName = "Rotation" Then
                        Dim str As String = "(Pitch=" & br.R.ReadInt32()
                        str &= ",Yaw=" & br.R.ReadInt32()
                        str &= ",Roll=" & br.R.ReadInt32() & ")"
                        Return str
                    ElseIf structName = "Scale" Then
                        Dim str As String = "(Scale=(X=" & Utils.NumToStr(br.R.ReadSingle())
                        str &= ",Y=" & Utils.NumToStr(br.R.ReadSingle())
                        str &= ",Z=" & Utils.NumToStr(br.R.ReadSingle())
                        str &= "),SheerRate=" & Utils.NumToStr(br.R.ReadSingle())
                        str &= ",SheerAxis=" & br.R.ReadByte() & ")"
                        Return str
                    ElseIf structName = "PointRegion" Then
                        Dim str = "(Zone=" & Pkg.GetFullObjectName(br.R.ReadCompact(), True)
                        str &= ",iLeaf=" & br.R.ReadInt32()
                        str &= ",ZoneNumber=" & br.R.ReadByte() & ")"
                        Return str
                    ElseIf structName = "Color" Then
                        Dim str As String = "(R=" & br.R.ReadByte()
                        str &= ",G=" & br.R.ReadByte()
                        str &= ",B=" & br.R.ReadByte()
                        str &= ",A=" & br.R.ReadByte() & ")"
                        Return str
                    Else
                        Return Utils.BytesToHex(p.RawValue)
                    End If
                Case Else
                    Return Utils.BytesToHex(p.RawValue)
            End Select
        End Function

        ''' <summary>
        ''' Elements with ArrayIndex above 0 get an "(n)" suffix, while element 0 keeps the bare
        ''' name, so an array shows as Skins, Skins(1) and so on.
        ''' </summary>
        Public Function ToStringList(Optional ByVal hint As PropReadingHint = Nothing) As List(Of ObjectPropertyStr)
            Dim result As New List(Of ObjectPropertyStr)

            For i As Integer = 0 To Me.Props.Count - 1
                Dim str As New ObjectPropertyStr
                str.Name = Me.Pkg.GetName(Me.Props(i).Name)
                If Me.Props(i).ArrayIndex > 0 Then
                    str.Name &= "(" & Me.Props(i).ArrayIndex & ")"
                End If
                str.Type = Me.Props(i).Type.ToString
                If Me.Props(i).Type = EPropertyType.StructProperty Then
                    str.Type &= " " & Me.Pkg.GetName(Me.Props(i).StructName)
                End If
                str.Value = Me.GetValueStr(i, hint)
                result.Add(str)
            Next

            Return result
        End Function
        ''' <summary>
        ''' One Name=Value line per property, with "(Type) " in front when detailed is set, and no
        ''' trailing line break after the last line.
        ''' </summary>
        Public Overloads Function ToString(Optional ByVal detailed As Boolean = False, Optional ByVal hint As PropReadingHint = Nothing) As String
            Dim result As New StringBuilder

            Dim lines As List(Of ObjectPropertyStr) = Me.ToStringList(hint)

            For i As Integer = 0 To lines.Count - 1
                Dim str As ObjectPropertyStr = lines(i)

                If detailed Then
                    result.Append("("c)
                    result.Append(str.Type)
                    result.Append(") ")
                End If
                result.Append(str.Name)
                result.Append("="c)
                result.Append(str.Value)

                If i <> lines.Count - 1 Then
                    result.AppendLine()
                End If
            Next

            Return result.ToString()
        End Function
        ''' <summary>
        ''' Produces the form (A=1,B=2), and an empty list gives "()".
        ''' </summary>
        Public Function ToSingleLine(Optional ByVal hint As PropReadingHint = Nothing) As String
            Dim result As New StringBuilder

            Dim lines As List(Of ObjectPropertyStr) = Me.ToStringList(hint)
            result.Append("("c)

            For i As Integer = 0 To lines.Count - 1
                Dim str As ObjectPropertyStr = lines(i)
                result.Append(str.Name)
                result.Append("="c)
                result.Append(str.Value)
                If i <> lines.Count - 1 Then
                    result.Append(","c)
                End If
            Next
            result.Append(")"c)

            Return result.ToString()
        End Function

        ''' <summary>
        ''' Returns the first match in list order, so for an array property this is whichever
        ''' element appears first.
        ''' </summary>
        Public Function FindProp(ByVal name As String) As Integer
            For i As Integer = 0 To Me.Props.Count - 1
                If (Utils.NameEq(Me.Props(i).NameStr, name)) Then
                    Return i
                End If
            Next

            Return -1
        End Function
        ''' <summary>
        ''' GetInt, GetFloat and GetBool return the caller's default when the property is missing
        ''' and read the stored field without checking Type.
        ''' </summary>
        Public Function GetInt(ByVal [var] As String, Optional ByVal defaultVal As Integer = 0) As Integer
            Dim i As Integer = Me.FindProp([var])
            If i <> -1 Then
                Return Me.Props(i).IntValue
            Else
                Return defaultVal
            End If
        End Function
        Public Function GetFloat(ByVal [var] As String, Optional ByVal defaultVal As Single = 0) As Single
            Dim i As Integer = Me.FindProp([var])
            If i <> -1 Then
                Return Me.Props(i).FloatValue
            Else
                Return defaultVal
            End If
        End Function
        Public Function GetBool(ByVal [var] As String, Optional ByVal defaultVal As Boolean = False) As Boolean
            Dim i As Integer = Me.FindProp([var])
            If i <> -1 Then
                Return Me.Props(i).IntValue <> 0
            Else
                Return defaultVal
            End If
        End Function
        ''' <summary>
        ''' Without a default, a missing vector comes back as (0,0,0).
        ''' </summary>
        Public Function GetVector(ByVal [var] As String) As Vector
            Dim i As Integer = Me.FindProp([var])
            If i <> -1 Then
                Dim br As New BinaryBuffer(Me.Props(i).RawValue, False)
                Return br.R.ReadVector()
            End If

            Return New Vector(0, 0, 0)
        End Function
        Public Function GetVector(ByVal [var] As String, ByVal defaultVal As Vector) As Vector
            Dim i As Integer = Me.FindProp([var])
            If i <> -1 Then
                Dim br As New BinaryBuffer(Me.Props(i).RawValue, False)
                Return br.R.ReadVector()
            End If

            Return defaultVal
        End Function
        ''' <summary>
        ''' Matches by name index rather than by text and places each element at its ArrayIndex.
        ''' FindName returns -1 for a name not in the table, in which case nothing matches and the
        ''' list stays empty.
        ''' </summary>
        Public Function GetVectorArray(ByVal [var] As String) As List(Of Vector)
            Dim result As New List(Of Vector)

            Dim nameIndex As Integer = Me.Pkg.FindName([var])
            For Each p As ObjectProperty In Me.Props
                If p.Name = nameIndex Then
                    Dim br As New BinaryBuffer(p.RawValue, False)
                    Utils.ListSet(result, p.ArrayIndex, br.R.ReadVector())
                End If
            Next

            Return result
        End Function
        Public Function GetRotatorArray(ByVal [var] As String) As List(Of Rotator)
            Dim result As New List(Of Rotator)

            Dim nameIndex As Integer = Me.Pkg.FindName([var])
            For Each p As ObjectProperty In Me.Props
                If p.Name = nameIndex Then
                    Dim br As New BinaryBuffer(p.RawValue, False)
                    Utils.ListSet(result, p.ArrayIndex, br.R.ReadRotator())
                End If
            Next

            Return result
        End Function
        ''' <summary>
        ''' A missing property returns Nothing, which for this structure is the value with every
        ''' field zero.
        ''' </summary>
        Public Function GetPointRegion(ByVal [var] As String) As PointRegion
            Dim i As Integer = Me.FindProp([var])
            If i <> -1 Then
                Dim br As New BinaryBuffer(Me.Props(i).RawValue, False)
                br.R.Pkg = Pkg
                Dim p As PointRegion
                p.Zone = br.R.ReadCompact()
                p.iLeaf = br.R.ReadInt32()
                p.ZoneNumber = br.R.ReadByte()
                Return p
            End If

            Return Nothing
        End Function
        Public Function GetRotator(ByVal [var] As String) As Rotator
            Dim i As Integer = Me.FindProp([var])
            If i <> -1 Then
                Dim br As New BinaryBuffer(Me.Props(i).RawValue, False)
                Dim r As Rotator
                r.Pitch = br.R.ReadInt32()
                r.Yaw = br.R.ReadInt32()
                r.Roll = br.R.ReadInt32()
                Return r
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' An existing property is returned rather than duplicated, so a repeated SetProp
        ''' overwrites it. A new property's name is registered in the package name table through
        ''' AddName.
        ''' </summary>
        Private Function AddProp(ByVal name As String) As ObjectProperty
            Dim num As Integer = Me.FindProp(name)
            If num = -1 Then
                Dim newProp As New ObjectProperty(Me)
                newProp.Name = Me.Pkg.AddName(name)
                Me.Props.Add(newProp)

                Return newProp
            Else
                Return Me.Props(num)
            End If
        End Function
        ''' <summary>
        ''' Changes only Type and IntValue of the in-memory property and leaves the other value
        ''' fields as they were; nothing here writes back to the export's Data bytes.
        ''' </summary>
        Public Sub SetProp(ByVal name As String, ByVal type As EPropertyType, ByVal value As Integer)
            Dim newProp As ObjectProperty = Me.AddProp(name)
            newProp.Type = type
            newProp.IntValue = value
        End Sub
        Public Sub SetPropFloat(ByVal name As String, ByVal value As Single)
            Dim newProp As ObjectProperty = Me.AddProp(name)
            newProp.Type = EPropertyType.FloatProperty
            newProp.FloatValue = value
        End Sub
    End Class

    ''' <summary>
    ''' Some names share one bit, such as RF_HighlightedName and RF_EliminateObject at &amp;H400, so
    ''' those names cannot be told apart in a value. The combined masks are built with +, which
    ''' works like Or because the bits added in each sum are all distinct.
    ''' </summary>
    Public Enum EObjectFlags
        RF_Transactional = &H1
        RF_Unreachable = &H2
        RF_Public = &H4
        RF_TagImp = &H8
        RF_TagExp = &H10

        RF_SourceModified = &H20
        RF_TagGarbage = &H40

        RF_NeedLoad = &H200
        RF_HighlightedName = &H400
        RF_EliminateObject = &H400
        RF_InSingularFunc = &H800
        RF_RemappedName = &H800
        RF_Suppress = &H1000
        RF_StateChanged = &H1000
        RF_InEndState = &H2000
        RF_Transient = &H4000
        RF_Preloading = &H8000

        RF_LoadForClient = &H10000
        RF_LoadForServer = &H20000
        RF_LoadForEdit = &H40000

        RF_Standalone = &H80000
        RF_NotForClient = &H100000
        RF_NotForServer = &H200000
        RF_NotForEdit = &H400000
        RF_Destroyed = &H800000
        RF_NeedPostLoad = &H1000000
        RF_HasStack = &H2000000
        RF_Native = &H4000000
        RF_Marked = &H8000000
        RF_ErrorShutdown = &H10000000
        RF_DebugPostLoad = &H20000000
        RF_DebugSerialize = &H40000000
        RF_DebugDestroy = &H80000000

        RF_ContextFlags = RF_NotForClient + RF_NotForServer + RF_NotForEdit
        RF_LoadContextFlags = RF_LoadForClient + RF_LoadForServer + RF_LoadForEdit
        RF_Load = RF_ContextFlags + RF_LoadContextFlags + RF_Public + RF_Standalone + RF_Native + RF_SourceModified + RF_Transactional + RF_HasStack

        RF_Keep = RF_Native + RF_Marked

        RF_ScriptMask = RF_Transactional + RF_Public + RF_Transient + RF_NotForClient + RF_NotForServer + RF_NotForEdit
    End Enum

    ''' <summary>
    ''' Several names share values, for example &amp;H40000000 and &amp;H80000000, so a set bit can
    ''' match more than one name.
    ''' </summary>
    Public Enum EPolyFlags
        PF_Invisible = &H1
        PF_Masked = &H2
        PF_Translucent = &H4
        PF_NotSolid = &H8
        PF_Environment = &H10
        PF_Semisolid = &H20
        PF_Modulated = &H40
        PF_FakeBackdrop = &H80
        PF_TwoSided = &H100
        PF_AutoUPan = &H200
        PF_AutoVPan = &H400
        PF_NoSmooth = &H800
        PF_BigWavy = &H1000
        PF_SmallWavy = &H2000
        PF_Flat = &H4000
        PF_LowShadowDetail = &H8000
        PF_NoMerge = &H10000
        PF_CloudWavy = &H20000
        PF_DirtyShadows = &H40000
        PF_BrightCorners = &H80000
        PF_SpecialLit = &H100000
        PF_Gouraud = &H200000
        PF_Unlit = &H400000
        PF_HighShadowDetail = &H800000
        PF_Portal = &H4000000
        PF_Mirrored = &H8000000
        PF_Memorized = &H1000000
        PF_Selected = &H2000000
        PF_Highlighted = &H10000000
        PF_FlatShaded = &H40000000
        PF_EdProcessed = &H40000000
        PF_EdCut = &H80000000
        PF_RenderFog = &H40000000
        PF_Occlude = &H80000000
        PF_RenderHint = &H1000000
    End Enum

    Public Enum EPropertySize
        Size1
        Size2
        Size4
        Size12
        Size16

        CheckNextByte
        CheckNextWord
        CheckNextInt
    End Enum

    Public Enum EPropertyType
        ByteProperty = 1
        IntegerProperty = 2
        BooleanProperty = 3
        FloatProperty = 4
        ObjectProperty = 5
        NameProperty = 6
        StringProperty = 7
        ClassProperty = 8
        ArrayProperty = 9
        StructProperty = 10
        VectorProperty = 11
        RotatorProperty = 12
        StrProperty = 13
        MapProperty = 14
        FixedArrayProperty = 15
    End Enum

    ''' <summary>
    ''' Returns True and sets result to replace the default text for a property; False falls back to
    ''' GetValueStr's own formatting.
    ''' </summary>
    Public Delegate Function PropReadingHint(ByVal prop As ObjectProperty, ByRef result As String) As Boolean
    Public Structure ObjectPropertyStr
        Public Name As String, Type As String, Value As String
    End Structure

    ''' <summary>
    ''' One per generation record in a version 68 or newer header, holding the export and name
    ''' counts in the order they are read and written.
    ''' </summary>
    Public Structure Generation
        Public ExportCount As Integer, NameCount As Integer
    End Structure
End Module
