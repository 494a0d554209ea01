''' <summary>
''' Opens the package file named on the command line and prints its names, imports and exports,
''' each export with its class and its properties.
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        Dim pkg As New Package(args(0))
        Dim out As New UnStreamWriter(Console.OpenStandardOutput()) With {.AutoFlush = True}

        out.WriteLine("Names:")
        out.Indent = 1
        For i As Integer = 0 To pkg.NameTable.Count - 1
            out.WriteIndLine(i & " " & pkg.NameTable(i).Name)
        Next
        out.Indent = 0
        out.WriteLine("Imports:")
        out.Indent = 1
        For i As Integer = 1 To pkg.ImportTable.Count
            out.WriteIndLine(-i & " " & pkg.GetFullObjectName(-i, True))
        Next
        out.Indent = 0
        out.WriteLine("Exports:")
        For i As Integer = 1 To pkg.ExportTable.Count
            Dim obj As ExportTableItem = pkg.ExportTable(i - 1)
            out.Indent = 1
            out.WriteIndLine(i & " " & pkg.GetFullObjectName(i, True))
            ' A class's data does not start with properties.
            If obj.Data.Size > 0 AndAlso Not pkg.IsClass(obj) Then
                Dim props As Properties = obj.GetProperties()
                out.Indent = 2
                If props.Props.Count > 0 Then out.WriteIndLine(props.ToString())
            End If
        Next
    End Sub
End Module
