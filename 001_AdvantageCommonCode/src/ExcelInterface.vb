' Reads a workbook into the base document's worksheet and cell model, and writes that model back
' out as a new workbook. Loading opens the file with EPPlus and builds, for each worksheet, an
' empty grid of SpreadsheetCell objects sized to the sheet's used area. Cell values are later
' fetched on demand through readCellContents. Style names and indent levels come from a separately
' started Excel COM instance that opens the same path. Saving registers named styles in a fresh
' EPPlus package, copies rows, merges, list validations, styles and values, saves, and opens the
' result; interopSaveDocument does similar work through COM automation. Both back ends open lazily
' behind the epPlusPackageOpen and interopOpen flags, and ReleaseResources closes whichever is
' open.
Imports OfficeOpenXml

Imports OfficeOpenXml.Style
Imports OfficeOpenXml.Style.XmlAccess

Imports System.IO
Imports System.Runtime.InteropServices

Imports System.Windows.Forms

''' <summary>
''' Implements ExcelDocument's load, read and save overrides using EPPlus for values and writing,
''' and Excel COM automation for cell style names and indent levels.
''' </summary>
Public Class ExcelInterface
  Inherits ExcelDocument

#Region "Constructors"

  ''' <summary>
  ''' Passes only the library to the base, so no filename is set here; if _path stays Nothing,
  ''' createExcelPackage writes to a unique temporary .xlsx instead.
  ''' </summary>
  Friend Sub New(ByRef theCommonCodeLibrary As AdvantageCommonCodeLibrary)
    MyBase.New(theCommonCodeLibrary)
  End Sub

  ''' <summary>
  ''' Hands the filename, file type and library to the base; nothing is opened until FinishLoad or a
  ''' read call needs it.
  ''' </summary>
  Public Sub New(ByVal filename As String,
                          ByVal fileType As ExcelDocumentFileType,
                          ByRef commonCodeLibrary As AdvantageCommonCodeLibrary)

    MyBase.New(filename, fileType, commonCodeLibrary)

  End Sub

#End Region

  ''' <summary>
  ''' Does nothing; the workbook is read in FinishLoad.
  ''' </summary>
  Friend Overrides Sub Load()
  End Sub

  ''' <summary>
  ''' Only stores the flag on the base; nothing in this class reads it, and no file is opened here.
  ''' </summary>
  Friend Overrides Sub LoadWithOptions(ByVal theRetrieveCellContentsWhenLoadingBasicInformation As Boolean)
    MyBase.retrieveCellContentsWhenLoadingBasicInformation = theRetrieveCellContentsWhenLoadingBasicInformation
  End Sub

#Region "Open"

  ''' <summary>
  ''' True only after openEPPlusPackage has obtained both the package and its workbook;
  ''' ReleaseResources clears it, and FinishLoad or readCellContents then reopen on demand.
  ''' </summary>
  Private epPlusPackageOpen As Boolean = False

  ''' <summary>
  ''' Owns epPlusWorkbook; ReleaseResources drops the workbook reference before disposing this
  ''' package.
  ''' </summary>
  Private epPlusPackage As ExcelPackage = Nothing
  Private epPlusWorkbook As OfficeOpenXml.ExcelWorkbook = Nothing

  ''' <summary>
  ''' Runs checkPassword before touching the file, then builds the model's sheet and cell skeleton.
  ''' Cells get positions and back-references only, not contents; their values are read later
  ''' through readCellContents using the same sheet, row and column numbers stored here.
  ''' </summary>
  Friend Overrides Sub FinishLoad()
    checkPassword()


    ' The package may already be open from an earlier readCellContents call, so it is only opened
    ' when the flag is still False.
    If epPlusPackageOpen = False Then
      openEPPlusPackage()
    End If

    Dim sheetIndex As Integer

    Dim theWorksheet As ExcelWorksheet

    Dim theSpreadsheetCell As SpreadsheetCell

    Dim theEPPlusWorksheet As OfficeOpenXml.ExcelWorksheet


    Dim maxNumRows As Integer
    Dim maxNumCols As Integer

    ' Worksheets are walked by their 1-based position from 1 to Count, and that position is what
    ' each cell stores as its sheet number.
    Dim numSheetsToProcess As Integer = epPlusWorkbook.Worksheets.Count


    Dim percentCompletion As Double

    For sheetIndex = 1 To numSheetsToProcess
      ' Progress is the share of sheets started. With 3 sheets this gives 33.3, 66.7 and 100,
      ' which updateProgress rounds to 33, 67 and 100.
      percentCompletion = 100.0 * (sheetIndex / numSheetsToProcess)
      updateProgress(percentCompletion, "Reading Worksheet " & sheetIndex & " of " & numSheetsToProcess)

      theEPPlusWorksheet = epPlusWorkbook.Worksheets(sheetIndex)

      maxNumRows = 0
      maxNumCols = 0

      ' An empty sheet has no Dimension, so it keeps 0 rows and 0 columns and gets no rows.
      ' Otherwise only the end of the used range counts and the grid always starts at 1. Data in
      ' B3:D10 gives 10 rows by 4 columns, and the blank rows 1 and 2 and column A get cells too.
      If theEPPlusWorksheet.Dimension IsNot Nothing Then
        maxNumRows = theEPPlusWorksheet.Dimension.End.Row
        maxNumCols = theEPPlusWorksheet.Dimension.End.Column
      End If

      ' The sheet name is also the key under which the sheet is added to worksheets below.
      theWorksheet = New ExcelWorksheet(theEPPlusWorksheet.Name.Clone, maxNumRows, maxNumCols)

      Dim theNewSpreadsheetRow As SpreadsheetRow


      theWorksheet.spreadsheetRows = New List(Of SpreadsheetRow)

      Dim rowIndex As Integer
      Dim colIndex As Integer

      ' Rows and columns are numbered from 1, matching EPPlus's Cells(row, col), so
      ' readCellContents can pass them straight through.
      For rowIndex = 1 To theWorksheet.numRows
        theNewSpreadsheetRow = New SpreadsheetRow

        theNewSpreadsheetRow.row = rowIndex

        For colIndex = 1 To theWorksheet.numCols
          theSpreadsheetCell = New SpreadsheetCell

          theSpreadsheetCell.row = rowIndex
          theSpreadsheetCell.col = colIndex
          theSpreadsheetCell.sheet = sheetIndex

          ' Each cell keeps references to this document and to its row so it can later ask for its
          ' own contents.
          theSpreadsheetCell.theExcelDocument = Me
          theSpreadsheetCell.theSpreadsheetRow = theNewSpreadsheetRow

          theNewSpreadsheetRow.cells.Add(theSpreadsheetCell)
        Next

        theWorksheet.spreadsheetRows.Add(theNewSpreadsheetRow)
      Next

      ' Records which sheet tabs were selected in the source file.
      theWorksheet.isSelected = theEPPlusWorksheet.View.TabSelected

      worksheets.Add(theWorksheet.worksheetName, theWorksheet)

      ' The sheet at position 1 becomes firstWorksheet.
      If sheetIndex = 1 Then
        firstWorksheet = theWorksheet
      End If
    Next
  End Sub

  ''' <summary>
  ''' Starts a hidden Excel instance and opens _path in it for the style and indent reads. If Open
  ''' throws, the collection and application are released and Excel is quit before rethrowing, so no
  ''' hidden instance is left behind; interopOpen is set only on success.
  ''' </summary>
  Private Sub openExcelApplication()
    ' The class ID comes from a resource string parsed as a GUID; the created COM object is used
    ' as an Excel Application.
    excelApplication = Activator.CreateInstance(Marshal.GetTypeFromCLSID(New Guid(ResourceStrings.GetString(852985178))))
    excelWorkbooks = excelApplication.Workbooks
    Try
      excelWorkbook = excelWorkbooks.Open(_path)
    Catch
      releaseComObject(excelWorkbooks)
      excelApplication.Quit()
      releaseComObject(excelApplication)
      Throw
    End Try

    excelWorkbook.Application.Visible = False

    ' The Sheets collection is kept so selectInteropWorksheet can fetch sheets by 1-based index.
    excelSheets = excelWorkbook.Sheets
    interopOpen = True
  End Sub
  Private interopOpen As Boolean = False

  ''' <summary>
  ''' Opens _path with EPPlus. If the first open raises an IOException, the file is copied to a
  ''' unique temporary name and the copy is opened instead. If that also fails, the first
  ''' IOException is rethrown. The outer handler turns any failure into a FatalException that adds
  ''' the message text.
  ''' </summary>
  Private Sub openEPPlusPackage()

    Try
      Dim theFileInfo As FileInfo

      theFileInfo = New FileInfo(_path)

      Try
        epPlusPackage = New ExcelPackage(theFileInfo)
      Catch ex As IOException
        Try
          ' The temporary name keeps the source file's extension, and copyFilename records it on
          ' the base.
          copyFilename = getUniqueTemporaryFilename(ResourceStrings.GetString(852985191), theFileInfo.Extension)
          File.Copy(_path, copyFilename)

          theFileInfo = New FileInfo(copyFilename)
          epPlusPackage = New ExcelPackage(theFileInfo)
        Catch exc As Exception
          Throw ex
        End Try
      End Try

      ' The flag is set only after the workbook is obtained, so any failure leaves it False and
      ' the next call tries again.
      epPlusWorkbook = epPlusPackage.Workbook

      epPlusPackageOpen = True

    Catch ex As Exception
      Throw New FatalException("File " & _path & " appears to be open.  Please close program and try again." & ex.Message)
    End Try
  End Sub

#End Region

#Region "Close"

  ''' <summary>
  ''' Closes EPPlus first, then the COM objects from child to parent: cached worksheet, Sheets,
  ''' workbook (closed without saving), Workbooks, then the application, which is quit before its
  ''' wrapper is released. Both flags are cleared, so a second call does nothing.
  ''' </summary>
  Friend Overrides Sub ReleaseResources()
    If epPlusPackageOpen Then
      epPlusWorkbook = Nothing
      epPlusPackage.Dispose()
      epPlusPackage = Nothing
      epPlusPackageOpen = False
    End If

    If interopOpen Then
      ' -1 means no worksheet wrapper is cached, so there is nothing to release.
      If currentInteropSheetIndex <> -1 Then
        releaseComObject(currentInteropWorksheet)
        currentInteropSheetIndex = -1
      End If

      releaseComObject(excelSheets)

      ' Passing False closes the workbook without saving, so reading never changes the source
      ' file.
      excelWorkbook.Close(False, Nothing, Nothing)

      releaseComObject(excelWorkbook)
      releaseComObject(excelWorkbooks)

      excelApplication.Quit()
      releaseComObject(excelApplication)

      interopOpen = False
    End If
  End Sub

  Private excelApplication As Microsoft.Office.Interop.Excel.Application = Nothing

  Private excelWorkbooks As Microsoft.Office.Interop.Excel.Workbooks = Nothing
  Private excelWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
  Private excelSheets As Microsoft.Office.Interop.Excel.Sheets = Nothing
  Private currentInteropWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
  ''' <summary>
  ''' 1-based index of the sheet held in currentInteropWorksheet, or -1 when none is cached.
  ''' </summary>
  Private currentInteropSheetIndex As Integer = -1

#End Region

#Region "Read"

  ''' <summary>
  ''' Indices are 1-based, as stored on each cell by FinishLoad. The package is reopened if
  ''' ReleaseResources closed it, so reads can happen after a release. Returns the raw EPPlus value,
  ''' which is Nothing for an empty cell.
  ''' </summary>
  Friend Overrides Function readCellContents(ByVal sheetIndex As Integer, ByVal rowIndex As Integer, ByVal colIndex As Integer) As Object
    If Not epPlusPackageOpen Then
      openEPPlusPackage()
    End If

    Dim excelPackageExcelWorksheet As OfficeOpenXml.ExcelWorksheet = epPlusWorkbook.Worksheets(sheetIndex)

    Dim excelRange As ExcelRangeBase = excelPackageExcelWorksheet.Cells(rowIndex, colIndex)


    Return excelRange.Value
  End Function
  ''' <summary>
  ''' Returns the name of the named style applied to the cell, read through COM and opening Excel on
  ''' first use. The cell and style wrappers are released right after the name is read, so only the
  ''' cached worksheet stays referenced between calls.
  ''' </summary>
  Friend Overrides Function readCellStyle(ByVal sheetIndex As Integer, ByVal rowIndex As Integer, ByVal colIndex As Integer) As String

    If Not interopOpen Then
      openExcelApplication()
    End If

    selectInteropWorksheet(sheetIndex)

    Dim theCell As Microsoft.Office.Interop.Excel.Range = currentInteropWorksheet.Cells(rowIndex, colIndex)

    Dim theStyle As Microsoft.Office.Interop.Excel.Style = theCell.Style

    Dim cellStyle As String

    cellStyle = theStyle.Name

    releaseComObject(theCell)
    releaseComObject(theStyle)

    Return cellStyle
  End Function
  ''' <summary>
  ''' Same lazy open and sheet caching as readCellStyle, returning the cell's IndentLevel as an
  ''' Integer.
  ''' </summary>
  Friend Overrides Function GetCellIndentLevel(ByVal sheetIndex As Integer, ByVal rowIndex As Integer, ByVal colIndex As Integer) As Integer
    If Not interopOpen Then
      openExcelApplication()
    End If

    selectInteropWorksheet(sheetIndex)

    Dim theCell As Microsoft.Office.Interop.Excel.Range = currentInteropWorksheet.Cells(rowIndex, colIndex)

    Dim indentLevel As Integer

    indentLevel = theCell.IndentLevel

    releaseComObject(theCell)

    Return indentLevel
  End Function

  ''' <summary>
  ''' Caches one worksheet wrapper at a time. Repeated reads on the same sheet reuse it, and
  ''' switching sheets releases the previous wrapper before fetching the new one by its 1-based
  ''' index.
  ''' </summary>
  Private Sub selectInteropWorksheet(ByVal sheetIndex As Integer)
    If currentInteropSheetIndex <> sheetIndex Then
      If currentInteropSheetIndex <> -1 Then
        releaseComObject(currentInteropWorksheet)
      End If

      currentInteropWorksheet = excelSheets.Item(sheetIndex)
      currentInteropSheetIndex = sheetIndex
    End If
  End Sub


#End Region

#Region "Save"

  ''' <summary>
  ''' Asks the user for a save path. Cancelling the dialog throws a RecoverableException instead of
  ''' returning, so callers never get an empty name.
  ''' </summary>
  Public Overrides Function getFilenameToSave() As String
    Dim filename As String

    Dim returnChosenFilename As New System.Windows.Forms.SaveFileDialog

    returnChosenFilename.Filter = ResourceStrings.GetString(852984918)
    ' FilterIndex is 1-based, so the second entry in the resource filter string is preselected.
    returnChosenFilename.FilterIndex = 2
    returnChosenFilename.RestoreDirectory = True
    ' Both checks are off, so the user can type the name of a file that does not exist yet.
    returnChosenFilename.CheckPathExists = False
    returnChosenFilename.CheckFileExists = False
    returnChosenFilename.Title = ResourceStrings.GetString(852984945)


    If returnChosenFilename.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
      filename = returnChosenFilename.FileName
    Else
      Throw New RecoverableException(ResourceStrings.GetString(852984194))
    End If

    Return filename
  End Function

  ''' <summary>
  ''' Runs checkPassword, then writes through EPPlus.
  ''' </summary>
  Friend Overrides Sub SaveContents()
    checkPassword()

    epPlusLibSaveDocument()

  End Sub

  ''' <summary>
  ''' Writes every worksheet in the model to a new package. Model rows and cells are 0-based and
  ''' EPPlus cells are 1-based, hence the +1 on every address. In this method sheetIndex counts rows
  ''' of the current worksheet, not sheets.
  ''' </summary>
  Private Sub epPlusLibSaveDocument()

    Dim theExcelPackage As ExcelPackage

    Dim numSheetsSaved As Integer

    Dim sheetIndex As Integer
    Dim theWorksheet As ExcelWorksheet

    Dim worksheetName As String

    Dim colIndex As Integer
    Dim maxNumCols As Integer

    Dim percentCompletion As Decimal = 0

    ' The package is created before the Try, so if createExcelPackage throws there is nothing for
    ' the Finally to dispose.
    theExcelPackage = createExcelPackage()

    Try

      ' Named styles must exist before any cell's StyleName refers to them.
      setupExcelStyles(theExcelPackage.Workbook)

      ' Counting from 1 makes the last sheet report 100; with 4 sheets progress goes 25, 50, 75,
      ' 100.
      numSheetsSaved = 1

      For Each worksheetName In worksheets.Keys
        percentCompletion = 100 * (numSheetsSaved / worksheets.Count)
        updateProgress(percentCompletion, "Copying worksheet " & numSheetsSaved & " of " & worksheets.Count)

        theWorksheet = Me.getWorksheet(worksheetName)

        ' Output sheets are added in the order worksheets.Keys enumerates them.
        Dim outputWorksheet As OfficeOpenXml.ExcelWorksheet = theExcelPackage.Workbook.Worksheets.Add(worksheetName)

        If theWorksheet.ReadIsLandscape() Then
          outputWorksheet.PrinterSettings.Orientation = eOrientation.Landscape
        End If

        If theWorksheet.ReadFitToPage() Then
          outputWorksheet.PrinterSettings.FitToPage = True
          outputWorksheet.PrinterSettings.FitToWidth = 1
          outputWorksheet.PrinterSettings.FitToHeight = 0 ' Only enforce width
        End If

        maxNumCols = 0

        For sheetIndex = 0 To theWorksheet.spreadsheetRows.Count - 1
          ' Hidden is applied before the cell check, so a row with no cells can still be hidden.
          If theWorksheet.spreadsheetRows.Item(sheetIndex).hidden Then
            outputWorksheet.Row(sheetIndex + 1).Hidden = True
          End If


          ' A nonzero cell count converts to True; rows with no cells are skipped.
          If theWorksheet.spreadsheetRows.Item(sheetIndex).cells.Count Then
            If theWorksheet.spreadsheetRows.Item(sheetIndex).cells.Count > maxNumCols Then
              maxNumCols = theWorksheet.spreadsheetRows.Item(sheetIndex).cells.Count
            End If

            ' An exception anywhere in the row's setup logs and skips the rest of that row. Each
            ' cell has its own Try below, so one bad cell does not stop the others.
            Try
              Dim startExcelRowColReference As String = ExcelWorksheet.getCellReferenceFromIndices(sheetIndex, 0)
              Dim endExcelRowColReference As String = ExcelWorksheet.getCellReferenceFromIndices(sheetIndex, theWorksheet.spreadsheetRows.Item(sheetIndex).cells.Count - 1)


              ' The filter range uses 0-based cell positions, and an end of -1 means through the
              ' row's last cell. For row index 0 with start 0, end -1 and 5 cells, the filter
              ' covers EPPlus row 1, columns 1 to 5.
              If theWorksheet.spreadsheetRows.Item(sheetIndex).autoFilter Then
                Dim endCell As Integer = theWorksheet.spreadsheetRows.Item(sheetIndex).autoFilterEndCell
                If endCell = -1 Then
                  endCell = theWorksheet.spreadsheetRows.Item(sheetIndex).cells.Count - 1
                End If
                outputWorksheet.Cells(sheetIndex + 1, theWorksheet.spreadsheetRows.Item(sheetIndex).autoFilterStartCell + 1, sheetIndex + 1, endCell + 1).AutoFilter = True
              End If


              Dim cellValue As Object

              For colIndex = 0 To theWorksheet.spreadsheetRows.Item(sheetIndex).cells.Count - 1

                cellValue = Nothing

                Try

                  If theWorksheet.spreadsheetRows.Item(sheetIndex).cells.Item(colIndex).cellValue IsNot Nothing Then
                    cellValue = theWorksheet.spreadsheetRows.Item(sheetIndex).cells.Item(colIndex).cellValue
                  End If

                  ' Both counts are extra cells beyond this one. For a cell at row index 2, column
                  ' index 1 with 2 extra columns and 1 extra row, the merged range is rows 3 to 4
                  ' and columns 2 to 4.
                  Dim numExtraColumnsToMergeAcross As Integer = theWorksheet.spreadsheetRows.Item(sheetIndex).cells.Item(colIndex).mergeCellsColumns
                  Dim numExtraRowsToMergeDown As Integer = theWorksheet.spreadsheetRows.Item(sheetIndex).cells.Item(colIndex).mergeCellsRows

                  If (numExtraColumnsToMergeAcross > 0) Or (numExtraRowsToMergeDown > 0) Then
                    outputWorksheet.Cells(sheetIndex + 1, colIndex + 1, sheetIndex + 1 + numExtraRowsToMergeDown, colIndex + 1 + numExtraColumnsToMergeAcross).Merge = True
                  End If

                  ' Only list validations are written; the formula, error display and message come
                  ' from the model unchanged.
                  Dim theValidation As ValidationProperties
                  theValidation = theWorksheet.spreadsheetRows.Item(sheetIndex).cells.Item(colIndex).cellValidation

                  If theValidation IsNot Nothing Then
                    Dim lstValidation = outputWorksheet.Cells(sheetIndex + 1, colIndex + 1).DataValidation.AddListDataValidation()
                    lstValidation.Formula.ExcelFormula = theValidation.formula
                    lstValidation.ShowErrorMessage = theValidation.showErrorMessage
                    lstValidation.ErrorStyle = theValidation.errorStyle
                    lstValidation.ErrorTitle = theValidation.errorTitle
                    lstValidation.Error = theValidation.theError
                  End If


                  ' The style is applied before the value inside the same Try, so if setting the
                  ' style throws, the value for that cell is not written either.
                  If theWorksheet.spreadsheetRows.Item(sheetIndex).cells.Item(colIndex).cellStyle IsNot Nothing Then
                    Dim cellStyle As String

                    cellStyle = theWorksheet.spreadsheetRows.Item(sheetIndex).cells.Item(colIndex).cellStyle

                    If cellStyle <> "" Then
                      ' "Bold" is applied as a direct font setting rather than a named style.
                      If cellStyle = "Bold" Then
                        outputWorksheet.Cells(sheetIndex + 1, colIndex + 1).Style.Font.Bold = True
                      Else

                        ' Any other name is used as a named style and must match one created in
                        ' setupExcelStyles, including the sized variants such as "Footnote14".
                        outputWorksheet.Cells(sheetIndex + 1, colIndex + 1).StyleName = cellStyle

                        ' The whole merged area gets the style, not just its top-left cell.
                        If (numExtraColumnsToMergeAcross > 0) Or (numExtraRowsToMergeDown > 0) Then
                          outputWorksheet.Cells(sheetIndex + 1, colIndex + 1, sheetIndex + 1 + numExtraRowsToMergeDown, colIndex + 1 + numExtraColumnsToMergeAcross).StyleName = cellStyle
                        End If

                        Select Case cellStyle
                          Case "Dollar"
                          Case "SubTotalBoldDollar"
                          Case "Total"
                        End Select
                      End If
                    End If
                  End If

                  ' Cells with Nothing are left empty. Dates get an explicit mm/dd/yyyy format,
                  ' which replaces any number format from the named style.
                  If cellValue IsNot Nothing Then
                    outputWorksheet.Cells(sheetIndex + 1, colIndex + 1).Value = cellValue

                    If TypeOf (cellValue) Is Date Then
                      outputWorksheet.Cells(sheetIndex + 1, colIndex + 1).Style.Numberformat.Format = "mm/dd/yyyy"
                    End If
                  End If


                Catch ex As Exception
                  AppLogger.Log(AppLogger.LogLevel.ERROR, "Error writing cell: " & ex.Message, 0US, 0, 0)
                End Try
              Next colIndex
            Catch ex As Exception
              AppLogger.Log(AppLogger.LogLevel.ERROR, "Error getting range " & ex.Message, 0US, 0, 0)
            End Try
          End If
        Next sheetIndex

        ' Columns are auto-fitted with a minimum width of 0, after all values are in so the widths
        ' reflect the content.
        outputWorksheet.Cells.AutoFitColumns(0)

        numSheetsSaved += 1
      Next


      theExcelPackage.Save()

      ' After saving, the file is opened with whatever program the shell associates with it.
      System.Diagnostics.Process.Start(theExcelPackage.File.FullName)
    Finally
      ' The package is disposed even if writing or saving throws; a failed Save also skips opening
      ' the file.
      If theExcelPackage IsNot Nothing Then
        theExcelPackage.Dispose()
      End If
    End Try
  End Sub

  ''' <summary>
  ''' With a path set, the package starts empty and is only pointed at that file, so saving replaces
  ''' it rather than editing its contents. Without a path, a unique temporary .xlsx is used.
  ''' </summary>
  Private Function createExcelPackage() As ExcelPackage
    Dim theExcelPackage As ExcelPackage

    If _path IsNot Nothing Then
      theExcelPackage = New ExcelPackage()
      theExcelPackage.File = New FileInfo(path)
    Else
      Dim tempFile As String
      tempFile = ExcelDocument.getUniqueTemporaryFilename(ResourceStrings.GetString(852985191), ".xlsx")

      theExcelPackage = New ExcelPackage(New FileInfo(tempFile))
    End If

    Return theExcelPackage
  End Function

  ''' <summary>
  ''' Registers every named style that saved cells can refer to. The six setupStyles calls each add
  ''' 15 sized variants, from base name plus 11 through plus 25, alongside the unsized styles above.
  ''' </summary>
  Private Sub setupExcelStyles(ByVal theWorkbook As OfficeOpenXml.ExcelWorkbook)

    Dim theNamedStyle As ExcelNamedStyleXml

    theNamedStyle = theWorkbook.Styles.CreateNamedStyle("Dollar")

    theNamedStyle.Style.Font.Bold = False
    theNamedStyle.Style.Numberformat.Format = "$#,##0.00"

    ' "Dollar Error" uses the same currency format as "Dollar" plus a solid red fill and white
    ' text.
    Dim theFormat As ExcelNamedStyleXml = theWorkbook.Styles.CreateNamedStyle("Dollar Error")

    theFormat.Style.Font.Bold = False
    theFormat.Style.Numberformat.Format = "$#,##0.00"
    theFormat.Style.Fill.PatternType = ExcelFillStyle.Solid
    theFormat.Style.Fill.BackgroundColor.SetColor(System.Drawing.Color.Red)
    theFormat.Style.Font.Color.SetColor(System.Drawing.Color.White)


    theNamedStyle = theWorkbook.Styles.CreateNamedStyle("Number")
    theNamedStyle.Style.Numberformat.Format = "#,##0.00"

    theNamedStyle = theWorkbook.Styles.CreateNamedStyle("Dollar Bold")
    theNamedStyle.Style.Font.Bold = True
    theNamedStyle.Style.Numberformat.Format = "#,##0.00"


    theNamedStyle = theWorkbook.Styles.CreateNamedStyle("ColumnLabelR")
    theNamedStyle.Style.HorizontalAlignment = ExcelHorizontalAlignment.Right

    theNamedStyle = theWorkbook.Styles.CreateNamedStyle("ColumnLabelL")
    theNamedStyle.Style.HorizontalAlignment = ExcelHorizontalAlignment.Left

    Dim theNamedStyle2 As ExcelNamedStyleXml = theWorkbook.Styles.CreateNamedStyle("NumberCenter")
    theNamedStyle2.Style.Numberformat.Format = "#,##0.00"
    theNamedStyle2.Style.HorizontalAlignment = ExcelHorizontalAlignment.Center

    theNamedStyle = theWorkbook.Styles.CreateNamedStyle("Center")
    theNamedStyle.Style.HorizontalAlignment = ExcelHorizontalAlignment.Center

    Dim theNamedStyle3 As ExcelNamedStyleXml = theWorkbook.Styles.CreateNamedStyle("Percentage")
    theNamedStyle3.Style.HorizontalAlignment = ExcelHorizontalAlignment.Center
    theNamedStyle3.Style.Font.Bold = True

    theNamedStyle = theWorkbook.Styles.CreateNamedStyle("Date")
    theNamedStyle.Style.Font.Bold = False
    theNamedStyle.Style.Numberformat.Format = "MM/dd/yyyy"


    theNamedStyle = theWorkbook.Styles.CreateNamedStyle("SubTotalBoldDollar")
    theNamedStyle.Style.Font.Bold = True
    theNamedStyle.Style.Numberformat.Format = "#,##0.00"

    theNamedStyle = theWorkbook.Styles.CreateNamedStyle("Footnote")
    theNamedStyle.Style.Font.Bold = True
    theNamedStyle.Style.Font.Size = 14
    theNamedStyle.Style.WrapText = False
    theNamedStyle.Style.Fill.PatternType = ExcelFillStyle.Solid
    theNamedStyle.Style.Fill.BackgroundColor.SetColor(System.Drawing.Color.WhiteSmoke)

    Dim theTotalNamedStyle As ExcelNamedStyleXml

    theTotalNamedStyle = theWorkbook.Styles.CreateNamedStyle("Total")
    theTotalNamedStyle.Style.Font.Bold = True
    theTotalNamedStyle.Style.Numberformat.Format = "#,##0.00"

    theTotalNamedStyle.Style.Border.Top.Style = ExcelBorderStyle.Thin
    theTotalNamedStyle.Style.Border.Bottom.Style = ExcelBorderStyle.Thin


    theNamedStyle = theWorkbook.Styles.CreateNamedStyle("Notetext")
    theNamedStyle.Style.WrapText = True

    theNamedStyle = theWorkbook.Styles.CreateNamedStyle("Entry")
    theNamedStyle.Style.Border.Top.Style = ExcelBorderStyle.Thin
    theNamedStyle.Style.Border.Bottom.Style = ExcelBorderStyle.Thin
    theNamedStyle.Style.Border.Left.Style = ExcelBorderStyle.Thin
    theNamedStyle.Style.Border.Right.Style = ExcelBorderStyle.Thin

    ' For "Footnote" this creates "Footnote11" through "Footnote25": bold, not wrapped, solid
    ' WhiteSmoke fill, with font size equal to the suffix.
    setupStyles(theWorkbook, "Footnote", 11, 25, True, Nothing, False, ExcelFillStyle.Solid, System.Drawing.KnownColor.WhiteSmoke, ExcelBorderStyle.None)
    setupStyles(theWorkbook, "CellPercentage", 11, 25, Nothing, Nothing, Nothing, ExcelFillStyle.None, System.Drawing.KnownColor.Transparent, ExcelBorderStyle.None)
    setupStyles(theWorkbook, "Bold", 11, 25, True, Nothing, Nothing, ExcelFillStyle.None, System.Drawing.KnownColor.Transparent, ExcelBorderStyle.None)
    setupStyles(theWorkbook, "Number", 11, 25, Nothing, "#,##0.00", Nothing, ExcelFillStyle.None, System.Drawing.KnownColor.Transparent, ExcelBorderStyle.None)
    setupStyles(theWorkbook, "Dollar Bold", 11, 25, True, "#,##0.00", Nothing, ExcelFillStyle.None, System.Drawing.KnownColor.Transparent, ExcelBorderStyle.None)
    setupStyles(theWorkbook, "Entry", 11, 25, Nothing, Nothing, Nothing, ExcelFillStyle.None, System.Drawing.KnownColor.Transparent, ExcelBorderStyle.Thin)
  End Sub

  ''' <summary>
  ''' Creates one named style per whole font size from startSize to endSize. Nothing for bold,
  ''' wrapText or format, a None fill or border, and Transparent color each leave that property at
  ''' its default.
  ''' </summary>
  Private Sub setupStyles(ByVal theWorkbook As OfficeOpenXml.ExcelWorkbook, ByVal baseName As String, ByVal startSize As Single, ByVal endSize As Single, ByVal bold As Nullable(Of Boolean), ByVal format As String, ByVal wrapText As Nullable(Of Boolean), ByVal patternType As ExcelFillStyle, ByVal backgrounColor As System.Drawing.KnownColor, ByVal borderStyle As ExcelBorderStyle)
    ' The Single loop steps by 1, so 11 to 25 runs 15 times, and i.ToString gives "11", "12" and
    ' so on for the names.
    For i As Single = startSize To endSize
      Dim theNamedStyle As ExcelNamedStyleXml

      theNamedStyle = theWorkbook.Styles.CreateNamedStyle(baseName & i.ToString)
      theNamedStyle.Style.Font.Size = i

      If bold.HasValue Then
        theNamedStyle.Style.Font.Bold = bold.Value
      End If

      If format IsNot Nothing Then
        theNamedStyle.Style.Numberformat.Format = format
      End If

      If wrapText.HasValue Then
        theNamedStyle.Style.WrapText = wrapText.Value
      End If

      If patternType <> ExcelFillStyle.None Then
        theNamedStyle.Style.Fill.PatternType = patternType
      End If

      If backgrounColor <> System.Drawing.KnownColor.Transparent Then
        theNamedStyle.Style.Fill.BackgroundColor.SetColor(System.Drawing.Color.FromKnownColor(backgrounColor))
      End If

      If borderStyle <> ExcelBorderStyle.None Then
        theNamedStyle.Style.Border.Top.Style = borderStyle
        theNamedStyle.Style.Border.Bottom.Style = borderStyle
        theNamedStyle.Style.Border.Left.Style = borderStyle
        theNamedStyle.Style.Border.Right.Style = borderStyle
      End If
    Next
  End Sub

  ''' <summary>
  ''' Writes the model into a new workbook through COM automation and leaves Excel open and visible
  ''' with it. Read resources are released first, so the cached worksheet, source workbook and
  ''' reading Excel instance are closed before a second instance starts.
  ''' </summary>
  Private Sub interopSaveDocument()
    ReleaseResources()

    Dim theExcel As Microsoft.Office.Interop.Excel.Application
    Dim theWorkbook As Microsoft.Office.Interop.Excel.Workbook
    Dim theWorksheet As Microsoft.Office.Interop.Excel.Worksheet

    theExcel = Activator.CreateInstance(Marshal.GetTypeFromCLSID(New Guid(ResourceStrings.GetString(852985178))))
    theExcel.Visible = False

    ' Alerts stay off while the workbook is built and saved, so Excel does not stop to ask
    ' questions; they are turned back on at the end.
    theExcel.DisplayAlerts = False

    theWorkbook = theExcel.Workbooks.Add

    setupInteropStyles(theWorkbook)

    Dim sheetIndex As Integer

    sheetIndex = 1

    Dim currentSheet As ExcelWorksheet

    Dim worksheetName As String
    Dim percentCompletion As Double
    Dim rowIndex As Integer

    For Each worksheetName In worksheets.Keys
      percentCompletion = 100 * (sheetIndex / worksheets.Count)
      updateProgress(percentCompletion, "Copying worksheet " & sheetIndex & " of " & worksheets.Count)

      currentSheet = Me.getWorksheet(worksheetName)

      theWorksheet = theWorkbook.Sheets.Add
      theWorksheet.Name = worksheetName


      If currentSheet.ReadIsLandscape() Then
        theWorksheet.PageSetup.Orientation = Microsoft.Office.Interop.Excel.XlPageOrientation.xlLandscape
      End If

      If currentSheet.ReadFitToPage() Then
        theWorksheet.PageSetup.Zoom = False
        theWorksheet.PageSetup.FitToPagesWide = 1
        theWorksheet.PageSetup.FitToPagesTall = 0
      End If


      Dim maxColIndex As Integer = 0

      ' Rows are 0-based here, and getCellReferenceFromIndices turns a row and column index into
      ' the A1-style bounds of the row's range.
      For rowIndex = 0 To currentSheet.spreadsheetRows.Count - 1

        If currentSheet.spreadsheetRows.Item(rowIndex).cells.Count Then
          If currentSheet.spreadsheetRows.Item(rowIndex).cells.Count > maxColIndex Then
            maxColIndex = currentSheet.spreadsheetRows.Item(rowIndex).cells.Count
          End If

          Try
            Dim startExcelRowColReference As String = ExcelWorksheet.getCellReferenceFromIndices(rowIndex, 0)
            Dim endExcelRowColReference As String = ExcelWorksheet.getCellReferenceFromIndices(rowIndex, currentSheet.spreadsheetRows.Item(rowIndex).cells.Count - 1)

            ' Cells(1, c) inside this one-row range is relative to its first cell, so column index
            ' c lands in sheet column c+1.
            Dim theRange As Microsoft.Office.Interop.Excel.Range = theWorksheet.Range(startExcelRowColReference, endExcelRowColReference)

            Dim colIndex As Integer

            Dim cellValue As Object
            Dim cellStyle As String


            For colIndex = 0 To currentSheet.spreadsheetRows.Item(rowIndex).cells.Count - 1
              cellValue = Nothing

              Try
                If currentSheet.spreadsheetRows.Item(rowIndex).cells.Item(colIndex).cellValue IsNot Nothing Then
                  cellValue = currentSheet.spreadsheetRows.Item(rowIndex).cells.Item(colIndex).cellValue
                End If

                If currentSheet.spreadsheetRows.Item(rowIndex).cells.Item(colIndex).cellStyle IsNot Nothing Then
                  cellStyle = currentSheet.spreadsheetRows.Item(rowIndex).cells.Item(colIndex).cellStyle

                  If cellStyle <> "" Then
                    If cellStyle = "Bold" Then
                      theRange.Cells(1, colIndex + 1).Font.Bold = True
                    Else
                      theRange.Cells(1, colIndex + 1).Style = cellStyle

                      ' The border changes apply to the whole row range, not only this cell, so a
                      ' total row keeps only the top and bottom lines from the "Total" style.
                      If cellStyle = "Total" Then
                        Dim theBorders As Microsoft.Office.Interop.Excel.Borders = theRange.Borders
                        theBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeRight).LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone
                        theBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeLeft).LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone
                        theBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlInsideVertical).LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone
                      End If
                    End If
                  End If
                End If

                If cellValue IsNot Nothing Then
                  ' Assigning to the cell sets its value; Nothing values are skipped so empty
                  ' cells stay empty.
                  theRange.Cells(1, colIndex + 1) = cellValue
                End If
              Catch ex As Exception
                AppLogger.Log(AppLogger.LogLevel.ERROR, "Error writing cell: " & ex.Message, 0US, 0, 0)
              End Try
            Next
          Catch ex As Exception
            AppLogger.Log(AppLogger.LogLevel.ERROR, "Error getting range " & ex.Message, 0US, 0, 0)
          End Try
        End If
      Next

      ' maxColIndex is the longest row's cell count, and it picks the last column letter of the
      ' row-1 range whose entire columns are auto-fitted.
      Dim columnLetter As String
      columnLetter = ExcelWorksheet.getColumnLetter(maxColIndex)

      Dim boldRange As Microsoft.Office.Interop.Excel.Range = theWorksheet.Range("A1:" & columnLetter & "1")

      Dim theEntireColumn As Microsoft.Office.Interop.Excel.Range = boldRange.EntireColumn

      theEntireColumn.AutoFit()

      ' The column range, row range and sheet wrappers are released each pass, so references do
      ' not pile up across sheets.
      releaseComObject(theEntireColumn)
      releaseComObject(boldRange)
      releaseComObject(theWorksheet)

      sheetIndex += 1
    Next

    ' Saving happens only when a path is set; a save error is shown to the user instead of being
    ' thrown, and the workbook stays open either way.
    If _path IsNot Nothing Then
      Try
        theWorkbook.SaveAs(path)
      Catch ex As Exception
        MessageBox.Show("Error Saving: " & ex.Message, "Save Error", MessageBoxButtons.OK, MessageBoxIcon.Information)
      End Try
    End If

    ' Excel is made visible and not quit, so the user is left with the new workbook; only the
    ' wrappers are released below.
    theExcel.DisplayAlerts = True
    theExcel.Visible = True

    releaseComObject(excelSheets)
    releaseComObject(theWorkbook)
    releaseComObject(theExcel)

  End Sub

  ''' <summary>
  ''' Adds named styles to the new COM workbook. Each Style, Font, Interior and Border wrapper is
  ''' released once its properties are set, so no wrapper is kept past this method.
  ''' </summary>
  Private Sub setupInteropStyles(ByVal theWorkbook As Microsoft.Office.Interop.Excel.Workbook)
    Dim theStyles As Microsoft.Office.Interop.Excel.Styles

    theStyles = theWorkbook.Styles

    Dim theStyle As Microsoft.Office.Interop.Excel.Style

    theStyle = theStyles.Add("Dollar", Type.Missing)

    Dim theFont As Microsoft.Office.Interop.Excel.Font

    theFont = theStyle.Font
    theFont.Bold = False

    theStyle.NumberFormat = "$#,##0.00"


    releaseComObject(theFont)
    theFont = Nothing
    releaseComObject(theStyle)
    theStyle = Nothing

    theStyle = theStyles.Add("Number", Type.Missing)
    theStyle.NumberFormat = "#,##0.00"

    releaseComObject(theStyle)
    theStyle = Nothing


    theStyle = theStyles.Add("ColumnLabelR", Type.Missing)
    theStyle.HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignRight

    releaseComObject(theStyle)
    theStyle = Nothing

    theStyle = theStyles.Add("ColumnLabelL", Type.Missing)
    theStyle.HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignLeft

    releaseComObject(theStyle)
    theStyle = Nothing

    theStyle = theStyles.Add("NumberCenter", Type.Missing)
    theStyle.NumberFormat = "#,##0.00"
    theStyle.HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter

    releaseComObject(theStyle)
    theStyle = Nothing

    theStyle = theStyles.Add("Center", Type.Missing)
    theStyle.HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter

    releaseComObject(theStyle)
    theStyle = Nothing


    Dim theStyle2 As Microsoft.Office.Interop.Excel.Style

    theStyle2 = theStyles.Add("Percentage", Type.Missing)
    theStyle2.HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter

    Dim theFont2 As Microsoft.Office.Interop.Excel.Font

    theFont2 = theStyle2.Font
    theFont2.Bold = True

    releaseComObject(theFont2)

    releaseComObject(theStyle2)
    theStyle2 = Nothing

    theStyle = theStyles.Add("Date", Type.Missing)

    theFont = theStyle.Font
    theFont.Bold = False

    theStyle.NumberFormat = "MM/dd/yyyy"

    releaseComObject(theFont)
    theFont = Nothing
    releaseComObject(theStyle)
    theStyle = Nothing

    theStyle = theStyles.Add("SubTotalBoldDollar", Type.Missing)

    theFont = theStyle.Font
    theFont.Bold = True

    theStyle.NumberFormat = "#,##0.00"

    releaseComObject(theFont)
    theFont = Nothing
    releaseComObject(theStyle)
    theStyle = Nothing


    theStyle = theStyles.Add("Footnote", Type.Missing)

    Dim theFont4 As Microsoft.Office.Interop.Excel.Font

    theFont4 = theStyle.Font
    theFont4.Bold = True
    theFont4.Size = 14

    theStyle.WrapText = False

    Dim interior2 As Microsoft.Office.Interop.Excel.Interior

    interior2 = theStyle.Interior
    ' COM colors are OLE values, so the .NET color is converted with ColorTranslator.ToOle.
    interior2.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.WhiteSmoke)

    releaseComObject(theFont4)
    theFont4 = Nothing

    releaseComObject(interior2)
    interior2 = Nothing

    releaseComObject(theStyle)
    theStyle = Nothing


    Dim theStyle3 As Microsoft.Office.Interop.Excel.Style

    ' "Total" gets thin continuous top and bottom borders and no others; IncludeBorder makes
    ' applying the style also apply these borders.
    theStyle3 = theStyles.Add("Total", Type.Missing)

    Dim theFont3 As Microsoft.Office.Interop.Excel.Font

    theFont3 = theStyle3.Font
    theFont3.Bold = True

    theStyle3.NumberFormat = "#,##0.00"

    releaseComObject(theFont3)
    theFont3 = Nothing

    Dim theBorders3 As Microsoft.Office.Interop.Excel.Borders

    theBorders3 = theStyle3.Borders

    ' The whole border set starts thin and continuous, and each edge is then set on its own below.
    theBorders3.Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlThin
    theBorders3.LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous

    Dim theBorder As Microsoft.Office.Interop.Excel.Border

    theBorder = theBorders3.Item(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeTop)

    theBorder.LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous
    theBorder.Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlThin

    theBorder = Nothing


    theBorder = theBorders3.Item(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeRight)
    theBorder.LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone
    theBorder = Nothing

    theBorder = theBorders3.Item(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeLeft)
    theBorder.LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone
    theBorder = Nothing

    theBorder = theBorders3.Item(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeBottom)
    theBorder.LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous
    theBorder.Weight = Microsoft.Office.Interop.Excel.XlBorderWeight.xlThin
    theBorder = Nothing

    theBorder = theBorders3.Item(Microsoft.Office.Interop.Excel.XlBordersIndex.xlDiagonalUp)
    theBorder.LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone
    theBorder = Nothing

    theBorder = theBorders3.Item(Microsoft.Office.Interop.Excel.XlBordersIndex.xlDiagonalDown)
    theBorder.LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone
    theBorder = Nothing

    theBorder = theBorders3.Item(Microsoft.Office.Interop.Excel.XlBordersIndex.xlInsideVertical)
    theBorder.LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone
    theBorder = Nothing

    theBorder = theBorders3.Item(Microsoft.Office.Interop.Excel.XlBordersIndex.xlInsideHorizontal)
    theBorder.LineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlLineStyleNone

    releaseComObject(theBorder)
    theBorder = Nothing
    releaseComObject(theBorders3)
    theBorders3 = Nothing

    theStyle3.IncludeBorder = True

    releaseComObject(theStyle3)
    theStyle3 = Nothing
  End Sub

  ''' <summary>
  ''' Calls ReleaseComObject until the wrapper's reference count reaches zero, so the wrapper is
  ''' fully detached however many references it gathered. Any exception, such as the
  ''' ArgumentException for a non-COM object, is swallowed, and a garbage collection is forced on
  ''' every call.
  ''' </summary>
  Private Sub releaseComObject(ByVal theObject As Object)
    Try
      Dim releaseReturnValue As Integer = 0

      Do
        releaseReturnValue = Marshal.ReleaseComObject(theObject)
      Loop While releaseReturnValue > 0

      theObject = Nothing
    Catch
      theObject = Nothing
    Finally
      GC.Collect()
    End Try
  End Sub

  ''' <summary>
  ''' Does nothing without a library. CInt rounds to the nearest integer with ties going to the even
  ''' value, so 33.33 becomes 33, 66.67 becomes 67 and 12.5 becomes 12.
  ''' </summary>
  Private Sub updateProgress(ByVal percentComplete As Double, ByVal statusText As String)
    If commonCodeLibrary IsNot Nothing Then
      Dim position As Integer = CInt(percentComplete)
      commonCodeLibrary.RaiseProgressChanged(position, statusText)
    End If
  End Sub

#End Region

End Class
