' Lists the top-level files in one folder that pass an extension and text filter, then orders them
' by the chosen sort mode. It also reads CSV files through CsvHelper, either into typed records or
' into a DataTable of text columns. getFiles filters first and sorts second, and its two-argument
' overload forwards with no sort and no qualifying texts.
Imports System.IO
Imports CsvHelper

Public Module FileHelper

    Public Function getFiles(ByVal folderPath As String, ByVal sortType As SortType, ByVal qualifyingTexts As List(Of String), ByVal validExtensions As List(Of String)) As List(Of String)
        Dim files As New List(Of String)
        ' Each item is a full path, so the text filter below tests the folder part as well as the
        ' file name.
        For Each item In Directory.GetFiles(folderPath)
            If item.Length > 4 Then
                ' Only the last four characters reach containsAnyOf, which fits a dot plus three
                ' letters such as FileExtensions.CSV.
                Dim goodExtension As Boolean = item.Substring(item.Length - 4, 4).containsAnyOf(validExtensions.ToArray)
                Dim hasText As Boolean = item.containsAnyOf(qualifyingTexts)

                If goodExtension Then
                    If hasText Then
                        Dim file As String = item
                        files.Add(file)
                    End If
                End If
            End If
        Next

        Select Case sortType
            Case SortType.DateAscending
                files = files.OrderBy(Function(e)
                                          ' This sorts by file-system creation time; only
                                          ' ParsedDateAscending reads a date from the name.
                                          Return New FileInfo(e).CreationTime
                                      End Function).ToList()
            Case SortType.DateDescending
                files = files.OrderByDescending(Function(e)
                                                    Return New FileInfo(e).CreationTime
                                                End Function).ToList()
            Case SortType.TextAscending
                files.Sort()
            Case SortType.TextDescending
                files.Sort(Function(e, l)
                               Return l.CompareTo(e)
                           End Function)
            Case SortType.ParsedDateAscending
                files = files.OrderBy(Function(e)
                                          ' Each file name, without folder and extension, must
                                          ' match this format exactly, or ParseExact throws
                                          ' FormatException and no list is returned.
                                          Return DateTime.ParseExact(Path.GetFileNameWithoutExtension(e), "yyyy-MM-dd - HH.mm.ss.fff", System.Globalization.CultureInfo.InvariantCulture)
                                      End Function).ToList()
            Case SortType.None
                'Do nothing... 
            Case Else
                Throw New NotImplementedException("Sorry, that sort type is not defined.")
        End Select


        Return files

    End Function
    Public Function getFiles(ByVal folderPath As String, ByVal validExtensions As List(Of String)) As List(Of String)
        Return getFiles(folderPath, SortType.None, Nothing, validExtensions)
    End Function
    Public Function importObjectsFromCsv(Of T)(ByVal filesToImport As List(Of String)) As List(Of T)
        Dim records As New List(Of T)
        For Each filePath In filesToImport
            Using textReader As StreamReader = File.OpenText(filePath)
                Dim csv As New CsvReader(textReader, Globalization.CultureInfo.InvariantCulture)
                ' ToList makes CsvHelper's lazy GetRecords read the whole file while the reader is
                ' still open, and each file's records follow the previous file's.
                records.AddRange(csv.GetRecords(Of T).ToList)
            End Using
        Next
        Return records
    End Function

    Public Function importToDataTable(ByVal fileToImport As String) As DataTable
        Dim dt As New DataTable
        Using textReader As StreamReader = File.OpenText(fileToImport)
            Dim csv As New CsvReader(textReader, Globalization.CultureInfo.InvariantCulture)
            ' Read loads the first row and ReadHeader takes it as the header, which must happen
            ' before HeaderRecord or by-name field lookups work.
            csv.Read()
            csv.ReadHeader()

            For Each headerName In csv.Context.Reader.HeaderRecord
                ' Columns are added without a type, so each is a String column and every field is
                ' stored as text.
                dt.Columns.Add(headerName)
            Next


            While csv.Read
                Dim dr As DataRow = dt.NewRow
                For Each c As DataColumn In dt.Columns
                    dr(c.ColumnName) = (csv.GetField(c.DataType, c.ColumnName))
                Next
                dt.Rows.Add(dr)


            End While
        End Using
        Return dt
    End Function

    Public Enum SortType
        None
        DateAscending
        DateDescending
        TextAscending
        TextDescending
        ParsedDateAscending
        ParsedDateDescending
        ''' <summary>
        ''' DateCreated shares DateAscending's value, so getFiles sorts it by ascending creation
        ''' time.
        ''' </summary>
        DateCreated = DateAscending
    End Enum

    Public NotInheritable Class FileExtensions
        Public Const CSV As String = ".csv"
    End Class

End Module
