Imports System.Net
Imports System.Net.Sockets

''' <summary>The rules and error paths the jobs rest on.</summary>
Public Class RuleTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own folder, since xUnit builds a new instance per test.
    ''' ExportFromTheBaseTypeKeepsOnlyItsColumns relies on the folder holding just its one file.
    ''' </summary>
    Private ReadOnly folder As String = TempFolder()

    Public Sub Dispose() Implements IDisposable.Dispose
        NoSettings()
    End Sub

    <Fact> Public Sub UnknownSettingAndNonTrueValuesAreRefused()
        Unlocked()
        NewSettings(folder, "settings.xml")
        ' A Boolean parameter whose default is "yes" reads as false, because only a true value
        ' counts; JobTests shows that "TRUE" does count.
        Settings.addParameter("flag", "Flag", "yes", "", Settings.ParameterType.Boolean, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing)
        Assert.False(Settings.getBooleanValue("flag"))
        ' LocalCacheFolder was never added to this empty store, and asking for an unknown
        ' parameter must throw FatalException rather than give a default.
        Assert.Throws(Of FatalException)(Function() Settings.getValue("LocalCacheFolder"))
        Assert.Equal("ServicesGeneral", Settings.getSettingsSectionLabel(Settings.SettingsSection.ServicesGeneral))
    End Sub

    <Fact> Public Sub ProductSectionsFollowTheTabOfTheLicensedOperation()
        ' A module that expires today still counts as licensed for its tab.
        Dim licence As New Licencing.Licence With {.licencedModules = New List(Of Licencing.LicencedModule) From {
            New Licencing.LicencedModule With {.id = Licencing.OperationId.TEST_ACT_CONNECTION, .expiryDate = Date.Today}}}
        ' isProductSectionLicensed is expected to read the static theLicence, so the test puts
        ' this licence there by reflection. The Finally block takes it out again so no other test
        ' sees it.
        Dim setLicence = GetType(Licencing.Licence).GetField("theLicence", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        setLicence.SetValue(Nothing, licence)
        Try
            Assert.True(licence.isProductSectionLicensed(Licencing.ProgramTab.ACT))
            Assert.False(licence.isProductSectionLicensed(Licencing.ProgramTab.SAGE50PAYROLL))
        Finally
            setLicence.SetValue(Nothing, Nothing)
        End Try
        ' An id with no operation behind it, here 9999, throws FatalException.
        Assert.Throws(Of FatalException)(Function() Licencing.Operation.getOperationById(CType(9999, Licencing.OperationId)))
    End Sub

    ''' <summary>
    ''' Builds one row of string cells. The tests use it for heading rows and data rows alike, so
    ''' data such as "12" is held as text.
    ''' </summary>
    Private Shared Function HeaderRow(ParamArray headings As String()) As SpreadsheetRow
        Dim row As New SpreadsheetRow()
        For Each heading As String In headings
            row.cells.Add(New SpreadsheetCell(heading))
        Next
        Return row
    End Function

    <Fact> Public Sub ImportColumnsMatchHeadingsAndMissingMandatoryOnesStopTheImport()
        Dim sheet As New ExcelWorksheet("Sheet1", 2, 2, New List(Of SpreadsheetRow) From {HeaderRow("Date", " amount "), HeaderRow("2026-01-01", "12")})
        Dim columns As New List(Of SpreadsheetColumn) From {
            New SpreadsheetColumn(SpreadsheetImportFields.DateSheet, "Date", "dateHeading", True),
            New SpreadsheetColumn(SpreadsheetImportFields.netAmount, "Net", "amountHeading", True),
            New SpreadsheetColumn(SpreadsheetImportFields.Details, "Details", "detailsHeading", False)}
        ' An empty heading leaves the column's own name to match, so Date finds "Date". "AMOUNT"
        ' finds " amount ", so matching must ignore case and surrounding spaces; Details has no
        ' match and is optional.
        Dim headings As New Dictionary(Of String, String) From {{"dateHeading", ""}, {"amountHeading", "AMOUNT"}, {"detailsHeading", ""}}
        sheet.setMatchedColumns(sheet.getColumnHeadersInImportSpreadsheet(sheet.spreadsheetRows(0), columns, headings).matchedColumns)
        ' The match made for netAmount is expected under NET_AMOUNT, and the text "12" in row 1
        ' reads as the integer 12.
        Assert.Equal(12, sheet.getCellValueInteger(1, sheet.getMatchedColumn(SpreadsheetImportFields.NET_AMOUNT), True))
        ' An unmatched optional column reads as an empty string, but asking for its match by field
        ' throws FatalException.
        Assert.Equal(String.Empty, sheet.getCellValueString(1, columns(2)))
        Assert.Throws(Of FatalException)(Function() sheet.getMatchedColumn(SpreadsheetImportFields.Details))

        ' With the heading renamed to "Total", nothing matches the mandatory Net column. The
        ' search itself then throws RecoverableException, and its message names the column.
        headings("amountHeading") = "Total"
        Dim fresh As New List(Of SpreadsheetColumn) From {New SpreadsheetColumn(SpreadsheetImportFields.netAmount, "Net", "amountHeading", True)}
        Dim refused = Assert.Throws(Of RecoverableException)(Function() sheet.getColumnHeadersInImportSpreadsheet(sheet.spreadsheetRows(0), fresh, headings))
        Assert.Contains("Net", refused.Message)
    End Sub

    <Fact> Public Sub DelayedFileWatchCallsBackAfterTheDelay()
        Dim changed As New Threading.ManualResetEventSlim()
        Dim watched As String = Path.Combine(folder, "delayed.txt")
        File.WriteAllText(watched, "a")
        ' With 1 as the last argument, the callback is held back: none may come within 500 ms of
        ' the change, but one must come within ten seconds.
        Dim watch As New FileWatch(watched, Sub(e) changed.Set(), 0, 1)
        Threading.Thread.Sleep(200)
        File.AppendAllText(watched, "b")
        Assert.False(changed.Wait(500))
        Assert.True(changed.Wait(10000))
        watch.stopAllWatchers()
    End Sub

    <Fact> Public Sub TcpClientStopsRunningWhenTheServerCloses()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim client As TcpCommClient = Unlocked().createTcpClient(Sub(bytes, channel, last)
                                                                 End Sub)
        Dim socket As New TcpClient()
        socket.Connect(IPAddress.Loopback, port)
        client.Connect(IPAddress.Loopback, port, socket)
        Assert.True(client.isClientRunning())
        ' The server accepts and closes the connection at once. The client must notice this by
        ' itself and stop running within five seconds, which SpinUntil polls for.
        listener.AcceptTcpClient().Close()
        listener.Stop()
        Assert.True(Threading.SpinWait.SpinUntil(Function() Not client.isClientRunning(), 5000))
    End Sub

    <Fact> Public Sub SavingOverAnExistingWorkbookReplacesIt()
        Dim library As AdvantageCommonCodeLibrary = Unlocked()
        Dim xlsx As String = Path.Combine(folder, "again.xlsx")
        ' Two workbooks with the same sheet name are saved to one path in turn. Reading "South"
        ' back in row 0 shows that the second save replaced the file.
        For Each region As String In {"North", "South"}
            Dim document As ExcelDocument = library.createExcelDocument(ExcelDocumentFileType.XLSX)
            Dim row As New SpreadsheetRow()
            row.cells.Add(New SpreadsheetCell(region))
            document.addWorksheet("Totals", 0, 0).spreadsheetRows.Add(row)
            Try
                document.writeToFile(xlsx)
            Catch ex As FatalException When ex.Message.Contains("Win32Exception")
                ' Saved; only opening it in the desktop's spreadsheet program fails where there is none.
            End Try
        Next
        Dim reread As New ExcelInterface(xlsx, ExcelDocumentFileType.XLSX, library)
        CallFriendOn(reread, "FinishLoad")
        Assert.Equal("South", CStr(reread.getWorksheet("Totals").spreadsheetRows(0).cells(0).cellValue))
        reread.Dispose()
    End Sub

    <Fact> Public Sub ColumnsPastZTakeTwoLetters()
        Dim rowIndex, columnIndex As Integer
        ' Columns count from zero: A to Z are 0 to 25, AA is 26 and AB is 27. The reverse adds one
        ' to the row, so row 0, column 26 gives "AA1".
        ExcelWorksheet.getIndicesFromCellReference("AB7", rowIndex, columnIndex)
        Assert.Equal(27, columnIndex)
        Assert.Equal("AA1", ExcelWorksheet.getCellReferenceFromIndices(0, 26))
    End Sub

    <Fact> Public Sub OptionalColumnReadsTheTextOfAStringCell()
        ' The tax amount is held as the string "2.50", and getCellValueDecimal must parse it to
        ' 2.5. The empty heading lets the optional column match by its own name, "Tax".
        Dim sheet As New ExcelWorksheet("Sheet1", 2, 1, New List(Of SpreadsheetRow) From {HeaderRow("Tax"), HeaderRow("2.50")})
        Dim columns As New List(Of SpreadsheetColumn) From {New SpreadsheetColumn(SpreadsheetImportFields.TAX_AMOUNT, "Tax", "taxHeading", False)}
        sheet.setMatchedColumns(sheet.getColumnHeadersInImportSpreadsheet(sheet.spreadsheetRows(0), columns, New Dictionary(Of String, String) From {{"taxHeading", ""}}).matchedColumns)
        Assert.Equal(2.5D, sheet.getCellValueDecimal(1, sheet.getMatchedColumn(SpreadsheetImportFields.TAX_AMOUNT), False))
    End Sub

    ''' <summary>An Access table as its schema rows give it (name at 3, type at 11), with no rows.</summary>
    Private Shared Function Table(ParamArray columns As String()) As AccessTable
        ' There are twelve schema columns, C0 to C11, with index 3 named COLUMN_NAME. The table
        ' name goes in index 2, the column name in index 3 and the type code after the colon in
        ' index 11.
        Dim schema As New DataTable()
        For i As Integer = 0 To 11
            schema.Columns.Add(If(i = 3, "COLUMN_NAME", "C" & i))
        Next
        For Each column As String In columns
            schema.Rows.Add(Nothing, Nothing, "Assets", column.Split(":"c)(0), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, column.Split(":"c)(1))
        Next
        ' GetUninitializedObject makes the AccessTable without running a constructor, so no
        ' database is opened; its private fields are then set by reflection.
        Dim accessTable As AccessTable = DirectCast(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(AccessTable)), AccessTable)
        Dim setField = Sub(name As String, value As Object) GetType(AccessTable).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(accessTable, value)
        setField("_tableName", "Assets")
        setField("_columnsSchema", schema)
        setField("_columnNames", columns.Select(Function(c) c.Split(":"c)(0)).ToList())
        setField("_data", New DataTable())
        Return accessTable
    End Function

    <Fact> Public Sub ColumnRemovedOrInsertedInTheMiddleIsNoTypeChange()
        ' Dropping Name from the middle shifts Cost one place, yet only ColumnDeleted is expected,
        ' so columns are compared by name rather than position.
        Dim removed As New TableCompare(Table("Id:3", "Name:130", "Cost:6"), Table("Id:3", "Cost:6"))
        Assert.Equal({DatabaseChange.DatabaseChangeType.ColumnDeleted}, removed.tableChanges.Select(Function(c) c.changeType).ToArray())
        ' Name is inserted and Cost's type goes from 6 to 5, so the expected changes are
        ' ColumnAdded for Name and ColumnDataTypeAmended for Cost with 5. Trim removes the
        ' trailing space that an empty new value leaves.
        Dim inserted As New TableCompare(Table("Id:3", "Cost:6"), Table("Id:3", "Name:130", "Cost:5"))
        Assert.Equal({"ColumnAdded Name", "ColumnDataTypeAmended Cost 5"}, inserted.tableChanges.Select(Function(c) Trim(c.changeType.ToString() & " " & c.columnName & " " & c.newValue)).ToArray())
    End Sub

    Public Class Contact
        Public Property Name As String
    End Class

    <Fact> Public Sub ExportedFieldWithACommaStaysOneField()
        ' The comma inside "Smith, Jo" must survive both the write and the import as one field.
        SimpleExporter.writeCSV(folder, New List(Of Contact) From {New Contact With {.Name = "Smith, Jo"}}, "Contact")
        Dim table As DataTable = FileHelper.importToDataTable(Path.Combine(folder, "Contact.csv"))
        Assert.Equal("Smith, Jo", table.Rows(0)("Name"))
    End Sub

    Public Class Customer
        Inherits Contact
        Public Property Credit As Decimal
    End Class

    Public Class Supplier
        Inherits Contact
        Public Property Terms As Integer
    End Class

    <Fact> Public Sub ExportFromTheBaseTypeKeepsOnlyItsColumns()
        ' The list is typed as the base Contact but holds a Customer and a Supplier. Only Name is
        ' expected, so Credit and Terms are left out.
        SimpleExporter.createCSVFromBaseType(folder, ",", New List(Of Contact) From {New Customer With {.Name = "Jo", .Credit = 5D}, New Supplier With {.Name = "Al", .Terms = 30}}, False)
        ' Single needs exactly one file in the folder. Its lines are the heading, then one
        ' unquoted value per item.
        Assert.Equal({"Name", "Jo", "Al"}, File.ReadAllLines(Directory.GetFiles(folder).Single()))
    End Sub

    <Fact> Public Sub FilesSortByTheDateInTheirNames()
        ' February's file is written first, so the ascending order by the date parsed from each
        ' name must put January first. Only .csv files are asked for.
        File.WriteAllText(Path.Combine(folder, "2026-02-01 - 08.00.00.000.csv"), "")
        File.WriteAllText(Path.Combine(folder, "2026-01-01 - 08.00.00.000.csv"), "")
        Dim files As List(Of String) = FileHelper.getFiles(folder, FileHelper.SortType.ParsedDateAscending, Nothing, New List(Of String) From {".csv"})
        Assert.Equal({"2026-01-01 - 08.00.00.000.csv", "2026-02-01 - 08.00.00.000.csv"}, files.Select(Function(f) Path.GetFileName(f)).ToArray())
    End Sub

    <Fact> Public Sub MalformedReplyEndsTheWaitAtOnce()
        Dim library As AdvantageCommonCodeLibrary = Unlocked()
        ' The library's ServerCommunication wiring is put together by hand. Its non-public
        ' HandleIncomingData becomes the client's callback, and the static theTcpClient and
        ' serverResponses fields are set by reflection.
        Dim comms As Type = GetType(AdvantageCommonCodeLibrary).Assembly.GetType("AdvantageCommonCode.ServerCommunication")
        Dim any As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim client As TcpCommClient = library.createTcpClient(DirectCast([Delegate].CreateDelegate(GetType(TcpCommClient.ClientCallbackDelegate), comms.GetMethod("HandleIncomingData", any)), TcpCommClient.ClientCallbackDelegate))
        Dim socket As New TcpClient()
        socket.Connect(IPAddress.Loopback, port)
        client.Connect(IPAddress.Loopback, port, socket)
        comms.GetField("theTcpClient", any).SetValue(Nothing, client)
        comms.GetField("serverResponses", any).SetValue(Nothing, New List(Of ServerCommunication.ServerResponse))
        Dim server As TcpClient = listener.AcceptTcpClient()
        ' The fake server reads the five-byte header, takes the body length from bytes 1 to 4 and
        ' reads the body. It then answers on channel 1 with length 8 and "not json", thirteen
        ' bytes in all.
        Dim reply As Threading.Tasks.Task = Threading.Tasks.Task.Run(Sub()
                                                                         Dim header(4) As Byte
                                                                         server.GetStream().Read(header, 0, 5)
                                                                         server.GetStream().Read(New Byte(BitConverter.ToInt32(header, 1) - 1) {}, 0, BitConverter.ToInt32(header, 1))
                                                                         server.GetStream().Write({1, 8, 0, 0, 0}.Select(Function(b) CByte(b)).Concat(Text.Encoding.UTF8.GetBytes("not json")).ToArray(), 0, 13)
                                                                     End Sub)
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Try
            ' send must throw ServerCommunicationException on the unreadable reply, and must do so
            ' well within ten seconds.
            Assert.Throws(Of ServerCommunication.ServerCommunicationException)(Function() New ServerCommunication.ServerMessage(Of ServerCommunication.ResponseMessage)(New ServerCommunication.ServerRequestMessage(), 1, True, 1).send())
            Assert.True(watch.ElapsedMilliseconds < 10000)
        Finally
            client.StopRunning()
            server.Close()
            listener.Stop()
            ' theTcpClient is reset so that no later test finds this closed client.
            comms.GetField("theTcpClient", any).SetValue(Nothing, Nothing)
        End Try
    End Sub
End Class
