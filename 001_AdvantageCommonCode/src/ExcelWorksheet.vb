Imports System.Text.RegularExpressions

''' <summary>
''' Serializable, so every field type held here, including the rows and matched columns, must also
''' be serializable.
''' </summary>
<Serializable()>
Public Class ExcelWorksheet
    Public worksheetName As String
    Public isSelected As Boolean = False
    ' Worksheet dimension
    Public numRows As Integer
    Public numCols As Integer
    Public spreadsheetRows As New List(Of SpreadsheetRow)

    Private _matchedColumns As List(Of SpreadsheetColumn) = Nothing
    Private _isLandscape As Boolean = False
    Private _fitToPage As Boolean = False

    ''' <summary>
    ''' Starts with an empty matched-column list, so getMatchedColumn throws FatalException instead
    ''' of failing on Nothing before columns are set.
    ''' </summary>
    Public Sub New(worksheetName As String, numRows As Integer, numCols As Integer)
        Me.worksheetName = worksheetName
        Me.numRows = numRows
        Me.numCols = numCols
        Me.spreadsheetRows = New List(Of SpreadsheetRow)
        WriteMatchedColumns(New List(Of SpreadsheetColumn))
    End Sub

    ''' <summary>
    ''' Keeps the rows list as passed and leaves matched columns as Nothing, so call
    ''' setMatchedColumns before getMatchedColumn.
    ''' </summary>
    Public Sub New(worksheetName As String, numRows As Integer, numCols As Integer, rows As List(Of SpreadsheetRow))
        Me.worksheetName = worksheetName
        Me.numRows = numRows
        Me.numCols = numCols
        Me.spreadsheetRows = rows
    End Sub

#Region "Properties"
    Friend Function ReadMatchedColumns() As List(Of SpreadsheetColumn)
        Return _matchedColumns
    End Function

    Friend Sub WriteMatchedColumns(value As List(Of SpreadsheetColumn))
        _matchedColumns = value
    End Sub

    Friend Function ReadIsLandscape() As Boolean
        Return _isLandscape
    End Function

    Friend Sub WriteIsLandscape(value As Boolean)
        _isLandscape = value
    End Sub

    Friend Function ReadFitToPage() As Boolean
        Return _fitToPage
    End Function

    Friend Sub WriteFitToPage(value As Boolean)
        _fitToPage = value
    End Sub
#End Region

    Public Sub setMatchedColumns(matchedColumns As List(Of SpreadsheetColumn))
        WriteMatchedColumns(matchedColumns)
    End Sub

    Public Sub setIsLandscape(isLandscape As Boolean)
        WriteIsLandscape(isLandscape)
    End Sub

    Public Sub setFitToPage(fitToPage As Boolean)
        WriteFitToPage(fitToPage)
    End Sub

    ''' <summary>
    ''' Returns the first matched column of that type. Reaching the end of the list means the type
    ''' was never matched, which stops the import.
    ''' </summary>
    Public Function getMatchedColumn(columnType As SpreadsheetImportFields) As SpreadsheetColumn
        ' retrieves the matched column based on the spreadsheet column type specified
        For Each matchedCol In ReadMatchedColumns()
            If matchedCol.columnType = columnType Then
                Return matchedCol
            End If
        Next

        ' specified column type not found
        Throw New FatalException("Could not find matched column for spreadsheet column type " + columnType.ToString())
    End Function

    ''' <summary>
    ''' An unmatched optional column gives an empty string, but an unread or null cell in a matched
    ''' column gives Nothing.
    ''' </summary>
    Public Function getCellValueString(row As Integer, col As SpreadsheetColumn) As String
        If col.isColumnMatched = False Then
            If col.isColumnMandatory = True Then
                Throw New ColumnNotMatchedException
            Else
                Return String.Empty
            End If
        End If

        Dim value As String = Nothing
        Try
            ' convert cell value to text
            value = spreadsheetRows(row).cells(col.columnIndex).cellValue
        Catch ex As InvalidCastException
            ' set empty string for string fields if the data cannot be read
            value = Nothing
        End Try

        ' A maximumLength of zero or less means no limit. With a limit of 5, "ABCDEFGH" is logged
        ' and cut to "ABCDE".
        If (col.maximumLength > 0) Then
            If value IsNot Nothing Then
                If value.Length > col.maximumLength Then
                    AppLogger.Log(AppLogger.LogLevel.WARNING, "Supplied value '" & value & "' will be truncated to the first " & col.maximumLength & " characters, as this is the maximum length.", 0, 0, 0)
                    value = value.Substring(0, col.maximumLength)
                End If
            End If
        End If

        Return value
    End Function

    ''' <summary>
    ''' An unmatched optional column returns 0 even when the flag is set, unlike the Double and
    ''' Decimal readers.
    ''' </summary>
    Public Function getCellValueInteger(row As Integer, col As SpreadsheetColumn, throwExceptionIfValueNotSupplied As Boolean) As Integer
        If col.isColumnMatched = False Then
            If col.isColumnMandatory = True Then
                Throw New ColumnNotMatchedException
            End If

            ' return 0 if column not found and not mandatory
            Return 0
        End If

        ' Mandatory columns skip the empty check, so a blank mandatory cell reaches Integer.Parse
        ' and fails there.
        If col.isColumnMandatory = False Then
            ' only extract if a value has been populated
            If IsNothing(spreadsheetRows(row).cells(col.columnIndex).cellValue) Then
                If throwExceptionIfValueNotSupplied = True Then
                    Throw New ColumnNotMatchedException
                Else
                    ' no value provided so return 0
                    Return 0
                End If
            ElseIf spreadsheetRows(row).cells(col.columnIndex).isEmpty = True Then
                If throwExceptionIfValueNotSupplied = True Then
                    Throw New ColumnNotMatchedException
                Else
                    ' no value provided so return 0
                    Return 0
                End If
            End If
        End If

        ' cast cell value to an integer
        Dim oIntegerValue As Integer = 0
        ' Integer.Parse uses the current culture, so "12.5" fails. A value outside the Integer
        ' range raises OverflowException, which is not caught here.
        Try
            oIntegerValue = Integer.Parse(spreadsheetRows(row).cells(col.columnIndex).cellValue)
        Catch ex As FormatException
            ' With the flag off, an unparsable value comes back as 0, the same as an empty cell.
            If throwExceptionIfValueNotSupplied = True Then
                Throw New CellValidationException("Supplied value '" & spreadsheetRows(row).cells(col.columnIndex).cellValue & "' is not a valid value for a '" & col.columnType.ToString & "'")
            End If
        Catch ex As ArgumentNullException
            If throwExceptionIfValueNotSupplied = True Then
                Throw New CellValidationException("No value provided for mandatory column '" & col.columnType.ToString & "'")
            End If
        End Try

        Return oIntegerValue
    End Function

    ''' <summary>
    ''' Returns Nothing when the column is unmatched or the cell has no value. Parse failures always
    ''' throw, whether or not the column is mandatory.
    ''' </summary>
    Public Function getCellValueIntegerAbsolute(row As Integer, col As SpreadsheetColumn) As Nullable(Of Integer)
        getCellValueIntegerAbsolute = Nothing
        ' returns nothing if not found

        ' get the cell
        Dim cell As SpreadsheetCell = Me.spreadsheetRows(row).cells(col.columnIndex)

        ' only extract if a value has been populated
        ' we test if a value has been supplied by trying to translate the value into an integer and throwing a CellValidationException if unable to do so
        If col.isColumnMatched Then
            ' A cell with a null value that is not flagged empty still goes to Integer.Parse and
            ' is reported as a missing mandatory value.
            If cell.cellValue IsNot Nothing OrElse cell.isEmpty = False Then
                ' cast cell value to a integer
                Try
                    getCellValueIntegerAbsolute = Integer.Parse(cell.cellValue)
                Catch ex As FormatException
                    Throw New CellValidationException("Supplied value '" & cell.cellValue & "' is not a valid value for a '" & col.columnType.ToString & "'")
                Catch ex As ArgumentNullException
                    Throw New CellValidationException("No value provided for mandatory column '" & col.columnType.ToString & "'")
                End Try
            End If
        End If
    End Function

    ''' <summary>
    ''' Here the flag also makes an unmatched optional column throw ColumnNotMatchedException.
    ''' </summary>
    Public Function getCellValueDouble(row As Integer, col As SpreadsheetColumn, throwExceptionIfValueNotSupplied As Boolean) As Double
        If col.isColumnMatched = False Then
            If (col.isColumnMandatory = True Or throwExceptionIfValueNotSupplied = True) Then
                Throw New ColumnNotMatchedException
            End If

            ' return 0 if column not found and not mandatory
            Return 0
        End If

        If col.isColumnMandatory = False Then
            ' only extract if a value has been populated
            If IsNothing(spreadsheetRows(row).cells(col.columnIndex).cellValue) Then
                If throwExceptionIfValueNotSupplied = True Then
                    Throw New ColumnNotMatchedException
                Else
                    ' no value provided so return 0
                    Return 0
                End If
            ElseIf spreadsheetRows(row).cells(col.columnIndex).isEmpty = True Then
                If throwExceptionIfValueNotSupplied = True Then
                    Throw New ColumnNotMatchedException
                Else
                    ' no value provided so return 0
                    Return 0
                End If
            End If
        End If

        ' cast cell value to a double
        Dim oDoubleValue As Double = 0
        Try
            ' Double.Parse uses the current culture, so the decimal and thousands separators
            ' follow the machine settings.
            oDoubleValue = Double.Parse(spreadsheetRows(row).cells(col.columnIndex).cellValue)
        Catch ex As FormatException
            If throwExceptionIfValueNotSupplied = True Then
                Throw New CellValidationException("Supplied value '" & spreadsheetRows(row).cells(col.columnIndex).cellValue & "' is not a valid value for a '" & col.columnType.ToString & "'")
            End If
        Catch ex As ArgumentNullException
            If throwExceptionIfValueNotSupplied = True Then
                Throw New CellValidationException("No value provided for mandatory column '" & col.columnType.ToString & "'")
            End If
        End Try

        Return oDoubleValue
    End Function

    ''' <summary>
    ''' Same rules as getCellValueDouble, parsed as Decimal to avoid binary rounding of amounts.
    ''' </summary>
    Public Function getCellValueDecimal(row As Integer, col As SpreadsheetColumn, throwExceptionIfValueNotSupplied As Boolean) As Decimal
        If col.isColumnMatched = False Then
            If (col.isColumnMandatory = True Or throwExceptionIfValueNotSupplied = True) Then
                Throw New ColumnNotMatchedException
            End If

            ' return 0 if column not found and not mandatory
            Return 0
        End If

        If col.isColumnMandatory = False Then
            ' only extract if a value has been populated
            If IsNothing(spreadsheetRows(row).cells(col.columnIndex).cellValue) Then
                If throwExceptionIfValueNotSupplied = True Then
                    Throw New ColumnNotMatchedException
                Else
                    ' no value provided so return 0
                    Return 0
                End If
            ElseIf spreadsheetRows(row).cells(col.columnIndex).isEmpty = True Then
                If throwExceptionIfValueNotSupplied = True Then
                    Throw New ColumnNotMatchedException
                Else
                    ' no value provided so return 0
                    Return 0
                End If
            End If
        End If

        Dim oNumericValue As Decimal = 0
        ' cast cell value to a decimal
        Try
            ' Decimal.Parse uses the current culture. An out-of-range value raises
            ' OverflowException, which is not caught here.
            oNumericValue = Decimal.Parse(spreadsheetRows(row).cells(col.columnIndex).cellValue)
        Catch ex As FormatException
            If throwExceptionIfValueNotSupplied = True Then
                Throw New CellValidationException("Supplied value '" & spreadsheetRows(row).cells(col.columnIndex).cellValue & "' is not a valid value for a '" & col.columnType.ToString & "'")
            End If
        Catch ex As ArgumentNullException
            If throwExceptionIfValueNotSupplied = True Then
                Throw New CellValidationException("No value provided for mandatory column '" & col.columnType.ToString & "'")
            End If
        End Try

        Return oNumericValue
    End Function

    ''' <summary>
    ''' Throws RecoverableException when any mandatory heading is missing, so a returned result
    ''' always has all mandatory columns matched.
    ''' </summary>
    Public Function getColumnHeadersInImportSpreadsheet(spreadsheetHeaderRow As SpreadsheetRow, transactionFileColumns As List(Of SpreadsheetColumn), columnHeadingNames As Dictionary(Of String, String)) As MatchedColumnInformation
        ' match up the column headings in the spreadsheet with those expected in the import settings - populates column indices
        Dim info As MatchedColumnInformation = matchColumnsToHeadings(spreadsheetHeaderRow, transactionFileColumns, columnHeadingNames)

        ' display error if headers are not present - user must fix the spreadsheet before proceeding
        If info.unmatchedMandatoryColumns.Count > 0 Then
            Dim unmatchedHeadingsString As String = String.Empty
            For Each col In info.unmatchedMandatoryColumns
                ' A separator goes before every name but the first, giving "Date, Amount".
                If unmatchedHeadingsString <> String.Empty Then unmatchedHeadingsString += ", "
                unmatchedHeadingsString += col.defaultHeading
            Next
            Throw New RecoverableException("Cannot find all required columns in the spreadsheet. Please add column headings for: " + unmatchedHeadingsString + ".")
        End If

        ' display information message of mandatory column headings not found in the spreadsheet without halting the program
        If info.unmatchedMandatoryColumns.Count > 0 Then
            Dim unmatchedInfoHeadingCol As String = String.Empty
            For Each col In info.unmatchedMandatoryColumns
                If unmatchedInfoHeadingCol <> String.Empty Then unmatchedInfoHeadingCol += ", "
                unmatchedInfoHeadingCol += col.defaultHeading
            Next
            info.infoLine = "Warning: Cannot find all required columns in the spreadsheet. Adding column headings for: " & unmatchedInfoHeadingCol
        Else
            ' all mandatory columns found
            info.infoLine = "All required columns located."
        End If

        Return info
    End Function

    ''' <summary>
    ''' Sets flags and indices on the passed column objects and never clears them, so columns reused
    ''' from an earlier match keep their old results.
    ''' </summary>
    Public Function matchColumnsToHeadings(spreadsheetHeaderRow As SpreadsheetRow, transactionFileColumns As List(Of SpreadsheetColumn), columnHeadingNames As Dictionary(Of String, String)) As MatchedColumnInformation
        ' match up the column headings in the spreadsheet with those expected in the import settings - populates column indices
        Dim newInfo As New MatchedColumnInformation
        ' The same list instance as the input, not a copy.
        newInfo.fullColumnList = transactionFileColumns

        For i = 0 To spreadsheetHeaderRow.cells.Count - 1
            For Each col In transactionFileColumns
                Try
                    ' A missing settings key throws and is caught below, so that column cannot
                    ' match on either its override or its default heading.
                    Dim colHeading As String = columnHeadingNames(col.settingsParameterName).Trim.ToUpper
                    ' A blank override falls back to the default heading. Comparison is trimmed
                    ' and case-insensitive, so an override of " amount " matches "AMOUNT".
                    If colHeading <> String.Empty Then ' (trying to find null column headings can create problems)
                        ' user override of the column headings
                        If spreadsheetHeaderRow.cells(i).cellValue IsNot Nothing AndAlso spreadsheetHeaderRow.cells(i).cellValue.ToString.Trim.ToUpper = colHeading Then
                            ' Only override headings are checked for duplicates. The later cell's
                            ' index replaces the earlier one.
                            If col.isColumnMatched = True Then
                                col.duplicateColumnHeadingsFound = True
                            End If
                            col.isColumnMatched = True
                            col.columnIndex = i
                        End If
                    Else
                        ' default column headings
                        If spreadsheetHeaderRow.cells(i).cellValue IsNot Nothing AndAlso spreadsheetHeaderRow.cells(i).cellValue.ToString.Trim.ToUpper = col.defaultHeading.Trim.ToUpper Then
                            ' Default headings that appear twice are not flagged, and the
                            ' rightmost matching cell wins.
                            col.isColumnMatched = True
                            col.columnIndex = i
                        End If
                    End If
                Catch
                    ' does not find the heading
                End Try
            Next
        Next

        ' populate extra info
        For Each transactionFileColumn As SpreadsheetColumn In transactionFileColumns
            ' Each column lands in exactly one of the three lists.
            If transactionFileColumn.isColumnMatched Then
                newInfo.matchedColumns.Add(transactionFileColumn)
            Else
                If transactionFileColumn.isColumnMandatory Then
                    newInfo.unmatchedMandatoryColumns.Add(transactionFileColumn)
                Else
                    newInfo.unmatchedOptionalColumns.Add(transactionFileColumn)
                End If
            End If
        Next

        Return newInfo
    End Function

    ''' <summary>
    ''' Letters are uppercased first, and any character outside A to Z throws RecoverableException.
    ''' An empty string returns 0.
    ''' </summary>
    Public Shared Function getColumnIndex(column As String) As Integer
        'Calculates the value of each character of the column in base 26 to discover the column's index
        Dim index As Integer = 0
        column = column.ToUpper
        For Each c As Char In column
            Dim i As Integer = Asc(c)
            If i < 65 Or i > 90 Then
                Throw New RecoverableException("Invalid column letter " + column)
            Else
                index = index * 26 + (i - 64)
            End If
        Next
        Return If(index > 0, index - 1, 0)
    End Function

    Public Shared Function getColumnLetter(columnIndex As Integer) As String
        'Calculates the column letter for an index in the range 0 to 701. One or two letters.
        Dim column As String = String.Empty
        columnIndex += 65
        Dim prefixes As Integer
        While (columnIndex > 90)
            prefixes = prefixes + 1
            columnIndex = columnIndex - 26
        End While
        Dim suffix As Integer = columnIndex
        If (prefixes > 0) Then column = Chr(prefixes + 64)
        column += Chr(suffix)
        Return column
    End Function

    ''' <summary>
    ''' Uses the first run of letters and the first run of digits, and converts the row to
    ''' zero-based, so row "5" gives rowIndex 4.
    ''' </summary>
    Public Shared Sub getIndicesFromCellReference(reference As String, ByRef rowIndex As Integer, ByRef columnIndex As Integer)
        ' returns the indices of a cell from an alphanumeric reference such as AA5

        Dim patternAlpha As Regex = New Regex("([a-zA-Z]+)") ' Only letters
        Dim patternNumeric As Regex = New Regex("([0-9]+)")     ' Only numbers
        Try
            Dim columnRef As String = patternAlpha.Match(reference).Value
            ' columnIndex is ByRef and is set before the row is parsed, so it may already be
            ' changed when the reference turns out invalid.
            columnIndex = ExcelWorksheet.getColumnIndex(columnRef)
            Dim rowRef As String = patternNumeric.Match(reference).Value
            rowIndex = CInt(rowRef) - 1
        Catch
            ' Any failure, including a reference with no digits, is reported as
            ' RecoverableException.
            Throw New RecoverableException("Invalid cell reference " & reference)
        End Try
    End Sub

    ''' <summary>
    ''' Converts back to one-based rows: row 4 and column 2 give "C5".
    ''' </summary>
    Public Shared Function getCellReferenceFromIndices(rowIndex As Integer, columnIndex As Integer) As String
        ' returns the alphanumeric reference from the indices of a cell

        Dim columnRef As String = ExcelWorksheet.getColumnLetter(columnIndex)
        rowIndex += 1
        ' The implicit Integer-to-String conversion depends on Option Strict being off.
        Dim rowRef As String = rowIndex ' auto convert and format
        Return columnRef & rowRef
    End Function

    Public Function checkColumnExists(columnNumber As Integer) As Boolean
        ' Checks only against numCols, not against the rows list, and only the upper bound, so a
        ' negative number returns True.
        If columnNumber >= Me.numCols Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function checkCellExists(rowNumber As Integer, columnNumber As Integer) As Boolean
        If rowNumber >= Me.numRows Or columnNumber >= Me.numCols Then
            Return False
        Else
            Return True
        End If
    End Function
End Class
