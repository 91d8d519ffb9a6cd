' Writes lists of objects and DataTables to CSV files along two paths. writeCSV hands the list to
' CsvHelper under the invariant culture and logs any failure. The createCSV overloads write by
' reflection instead: the header and every row use the property array of the first record's
' runtime type, and each field passes through escapeField. The wrapper routines build a file name
' from an optional timestamp, a prefix and a type or table name. They then pass a path from
' buildUniqueFilePath to createCSV, which reports IO and access errors in a message box.
Imports System.IO
Imports CsvHelper
Imports CsvHelper.Configuration
Imports CsvHelper.TypeConversion
Imports System.Reflection
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Windows.Forms

Public Module SimpleExporter

#Region "Writing Lists of Records to CSV Files"

    ''' <summary>
    ''' The file name is the timestamp, prefix and recordTypeName joined with no separators, so
    ''' prefix "Run_" and type "Order" with no timestamp give Run_Order.csv.
    ''' </summary>
    Public Sub writeCSV(Of T)(
                              folderPath As String, records As List(Of T), recordTypeName As String, Optional fileNamePrefix As String = "",
                              Optional timeStamp As DateTime = Nothing, Optional ByVal quoteAllFields As Boolean = False)
        Dim timeStampString As String = String.Empty
        ' An omitted timeStamp is Nothing, which is DateTime.MinValue, so only a supplied time
        ' adds the year-to-minute prefix.
        If (timeStamp > DateTime.MinValue) Then
            timeStampString = timeStamp.ToString("yyyy-MM-dd--HH-mm")
        End If

        Dim filename As String = timeStampString & fileNamePrefix & recordTypeName & ".csv"
        Dim filePath As String = Path.Combine(folderPath, filename)

        ' The path is built first so the warning can name it; a null or empty list writes no file
        ' at all.
        If ((records Is Nothing) OrElse (records.Count = 0)) Then
            AppLogger.Log(AppLogger.LogLevel.WARNING, "The " & filePath & " list is empty.", 0, 0, 0)
            Return
        End If

        Dim record As T = records.First()
        ' Registered below for DateTime so every date field is written with DateTimeStyles.None.
        Dim converterOptions As New TypeConverterOptions With {.DateTimeStyle = DateTimeStyles.None}

        Try
            ' File.CreateText replaces any existing file of this name, because this path is not
            ' run through buildUniqueFilePath.
            Using streamWriter As StreamWriter = File.CreateText(filePath)
                ' With quoteAllFields every field is quoted; otherwise CsvHelper's default rule
                ' decides field by field.
                Dim configuration As New CsvConfiguration(CultureInfo.InvariantCulture) With {
                    .ShouldQuote = Function(args) quoteAllFields OrElse ConfigurationFunctions.ShouldQuote(args)
                }

                Using csvWriter As New CsvWriter(streamWriter, configuration)
                    csvWriter.Context.TypeConverterOptionsCache.AddOptions(Of DateTime)(converterOptions)
                    ' CsvHelper writes a header from T's members, then one line per record.
                    csvWriter.WriteRecords(records)
                End Using
            End Using
        Catch ex As Exception
            ' The failure is logged and swallowed, so the caller gets no exception, and a file
            ' opened before the error stays on disk.
            AppLogger.Log(AppLogger.LogLevel.ERROR, "An Exception occurred while creating the " & filePath & " file. Exception: " & ex.ToString(), 8724, 0, 0)
            Return
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' Writes nothing unless hasItems reports items; otherwise the file at filePath is created or
    ''' overwritten before any record is read.
    ''' </summary>
    Public Sub createCSV(Of T)(filePath As String, delimiter As String, records As List(Of T), excludeCollections As Boolean)
        If records.hasItems() Then
            Dim streamWriter As New StreamWriter(File.Create(filePath))

            Try
                Dim record As T = records.First()
                ' Columns come from the first record's runtime type, not T, and this one array
                ' serves the header and every record.
                Dim properties() As PropertyInfo = record.GetType.GetProperties

                ' set up the header
                Dim hdr As String = buildHeader(properties, delimiter, excludeCollections)
                streamWriter.WriteLine(hdr)

                ' write records
                For Each rec As T In records
                    ' delimiter is a String here but buildEntry takes a Char, so rows receive only
                    ' its first character.
                    Dim row As String = buildEntry(rec, properties, delimiter, excludeCollections)
                    streamWriter.WriteLine(row)
                Next
            Catch exIO As IOException
                MessageBox.Show("Error writing file. IO exception: " & exIO.Message,
                                "Save File", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Catch exUnAuthor As UnauthorizedAccessException
                MessageBox.Show("Error writing file. UnauthorizedAccess exception: " & exUnAuthor.Message,
                                "Save File", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Finally
                ' Disposing flushes buffered rows and closes the file whether or not writing
                ' succeeded.
                streamWriter.Dispose()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The header comes from table.Columns and each row from ItemArray, which share column order,
    ''' so fields line up under their names.
    ''' </summary>
    Public Sub createCSV(filePath As String, delimiter As String, table As DataTable)
        If (table.Rows.Count > 0) Then
            Dim csv As New StreamWriter(File.Create(filePath))

            Try
                Dim header As String = buildHeader(table, delimiter)
                csv.WriteLine(header)

                For Each row As DataRow In table.Rows
                    Dim strRow As String = buildEntry(row, delimiter)
                    csv.WriteLine(strRow)
                Next
            Catch exIO As IOException
                MessageBox.Show("Error writing file. IO exception: " & exIO.Message,
                                "Save File", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Catch exUnAuthor As UnauthorizedAccessException
                MessageBox.Show("Error writing file. UnauthorizedAccess exception: " & exUnAuthor.Message,
                                "Save File", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Finally
                If csv IsNot Nothing Then
                    csv.Close()
                    csv = Nothing
                End If
            End Try
        End If

    End Sub

    Public Sub createCSV(Of T)(folderPath As String, fileName As String, delimiter As String,
                               records As List(Of T), excludeCollections As Boolean)
        ' buildUniqueFilePath turns folder, name and extension into the path that the file-path
        ' overload then writes.
        Dim filePath As String = buildUniqueFilePath(folderPath, fileName, ".csv")
        createCSV(filePath, delimiter, records, excludeCollections)
    End Sub

#Region "CSV Generators that Strip Away All but the Base-Type Properties"
    'Removal of extra properties makes subsequent CSV editing simpler and faster into the use cases
    'Pluralistic Useage
    Public Sub createCSVsFromBaseTypes(Of T)(folderPath As String, delimiter As String,
                                             data As List(Of List(Of T)),
                                             Optional fileNamePrefix As String = "", Optional timeStamp As DateTime = Nothing)
        ' Each inner list becomes its own file, always with collection-typed properties left out.
        For Each recList As List(Of T) In data
            createCSVFromBaseType(folderPath, delimiter, recList.ToList, True, fileNamePrefix, timeStamp)
        Next
    End Sub
    'Singular Useage
    Public Sub createCSVFromBaseType(Of T)(folderPath As String, delimiter As String, records As List(Of T), excludeCollections As Boolean, Optional fileNamePrefix As String = "",
                                           Optional timeStamp As DateTime = Nothing)
        If records.hasItems Then
            Dim recordType As Type = GetType(T)
            ' The list is typed by the base type T and held As Object, so Add and the next call bind
            ' late. Each record is added as a new T holding only T's writable properties, so the
            ' columns and file name, which createCSV takes from the first record, are T's alone.
            Dim baseTypeRecords As Object = Activator.CreateInstance(GetType(List(Of )).MakeGenericType({recordType}))

            For Each record As T In records
                ' T needs a public parameterless constructor, or Activator.CreateInstance throws.
                Dim baseRecord As Object = Activator.CreateInstance(recordType)
                For Each prop As PropertyInfo In recordType.GetProperties
                    ' Read-only properties are skipped, so in the copy they keep whatever the
                    ' constructor gave them.
                    If prop.CanWrite Then prop.SetValue(baseRecord, prop.GetValue(record))
                Next
                baseTypeRecords.Add(baseRecord)
            Next

            createCSVUsingObjectName(folderPath, delimiter, baseTypeRecords, excludeCollections, fileNamePrefix, timeStamp)
        End If
    End Sub
#End Region

#Region "CSV Generators that Use the Name of record.GetType() for the File name"

    Public Sub createCSVsUsingObjectNames(Of T)(folderPath As String, delimiter As String,
                                               data As List(Of IEnumerable(Of Object)),
                                               Optional fileNamePrefix As String = "", Optional timeStamp As DateTime = Nothing)
        ' Each inner sequence is copied to a List(Of Object), so its file name and columns come
        ' from the runtime type of its first element, and collection properties are always
        ' excluded.
        For Each recList As IEnumerable(Of Object) In data
            createCSVUsingObjectName(folderPath, delimiter, recList.ToList, True, fileNamePrefix, timeStamp)
        Next
    End Sub

    Public Sub createCSVUsingObjectName(Of T)(folderPath As String, delimiter As String,
                                              records As List(Of T), excludeCollections As Boolean, Optional fileNamePrefix As String = "", Optional timeStamp As DateTime = Nothing)
        If records.hasItems Then
            Dim timeStampString As String = String.Empty
            If (timeStamp > DateTime.MinValue) Then
                ' This format adds seconds and ten-thousandths of a second and ends with a
                ' double-dash separator, unlike writeCSV's minute-level stamp with none.
                timeStampString = timeStamp.ToString("yyyy-MM-dd--HH-mm-ss--ffff--")
            End If

            Dim extension As String = ".csv"
            ' Named after the first record's runtime type, not T, so a list holding a derived type
            ' is named for the derived class.
            Dim filename As String = timeStampString & fileNamePrefix & records.First().GetType().Name
            createCSV(buildUniqueFilePath(folderPath, filename, extension), delimiter, records, excludeCollections)
        End If
    End Sub

#End Region

#Region "DataTable CSV Processing"

    Public Sub createCSVFromTable(folderPath As String, delimiter As String, table As DataTable)
        ' The table's name becomes the file name; hasItems decides whether anything is written.
        If table.hasItems Then
            Dim extension As String = ".csv"
            Dim name As String = table.TableName
            createCSV(buildUniqueFilePath(folderPath, name, extension), delimiter, table)
        End If
    End Sub

    Public Sub createCSVFromTables(folderPath As String, delimiter As String, tables As List(Of DataTable))
        ' Each table is handled separately, so a table without items is simply skipped while the
        ' rest are still written.
        For Each table As DataTable In tables
            createCSVFromTable(folderPath, delimiter, table)
        Next
    End Sub

#End Region

#Region "Helper Functions"

    Private Function buildHeader(propertyList() As PropertyInfo, delimiter As String, excludeCollections As Boolean) As String
        Dim headerBuilder As New StringBuilder
        Dim firstPass As Boolean = True

        For Each prop As PropertyInfo In propertyList
            ' Collection-typed properties are left out when excludeCollections is set. buildEntry
            ' applies the same test over the same array, so header and row columns stay aligned.
            If Not (excludeCollections AndAlso prop.PropertyType.IsCollectionType()) Then
                ' The delimiter goes before every included name except the first, so properties A,
                ' B and C, with B a collection and excludeCollections set, give the header A,C.
                If Not firstPass Then headerBuilder.Append(delimiter)
                headerBuilder.Append(prop.Name)
                If firstPass Then firstPass = False
            End If
        Next

        Return headerBuilder.ToString()
    End Function

    Private Function buildHeader(table As DataTable, delimiter As String) As String
        Dim headers As New List(Of String)

        For Each column As DataColumn In table.Columns
            headers.Add(column.ColumnName)
        Next

        Return headers.JoinItems(delimiter)
    End Function

    ''' <summary>
    ''' delimiter is a Char here; a String argument from createCSV arrives as its first character.
    ''' </summary>
    Private Function buildEntry(Of T)(record As T, propertyList() As PropertyInfo,
                                      delimiter As Char, excludeCollections As Boolean) As String
        Dim rowBuilder As New System.Text.StringBuilder
        Dim firstPass As Boolean = True

        For Each prop As PropertyInfo In propertyList
            If Not (excludeCollections AndAlso prop.PropertyType.IsCollectionType()) Then
                If Not firstPass Then rowBuilder.Append(delimiter)
                ' Passing Nothing as the index list reads an ordinary, non-indexed property value.
                Dim value As Object = prop.GetValue(record, Nothing)
                rowBuilder.Append(escapeField(value, delimiter))
                If firstPass Then firstPass = False
            End If
        Next

        Return rowBuilder.ToString()
    End Function

    Private Function buildEntry(row As DataRow, delimiter As Char) As String
        Dim stringifiedRow As New List(Of String)

        ' ItemArray follows the column order used by the header; a DBNull cell becomes an empty
        ' field because its ToString is empty.
        For Each col As Object In row.ItemArray
            stringifiedRow.Add(escapeField(col, delimiter))
        Next

        Return stringifiedRow.JoinItems(delimiter)
    End Function

    Private Function escapeField(value As Object, delimiter As Char) As String
        ' Nothing becomes an empty field; other values use ToString, which follows the current
        ' culture for numbers and dates, unlike writeCSV's invariant culture.
        Dim text As String = If(value Is Nothing, String.Empty, value.ToString())
        ' A field is quoted only if it holds the delimiter, a double quote, CR or LF, and inner
        ' quotes are doubled, so He said "hi" becomes "He said ""hi""".
        If text.IndexOfAny(New Char() {delimiter, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
            Return """" & text.Replace("""", """""") & """"
        End If
        Return text
    End Function


#End Region


End Module
