Imports UPLib.PackageClasses

''' <summary>
''' Turns object property lists into text lines, using enum and struct descriptions to show names
''' instead of raw numbers or bytes. Lookups see only what the constructor and GetEnums have added
''' before PropertiesToT3D is called.
''' </summary>
Public Class T3DExporter
  Public Package As Package

  Public KnownEnums As New List(Of SimpleEnums.EnumInfo)
  Public KnownEnumVars As New List(Of SimpleEnums.EnumVarInfo)
  Public KnownStructs As New List(Of SimpleStructs.StructInfo)

  ''' <summary>
  ''' Seeds the lookup lists from the built-in tables, so these entries are tried before anything
  ''' GetEnums adds later.
  ''' </summary>
  Public Sub New(ByVal pkg As Package)
    Package = pkg

    For i As Integer = 0 To SimpleStructs.TypicalStructs.GetUpperBound(0)
      KnownStructs.Add(New SimpleStructs.StructInfo(SimpleStructs.TypicalStructs(i)))
    Next
    For i As Integer = 0 To SimpleEnums.TypicalEnums.GetUpperBound(0)
      KnownEnums.Add(New SimpleEnums.EnumInfo(SimpleEnums.TypicalEnums(i)))
    Next
    For i As Integer = 0 To SimpleEnums.TypicalEnumVars.GetUpperBound(0)
      KnownEnumVars.Add(New SimpleEnums.EnumVarInfo(SimpleEnums.TypicalEnumVars(i)))
    Next
  End Sub

  ''' <summary>
  ''' Adds every Enum export and every ByteProperty with a nonzero enum reference from pkg. Calling
  ''' it again appends duplicates, but lookups stop at the first match, so the output stays the
  ''' same.
  ''' </summary>
  Public Sub GetEnums(ByVal pkg As Package)
    For Each obj As ExportTableItem In pkg.ExportTable
      Select Case obj.ClassNameStr
        Case "Enum"
          Dim ei As New SimpleEnums.EnumInfo
          ei.Name = obj.ObjectNameStr
          ei.Values = obj.Obj_Enum_GetValues

          KnownEnums.Add(ei)
        Case "ByteProperty"
          Dim i As Integer = obj.Obj_ByteProperty_GetEnum
          If i <> 0 Then
            Dim ev As New SimpleEnums.EnumVarInfo
            ev.VarName = obj.ObjectNameStr
            ev.EnumName = pkg.GetShortObjectName(i)

            KnownEnumVars.Add(ev)
          End If
      End Select
    Next
  End Sub

  Public Function PropertiesToT3D(ByVal props As List(Of ObjectProperty)) As String
    Dim Builder As New Text.StringBuilder

    For Each op As ObjectProperty In props
      With op
        Dim Name As String = Package.GetName(.Name)
        ' Force marks a struct property whose struct name matches no known layout. Such a struct
        ' is written as a line starting with ';' with its struct name and raw bytes in hex,
        ' instead of as Name=value.
        Dim Force As Boolean = True
        Dim SI As SimpleStructs.StructInfo = Nothing

        If op.Type <> EPropertyType.StructProperty Then
          Force = False
        Else
          Dim StName As String = Package.GetName(op.StructName)

          For Each KS As SimpleStructs.StructInfo In KnownStructs
            If Utils.StrEq(KS.Name, StName) Then
              SI = KS
              Force = False
              Exit For
            End If
          Next
        End If

        Select Case .Type
          Case EPropertyType.ArrayProperty, EPropertyType.VectorProperty, _
            EPropertyType.RotatorProperty, EPropertyType.StrProperty, _
            EPropertyType.MapProperty, EPropertyType.FixedArrayProperty
            ' These types are never decoded: each becomes a line starting with ';' carrying the
            ' type name and the raw bytes in hex.
            Builder.Append(";" + Name + "=(" + .Type.ToString() + ") ")
            Builder.AppendLine(Utils.BytesToHex(.RawValue))

          Case Else
            If .Type = EPropertyType.StructProperty And Force Then
              Builder.Append(";" + Name + "=(struct " + Package.GetName(.StructName) + ") ")
              Builder.AppendLine(Utils.BytesToHex(.RawValue))
            Else
              Builder.Append(Name)
              Builder.Append("=")

              Select Case .Type
                Case EPropertyType.ByteProperty
                  Builder.AppendLine(EnumValueName(Name, op.IntValue))
                Case EPropertyType.IntegerProperty
                  Builder.AppendLine(op.IntValue)
                Case EPropertyType.BooleanProperty
                  ' Any nonzero IntValue prints True.
                  Builder.AppendLine(If(op.IntValue, "True", "False"))
                Case EPropertyType.FloatProperty
                  Builder.AppendLine(Utils.NumToStr(op.FloatValue))
                Case EPropertyType.NameProperty, EPropertyType.StringProperty
                  Builder.Append(Chr(34))
                  Builder.Append(op.StringValue)
                  Builder.AppendLine(Chr(34))
                Case EPropertyType.ObjectProperty, EPropertyType.ClassProperty
                  Builder.AppendLine(Package.GetFullObjectName(op.IntValue, True))
                Case EPropertyType.StructProperty
                  Builder.AppendLine(SimpleStructs.Parse(.RawValue, SI, Package))
              End Select
            End If
        End Select
      End With
    Next

    Return Builder.ToString
  End Function

  ''' <summary>
  ''' A byte property whose name is a known enum var shows its enum's value name; any other byte,
  ''' or a value the enum has no name for, shows its number.
  ''' </summary>
  Private Function EnumValueName(ByVal varName As String, ByVal value As Integer) As String
    ' Takes each enum var with this name in turn and returns from the first enum with the matching
    ' name that has an entry for value. If none fits, the number itself comes back as text.
    For Each EV As SimpleEnums.EnumVarInfo In KnownEnumVars
      If Utils.StrEq(EV.VarName, varName) Then
        For Each EI As SimpleEnums.EnumInfo In KnownEnums
          If Utils.StrEq(EI.Name, EV.EnumName) AndAlso value < EI.Values.Length Then Return EI.Values(value)
        Next
      End If
    Next
    Return value
  End Function

End Class
