Imports System.Reflection
Imports AdvantageCommonCode

''' <summary>
''' The two routes from the accounting data into the service: the data files of a company's data
''' folder, read into the data cache, and the accounting engine's COM session.
''' </summary>
<Collection("Data file session")>
Public Class CacheTests

    Private Const Any As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.Instance

    Private Shared Sub AddSetting(key As String, value As String, type As Settings.ParameterType)
        Settings.addParameter(key, key, value, "", type, False, False, Settings.SettingsSection.GLOBALS, False, Nothing)
    End Sub

    ''' <summary>
    ''' Company 0's accounts data folder: the version marker (version 26) and the customer data
    ''' file of two records. The folder setting's key, the marker's name and the separator put
    ''' between folder and data file name are hidden: the test names them by the program's own
    ''' expressions and leaves no session open, so the version is read from the marker.
    ''' </summary>
    Private Shared Function CompanyDataFolder() As String
        JsonSettings.setEventLog(New Diagnostics.EventLog("Application", ".", "ZenneRo.Tests"))
        Dim folder As String = NewDataFolder() & IO.Path.DirectorySeparatorChar
        Globals.CurrentCompany = New Company()
        Globals.CurrentCompany.SetId(0)
        AddSetting(StringTable.GetString(-54343222), folder, Settings.ParameterType.FOLDER)
        GetType(SageAccountsSession).GetField("_instance", Any).SetValue(Nothing, Nothing)
        IO.File.WriteAllBytes(folder & StringTable.GetString(-54035798), New Byte() {26})
        IO.File.WriteAllBytes(RecordFile.GetDataDirectory() & CustomerFunctions.Customer.DATA_FILE_NAME,
                              DataFileTests.CustomerRecord("ACME01", "Acme Supplies Ltd", 1520.75, New Date(2024, 2, 14)).Concat(
                              DataFileTests.CustomerRecord("BETA02", "Beta Traders", -40.5, New Date(2023, 11, 30))).ToArray())
        Return folder
    End Function

    ''' <summary>
    ''' Job: the cache updater reads a table from the company's data folder, through the batch
    ''' factory, RecordFile and the parser of the marker's version, as hashed records.
    ''' </summary>
    <Fact>
    Public Sub TheUpdaterReadsATableFromTheCompanysDataFolder()
        CompanyDataFolder()
        Dim batch As SageDataBatch = New SageDataCacheUpdater2().getSageData("CUSTOMER", 1)
        Assert.Equal(New String() {"ACME01", "BETA02"}, batch.GetRows().Select(Function(r) r.GetObject().toCode()).ToArray())
        Assert.Equal(1520.75D, CType(batch.GetRows()(0).GetObject(), CustomerFunctions.Customer).BALANCE)
        Assert.NotEqual(batch.GetRows()(0).GetHash(), batch.GetRows()(1).GetHash())
        Assert.False(batch.GetHasMoreData())
    End Sub

    ''' <summary>
    ''' Job: the writer takes the batch into the SQLite cache. The cache store's connection string
    ''' and its hash-store SQL are hidden, so the test starts behind them with a store that holds
    ''' no hashes for the table. Every record is new and listed as added; the write itself then
    ''' stops in 007, whose database profile table is blanked.
    ''' </summary>
    <Fact>
    Public Sub TheWriterListsNewRecordsAsAddedAndHandsThemToTheCache()
        Dim folder As String = CompanyDataFolder()
        AddSetting(SettingKeys.DB_FILE, folder, Settings.ParameterType.FOLDER)
        AddSetting(SettingKeys.IS_DEBUG, "False", Settings.ParameterType.BOOL)
        Dim store As Object = Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(SageDataCache2))
        GetType(SageDataCache2).GetField("updateValueCache", Any).SetValue(store, New Dictionary(Of String, Dictionary(Of String, UInteger)) From {{"CUSTOMER", New Dictionary(Of String, UInteger)}})
        Globals.Database = CType(store, SageDataCache2)

        Try
            Dim fileData As New DataCacheClasses.SageDataCacheFileData With {.table = "CUSTOMER", .data = New SageDataCacheUpdater2().getSageData("CUSTOMER", 1).GetRows()}
            Dim writer As New DataCacheWriter("CUSTOMER", DataCacheUpdateType.UPDATE)
            Assert.Throws(Of TypeInitializationException)(Sub() writer.SyncFileData(fileData))
            Assert.Equal(New String() {"ACME01", "BETA02"}, writer.ExposeRecordBatch().getRecordsToAdd().ToArray())
            Assert.Empty(writer.ExposeRecordBatch().getRecordsToUpdate())
        Finally
            Globals.Database = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Job: the COM route. The session reads the version from the company folder's marker and asks
    ''' CreateObject for that version's engine. The engine's class name is hidden, so no class of
    ''' the program answers to it and the session refuses, recoverably, naming the version.
    ''' </summary>
    <Fact>
    Public Sub TheSessionAsksCreateObjectForTheEngineOfTheMarkersVersion()
        CompanyDataFolder()
        AddSetting(StringTable.GetString(-54504667), "True", Settings.ParameterType.BOOL)
        Dim refusal = Assert.Throws(Of RecoverableDetailException)(Sub() SageAccountsSession.ConnectSession(Constants.ConnectionMode.Direct, True, 10, 0, False, False))
        Assert.Equal("26", refusal.Detail)
        Assert.Equal(26, SageAccountsSession.GetProductCode())
    End Sub

End Class
