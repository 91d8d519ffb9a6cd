Imports CsvHelper
Imports System.IO
Imports System.Text
Imports GenericParsing


''' <summary>
''' CSV implementation of ExcelDocument
''' </summary>
''' <remarks></remarks>
Public Class CsvInterface
    Inherits ExcelDocument

    Private csvDataTable As DataTable = Nothing

    ''' <summary>
    ''' Contructs a new CsvInterface
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub New(ByRef theCommonCodeLibrary As AdvantageCommonCodeLibrary)
        MyBase.New(theCommonCodeLibrary)
    End Sub

    ''' <summary>
    ''' Contructs a new CsvInterface
    ''' </summary>
    ''' <param name="path"></param>
    ''' <param name="fileType"></param>
    ''' <remarks></remarks>
    Friend Sub New(path As String, fileType As ExcelDocumentFileType, ByRef theCommonCodeLibrary As AdvantageCommonCodeLibrary)
        MyBase.New(path, fileType, theCommonCodeLibrary)
    End Sub

    ''' <summary>
    ''' Read cell contents when loading the document into into memory. CsvDocuments always load cell contents. The document always closes
    ''' after loading. The basic information is then loaded from the document into the object model in memory.
    ''' </summary>
    ''' <remarks>Can pass TRUE or FALSE when loading an Excel document. 
    '''          Cannot pass TRUE or FALSE when loading a CSV document. Method required to be defined in derived classes to
    '''          present a consistent interface.</remarks>
    Friend Overrides Sub Load()
        ' Always load cell contents in a CSV file
    End Sub


    ''' <summary>
    ''' Sets whether cell contents are read when the document is loaded into memory.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Overrides Sub LoadWithOptions(retrieveCellContents As Boolean)
        ' Only FinishLoad reads this flag. When it is False, cells are created without a value,
        ' and values can still be read later through getCellValue.
        Me.retrieveCellContentsWhenLoadingBasicInformation = retrieveCellContents
    End Sub

    ''' <summary>
    ''' Loads the the data from the CSV document into the CsvInterface object model in memory.
    ''' Individual cell values are loaded 
    ''' </summary>
    ''' <remarks></remarks>
    Friend Overrides Sub FinishLoad()
        Me.checkPassword()
        ' The whole file is parsed here. The table is kept until ReleaseResources so getCellValue
        ' can read from it after loading.
        Me.csvDataTable = Me.loadCsvFileWithGenericParser(Me._path)

        Dim workingCell As SpreadsheetCell = Nothing

        Dim csvWorksheet As ExcelWorksheet = New ExcelWorksheet(Me._path,
                                                                    Me.csvDataTable.Rows.Count,
                                                                    Me.csvDataTable.Columns.Count)

        csvWorksheet.spreadsheetRows = New List(Of SpreadsheetRow)

        ' Rows and columns count from 1 in the object model but from 0 in the DataTable, hence the
        ' -1 offsets below. For example, cell (1,1) reads csvDataTable(0)(0).
        For workingRowNum As Integer = 1 To csvWorksheet.numRows
            Dim newRow As SpreadsheetRow = New SpreadsheetRow() With {.row = workingRowNum}
            For workingColNum As Integer = 1 To csvWorksheet.numCols
                ' A CSV file has a single worksheet, so every cell is on sheet 1.
                workingCell = New SpreadsheetCell With {.row = workingRowNum, .col = workingColNum, .sheet = 1, .theExcelDocument = Me, .theSpreadsheetRow = newRow}

                If Me.retrieveCellContentsWhenLoadingBasicInformation Then
                    workingCell.cellValue = Me.csvDataTable(workingRowNum - 1)(workingColNum - 1)
                    workingCell.cellValueRetrieved = True
                End If

                newRow.cells.Add(workingCell)
            Next
            csvWorksheet.spreadsheetRows.Add(newRow)
        Next

        Me.worksheets.Add(csvWorksheet.worksheetName, csvWorksheet)
        Me.firstWorksheet = csvWorksheet

    End Sub

    ''' <summary>
    ''' Reads the CSV file into a table. If the file cannot be opened, a temporary copy is read instead.
    ''' </summary>
    ''' <param name="path"></param>
    ''' <returns>The single table read from the file</returns>
    ''' <remarks></remarks>
    Private Function loadCsvFileWithGenericParser(path As String) As DataTable
        ' The file itself is tried first. An IOException on opening it, such as a lock held by
        ' another program, falls back to reading a temporary copy.
        Using parser As GenericParserAdapter = New GenericParserAdapter()

            Try
                parser.SetDataSource(path)
            Catch openException As IOException
                Try
                    ' The copy's name is kept in copyFilename so ReleaseResources can delete it.
                    Me.copyFilename = CStr(ExcelDocument.getUniqueTemporaryFilename("CsvInterface", "csv"))
                    File.Copy(path, Me.copyFilename)
                    parser.SetDataSource(Me.copyFilename)
                Catch copyException As Exception
                    ' If the copy also fails, the original open error is rethrown, so the caller sees
                    ' why the file itself could not be read.
                    Throw openException
                End Try
            End Try

            parser.ColumnDelimiter = Chr(ExcelDocument.commaChar)
            ' With no header row, the first line of the file is data and becomes row 1.
            parser.FirstRowHasHeader = False
            parser.MaxBufferSize = 4096
            ' At most 20000 rows are read. Lines past that limit never reach the worksheet.
            parser.MaxRows = 20000
            parser.TextQualifier = Chr(ExcelDocument.quoteChar)

            Dim csvDataSet As DataSet = parser.GetDataSet()
            ' Any result other than exactly one table is treated as a recoverable load failure.
            If csvDataSet.Tables.Count <> 1 Then
                Throw New RecoverableException("The CSV file could not be loaded as a single table.")
            End If

            Return csvDataSet.Tables(0)
        End Using
    End Function

    ''' <summary>
    ''' Closes the document. The release of the resources as a result of a call to the dispose method.
    ''' Also, a temporary copy of the file is deleted if one was made.
    ''' </summary>
    ''' <remarks>The path on the file system cannot be set to empty string in the overriding method because
    ''' the path property is read only. Any resources held by the CSV document are released, but the path is not updated.</remarks>
    Friend Overrides Sub ReleaseResources()
        Me.csvDataTable = Nothing
        ' Removes the temporary copy made during loading, if there is one.
        If Not Me.copyFilename = String.Empty Then File.Delete(Me.copyFilename)

    End Sub

    ''' <summary>
    ''' Uses the supplied coordinates to retrieve the cellValue of the document.
    ''' </summary>
    ''' <returns>Requested cellValue as object, if it exists. Or NOTHING if it does not exist</returns>
    ''' <remarks></remarks>
    Friend Overrides Function getCellValue(sheetNum As Integer, rowNum As Integer, colNum As Integer) As Object
        ' rowNum and colNum are 1-based. sheetNum is ignored because a CSV has only one sheet.
        Return Me.csvDataTable.Rows(rowNum - 1)(colNum - 1)
    End Function

    Friend Function getCellText(sheetNum As Integer, rowNum As Integer, colNum As Integer) As String
        Return String.Empty
    End Function

    Friend Function getCellForeColor(sheetNum As Integer, rowNum As Integer, colNum As Integer) As Integer
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens a SaveFileDialog directing the user to select a path and filename to save a CSV.
    ''' </summary>
    ''' <returns>Path and filename of the filename to use when saving the CSV</returns>
    ''' <remarks></remarks>
    Public Overrides Function getFilenameToSave() As String
        Dim selectedFilename As String

        Dim saveFileDialog As New SaveFileDialog
        saveFileDialog.Filter = "CSV Files (*.csv)|*.csv"
        saveFileDialog.FilterIndex = 2
        saveFileDialog.RestoreDirectory = True

        ' The following does NOT detect when a file is open or read-only
        saveFileDialog.CheckPathExists = False


        saveFileDialog.Title = "Save the file"

        Dim selectedDialogResult As DialogResult = saveFileDialog.ShowDialog
        If selectedDialogResult = DialogResult.OK Then
            selectedFilename = saveFileDialog.FileName
        Else
            ' Cancelling the dialog ends the save with a RecoverableException instead of returning
            ' an empty name.
            Throw New RecoverableException("CSV file not selected for save. Operation cancelled.")
        End If

        ' Return the result to caller
        Return selectedFilename
    End Function

    ''' <summary>
    ''' Alter the data in memory then write to file.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Overrides Sub SaveContents()
        Me.checkPassword()

        Dim swWriter As StreamWriter = Nothing

        Try

            ' If we already have a file of the name, we are saving, then delete the existing file
            If File.Exists(Me._path) Then
                ' The old file is removed before the new one is created, so a failure while
                ' writing leaves none of the previous contents.
                File.Delete(Me._path)
            End If

            ' Create a new file     
            ' http://support.microsoft.com/kb/816149

            swWriter = New StreamWriter(File.Create(Me._path))

            ' Step through each row, as we would have to do anyway when writing to a CSV
            For Each workingRow In Me.worksheets.Values(0).spreadsheetRows

                ' Only the first worksheet is written, and each row becomes one line.
                Dim rowString As New StringBuilder
                Dim firstValue As Boolean = True

                ' Build a single row's string
                For Each workingCell In workingRow.cells

                    ' The comma goes before every cell except the first, so empty cells keep their
                    ' column position. For example, a, Nothing, c gives a,,c.
                    If Not firstValue Then
                        rowString.Append(","c)
                    End If
                    firstValue = False

                    ' If cell not empty
                    If workingCell.cellValue IsNot Nothing Then
                        rowString.Append(CsvInterface.escapeString(workingCell.cellValue))
                    End If

                Next

                swWriter.WriteLine(rowString.ToString())

            Next

        Catch exception1 As IOException
            ' Write errors are shown to the user and the save ends without an exception to the
            ' caller. The Finally block closes the writer on every path.
            MessageBox.Show("Failed to save document. Possibly the file is open somewhere? Operation cancelled. " & vbCrLf & vbCrLf & exception1.Message, "Save operation cancelled", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        Catch exception2 As UnauthorizedAccessException
            MessageBox.Show("Failed to save document. Possibly the file is open somewhere? Operation cancelled. " & vbCrLf & vbCrLf & exception2.Message, "Save operation cancelled", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        Finally
            If swWriter IsNot Nothing Then
                swWriter.Close()
                swWriter = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Wraps a value in quotes when it contains a quote, a comma or a carriage return, and
    ''' otherwise returns it unchanged. For example, a"b becomes "a""b" and a,b becomes "a,b".
    ''' </summary>
    Public Shared Function escapeString(theString As String) As String
        Dim changed As Boolean = False

        ' Double-up on quotes
        If theString.Contains(Chr(ExcelDocument.quoteChar)) Then
            ' Doubling must happen before the outer quotes are added, or the enclosing quotes
            ' would be doubled too.
            theString = theString.Replace(Chr(ExcelDocument.quoteChar), (Chr(ExcelDocument.quoteChar) & Chr(ExcelDocument.quoteChar)))
            changed = True
        End If

        ' Enclose string containing a comma
        If theString.Contains(Chr(ExcelDocument.commaChar)) Then
            changed = True
        End If

        ' Enclose string containing carriage return
        If theString.Contains(Chr(ExcelDocument.carriageReturn)) Then
            changed = True
        End If

        If changed Then
            Return Chr(ExcelDocument.quoteChar) & theString & Chr(ExcelDocument.quoteChar)
        Else
            Return theString
        End If
    End Function
End Class
