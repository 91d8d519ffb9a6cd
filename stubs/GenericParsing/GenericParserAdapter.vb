Imports System.IO
Imports Microsoft.VisualBasic.FileIO

''' <summary>
''' Stand-in for GenericParsing.GenericParserAdapter (not served for net48): the members 001's
''' CsvInterface calls. The file is opened by SetDataSource (IOException when another program holds
''' it) and parsed by the framework's TextFieldParser into one table whose columns go by position.
''' </summary>
Public Class GenericParserAdapter
    Implements IDisposable

    Private source As FileStream

    Public Property ColumnDelimiter As Char = ","c
    Public Property FirstRowHasHeader As Boolean
    Public Property MaxBufferSize As Integer = 4096
    Public Property MaxRows As Integer
    Public Property TextQualifier As Char = """"c

    Public Sub SetDataSource(path As String)
        Dispose()
        source = New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read, MaxBufferSize)
    End Sub

    Public Function GetDataSet() As DataSet
        Dim table As New DataTable()
        Using parser As New TextFieldParser(source)
            parser.SetDelimiters(ColumnDelimiter.ToString())
            parser.HasFieldsEnclosedInQuotes = (TextQualifier = """"c)
            parser.TrimWhiteSpace = False
            Dim headerPending As Boolean = FirstRowHasHeader
            While Not parser.EndOfData AndAlso (MaxRows <= 0 OrElse table.Rows.Count < MaxRows)
                Dim fields As String() = parser.ReadFields()
                For i As Integer = table.Columns.Count To fields.Length - 1
                    table.Columns.Add(If(headerPending, fields(i), "Column" & (i + 1)))
                Next
                If headerPending Then
                    headerPending = False
                Else
                    table.Rows.Add(fields)
                End If
            End While
        End Using
        source = Nothing
        Dim result As New DataSet()
        result.Tables.Add(table)
        Return result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If source IsNot Nothing Then source.Dispose()
        source = Nothing
    End Sub
End Class
