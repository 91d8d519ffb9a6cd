Imports System.Net
Imports System.Net.Sockets

''' <summary>The rules and error paths the jobs rest on.</summary>
Public Class RuleTests
    Implements IDisposable

    Private ReadOnly folder As String = TempFolder()

    Public Sub Dispose() Implements IDisposable.Dispose
        NoSettings()
    End Sub

    <Fact> Public Sub UnknownSettingAndNonTrueValuesAreRefused()
        Unlocked()
        NewSettings(folder, "settings.xml")
        Settings.addParameter("flag", "Flag", "yes", "", Settings.ParameterType.Boolean, True, False, Settings.SettingsSection.ServicesGeneral, False, String.Empty, Nothing)
        Assert.False(Settings.getBooleanValue("flag"))
        Assert.Throws(Of FatalException)(Function() Settings.getValue("LocalCacheFolder"))
        Assert.Equal("ServicesGeneral", Settings.getSettingsSectionLabel(Settings.SettingsSection.ServicesGeneral))
    End Sub

    <Fact> Public Sub ProductSectionsFollowTheTabOfTheLicensedOperation()
        Dim licence As New Licencing.Licence With {.licencedModules = New List(Of Licencing.LicencedModule) From {
            New Licencing.LicencedModule With {.id = Licencing.OperationId.TEST_ACT_CONNECTION, .expiryDate = Date.Today}}}
        Dim setLicence = GetType(Licencing.Licence).GetField("theLicence", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        setLicence.SetValue(Nothing, licence)
        Try
            Assert.True(licence.isProductSectionLicensed(Licencing.ProgramTab.ACT))
            Assert.False(licence.isProductSectionLicensed(Licencing.ProgramTab.SAGE50PAYROLL))
        Finally
            setLicence.SetValue(Nothing, Nothing)
        End Try
        Assert.Throws(Of FatalException)(Function() Licencing.Operation.getOperationById(CType(9999, Licencing.OperationId)))
    End Sub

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
        Dim headings As New Dictionary(Of String, String) From {{"dateHeading", ""}, {"amountHeading", "AMOUNT"}, {"detailsHeading", ""}}
        sheet.setMatchedColumns(sheet.getColumnHeadersInImportSpreadsheet(sheet.spreadsheetRows(0), columns, headings).matchedColumns)
        Assert.Equal(12, sheet.getCellValueInteger(1, sheet.getMatchedColumn(SpreadsheetImportFields.NET_AMOUNT), True))
        Assert.Equal(String.Empty, sheet.getCellValueString(1, columns(2)))
        Assert.Throws(Of FatalException)(Function() sheet.getMatchedColumn(SpreadsheetImportFields.Details))

        headings("amountHeading") = "Total"
        Dim fresh As New List(Of SpreadsheetColumn) From {New SpreadsheetColumn(SpreadsheetImportFields.netAmount, "Net", "amountHeading", True)}
        Dim refused = Assert.Throws(Of RecoverableException)(Function() sheet.getColumnHeadersInImportSpreadsheet(sheet.spreadsheetRows(0), fresh, headings))
        Assert.Contains("Net", refused.Message)
    End Sub

    <Fact> Public Sub DelayedFileWatchCallsBackAfterTheDelay()
        Dim changed As New Threading.ManualResetEventSlim()
        Dim watched As String = Path.Combine(folder, "delayed.txt")
        File.WriteAllText(watched, "a")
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
        listener.AcceptTcpClient().Close()
        listener.Stop()
        Assert.True(Threading.SpinWait.SpinUntil(Function() Not client.isClientRunning(), 5000))
    End Sub
End Class
