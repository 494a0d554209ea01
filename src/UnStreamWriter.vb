''' <summary>
''' A stream writer class with features useful for formatting
''' things into strings.
''' </summary>
''' <remarks></remarks>
Public Class UnStreamWriter : Inherits IO.StreamWriter
    ''' <summary>
    ''' Both fields are declared without a type, so they are Object. Indent is how many copies of
    ''' IndentUnit prefix each written line.
    ''' </summary>
    Public Indent = 0
    Public IndentUnit = "    "

    Public Sub New(ByVal file As String)
        MyBase.New(file)
    End Sub

    Public Sub New(ByVal stream As IO.Stream)
        MyBase.New(stream)
    End Sub

    Public Overloads Sub WriteInd(ByVal value As String)
        Dim ind As String = ""
        For i = 0 To Indent - 1
            ind &= IndentUnit
        Next
        MyBase.Write(ind)
        ' Every line break inside value also gets the prefix, so multi-line text stays indented as
        ' one block.
        value = value.Replace(NewLine, NewLine & ind)
        MyBase.Write(value)
    End Sub

    Public Overloads Sub WriteIndLine(ByVal value As String)
        Dim ind As String = ""
        For i = 0 To Indent - 1
            ind &= IndentUnit
        Next
        MyBase.Write(ind)
        value = value.Replace(NewLine, NewLine & ind)
        MyBase.WriteLine(value)
    End Sub
End Class
