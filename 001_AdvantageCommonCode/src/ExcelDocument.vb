''' <summary>
''' Wraps a spreadsheet file, either an Excel workbook or a CSV file, behind one abstract type whose
''' subclasses do the actual reading and writing. OpenFile picks the subclass from the file
''' extension. It then runs checkPassword, Load, the read of the file's creation and write times,
''' LoadWithOptions and FinishLoad, in that order, while CreateDocument runs only checkPassword and
''' Load. Worksheets live in one dictionary keyed by name, shared by the add, lookup and selection
''' methods. Cell values and styles are fetched on demand through overridable read methods that
''' return nothing in this base class. Saving and Dispose hand off to the subclass's SaveContents
''' and ReleaseResources.
''' </summary>
<Serializable>
Public MustInherit Class ExcelDocument
    Implements IDisposable

    Protected commonCodeLibrary As AdvantageCommonCodeLibrary = Nothing
    ''' <summary>
    ''' Assigned again in each constructor, so it is never Nothing after construction; keys are
    ''' worksheet names, compared case-sensitively by the default string comparer.
    ''' </summary>
    Friend worksheets As Dictionary(Of String, ExcelWorksheet) = New Dictionary(Of String, ExcelWorksheet)
    ''' <summary>
    ''' Set by OpenFile from the file system; documents made by CreateDocument keep the default Date
    ''' value.
    ''' </summary>
    Friend dateCreated As Date
    Friend dateModified As Date ' Populated only if the file is loaded rather than created by this library i.e. the app.

    Private _fileType As ExcelDocumentFileType
    Friend _path As String
    Protected copyFilename As String
    ''' <summary>
    ''' Never assigned in this class, so subclasses must set it while loading; getSelectedWorksheet
    ''' returns it without a dialog when exactly one worksheet exists.
    ''' </summary>
    Friend firstWorksheet As ExcelWorksheet
    Protected retrieveCellContentsWhenLoadingBasicInformation As Boolean = False ' For many fields this class contains the entire contents of the .xlsx/.xlsm file, e.g. cell contents. For large files, this might be very heavy on the memory
    ' demands of this method. This flag has been added to allow calling classes to avoid retrieving all the data contained in the Worksheets, i.e. just get an object which can be used to retrieve the same data 
    ' sequentially using a for loop.


    Friend Sub New(ByRef library As AdvantageCommonCodeLibrary)
        ' Used by CreateDocument for new documents, so _path stays Nothing until writeToFile
        ' supplies one.
        commonCodeLibrary = library
        worksheets = New Dictionary(Of String, ExcelWorksheet)
    End Sub

    Friend Sub New(ByVal filePath As String, ByVal fileType As ExcelDocumentFileType, ByRef library As AdvantageCommonCodeLibrary)
        ' The path is stored unchecked; OpenFile has already resolved it and derived fileType from
        ' its extension.
        _path = filePath
        SetFileType(fileType)
        commonCodeLibrary = library
        worksheets = New Dictionary(Of String, ExcelWorksheet)
    End Sub

    Friend Function GetFileType() As ExcelDocumentFileType
        Return Me._fileType
    End Function

    Friend Sub SetFileType(ByVal fileType As ExcelDocumentFileType)
        Me._fileType = fileType
    End Sub

    Public ReadOnly Property path As String
        Get
            Return _path
        End Get
    End Property

    Public Function getWorksheet(ByVal name As String) As ExcelWorksheet
        ' The dictionary indexer throws KeyNotFoundException when no worksheet has this exact
        ' name.
        Return worksheets(name)
    End Function

    Public Function addWorksheet(ByVal name As String, ByVal numRows As Integer, ByVal numCols As Integer) As ExcelWorksheet
        ' Add throws ArgumentException on a duplicate name, leaving the collection unchanged;
        ' firstWorksheet is not updated here.
        worksheets.Add(name, New ExcelWorksheet(name, numRows, numCols))
        Return worksheets(name)
    End Function

    Public Function getWorksheets() As Dictionary(Of String, ExcelWorksheet)
        ' Returns the live dictionary, so changes a caller makes to it change this document's
        ' worksheets.
        Return worksheets
    End Function

    Public Function getFirstWorksheet() As ExcelWorksheet
        Return firstWorksheet
    End Function

    Public Function getSelectedWorksheet() As ExcelWorksheet
        ' With zero or several worksheets the user is asked to choose instead.
        If worksheets.Count = 1 Then
            Return firstWorksheet
        End If

        Return PromptForWorksheet()
    End Function

    Private Function PromptForWorksheet() As ExcelWorksheet
        Dim selectForm As FrmSelectWorksheet = New FrmSelectWorksheet
        selectForm.LoadWorksheets(worksheets)
        If selectForm.ShowDialog = DialogResult.OK Then
            Return selectForm.GetSelectedWorksheet()
        End If

        ' Any dialog result other than OK becomes RecoverableException, which OpenFile,
        ' CreateDocument and writeToFile rethrow unchanged rather than converting to a fatal
        ' error.
        Throw New RecoverableException
    End Function

    ' Makes a new excel document from a filename.
    Friend Shared Function OpenFile(ByVal filePath As String, ByVal password As String, ByRef library As AdvantageCommonCodeLibrary, ByVal loadAllContents As Boolean) As ExcelDocument
        Dim document As ExcelDocument = Nothing
        ' A null or empty path makes the user pick a file; cancelling raises RecoverableException
        ' before the try block is entered.
        If filePath Is Nothing OrElse filePath = String.Empty Then
            filePath = ExcelDocument.getExcelFilename()
        End If

        ' Runs outside the try, so an unsupported extension surfaces as its own FatalException
        ' naming that extension.
        Dim fileType As ExcelDocumentFileType = ExcelDocument.GetFileTypeFromExtension(filePath)

        Dim errorMessage As String = String.Empty
        Try
            Cursor.Current = Cursors.WaitCursor
            Try
                Select Case fileType
                    Case ExcelDocumentFileType.XLS, ExcelDocumentFileType.XLSB, ExcelDocumentFileType.XLSM, ExcelDocumentFileType.XLSX
                        document = New ExcelInterface(filePath, fileType, library)
                        ' The per-branch message is what the inner catch reports if checkPassword
                        ' or Load fails; the caught exception's own details are dropped there.
                        errorMessage = ResourceStrings.GetString(852983934)
                    Case ExcelDocumentFileType.CSV
                        document = New CsvInterface(filePath, fileType, library)
                        errorMessage = ResourceStrings.GetString(852985821)
                    Case Else
                        Throw New FatalException(ResourceStrings.GetString(852985789))
                End Select
                document.checkPassword()
                document.Load()
            Catch ex As Exception
                Throw New FatalException(errorMessage)
            End Try

            ' Get the file's writeDateTime information:
            If System.IO.File.Exists(filePath) Then
                ' Times are read only after Load succeeds; a path that no longer exists at this
                ' point raises FatalException.
                Dim info As System.IO.FileInfo = New System.IO.FileInfo(filePath)
                document.dateCreated = info.CreationTime
                document.dateModified = info.LastWriteTime
            Else
                Throw New FatalException(ResourceStrings.GetString(852985685))
            End If

            ' Now populate the worksheets collection.
            document.LoadWithOptions(loadAllContents)
            ' FinishLoad runs after LoadWithOptions, which receives loadAllContents unchanged.
            document.FinishLoad()
            Cursor.Current = Cursors.Arrow
        Catch ex As RecoverableException
            Cursor.Current = Cursors.Arrow
            ' A cancelled choice passes through unwrapped so callers can treat it as non-fatal.
            Throw
        Catch ex As Exception
            Cursor.Current = Cursors.Arrow
            ' The full exception text, stack included, goes to the log, while the FatalException
            ' shown to callers carries only the type name and message.
            AppLogger.Log(AppLogger.LogLevel.ERROR, ResourceStrings.GetString(852985714) & ex.ToString, 0US, 0, 0)
            Throw New FatalException(ResourceStrings.GetString(852985625) & ex.GetType.ToString & ResourceStrings.GetString(852985556) & ex.Message)
        End Try

        Return document
    End Function

    Private Shared Function GetFileTypeFromExtension(ByVal filePath As String) As ExcelDocumentFileType
        Dim fileType As ExcelDocumentFileType = ExcelDocumentFileType.XLS 'Default to this.
        ' GetExtension keeps the leading dot, and upper-casing lets ".xlsx" and ".XLSX" match the
        ' same case; the strings compared against come from ResourceStrings.
        Dim extension As String = IO.Path.GetExtension(filePath).ToUpper
        Select Case extension
            Case ResourceStrings.GetString(852985567)
                fileType = ExcelDocumentFileType.XLS
            Case ResourceStrings.GetString(852985544)
                fileType = ExcelDocumentFileType.XLSB
            Case ResourceStrings.GetString(852985588)
                fileType = ExcelDocumentFileType.XLSM
            Case ResourceStrings.GetString(852985568)
                fileType = ExcelDocumentFileType.XLSX
            Case ResourceStrings.GetString(852985580)
                fileType = ExcelDocumentFileType.CSV
            Case Else
                Throw New FatalException(ResourceStrings.GetString(852985497) & extension)
        End Select
        Return fileType
    End Function

    Public Shared Function getExcelFilename() As String
        Dim dialog As OpenFileDialog = New OpenFileDialog
        dialog.Filter = ResourceStrings.GetString(852985520)
        ' FilterIndex is 1-based, so the second filter pair in the resource filter string is
        ' preselected.
        dialog.FilterIndex = 2
        dialog.RestoreDirectory = True
        dialog.CheckPathExists = True
        dialog.Title = ResourceStrings.GetString(852985436)

        If dialog.ShowDialog = DialogResult.OK Then
            Dim selectedPath As String = dialog.FileName
            ' Even after OK, a path that does not exist is treated like a cancel.
            If System.IO.File.Exists(selectedPath) Then
                Return selectedPath
            End If
        End If
        Throw New RecoverableException
    End Function

    ' Makes a new excel document from scratch.
    Friend Shared Function CreateDocument(ByVal fileType As ExcelDocumentFileType, ByRef library As AdvantageCommonCodeLibrary) As ExcelDocument
        Dim document As ExcelDocument = Nothing
        Dim errorMessage As String = String.Empty

        Try
            Cursor.Current = Cursors.WaitCursor
            Try
                Select Case fileType
                    Case ExcelDocumentFileType.XLS, ExcelDocumentFileType.XLSB, ExcelDocumentFileType.XLSM, ExcelDocumentFileType.XLSX
                        ' Parameterless constructors are used, so no file path is set.
                        document = New ExcelInterface(library)
                        errorMessage = ResourceStrings.GetString(852983934)
                    Case ExcelDocumentFileType.CSV
                        document = New CsvInterface(library)
                        errorMessage = ResourceStrings.GetString(852985821)
                    Case Else
                        Throw New FatalException(ResourceStrings.GetString(852985789))
                End Select
                document.checkPassword()
                document.Load()
            Catch ex As Exception
                Throw New FatalException(errorMessage)
            End Try

            ' Unlike OpenFile, no file times are read and neither LoadWithOptions nor FinishLoad
            ' is called.
            Cursor.Current = Cursors.Arrow
        Catch ex As RecoverableException
            Cursor.Current = Cursors.Arrow
            Throw
        Catch ex As Exception
            Cursor.Current = Cursors.Arrow
            Throw New FatalException(ResourceStrings.GetString(852985458) & ex.Message)
        End Try

        Return document
    End Function

    ' Saves the file. 
    Public Sub writeToFile(ByVal filePath As String)
        ' Called outside the try, so its FatalException reaches the caller without being wrapped
        ' again.
        checkPassword()
        Try
            Cursor.Current = Cursors.WaitCursor
            ' The path is replaced before saving, so a failed save still leaves the document
            ' pointing at the new path.
            Me._path = filePath
            SaveContents()
            Cursor.Current = Cursors.Arrow
        Catch ex As RecoverableException
            Cursor.Current = Cursors.Arrow
            Throw
        Catch ex As Exception
            Cursor.Current = Cursors.Arrow
            Throw New FatalException(ResourceStrings.GetString(852985358) & ex.ToString)
        End Try
    End Sub

    ' Character codes CsvInterface reads and writes with
    Friend Const commaChar As Integer = 44
    ''' <summary>
    ''' 44, 34 and 13 are the ASCII codes for comma, double quote and carriage return.
    ''' </summary>
    Friend Const quoteChar As Integer = 34
    Friend Const carriageReturn As Integer = 13

    Friend MustOverride Sub Load()
    Friend MustOverride Sub LoadWithOptions(ByVal loadAllContents As Boolean)

    Friend MustOverride Sub FinishLoad()
    Friend MustOverride Sub ReleaseResources()
    Public MustOverride Function getFilenameToSave() As String
    Friend MustOverride Sub SaveContents()

    ''' <summary>
    ''' A cell's value, style name and indent level, read from the loaded file when a
    ''' SpreadsheetCell asks for them. Row and column are counted from 1.
    ''' </summary>
    Friend Overridable Function getCellValue(ByVal sheetIndex As Integer, ByVal rowIndex As Integer, ByVal colIndex As Integer) As Object
        ' The base version returns whatever readCellContents gives, which is Nothing unless a
        ' subclass overrides one of the two.
        Return readCellContents(sheetIndex, rowIndex, colIndex)
    End Function

    ''' <summary>
    ''' Not overridable itself; subclasses change its result by overriding readCellStyle.
    ''' </summary>
    Friend Function getCellStyle(ByVal sheetIndex As Integer, ByVal rowIndex As Integer, ByVal colIndex As Integer) As String
        Return readCellStyle(sheetIndex, rowIndex, colIndex)
    End Function

    Friend Overridable Function readCellContents(ByVal sheetIndex As Integer, ByVal rowIndex As Integer, ByVal colIndex As Integer) As Object
        Return Nothing
    End Function

    Friend Overridable Function readCellStyle(ByVal sheetIndex As Integer, ByVal rowIndex As Integer, ByVal colIndex As Integer) As String
        Return Nothing
    End Function

    Friend Overridable Function GetCellIndentLevel(ByVal sheetIndex As Integer, ByVal rowIndex As Integer, ByVal colIndex As Integer) As Integer
        ' Zero means no indent, the result for every cell unless a subclass overrides this.
        Return 0
    End Function

    Protected Sub checkPassword()
        ' Fails when no library was passed or its isValid is False; called before every load,
        ' create and save.
        If commonCodeLibrary Is Nothing OrElse Not commonCodeLibrary.isValid Then
            Throw New FatalException(ResourceStrings.GetString(852984789))
        End If
    End Sub

    Protected Shared Function getUniqueTemporaryFilename(ByVal fileNameRoot As String, ByVal fileNameExtension As String) As Object
        ' Generate a new filename.
        Dim folder As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & ResourceStrings.GetString(852985232)
        EnsureDirectoryExists(folder)
        Dim fileName As String = folder & ResourceStrings.GetString(852985265) & fileNameRoot & fileNameExtension

        ' Check to see if the filename auto-generated already exists. If it does, loop until it doesn't and use that name.
        Dim counter As Integer = 0
        ' An existing file with the plain name is deleted first; if deletion fails, the error is
        ' swallowed and the loop below picks another name.
        Try
            If System.IO.File.Exists(fileName) Then
                System.IO.File.Delete(fileName)
            End If
        Catch
        End Try

        ' Numbering starts at 0: for root "report" and extension ".xlsx", a report.xlsx that could
        ' not be deleted leads to report0.xlsx, then report1.xlsx, until a free name is found.
        Do While (System.IO.File.Exists(fileName))
            fileName = folder & ResourceStrings.GetString(852985265) & fileNameRoot & counter & fileNameExtension
            counter = counter + 1
        Loop

        Return fileName
    End Function

    Private Shared Sub EnsureDirectoryExists(ByVal folder As String)
        If Not (System.IO.Directory.Exists(folder)) Then
            System.IO.Directory.CreateDirectory(folder)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Errors from ReleaseResources are swallowed, so Dispose never throws, even after a load
        ' that failed partway.
        Try
            ReleaseResources()
        Catch ex As Exception
        End Try
    End Sub

End Class
