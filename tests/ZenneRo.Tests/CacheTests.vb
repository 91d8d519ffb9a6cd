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
    Friend Shared Function CompanyDataFolder() As String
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

    ''' <summary>
    ''' Job: the version, and the header text that follows its first three bytes, are read from the
    ''' marker while the accounting engine holds the marker open for writing and lets others read
    ''' it, as it does while it runs.
    ''' </summary>
    <Fact>
    Public Sub TheMarkerIsReadWhileTheEngineHoldsItOpenForWriting()
        Dim folder As String = CompanyDataFolder()
        IO.File.WriteAllBytes(folder & StringTable.GetString(-54035798), New Byte() {26, 0, 0}.Concat(Text.Encoding.ASCII.GetBytes("Acme Supplies Ltd".PadRight(60))).ToArray())
        Using engine As New IO.FileStream(folder & StringTable.GetString(-54035798), IO.FileMode.Open, IO.FileAccess.Write, IO.FileShare.Read)
            Assert.Equal(26, SageAccountsSession.GetProductCode())
            Assert.Equal("Acme Supplies Ltd", SageAccountsSession.ReadDtaHeader(folder))
        End Using
    End Sub

    ''' <summary>
    ''' Job: the bulk invoicing request that imports sites and products from the recurring invoices
    ''' runs the import on its own thread, for the service that asked. With no recurring invoices
    ''' the import only runs the store's upkeep queries; the empty store refuses their hidden SQL,
    ''' and each refusal is logged under the id of the service the import runs for.
    ''' </summary>
    <Fact>
    Public Sub TheSitesImportRunsForTheServiceThatAskedForIt()
        Dim folder As String = CompanyDataFolder()
        IO.File.WriteAllBytes(RecordFile.GetDataDirectory() & "INVRECUR.DTA", New Byte() {})
        IO.File.WriteAllBytes(RecordFile.GetDataDirectory() & "INVRECIT", New Byte() {})
        Dim previousLog As EventLog = JsonSettings.GetEventLog()
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & folder & "log")
        JsonSettings.setEventLog(New EventLog() With {.Log = "BulkTests", .Source = "BulkTests"})
        ' The first request's one-time table registration is taken as done, and its service as running.
        GetType(BulkInvoicingCommands).GetField("bulkInvoicingLicenseWarningWritten", Any).SetValue(Nothing, True)
        BackgroundServiceManagement._runningServices = New List(Of BackgroundServiceManagement.BackgroundService) From {New BackgroundServiceManagement.BackgroundService With {.serviceName = StringTable.GetString(-54315481)}}
        Globals.PrimaryStore = TestSettings.OpenStore(Of SchemaUpgradeScript)(folder & "primary.db")
        Globals.Busy = True
        Try
            BulkInvoicingCommands.ExecuteRequest(New BulkInvoicingFunctions.BulkInvoicingRequestMessage With {.command = StringTable.GetString(-54270256)}, 7, 1)
            Dim refusals As List(Of EventLogEntry) = Nothing
            For attempt As Integer = 1 To 100
                Threading.Thread.Sleep(100)
                refusals = If(EventLog.Exists("BulkTests"), New EventLog("BulkTests").Entries.Cast(Of EventLogEntry)().Where(Function(e) e.InstanceId = 53051).ToList(), New List(Of EventLogEntry))
                If refusals.Count = 2 Then Exit For
            Next
            Assert.Equal(New Integer() {7, 7}, refusals.Select(Function(e) CInt(e.CategoryNumber)).ToArray())
        Finally
            Globals.Busy = False
            Globals.PrimaryStore.CloseConnection(0)
            Globals.PrimaryStore = Nothing
            BackgroundServiceManagement._runningServices = Nothing
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", Nothing)
            JsonSettings.setEventLog(previousLog)
        End Try
    End Sub

    ''' <summary>
    ''' An engine object that answers the session's calls by their (hidden) names: registered, its
    ''' workspaces and workspace are itself, and its login throws the given exception or, without
    ''' one, succeeds unless the workspace is still logged in, until the workspace is closed.
    ''' </summary>
    Private NotInheritable Class LoginEngine
        Inherits Dynamic.DynamicObject
        Friend LoginError As Exception
        Friend LoggedIn As Boolean
        Public Overrides Function TryInvokeMember(binder As Dynamic.InvokeMemberBinder, args() As Object, ByRef result As Object) As Boolean
            Select Case binder.Name
                Case StringTable.GetString(-54034820) : result = True
                Case StringTable.GetString(-54034482), StringTable.GetString(-54034920) : result = Me
                Case StringTable.GetString(-54042553)
                    If LoginError IsNot Nothing Then Throw LoginError
                    result = Not LoggedIn
                    LoggedIn = True
                Case StringTable.GetString(-54036514) : LoggedIn = False
                Case Else : result = Nothing
            End Select
            Return True
        End Function
        Public Overrides Function TrySetMember(binder As Dynamic.SetMemberBinder, value As Object) As Boolean
            Return True
        End Function
    End Class

    ''' <summary>
    ''' The session made as the engine's class name would make it (CreateObject finds no class of
    ''' the program under that hidden name), holding the given engine.
    ''' </summary>
    Private Shared Sub UseEngine(engine As LoginEngine)
        UseProductCode(26)
        GetType(SageAccountsSession).GetField("accountingSoftwareInterface", Any).SetValue(GetType(SageAccountsSession).GetField("_instance", Any).GetValue(Nothing), engine)
    End Sub

    ''' <summary>
    ''' Job: an automated run whose work item fails after the run connected the accounts session.
    ''' The session is released before the work goes to the background retry, so the retry's
    ''' connect finds the workspace logged out and runs the work again. The test holds the session
    ''' mutex until it has checked the inline run, so the retry waits for it. The retry loop, too,
    ''' releases the session of an attempt whose work item fails before it tries again.
    ''' </summary>
    <Fact>
    Public Sub AWorkItemThatFailsAfterConnectingReleasesTheSession()
        Dim folder As String = CompanyDataFolder()
        AddSetting(StringTable.GetString(-54504667), "True", Settings.ParameterType.BOOL)
        AddSetting(StringTable.GetString(-54040746), "MANAGER", Settings.ParameterType.STR)
        AddSetting(StringTable.GetString(-54040682), "", Settings.ParameterType.STR)
        Dim engine As New LoginEngine()
        UseEngine(engine)
        ' The store that takes the run's messages has no tables; Busy stops its retries and tickets.
        Globals.Gateway = TestSettings.OpenStore(Of SchemaUpgradeScript)(folder & "gateway.db")
        Globals.Busy = True
        Dim calls As Integer = 0
        Dim retried As New Threading.ManualResetEvent(False)
        Dim work As RetryingRunner.WorkItem = Sub()
                                                  calls += 1
                                                  If calls = 1 Then Throw New InvalidOperationException("record in use")
                                                  retried.Set()
                                              End Sub
        Dim attemptsAndWait As Integer() = {SageAccountsSession.ShortTimeoutSeconds, SageAccountsSession.MediumTimeoutSeconds}
        Try
            Dim sessionMutex As Threading.Mutex = MutexFactory.AcquireMutex(2, 0, False)
            Try
                RetryingRunner.ExecuteGuarded(work, ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING, "retry", "done", "failed", 0, New IndexHolder(0), True)
                Assert.False(engine.LoggedIn, "the failed run left the workspace logged in")
            Finally
                ' Either way the retry then finds the engine logged out, and ends.
                engine.LoggedIn = False
                UseEngine(engine)
                sessionMutex.ReleaseMutex()
                sessionMutex.Dispose()
            End Try
            Assert.True(retried.WaitOne(20000), "the retry did not run the work")
            MutexFactory.AcquireMutex(2, 0, False).ReleaseMutex()
            Assert.Equal(2, calls)

            ' The background loop's own attempt, one attempt with no wait: its work item fails too.
            Dim runner As Object = Activator.CreateInstance(GetType(RetryingRunner), True)
            GetType(RetryingRunner).GetField("mWorkItem", Any).SetValue(runner, New RetryingRunner.WorkItem(Sub() Throw New InvalidOperationException("record in use")))
            GetType(RetryingRunner).GetField("mCompanyId", Any).SetValue(runner, 0)
            GetType(RetryingRunner).GetField("mContext", Any).SetValue(runner, New IndexHolder(0))
            UseEngine(engine)
            SageAccountsSession.ShortTimeoutSeconds = 1
            SageAccountsSession.MediumTimeoutSeconds = 0
            Assert.False(CType(runner, RetryingRunner).RunLoop())
            Assert.False(engine.LoggedIn, "the failed attempt left the workspace logged in")
        Finally
            SageAccountsSession.ShortTimeoutSeconds = attemptsAndWait(0)
            SageAccountsSession.MediumTimeoutSeconds = attemptsAndWait(1)
            Globals.Busy = False
            Globals.Gateway.CloseConnection(0)
            Globals.Gateway = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Job: the COM route's login, when the engine keeps reporting a stale login record of the
    ''' user that the company's queue file does not hold (it holds another user's). The session
    ''' clears what it can, tries once more and then refuses, recoverably, instead of retrying on.
    ''' The engine's error type and message are hidden: the test's type and message are named by
    ''' the program's own expressions.
    ''' </summary>
    <Fact>
    Public Sub AStaleLoginRecordThatStaysIsRefusedAfterOneRetry()
        Dim folder As String = CompanyDataFolder()
        AddSetting(StringTable.GetString(-54504667), "True", Settings.ParameterType.BOOL)
        AddSetting(StringTable.GetString(-54040746), "MANAGER", Settings.ParameterType.STR)
        AddSetting(StringTable.GetString(-54040682), "", Settings.ParameterType.STR)
        ' The store's reload finds its values by hidden paths; a store of no storage mode reloads nothing.
        Dim mode As FieldInfo = GetType(Settings).GetField("currentStorageMode", Any)
        mode.SetValue(GetType(Settings).GetField("currentSettings", Any).GetValue(Nothing), [Enum].ToObject(mode.FieldType, 0))
        Dim record(Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.QUEUE) - 1) As Byte
        Text.Encoding.ASCII.GetBytes("SUPERVISOR").CopyTo(record, 2)
        IO.File.WriteAllBytes(folder & StringTable.GetString(-54036438), record)
        Dim staleType As Type = Emit.AssemblyBuilder.DefineDynamicAssembly(New AssemblyName("StaleLogin"), Emit.AssemblyBuilderAccess.Run).DefineDynamicModule("StaleLogin").DefineType(StringTable.GetString(-54041564), TypeAttributes.Public, GetType(Exception)).CreateType()
        Dim staleError As Exception = CType(Activator.CreateInstance(staleType), Exception)
        GetType(Exception).GetField("_message", Any).SetValue(staleError, StringTable.GetString(-54041482))
        UseProductCode(26)
        GetType(SageAccountsSession).GetField("accountingSoftwareInterface", Any).SetValue(GetType(SageAccountsSession).GetField("_instance", Any).GetValue(Nothing), New LoginEngine With {.LoginError = staleError})

        Dim connecting = Threading.Tasks.Task.Run(Sub() SageAccountsSession.ConnectSession(Constants.ConnectionMode.Direct, True, 10, 0, False, False))
        Assert.True(Threading.Tasks.Task.WaitAny({connecting}, 20000) = 0, "the login is still retrying")
        Assert.IsAssignableFrom(Of RecoverableException)(connecting.Exception.InnerException)
    End Sub

End Class
