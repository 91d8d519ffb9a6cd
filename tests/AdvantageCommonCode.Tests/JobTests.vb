Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>One test per job of the library, each through the library's own entry.</summary>
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test gets its own empty folder from
    ''' TempFolder.
    ''' </summary>
    Private ReadOnly folder As String = TempFolder()

    ''' <summary>
    ''' Runs after every test and clears the library's static currentSettings, so a store that one
    ''' test builds with NewSettings is never seen by the next.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        NoSettings()
    End Sub

    ''' <summary>
    ''' There is no Unlocked call here, because the public constructor is the gate itself; any
    ''' phrase but the hidden one is expected to throw ArgumentException.
    ''' </summary>
    <Fact> Public Sub LibraryUnlockRefusesAWrongPassword()
        Assert.Throws(Of ArgumentException)(Function() New AdvantageCommonCodeLibrary("not the pass phrase"))
    End Sub

    <Fact> Public Sub SettingsHoldTypedValues()
        Unlocked()
        NewSettings(folder, "settings.xml")
        Settings.addParameter("port", "Port", "8250", "", Settings.ParameterType.Integer, True, False, Settings.SettingsSection.General, False, String.Empty, Nothing)
        Settings.addParameter("auto", "Auto", "false", "", Settings.ParameterType.BOOL, True, False, Settings.SettingsSection.GLOBALS, False, String.Empty)
        ' Values go in as text. The integer parameter set to "8260" must read back as 8260, and
        ' "TRUE" in capitals must read back as true.
        Settings.setValue("port", "8260")
        Settings.setValue("auto", "TRUE")
        ' The global set under CURRENT_LICENCE_MESSAGE is expected to be read back by the name
        ' "LicencingServer".
        Settings.setGlobalParameter(Settings.GlobalParameters.CURRENT_LICENCE_MESSAGE, "stored")
        Assert.Equal(8260, Settings.getNumericValue("port"))
        Assert.True(Settings.getBooleanValue("auto"))
        Assert.Equal("stored", Settings.getGlobalParameter("LicencingServer"))
    End Sub

    <Fact> Public Sub SettingsFormShowsRegisteredParameters()
        Dim library As AdvantageCommonCodeLibrary = Unlocked()
        NewSettings(folder, "settings.xml")
        Settings.addParameter("name", "Name", "x", "", Settings.ParameterType.String, False, False, Settings.SettingsSection.SAGE50ACCOUNTS, False, String.Empty, Nothing)
        Settings.registerOperation("name", Licencing.OperationId.IMPORT_TRANSACTIONS)
        Settings.addParameter("flag", "Flag", "true", "", Settings.ParameterType.Boolean, True, False, Settings.SettingsSection.GLOBALS, False, String.Empty, Nothing)
        ' This must come before the call, because showSettingsForm blocks in a modal loop. The
        ' timer, which that loop still pumps, closes every modal form after about 300 ms.
        CloseDialogsSoon()
        Dim info As SettingsInformation = library.showSettingsForm(Settings.SettingsSection.NONE, Licencing.ProgramTab.None, Nothing)
        ' Closing the form this way saves nothing, so settingsSaved is false, yet
        ' accountsDisconnectionRequired is still expected to be true.
        Assert.True(info.accountsDisconnectionRequired)
        Assert.False(info.settingsSaved)
    End Sub

    <Fact> Public Sub OperationsAreLicensedByTheLicenceModules()
        ' Expiry counts from today: the first module runs until tomorrow, the second ended
        ' yesterday, and no module is given for RemoteAdmin. Only PurchaseOrderProcessing is
        ' expected to be licensed.
        Dim licence As New Licencing.Licence With {.licencedModules = New List(Of Licencing.LicencedModule) From {
            New Licencing.LicencedModule With {.id = Licencing.OperationId.PURCHASE_ORDER_CONTROL, .expiryDate = Date.Today.AddDays(1)},
            New Licencing.LicencedModule With {.id = Licencing.OperationId.IMPORT_TRANSACTIONS, .expiryDate = Date.Today.AddDays(-1)}}}
        Assert.True(licence.isOperationLicensed(Licencing.Operation.getOperationById(Licencing.OperationId.PurchaseOrderProcessing)))
        Assert.False(licence.isOperationLicensed(Licencing.Operation.getOperationById(Licencing.OperationId.spreadsheetImport)))
        Assert.False(licence.isOperationLicensed(Licencing.Operation.getOperationById(Licencing.OperationId.RemoteAdmin)))
    End Sub

    <Fact> Public Sub LicenceServerQueryAnswersWithTextWhenItCannotBeReached()
        ' With the licence server out of reach, SendEncodedQuery must still return reply text
        ' rather than throw, and setupLicence must then reject that text.
        Dim reply As String = CStr(CallFriend("WebRequestHelper", "SendEncodedQuery", "{}"))
        Assert.False(String.IsNullOrEmpty(reply))
        Assert.False(Licencing.Licence.setupLicence(reply, Licencing.ProductShortNames.PRODUCTIVITY_SUITE, False))
    End Sub

    <Fact> Public Sub TcpClientFramesMessagesBothWays()
        Dim library As AdvantageCommonCodeLibrary = Unlocked()
        ' Port 0 lets the system pick a free port, which is read back from LocalEndpoint. The
        ' callback records each message as channel, decoded text and last flag joined by colons.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim received As New Concurrent.BlockingCollection(Of String)
        Dim client As TcpCommClient = library.createTcpClient(Sub(bytes, channel, last) received.Add(channel & ":" & Encoding.UTF8.GetString(bytes) & ":" & last))
        Dim socket As New TcpClient()
        socket.Connect(IPAddress.Loopback, port)
        client.Connect(IPAddress.Loopback, port, socket)
        Using server As TcpClient = listener.AcceptTcpClient()
            ' A frame is one channel byte, a four-byte little-endian length, then the payload.
            ' "ping" on channel 6 gives 6, 4, 0, 0, 0 and four letters, nine bytes in all, hence
            ' frame(8).
            client.SendBytes(Encoding.UTF8.GetBytes("ping"), 6)
            Dim frame(8) As Byte
            Dim count As Integer = 0
            ' A single Read may return fewer bytes than asked for, so the loop runs until all nine
            ' have arrived.
            While count < frame.Length
                count += server.GetStream().Read(frame, count, frame.Length - count)
            End While
            Assert.Equal({6, 4, 0, 0, 0, AscW("p"c), AscW("i"c), AscW("n"c), AscW("g"c)}, frame.Select(Function(b) CInt(b)).ToArray())
            ' The reply is channel 1, length 2, "ok", seven bytes. The callback runs off the test
            ' thread, so the test waits up to five seconds for "1:ok:True".
            server.GetStream().Write({1, 2, 0, 0, 0, AscW("o"c), AscW("k"c)}.Select(Function(b) CByte(b)).ToArray(), 0, 7)
            Dim reply As String = Nothing
            Assert.True(received.TryTake(reply, 5000))
            Assert.Equal("1:ok:True", reply)
        End Using
        client.StopRunning()
        listener.Stop()
        Assert.False(client.isTcpClientConnected())
    End Sub

    <Fact> Public Sub ServerConnectionFormOpensOffline()
        Using form As New FrmServerConnection()
            ' ShowError is non-public and is reached by reflection before the form is shown.
            ' DoEvents lets the form handle its pending messages, and the form must still be
            ' visible afterwards.
            CallFriendOn(form, "ShowError", "Failed to connect")
            form.Show()
            Application.DoEvents()
            Assert.True(form.Visible)
        End Using
    End Sub

    <Fact> Public Sub VersionCheckRefusesWhenTheServerCannotBeReached()
        ' CallFriend rethrows the reflection call's inner exception, so Assert.Throws sees
        ' RecoverableException itself.
        Assert.Throws(Of RecoverableException)(Sub() CallFriend("VersionChecking", "FetchLatestVersion", Licencing.ProductShortNames.PRODUCTIVITY_SUITE, "1.0.0", False, Nothing))
    End Sub

    <Fact> Public Sub AboutFormOpens()
        Dim library As AdvantageCommonCodeLibrary = Unlocked()
        ' Once the timer closes the modal about form, showAboutForm is expected to return False.
        CloseDialogsSoon()
        Assert.False(library.showAboutForm("ASPS", "1.0.0", "http://localhost/", "support@localhost", False))
    End Sub

    <Fact> Public Sub LogEntriesAreWrittenToTheLogFile()
        Dim logFile As String = Path.Combine(folder, "AdvantageLogFile-2026-01-01.log")
        ' Both entries go to one file, so the second must be added rather than replace the first.
        CallFriend("AppLogger", "WriteLogEntry", logFile, 3, "disk full", False)
        CallFriend("AppLogger", "WriteLogEntry", logFile, 3, "retrying", False)
        Dim text As String = File.ReadAllText(logFile)
        Assert.Contains("disk full", text)
        Assert.Contains("retrying", text)
    End Sub

    <Fact> Public Sub CsvImportReadsCellsByPosition()
        Dim library As AdvantageCommonCodeLibrary = Unlocked()
        Dim csvFile As String = Path.Combine(folder, "in.csv")
        ' The first data field is quoted because it holds a comma. "A, 1" must stay one cell, and
        ' 12.50 must come back as the text "12.50".
        File.WriteAllText(csvFile, "Ref,Amount" & vbCrLf & """A, 1"",12.50" & vbCrLf)
        ' CsvInterface has no public constructor, so Activator builds it with non-public flags.
        ' Load and then FinishLoad must both run before the worksheet is read; row 0 is the header
        ' line.
        Dim document As ExcelDocument = Activator.CreateInstance(GetType(CsvInterface), Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, New Object() {csvFile, ExcelDocumentFileType.CSV, library}, Nothing)
        CallFriendOn(document, "Load")
        CallFriendOn(document, "FinishLoad")
        Dim sheet As ExcelWorksheet = document.getFirstWorksheet()
        Assert.Equal("A, 1", CStr(sheet.spreadsheetRows(1).cells(0).cellValue))
        Assert.Equal("12.50", CStr(sheet.spreadsheetRows(1).cells(1).cellValue))
    End Sub

    <Fact> Public Sub ExportedSpreadsheetReadsBack()
        Dim library As AdvantageCommonCodeLibrary = Unlocked()
        ' Row 0 holds "North" and 42, while row 1 holds only "South" and so has no second cell.
        Dim document As ExcelDocument = library.createExcelDocument(ExcelDocumentFileType.XLSX)
        Dim sheet As ExcelWorksheet = document.addWorksheet("Totals", 0, 0)
        Dim row As New SpreadsheetRow()
        row.cells.Add(New SpreadsheetCell("North"))
        row.cells.Add(New SpreadsheetCell(42D))
        sheet.spreadsheetRows.Add(row)
        sheet.spreadsheetRows.Add(New SpreadsheetRow())
        sheet.spreadsheetRows(1).cells.Add(New SpreadsheetCell("South"))
        Dim xlsx As String = Path.Combine(folder, "out.xlsx")
        Try
            ' The filter catches only a FatalException whose message names Win32Exception; any
            ' other failure to save still fails the test.
            document.writeToFile(xlsx)
        Catch ex As FatalException When ex.Message.Contains("Win32Exception")
            ' Saved; only opening it in the desktop's spreadsheet program fails where there is none.
        End Try
        Dim reread As New ExcelInterface(xlsx, ExcelDocumentFileType.XLSX, library)
        CallFriendOn(reread, "FinishLoad")
        Assert.Equal("North", CStr(reread.getWorksheet("Totals").spreadsheetRows(0).cells(0).cellValue))
        Assert.Equal(42, CInt(reread.getWorksheet("Totals").spreadsheetRows(0).cells(1).cellValue))
        ' South's amount cell was never written, so it reads back as no value.
        Dim amount As New SpreadsheetColumn(SpreadsheetImportFields.DEPARTMENT, "Amount", "amountHeading", False) With {.isColumnMatched = True, .columnIndex = 1}
        Assert.Null(reread.getWorksheet("Totals").getCellValueIntegerAbsolute(1, amount))
        reread.Dispose()
    End Sub

    Public Class Payment
        Public Property Reference As String
        Public Property Amount As Decimal
    End Class

    <Fact> Public Sub CsvWrittenByTheExporterImportsAsATable()
        ' The file is expected to be Payment.csv, with the property names as headings in declared
        ' order. Amount must come back as the text "10.5".
        SimpleExporter.writeCSV(folder, New List(Of Payment) From {New Payment With {.Reference = "INV-1", .Amount = 10.5D}}, "Payment")
        Dim table As DataTable = FileHelper.importToDataTable(Path.Combine(folder, "Payment.csv"))
        Assert.Equal({"Reference", "Amount"}, table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
        Assert.Equal("INV-1", table.Rows(0)("Reference"))
        Assert.Equal("10.5", table.Rows(0)("Amount"))
    End Sub

    <Fact> Public Sub AccessDatabaseConnectionTestReportsFailure()
        ' A missing database file must make testConnection return False rather than throw.
        Assert.False(SecureDatabaseAccess.testConnection(Path.Combine(folder, "missing.mdb"), String.Empty, "Admin", String.Empty))
    End Sub

    <Fact> Public Sub FileWatchCallsBackOnChange()
        Dim changed As New Threading.ManualResetEventSlim()
        Dim watched As String = Path.Combine(folder, "watched.txt")
        File.WriteAllText(watched, "a")
        ' The short sleep lets the watcher start before the file changes. The callback sets the
        ' event from another thread, and the test waits up to ten seconds.
        Dim watch As New FileWatch(watched, Sub(e) changed.Set())
        Threading.Thread.Sleep(200)
        File.AppendAllText(watched, "b")
        Assert.True(changed.Wait(10000))
        watch.stopAllWatchers()
    End Sub

    <Fact> Public Sub ResourceFileRoundTrip()
        Dim file As String = Path.Combine(folder, "lookup")
        ' SaveObject adds the .xav extension to the name it is given, which is why the load names
        ' file & ".xav".
        ResourceFileIO.SaveObject(New List(Of String) From {"a", "b"}, file)
        Assert.Equal({"a", "b"}, DirectCast(ResourceFileIO.LoadObject(file & ".xav"), List(Of String)))
        ' A file that names a type from outside the program is refused, not built.
        ResourceFileIO.SaveObject(New StringBuilder("a"), file)
        Assert.Throws(Of Runtime.Serialization.SerializationException)(Function() ResourceFileIO.LoadObject(file & ".xav"))
    End Sub
End Class
