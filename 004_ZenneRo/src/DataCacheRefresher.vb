' Builds and maintains a local database cache of accounts and payroll data files, keeps it
' current, and tells licensed modules when tables change. Execute waits for the database schema
' and reads per-company folder settings and the cache-file configuration rows. It loads each file
' in load-order passes, marks the initial load done, starts background processing, and queues
' refreshes for files whose last-write time differs from the stored one. File watchers created
' during loading queue a refresh on each write. RunGuardedProcess later fans a changed table's
' records out as scheduled tasks to the modules listed for that table. The initialDataLoadDone
' flag, guarded by its own lock, gates WaitForInitialLoad and ProcessWhenReady on other threads.
Imports System.Data.SQLite
Imports System.IO
Imports System.Threading
Imports AdvantageCommonCode
Imports ZenneRo.DataCacheClasses
Imports Newtonsoft.Json

Friend NotInheritable Class DataCacheRefresher
    ''' <summary>
    ''' Two table names. They are also the only two cases in refreshInMemoryData that take just the
    ''' first row and swallow every exception. isCachedTable answers False for exactly these names.
    ''' </summary>
    Private Shared cachedTables As List(Of String) = New List(Of String) From {StringTable.GetString(-54338476), StringTable.GetString(-54352294)}
    Private Shared cacheInfo As Dictionary(Of String, CacheBuffer) = Nothing
    ''' <summary>
    ''' Maps a full file path to its watcher. watchTable fills it and stopWatchingTables empties it.
    ''' Each constructor call replaces it with a new empty dictionary, so it belongs to the most
    ''' recently constructed instance.
    ''' </summary>
    Private Shared fileWatchers As Dictionary(Of String, FileSystemWatcher) = Nothing
    ''' <summary>
    ''' Captured by the constructor and installed on the worker thread by Execute before any loading
    ''' begins.
    ''' </summary>
    Private Shared threadContext As IndexHolder = Nothing
    ''' <summary>
    ''' Becomes True once, after every load-order pass has run, and nothing in this class sets it
    ''' back. It is only read or written while holding initialDataLoadDoneLock.
    ''' </summary>
    Private Shared initialDataLoadDone As Boolean = False
    Private Shared initialDataLoadDoneLock As Object = New Object
    ''' <summary>
    ''' Held for the whole of RunGuardedProcess, so change notifications for all tables run one at a
    ''' time across threads.
    ''' </summary>
    Private Shared companyDatabaseLock As Object = New Object
    ''' <summary>
    ''' Table names currently inside RunGuardedProcess. The list is created lazily on first use and
    ''' may hold duplicates, because adding does not check for an existing entry.
    ''' </summary>
    Private Shared companyDataCachesInProgress As List(Of String) = Nothing

    ''' <summary>
    ''' Both assignments go to Shared fields, so the values are per process rather than per
    ''' instance, and the latest construction wins.
    ''' </summary>
    Friend Sub New(service As BackgroundServiceManagement.BackgroundService, context As IndexHolder)
        fileWatchers = New Dictionary(Of String, FileSystemWatcher)
        threadContext = context
    End Sub

    ''' <summary>
    ''' Takes a snapshot of the shared flag under its lock. WaitForInitialLoad polls this every 10
    ''' seconds.
    ''' </summary>
    Friend Shared Function IsInitialLoadComplete() As Boolean
        Dim dataLoadDone As Boolean = False
        SyncLock initialDataLoadDoneLock
            dataLoadDone = initialDataLoadDone
        End SyncLock

        Return dataLoadDone
    End Function

    ''' <summary>
    ''' Entry point for the worker thread. If the service turns busy before the schema is ready, it
    ''' returns at once with no cleanup, because the first Try has no Finally. Otherwise it loads
    ''' everything and then blocks forever, so it ends only through a thread abort or an exception.
    ''' Either way the Finally then closes the connection and disposes every file watcher.
    ''' </summary>
    Friend Sub Execute()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54049746), 16010, 10, 0)

        Try
            waitForInitialisationComplete()

        Catch ex As RecoverableException
            Return
        Catch exThread1 As ThreadAbortException
            Return
        End Try

        ' Installed before any loading starts, because everything below runs on this thread.
        StartupCoordinator.SetThreadContext(threadContext)

        Try
            refreshLocalCacheFiles()
            ' A timeout of -1 waits forever. The thread parks here so the watchers and the started
            ' processing stay in place until the thread is aborted.
            Thread.Sleep(-1)

        Catch exThread As ThreadAbortException

            ' An abort is the way this thread is stopped, so it is logged as information rather
            ' than as an error.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54049672), 16011, 10, 0)
        Catch ex As Exception

            ' Any other failure during startup lands here with its message and stack trace, for
            ' example a conversion error while reading configuration rows or an uncaught
            ' RecoverableException from a first save.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54049719) & ex.Message & ex.StackTrace, 16012, 10, 0)
        Finally
            ' Runs on abort and on failure alike. It closes the connection opened in
            ' refreshLocalCacheFiles, then disables and disposes the watchers.
            ContextCleanup.CloseConnection()
            stopWatchingTables()
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54049659), 16034, 10, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Polls every 2 seconds until the database object exists and reports its schema ready, with no
    ''' attempt limit. The only early exit is Globals.Busy turning True, which throws
    ''' RecoverableException for Execute to catch.
    ''' </summary>
    Private Sub waitForInitialisationComplete()
        While Globals.Database Is Nothing OrElse Not Globals.Database.IsSchemaReady()
            If Globals.Busy Then
                Throw New RecoverableException()
            End If
            Thread.Sleep(2000)
        End While
    End Sub

    ''' <summary>
    ''' Hands pending company work to CompanyService. It is called only after the initial-load flag
    ''' has been set.
    ''' </summary>
    Private Sub startCompanyDatabaseCache()
        CompanyService.ProcessPending()
    End Sub

    ''' <summary>
    ''' Runs the startup sequence in a fixed order: read the company settings, run the cleanup
    ''' statement, open the connection, load files pass by pass, set the load flag, start
    ''' processing, check for changed files, apply licence flags, then signal. Moving the flag
    ''' earlier would let waiters proceed before all files were processed.
    ''' </summary>
    Private Sub refreshLocalCacheFiles()
        Dim config As FilterOptions = New FilterOptions

        ' Each setting key is a fixed prefix plus the current company's key suffix, so the enabled
        ' flags and folders are per company. A fixed string is appended to each folder, and each
        ' file's data path is later appended to the result.
        config.accountsEnabled = Settings.getBooleanValue(StringTable.GetString(-54504667) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
        config.accountsFolder = Settings.getValue(StringTable.GetString(-54343222) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId())) & StringTable.GetString(-54300513)
        config.payrollEnabled = Settings.getBooleanValue(StringTable.GetString(-54049333) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
        config.payrollFolder = Settings.getValue(StringTable.GetString(-54441276) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId())) & StringTable.GetString(-54300513)

        ' Runs before the connection is opened and before the configuration is read.
        removeOldTables()
        ContextCleanup.OpenConnection()

        Dim dataCacheFilesConfig As List(Of CacheFileSettings) = getDataCacheConfigFromDB()

        ' Six passes: for load order 0, the pre-load files then the rest, then the same for orders
        ' 1 and 2. For example, a file with loadOrder 1 and priorToInitialDataLoad False loads in
        ' the fourth pass. Rows whose load order lies outside 0 to 2 are never loaded here.
        For loadOrder As Integer = 0 To 2
            loadCacheFiles(dataCacheFilesConfig, config, True, loadOrder)
            loadCacheFiles(dataCacheFilesConfig, config, False, loadOrder)
        Next

        ' Set only after every pass, so WaitForInitialLoad callers see True once all configured
        ' files have been processed. This happens before change checking and licence processing
        ' below.
        SyncLock initialDataLoadDoneLock
            initialDataLoadDone = True
        End SyncLock

        ' Company processing and ContextCleanup processing start only after the load flag is True.
        startCompanyDatabaseCache()
        ContextCleanup.StartProcessing()

        ' Queues refreshes for files that changed since their stored timestamp. This runs after
        ' ContextCleanup.StartProcessing has been called.
        checkForChangedFiles(dataCacheFilesConfig, config)

        ' Without a licence, no module flags are written and no customer or header tasks are
        ' dispatched.
        If JsonSettings.CurrentLicence IsNot Nothing Then
            startLicensedModuleProcessing(dataCacheFilesConfig)
        End If

        ' Signalled last, after the change checks and licence processing, so anything waiting on
        ' this event resumes later than callers of IsInitialLoadComplete.
        ContextCleanup.InitialLoadSignal.Set()
    End Sub

    ''' <summary>
    ''' Writes module flags for the current licence. When module id 34 is licensed, it also
    ''' dispatches initial customer and header tasks for tables whose initial load ran during this
    ''' start.
    ''' </summary>
    Private Sub startLicensedModuleProcessing(dataCacheFilesConfig As List(Of CacheFileSettings))
        Dim flags As FlagStore
        Dim cacheFile As CacheFileSettings
        Dim customerFilters, headerFilters As List(Of String)
        Dim headersLoaded As Boolean = False
        Dim customersLoaded As Boolean = False
        Dim customerModuleLicensed As Boolean
        Dim customerPayload, headerPayload As String

        ' Picks up loadCompleted for two tables. It is True only when processCacheFile ran
        ' doInitialDataLoad for that file in this run, so a table whose initial load was recorded
        ' on an earlier start leaves it False and skips its task below. If a table appears in
        ' several rows, the last row wins.
        For Each cacheFile In dataCacheFilesConfig
            If cacheFile.tableName = StringTable.GetString(-54384908) Then
                headersLoaded = cacheFile.loadCompleted
            End If
            If cacheFile.tableName = StringTable.GetString(-54300867) Then
                customersLoaded = cacheFile.loadCompleted
            End If
        Next

        flags = New FlagStore
        customerModuleLicensed = False

        ' Each licensed module id sets one or more flags, each pairing a name with a table name.
        ' Ids not listed set nothing, and a repeated id just sets the same flags again.
        For Each licencedModule In JsonSettings.CurrentLicence.licencedModules
            Select Case licencedModule.id
                Case 34
                    flags.SetFlag(StringTable.GetString(-54405369), StringTable.GetString(-54300867), True)
                    flags.SetFlag(StringTable.GetString(-54405274), StringTable.GetString(-54300867), True)
                    flags.SetFlag(StringTable.GetString(-54405191), StringTable.GetString(-54384908), True)
                    customerModuleLicensed = True
                Case 74
                    flags.SetFlag(StringTable.GetString(-54405221), StringTable.GetString(-54385316), True)
                Case 73
                    flags.SetFlag(StringTable.GetString(-54405221), StringTable.GetString(-54352623), True)
                Case 99
                    flags.SetFlag(StringTable.GetString(-54405130), StringTable.GetString(-54310881), True)
                Case 109
                    flags.SetFlag(StringTable.GetString(-54405179), StringTable.GetString(-54300867), True)
                Case 110
                    flags.SetFlag(StringTable.GetString(-54405526), StringTable.GetString(-54300867), True)
                Case 114
                    flags.SetFlag(StringTable.GetString(-54405623), StringTable.GetString(-54300763), True)
                    flags.SetFlag(StringTable.GetString(-54405623), StringTable.GetString(-54385020), True)
                Case 125
                    flags.SetFlag(StringTable.GetString(-54405446), StringTable.GetString(-54385316), True)
                    flags.SetFlag(StringTable.GetString(-54405446), StringTable.GetString(-54310881), True)
                Case 23
                    flags.SetFlag(StringTable.GetString(-54405474), StringTable.GetString(-54311163), True)
            End Select
        Next

        ' These three flags are set for every licence, whatever modules it lists.
        flags.SetFlag(StringTable.GetString(-54405586), StringTable.GetString(-54385316), True)
        flags.SetFlag(StringTable.GetString(-54405586), StringTable.GetString(-54352623), True)
        flags.SetFlag(StringTable.GetString(-54405586), StringTable.GetString(-54310881), True)
        ' Persists all accumulated flags in one step after every flag has been set.
        flags.FlushFlags()

        If customerModuleLicensed Then
            If customersLoaded Then
                ' The payload is a JSON object of four string properties: one fixed setting plus
                ' three keys. Each of the three holds the JSON text of an empty list, "[]",
                ' because the filter list is never filled.
                Dim customerSettings As New Dictionary(Of String, String) From {{StringTable.GetString(-54313016), StringTable.GetString(-54437268)}}
                customerFilters = New List(Of String)
                customerSettings.Add(StringTable.GetString(-54313078), JsonConvert.SerializeObject(customerFilters))
                customerSettings.Add(StringTable.GetString(-54312964), JsonConvert.SerializeObject(customerFilters))
                customerSettings.Add(StringTable.GetString(-54313447), JsonConvert.SerializeObject(customerFilters))
                customerPayload = JsonConvert.SerializeObject(customerSettings)
                ' The task is built from a fixed name, the payload text and the module kind, then
                ' dispatched with the same arguments used for the other customer-side tasks in
                ' notifyModules.
                Dim customerTask As New ScheduledTask(StringTable.GetString(-54319052), customerPayload, ModuleNameHelper.ModuleKind.CUSTOMER_PROCESSING)
                customerTask.Dispatch(True, 0)
            End If

            If headersLoaded Then
                ' Built the same way as the customer payload, but with a different first setting
                ' and a different task name.
                Dim headerSettings As New Dictionary(Of String, String) From {{StringTable.GetString(-54312978), StringTable.GetString(-54302385)}}
                headerFilters = New List(Of String)
                headerSettings.Add(StringTable.GetString(-54313078), JsonConvert.SerializeObject(headerFilters))
                headerSettings.Add(StringTable.GetString(-54312964), JsonConvert.SerializeObject(headerFilters))
                headerSettings.Add(StringTable.GetString(-54313447), JsonConvert.SerializeObject(headerFilters))
                headerPayload = JsonConvert.SerializeObject(headerSettings)
                Dim headerTask As New ScheduledTask(StringTable.GetString(-54318633), headerPayload, ModuleNameHelper.ModuleKind.CUSTOMER_PROCESSING)
                headerTask.Dispatch(True, 0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' For each configured file, compares the stored timestamp with the file's current last-write
    ''' time. When they differ in either direction, it queues a refresh of that file's table.
    ''' </summary>
    Private Sub checkForChangedFiles(dataCacheFilesConfig As List(Of CacheFileSettings), config As FilterOptions)
        Dim cacheFile As CacheFileSettings
        Dim folder As String
        Dim fileData As SageDataCacheFileData
        Dim fileType As SageDataCacheFileType
        Dim lastWrite As Date

        For Each cacheFile In dataCacheFilesConfig
            folder = Nothing
            fileType = cacheFile.fileType
            ' File types other than the two handled leave folder as Nothing. VB string
            ' concatenation treats Nothing as empty, so the data path is then used on its own.
            Select Case fileType
                Case SageDataCacheFileType.ACCOUNTS
                    folder = config.accountsFolder
                Case SageDataCacheFileType.PAYROLL
                    folder = config.payrollFolder
            End Select

            ' .NET returns a fixed early date for a missing file rather than throwing. A missing
            ' file therefore differs from any stored real timestamp, and its table is queued.
            lastWrite = File.GetLastWriteTime(folder & cacheFile.dataPath)
            ' The record is keyed by table name and folder, matching how processCacheFile stores
            ' it.
            fileData = LoadFileData(folder, cacheFile.tableName)

            ' Logs the path, the stored time and the current time in the same format, so a
            ' mismatch can be read straight from the log.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54049573) & cacheFile.dataPath & StringTable.GetString(-54049589) & fileData.timestamp.ToString(StringTable.GetString(-54050048)) & StringTable.GetString(-54049944) & lastWrite.ToString(StringTable.GetString(-54050048)) & StringTable.GetString(-54318096), 16458, 0, 0)

            ' Example: a stored 10:00:00 against a last write of 10:05:00 queues a refresh, while
            ' equal times queue nothing. doInitialDataLoad stores the last-write time, so a file
            ' loaded during this start matches unless it was written again since.
            If fileData.timestamp <> lastWrite Then
                ContextCleanup.QueueRefresh(cacheFile.tableName)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Processes the configured files that match one pass's load order and pre-load flag. A file is
    ''' skipped when its type is disabled for the company, and types other than the two handled are
    ''' ignored.
    ''' </summary>
    Private Sub loadCacheFiles(ByRef dataCacheFilesConfig As List(Of CacheFileSettings), config As FilterOptions, priorToLoad As Boolean, loadOrder As Integer)
        For Each cacheFile As CacheFileSettings In dataCacheFilesConfig
            If cacheFile.priorToInitialDataLoad = priorToLoad AndAlso cacheFile.loadOrder = loadOrder Then
                Select Case cacheFile.fileType
                    Case SageDataCacheFileType.ACCOUNTS
                        If config.accountsEnabled Then
                            processCacheFile(cacheFile, config.accountsFolder)
                        End If
                    Case SageDataCacheFileType.PAYROLL
                        If config.payrollEnabled Then
                            processCacheFile(cacheFile, config.payrollFolder)
                        End If
                End Select
            End If
        Next
    End Sub

    ''' <summary>
    ''' Watches the file, makes sure its database record exists, requests the initial load if the
    ''' record says it has not happened, and optionally pulls the table into memory.
    ''' </summary>
    Private Function processCacheFile(ByRef cacheFile As CacheFileSettings, folder As String) As Boolean
        Dim loaded As Boolean = False

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54049963) & cacheFile.dataPath & StringTable.GetString(-54356113) & folder & StringTable.GetString(-54301379), 16401, 10, 0)

        ' The watcher is set up before loading, so a write made while the initial load is being
        ' requested still triggers a refresh.
        watchTable(folder & cacheFile.dataPath)

        Dim fileData As SageDataCacheFileData = LoadFileData(folder, cacheFile.tableName)

        ' Creates the record so the saves inside doInitialDataLoad use the update statement. A
        ' RecoverableException from this save is not caught here and ends the whole startup in
        ' Execute's handler.
        If Not fileData.existsInDatabase Then
            SaveFileData(fileData)
        End If

        ' Skipped when the stored record says the initial load already happened. After a restart,
        ' a known file is therefore only watched and, if flagged, refreshed in memory.
        If Not fileData.initialDataLoadDone Then
            Try
                doInitialDataLoad(cacheFile, fileData, folder)
                loaded = True
                cacheFile.loadCompleted = True
            Catch ex As RecoverableException
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.WARNING, StringTable.GetString(-54049877) & ex.Message, 0, 0, 0)
            End Try
        End If

        ' Only files marked for loading before the initial data load are pulled into memory here.
        ' A failure leaves the in-memory list unloaded and queues a refresh of the table instead.
        If cacheFile.keepInMemory And cacheFile.priorToInitialDataLoad Then
            Try
                refreshInMemoryData(cacheFile)
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.WARNING, StringTable.GetString(-54359293) & cacheFile.tableName & StringTable.GetString(-54049814) & ex.ToString(), 16456, 0, 0)
                ContextCleanup.QueueRefresh(cacheFile.tableName)
            End Try
        End If

        ' True only when doInitialDataLoad finished without a RecoverableException.
        Return loaded
    End Function

    ''' <summary>
    ''' Marks the record running, queues a refresh request covering the whole file, then marks it
    ''' not running and done. The record counts as done as soon as QueueRefresh returns, with its
    ''' timestamp set to the file's last-write time at this moment.
    ''' </summary>
    Private Shared Sub doInitialDataLoad(cacheFile As CacheFileSettings, fileData As SageDataCacheFileData, folder As String)
        fileData.timestamp = File.GetLastWriteTime(folder & cacheFile.dataPath)
        fileData.updateRunning = True
        ' Setting the requested timestamp to the same value records that a refresh up to this
        ' write time has been asked for.
        fileData.mostRecentRefreshRequestedTimestamp = fileData.timestamp
        ' Saved before queuing so the running flag is stored while the request is made. A save
        ' failure throws RecoverableException, and nothing is queued.
        SaveFileData(fileData)

        Dim request As New DataCacheRequest
        request.CacheKey2 = cacheFile.dataPath
        request.Source2 = folder
        request.Entries2 = New List(Of CacheFileSettings) From {cacheFile}
        ' Start and expiry are both the file's last-write time.
        request.StartedAt2 = fileData.timestamp
        request.ExpiresAt2 = fileData.timestamp
        ContextCleanup.QueueRefresh(request, False)

        fileData.updateRunning = False
        fileData.initialDataLoadDone = True
        ' If this second save fails, the request has already been queued, but the record still
        ' reads as running and not done.
        SaveFileData(fileData)
    End Sub

    ''' <summary>
    ''' Loads one table's rows from the typed data cache into that table's static in-memory holder.
    ''' Each case skips the fetch when the holder already reports loaded, so repeated calls cost
    ''' only the check. A FatalException from the fetch or the setter is swallowed and the holder
    ''' stays unloaded. A table name with no case is only logged.
    ''' </summary>
    Private Shared Sub refreshInMemoryData(cacheFile As CacheFileSettings)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54050259) & cacheFile.tableName & StringTable.GetString(-54050285), 16436, 10, 0)

        Dim tableName As String = cacheFile.tableName

        Select Case tableName
            ' The same pattern repeats in every case below: check whether it is loaded, fetch the
            ' list under the same table name used in the Case, and pass it to the holder's setter.
            Case StringTable.GetString(-54276960)
                If ChartOfAccountsFunctions.ChartData.isChartListLoaded() Then
                    Exit Select
                End If

                Try
                    ChartOfAccountsFunctions.ChartData.setCharts(SageDataCache(Of List(Of ChartOfAccountsFunctions.ChartData)).Fetch(StringTable.GetString(-54276960)))
                Catch ex As FatalException

                End Try

            Case StringTable.GetString(-54351921)
                If CategoryFunctions.Category.areCategoriesLoaded() Then
                    Exit Select
                End If

                Try
                    CategoryFunctions.Category.setCategories(SageDataCache(Of List(Of CategoryFunctions.Category)).Fetch(StringTable.GetString(-54351921)))
                Catch ex As FatalException

                End Try

            Case StringTable.GetString(-54300881)
                If SupplierFunctions.SupplierCode.isSupplierListLoaded() Then
                    Exit Select
                End If

                Try
                    ' Some setters take extra Boolean arguments. Their meaning is defined by each
                    ' holder and differs from table to table.
                    SupplierFunctions.SupplierCode.setSupplierCodes(SageDataCache(Of List(Of SupplierFunctions.SupplierCode)).Fetch(StringTable.GetString(-54300881)), True)
                Catch ex As FatalException

                End Try

            Case StringTable.GetString(-54300867)
                If CustomerFunctions.Customer.isCustomerListLoaded() Then
                    Exit Select
                End If

                Try
                    CustomerFunctions.Customer.setCustomers(SageDataCache(Of List(Of CustomerFunctions.Customer)).Fetch(StringTable.GetString(-54300867)), True, True)
                Catch ex As FatalException

                End Try

            Case StringTable.GetString(-54300910)
                If NominalFunctions.NominalCode.isNominalListLoaded() Then
                    Exit Select
                End If

                Try
                    NominalFunctions.NominalCode.setNominalCodes(SageDataCache(Of List(Of NominalFunctions.NominalCode)).Fetch(StringTable.GetString(-54300910)))
                Catch ex As FatalException

                End Try

            Case StringTable.GetString(-54300823)
                If DepartmentFunctions.DepartmentCode.isDepartmentListLoaded() Then
                    Exit Select
                End If

                Try
                    DepartmentFunctions.DepartmentCode.setDepartmentCodes(SageDataCache(Of List(Of DepartmentFunctions.DepartmentCode)).Fetch(StringTable.GetString(-54300823)))
                Catch ex As FatalException

                End Try

            Case StringTable.GetString(-54300763)
                If ProjectFunctions.Project.isProjectListLoaded() Then
                    Exit Select
                End If

                Try
                    ProjectFunctions.Project.setProjects(SageDataCache(Of List(Of ProjectFunctions.Project)).Fetch(StringTable.GetString(-54300763)))
                Catch ex As FatalException

                End Try

            Case StringTable.GetString(-54352354)
                If CostCodeFunctions.CostCode.isCostCodeListLoaded() Then
                    Exit Select
                End If

                Try
                    CostCodeFunctions.CostCode.setCostCodes(SageDataCache(Of List(Of CostCodeFunctions.CostCode)).Fetch(StringTable.GetString(-54352354)))
                Catch ex As FatalException

                End Try

            Case StringTable.GetString(-54300749)
                If ProductFunctions.ProductCode.isProductListLoaded() Then
                    Exit Select
                End If

                Try
                    ProductFunctions.ProductCode.setProductCodes(SageDataCache(Of List(Of ProductFunctions.ProductCode)).Fetch(StringTable.GetString(-54300749)), True)
                Catch ex As FatalException

                End Try

            Case StringTable.GetString(-54338538)
                If TaxFunctions.TaxCode.isTaxCodeListLoaded() Then
                    Exit Select
                End If

                Try
                    TaxFunctions.TaxCode.setTaxCodes(SageDataCache(Of List(Of TaxFunctions.TaxCode)).Fetch(StringTable.GetString(-54338538)))
                Catch ex As FatalException

                End Try

            Case StringTable.GetString(-54352324)
                If TaxFunctions.ControlData.isControlDataLoaded() Then
                    Exit Select
                End If

                Try
                    ' Control data keeps only the first row. An empty list makes First throw
                    ' InvalidOperationException, which is swallowed, so nothing is set.
                    TaxFunctions.ControlData.setControlData(SageDataCache(Of List(Of TaxFunctions.ControlData)).Fetch(StringTable.GetString(-54352324)).First())
                Catch ex As FatalException

                Catch ex As InvalidOperationException

                End Try

            Case StringTable.GetString(-54300836)
                If CharityFundFunctions.CharityFund.isCharityFundListLoaded() Then
                    Exit Select
                End If

                Try
                    CharityFundFunctions.CharityFund.setCharityFunds(SageDataCache(Of List(Of CharityFundFunctions.CharityFund)).Fetch(StringTable.GetString(-54300836)))
                Catch ex As FatalException

                End Try

            Case StringTable.GetString(-54338476)
                If SetupDataFunctions.SetupData.isSetupDataLoaded() Then
                    Exit Select
                End If

                Try
                    ' Takes only the first row like control data, but also swallows every other
                    ' exception. This case and the payroll case below are the two names in
                    ' cachedTables.
                    SetupDataFunctions.SetupData.setSetupData(SageDataCache(Of List(Of SetupDataFunctions.SetupData)).Fetch(StringTable.GetString(-54338476)).First())
                Catch ex As FatalException

                Catch ex As InvalidOperationException

                Catch ex As Exception

                End Try

            Case StringTable.GetString(-54384908)
                If HeaderData.isHeaderListLoaded() Then
                    Exit Select
                End If

                Try
                    HeaderData.setHeaderData(SageDataCache(Of List(Of HeaderData)).Fetch(StringTable.GetString(-54384908)))
                Catch ex As FatalException

                End Try

            Case StringTable.GetString(-54385020)
                If SplitData.isSplitListLoaded() Then
                    Exit Select
                End If

                Try
                    SplitData.setSplitData(SageDataCache(Of List(Of SplitData)).Fetch(StringTable.GetString(-54385020)))
                Catch ex As FatalException

                End Try

            Case StringTable.GetString(-54388754)
                If ProductFunctions.StockCategory.isStockCategoryListLoaded() Then
                    Exit Select
                End If

                Try
                    ProductFunctions.StockCategory.setStockCategories(SageDataCache(Of List(Of ProductFunctions.StockCategory)).Fetch(StringTable.GetString(-54388754)))
                Catch ex As FatalException

                End Try

            Case StringTable.GetString(-54300850)
                If CurrencyFunctions.Currency.isCurrencyDataLoaded() Then
                    Exit Select
                End If

                Try
                    CurrencyFunctions.Currency.setCurrencies(SageDataCache(Of List(Of CurrencyFunctions.Currency)).Fetch(StringTable.GetString(-54300850)))
                Catch ex As FatalException

                End Try

            Case StringTable.GetString(-54352312)
                If PriceList.arePriceListsLoaded() Then
                    Exit Select
                End If

                Try
                    PriceList.setPriceLists(SageDataCache(Of List(Of PriceList)).Fetch(StringTable.GetString(-54352312)))
                Catch ex As FatalException

                End Try

            Case StringTable.GetString(-54352194)
                If Price.arePricesLoaded() Then
                    Exit Select
                End If

                Try
                    Price.setPrices(SageDataCache(Of List(Of Price)).Fetch(StringTable.GetString(-54352194)), True)
                Catch ex As FatalException

                End Try

            Case StringTable.GetString(-54338325)
                ' The three address tables share one holder. They are told apart by the address
                ' type passed to both the loaded check and the setter, so loading one type does
                ' not mark the others loaded.
                If AddressFunctions.SageAddress.isAddressListLoaded(AddressFunctions.SageAddressTypes.COMPANY) Then
                    Exit Select
                End If

                Try
                    AddressFunctions.SageAddress.setAddresses(AddressFunctions.SageAddressTypes.COMPANY, SageDataCache(Of List(Of AddressFunctions.SageAddress)).Fetch(StringTable.GetString(-54338325)), True)
                Catch ex As FatalException

                End Try

            Case StringTable.GetString(-54352583)
                If AddressFunctions.SageAddress.isAddressListLoaded(AddressFunctions.SageAddressTypes.CUSTOMER) Then
                    Exit Select
                End If

                Try
                    AddressFunctions.SageAddress.setAddresses(AddressFunctions.SageAddressTypes.CUSTOMER, SageDataCache(Of List(Of AddressFunctions.SageAddress)).Fetch(StringTable.GetString(-54352583)), True)
                Catch ex As FatalException

                End Try

            Case StringTable.GetString(-54352166)
                If AddressFunctions.SageAddress.isAddressListLoaded(AddressFunctions.SageAddressTypes.SUPPLIER) Then
                    Exit Select
                End If

                Try
                    AddressFunctions.SageAddress.setAddresses(AddressFunctions.SageAddressTypes.SUPPLIER, SageDataCache(Of List(Of AddressFunctions.SageAddress)).Fetch(StringTable.GetString(-54352166)), True)
                Catch ex As FatalException

                End Try

            Case StringTable.GetString(-54352369)
                If FinancialBudgetFunctions.FinancialBudget.isFinancialBudgetListLoaded() Then
                    Exit Select
                End If

                Try
                    FinancialBudgetFunctions.FinancialBudget.setFinancialBudgets(SageDataCache(Of List(Of FinancialBudgetFunctions.FinancialBudget)).Fetch(StringTable.GetString(-54352369)))
                Catch ex As FatalException

                End Try

            Case StringTable.GetString(-54352294)
                If SagePayrollControl.isSagePayrollDataLoaded() Then
                    Exit Select
                End If

                Try
                    ' Same first-row handling as the setup data case, with every exception
                    ' swallowed.
                    SagePayrollControl.setSagePayrollData(SageDataCache(Of List(Of SagePayrollData)).Fetch(StringTable.GetString(-54352294)).First())
                Catch ex As FatalException

                Catch ex As InvalidOperationException

                Catch ex As Exception

                End Try

            Case StringTable.GetString(-54385316)
                If SalesInvoiceFunctions.Invoice.isInvoiceListLoaded Then
                    Exit Select
                End If

                Try
                    SalesInvoiceFunctions.Invoice.setInvoices(SageDataCache(Of List(Of SalesInvoiceFunctions.Invoice)).Fetch(StringTable.GetString(-54385316)))
                Catch ex As FatalException

                End Try

            Case StringTable.GetString(-54385183)
                ' Invoice line items and sales order line items share one holder, keyed by
                ' document type.
                If LineItemFunctions.LineItem.isLineItemListLoaded(LedgerDocumentFunctions.SageDocumentType.INVOICE) Then
                    Exit Select
                End If

                Try
                    LineItemFunctions.LineItem.setLineItems(LedgerDocumentFunctions.SageDocumentType.INVOICE, SageDataCache(Of List(Of LineItemFunctions.LineItem)).Fetch(StringTable.GetString(-54385183)))
                Catch ex As FatalException

                End Try

            Case StringTable.GetString(-54352623)
                If SalesOrderFunctions.SalesOrder.isSalesOrderDataLoaded Then
                    Exit Select
                End If

                Try
                    SalesOrderFunctions.SalesOrder.setSalesOrders(SageDataCache(Of List(Of SalesOrderFunctions.SalesOrder)).Fetch(StringTable.GetString(-54352623)), True)
                Catch ex As FatalException

                End Try

            Case StringTable.GetString(-54352605)
                If LineItemFunctions.LineItem.isLineItemListLoaded(LedgerDocumentFunctions.SageDocumentType.SALES_ORDER) Then
                    Exit Select
                End If

                Try
                    LineItemFunctions.LineItem.setLineItems(LedgerDocumentFunctions.SageDocumentType.SALES_ORDER, SageDataCache(Of List(Of LineItemFunctions.LineItem)).Fetch(StringTable.GetString(-54352605)))
                Catch ex As FatalException

                End Try

            Case StringTable.GetString(-54327103)
                If BankFunctions.BankCode.isDataLoaded() Then
                    Exit Select
                End If

                Try
                    BankFunctions.BankCode.setBankCodes(SageDataCache(Of List(Of BankFunctions.BankCode)).Fetch(StringTable.GetString(-54327103)))
                Catch ex As FatalException

                End Try

            Case StringTable.GetString(-54352224)
                If ProjectStatus.isProjectStatusListLoaded() Then
                    Exit Select
                End If

                Try
                    ProjectStatus.setProjectStatuses(SageDataCache(Of List(Of ProjectStatus)).Fetch(StringTable.GetString(-54352224)))
                Catch ex As FatalException

                End Try

            Case StringTable.GetString(-54352267)
                If GoodsNoteFunctions.GoodsReceivedNote.isGoodsNoteListLoaded() Then
                    Exit Select
                End If

                Try
                    GoodsNoteFunctions.GoodsReceivedNote.setGoodsNotes(SageDataCache(Of List(Of GoodsNoteFunctions.GoodsReceivedNote)).Fetch(StringTable.GetString(-54352267)))
                Catch ex As FatalException

                End Try

            Case StringTable.GetString(-54352639)
                If StockUpdateFunctions.StockTransaction.isStockTransactionListLoaded() Then
                    Exit Select
                End If

                Try
                    StockUpdateFunctions.StockTransaction.setStockTransaction(SageDataCache(Of List(Of StockUpdateFunctions.StockTransaction)).Fetch(StringTable.GetString(-54352639)))
                Catch ex As FatalException

                End Try

        End Select

        ' Logged even when the table matched no case, or when its load was skipped or failed.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54050186) & cacheFile.tableName & StringTable.GetString(-54050285), 16437, 10, 0)
    End Sub

    ''' <summary>
    ''' Entry point for change notifications that carry a table name. It only queues the refresh.
    ''' </summary>
    Friend Shared Sub HandleFileChanged(tableName As String)
        ContextCleanup.QueueRefresh(tableName)
    End Sub

    ''' <summary>
    ''' Registers the tables a module kind depends on, each with processBy 1. SYSTEM and any kind
    ''' not listed register nothing. A table shared by several kinds is registered again each time
    ''' one of those kinds is loaded.
    ''' </summary>
    Friend Shared Sub LoadProcessTables(processKind As ModuleNameHelper.ModuleKind)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54050230) & processKind.ToString(), 16429, 10, 0)

        Select Case processKind
            Case ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING
                RegisterTable(StringTable.GetString(-54351921), 1)
                RegisterTable(StringTable.GetString(-54300836), 1)
                RegisterTable(StringTable.GetString(-54338325), 1)
                RegisterTable(StringTable.GetString(-54338538), 1)
                RegisterTable(StringTable.GetString(-54352324), 1)
                RegisterTable(StringTable.GetString(-54352354), 1)
                RegisterTable(StringTable.GetString(-54300850), 1)
                RegisterTable(StringTable.GetString(-54300823), 1)
                RegisterTable(StringTable.GetString(-54352369), 1)
                RegisterTable(StringTable.GetString(-54352267), 1)
                RegisterTable(StringTable.GetString(-54384908), 1)
                RegisterTable(StringTable.GetString(-54300910), 1)
                RegisterTable(StringTable.GetString(-54311163), 1)
                RegisterTable(StringTable.GetString(-54310881), 1)
                RegisterTable(StringTable.GetString(-54352312), 1)
                RegisterTable(StringTable.GetString(-54352194), 1)
                RegisterTable(StringTable.GetString(-54300763), 1)
                RegisterTable(StringTable.GetString(-54352224), 1)
                RegisterTable(StringTable.GetString(-54352236), 1)
                RegisterTable(StringTable.GetString(-54352141), 1)
                RegisterTable(StringTable.GetString(-54352166), 1)
                RegisterTable(StringTable.GetString(-54300881), 1)
                RegisterTable(StringTable.GetString(-54352583), 1)
                RegisterTable(StringTable.GetString(-54300867), 1)
                RegisterTable(StringTable.GetString(-54338476), 1)
                RegisterTable(StringTable.GetString(-54385020), 1)
                RegisterTable(StringTable.GetString(-54388754), 1)
                RegisterTable(StringTable.GetString(-54300749), 1)
                RegisterTable(StringTable.GetString(-54352639), 1)

            Case ModuleNameHelper.ModuleKind.CUSTOMER_PROCESSING
                RegisterTable(StringTable.GetString(-54276960), 1)
                RegisterTable(StringTable.GetString(-54338325), 1)
                RegisterTable(StringTable.GetString(-54338538), 1)
                RegisterTable(StringTable.GetString(-54352324), 1)
                RegisterTable(StringTable.GetString(-54352354), 1)
                RegisterTable(StringTable.GetString(-54300850), 1)
                RegisterTable(StringTable.GetString(-54352267), 1)
                RegisterTable(StringTable.GetString(-54384908), 1)
                RegisterTable(StringTable.GetString(-54385183), 1)
                RegisterTable(StringTable.GetString(-54385316), 1)
                RegisterTable(StringTable.GetString(-54300910), 1)
                RegisterTable(StringTable.GetString(-54300763), 1)
                RegisterTable(StringTable.GetString(-54352224), 1)
                RegisterTable(StringTable.GetString(-54352166), 1)
                RegisterTable(StringTable.GetString(-54352583), 1)
                RegisterTable(StringTable.GetString(-54300867), 1)
                RegisterTable(StringTable.GetString(-54338476), 1)
                RegisterTable(StringTable.GetString(-54352605), 1)
                RegisterTable(StringTable.GetString(-54352623), 1)
                RegisterTable(StringTable.GetString(-54385020), 1)
                RegisterTable(StringTable.GetString(-54388754), 1)
                RegisterTable(StringTable.GetString(-54300749), 1)

            Case ModuleNameHelper.ModuleKind.CRM_ACCOUNTS_PRODUCTS_INTEGRATION
                RegisterTable(StringTable.GetString(-54388754), 1)
                RegisterTable(StringTable.GetString(-54300749), 1)

            Case ModuleNameHelper.ModuleKind.PROJECT_COSTING
                RegisterTable(StringTable.GetString(-54300836), 1)
                RegisterTable(StringTable.GetString(-54338325), 1)
                RegisterTable(StringTable.GetString(-54338538), 1)
                RegisterTable(StringTable.GetString(-54352324), 1)
                RegisterTable(StringTable.GetString(-54352354), 1)
                RegisterTable(StringTable.GetString(-54300850), 1)
                RegisterTable(StringTable.GetString(-54300823), 1)
                RegisterTable(StringTable.GetString(-54300910), 1)
                RegisterTable(StringTable.GetString(-54352312), 1)
                RegisterTable(StringTable.GetString(-54352194), 1)
                RegisterTable(StringTable.GetString(-54300763), 1)
                RegisterTable(StringTable.GetString(-54352224), 1)
                RegisterTable(StringTable.GetString(-54352166), 1)
                RegisterTable(StringTable.GetString(-54300881), 1)
                RegisterTable(StringTable.GetString(-54352583), 1)
                RegisterTable(StringTable.GetString(-54300867), 1)
                RegisterTable(StringTable.GetString(-54338476), 1)
                RegisterTable(StringTable.GetString(-54300749), 1)

            ' Bulk invoicing depends on only two tables.
            Case ModuleNameHelper.ModuleKind.BULK_INVOICING
                RegisterTable(StringTable.GetString(-54300867), 1)
                RegisterTable(StringTable.GetString(-54300749), 1)

            Case ModuleNameHelper.ModuleKind.PI_INTEGRATION
                RegisterTable(StringTable.GetString(-54327103), 1)
                RegisterTable(StringTable.GetString(-54351921), 1)
                RegisterTable(StringTable.GetString(-54300836), 1)
                RegisterTable(StringTable.GetString(-54276960), 1)
                RegisterTable(StringTable.GetString(-54338325), 1)
                RegisterTable(StringTable.GetString(-54338538), 1)
                RegisterTable(StringTable.GetString(-54352324), 1)
                RegisterTable(StringTable.GetString(-54352354), 1)
                RegisterTable(StringTable.GetString(-54296107), 1)
                RegisterTable(StringTable.GetString(-54300850), 1)
                RegisterTable(StringTable.GetString(-54300823), 1)
                RegisterTable(StringTable.GetString(-54352369), 1)
                RegisterTable(StringTable.GetString(-54352267), 1)
                RegisterTable(StringTable.GetString(-54384908), 1)
                RegisterTable(StringTable.GetString(-54385183), 1)
                RegisterTable(StringTable.GetString(-54385316), 1)
                RegisterTable(StringTable.GetString(-54300910), 1)
                RegisterTable(StringTable.GetString(-54311163), 1)
                RegisterTable(StringTable.GetString(-54310881), 1)
                RegisterTable(StringTable.GetString(-54352312), 1)
                RegisterTable(StringTable.GetString(-54352194), 1)
                RegisterTable(StringTable.GetString(-54300763), 1)
                RegisterTable(StringTable.GetString(-54352224), 1)
                RegisterTable(StringTable.GetString(-54352166), 1)
                RegisterTable(StringTable.GetString(-54300881), 1)
                RegisterTable(StringTable.GetString(-54352583), 1)
                RegisterTable(StringTable.GetString(-54300867), 1)
                RegisterTable(StringTable.GetString(-54338476), 1)
                RegisterTable(StringTable.GetString(-54352605), 1)
                RegisterTable(StringTable.GetString(-54352623), 1)
                RegisterTable(StringTable.GetString(-54385020), 1)
                RegisterTable(StringTable.GetString(-54388754), 1)
                RegisterTable(StringTable.GetString(-54300749), 1)
                RegisterTable(StringTable.GetString(-54352639), 1)

            Case ModuleNameHelper.ModuleKind.DRALANIX_INTEGRATION
                RegisterTable(StringTable.GetString(-54352267), 1)
                RegisterTable(StringTable.GetString(-54311163), 1)
                RegisterTable(StringTable.GetString(-54310881), 1)
                RegisterTable(StringTable.GetString(-54300881), 1)
                RegisterTable(StringTable.GetString(-54300749), 1)

            Case ModuleNameHelper.ModuleKind.DB_SYNC_SALES_LEDGER
                RegisterTable(StringTable.GetString(-54338538), 1)
                RegisterTable(StringTable.GetString(-54296107), 1)
                RegisterTable(StringTable.GetString(-54385316), 1)
                RegisterTable(StringTable.GetString(-54385183), 1)
                RegisterTable(StringTable.GetString(-54352583), 1)
                RegisterTable(StringTable.GetString(-54300867), 1)
                RegisterTable(StringTable.GetString(-54352623), 1)
                RegisterTable(StringTable.GetString(-54352605), 1)

            Case ModuleNameHelper.ModuleKind.BULLHORN_INTEGRATION
                RegisterTable(StringTable.GetString(-54300867), 1)

            Case ModuleNameHelper.ModuleKind.CREDIT_LIMIT_BREACH_NOTIFICATIONS
                RegisterTable(StringTable.GetString(-54300867), 1)

            Case ModuleNameHelper.ModuleKind.TRANSACTION_IMPORTER
                RegisterTable(StringTable.GetString(-54300836), 1)
                RegisterTable(StringTable.GetString(-54338538), 1)
                RegisterTable(StringTable.GetString(-54352324), 1)
                RegisterTable(StringTable.GetString(-54352354), 1)
                RegisterTable(StringTable.GetString(-54300850), 1)
                RegisterTable(StringTable.GetString(-54300823), 1)
                RegisterTable(StringTable.GetString(-54384908), 1)
                RegisterTable(StringTable.GetString(-54300910), 1)
                RegisterTable(StringTable.GetString(-54300763), 1)
                RegisterTable(StringTable.GetString(-54352224), 1)
                RegisterTable(StringTable.GetString(-54300881), 1)
                RegisterTable(StringTable.GetString(-54300867), 1)
                RegisterTable(StringTable.GetString(-54338476), 1)
                RegisterTable(StringTable.GetString(-54385020), 1)

            Case ModuleNameHelper.ModuleKind.WELLATIA_DAYBOOK_IMPORTER
                RegisterTable(StringTable.GetString(-54385316), 1)
                RegisterTable(StringTable.GetString(-54310881), 1)
                RegisterTable(StringTable.GetString(-54300881), 1)
                RegisterTable(StringTable.GetString(-54300867), 1)
                RegisterTable(StringTable.GetString(-54300749), 1)

            Case ModuleNameHelper.ModuleKind.BOM_STOCK_QUANTITY_ADJUSTER
                RegisterTable(StringTable.GetString(-54300749), 1)

            ' SYSTEM is handled explicitly but registers no tables.
            Case ModuleNameHelper.ModuleKind.SYSTEM

        End Select
    End Sub

    ''' <summary>
    ''' Starts at most one watcher per file path, raising a refresh on each write. Errors from bad
    ''' paths are logged, and the file is then left unwatched.
    ''' </summary>
    Private Sub watchTable(ByVal filePath As String)
        Dim folderPath As String = Nothing
        Dim fileName As String = Nothing

        Try
            folderPath = Path.GetDirectoryName(filePath)
            fileName = Path.GetFileName(filePath)

            ' A missing file gets no watcher and is not retried, so later writes to it go
            ' unnoticed until the next start. The caller still goes on to load it.
            If Not File.Exists(filePath) Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.WARNING, StringTable.GetString(-54050145) & fileName & StringTable.GetString(-54050087) & folderPath & StringTable.GetString(-54050094), 16457, 0, 0)
                Return
            End If

            ' Keyed by the full path, so a file listed under several tables gets a single watcher.
            If fileWatchers.ContainsKey(filePath) Then
                Return
            End If

            Dim watcher As New FileSystemWatcher(folderPath, fileName)
            ' Only last-write changes raise events. Renames, deletions and attribute changes do
            ' not.
            watcher.NotifyFilter = NotifyFilters.LastWrite

            ' Each Changed event calls QueueRefresh. A single save can raise several Changed
            ' events, so one write may queue the table more than once.
            AddHandler watcher.Changed, AddressOf ContextCleanup.QueueRefresh
            watcher.EnableRaisingEvents = True
            fileWatchers.Add(filePath, watcher)

        Catch ex As ArgumentException
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54050442) & fileName & StringTable.GetString(-54050087) & folderPath & StringTable.GetString(-54311731) & ex.Message, 16015, 10, 0)

        End Try
    End Sub

    ''' <summary>
    ''' Disables events before disposing each watcher so no handler runs during teardown. Clearing
    ''' the dictionary lets watchTable add them again later.
    ''' </summary>
    Private Sub stopWatchingTables()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54312029), 16404, 10, 0)

        For Each watcher In fileWatchers.Values
            watcher.EnableRaisingEvents = False
            watcher.Dispose()
        Next

        fileWatchers.Clear()
    End Sub

    ''' <summary>
    ''' Runs one fixed statement with no parameters, before the connection is opened and the
    ''' configuration is read.
    ''' </summary>
    Private Sub removeOldTables()
        Globals.Database.ExecuteBatch(StringTable.GetString(-54050476), Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54050411), 16424, 10, 0)
    End Sub

    ''' <summary>
    ''' Reads every cache-file configuration row, in the order the query returns them. The VB
    ''' conversions throw on a null column, and that exception propagates out of
    ''' refreshLocalCacheFiles to Execute's general handler.
    ''' </summary>
    Private Function getDataCacheConfigFromDB() As List(Of CacheFileSettings)
        Dim cacheFileData As CacheFileSettings
        Dim row As DataRow
        Dim cacheConfig As New List(Of CacheFileSettings)
        Dim results As DataTable = Globals.Database.ExecuteQuery(StringTable.GetString(-54050341), Nothing, 0)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54305726) & CStr(results.Rows.Count) & StringTable.GetString(-54050718), 1101, 10, 0)

        For Each row In results.Rows
            cacheFileData = New CacheFileSettings
            cacheFileData.tableName = CStr(row(StringTable.GetString(-54358764)))
            cacheFileData.dataPath = CStr(row(StringTable.GetString(-54050750)))
            cacheFileData.fileType = CType(CInt(row(StringTable.GetString(-54050625))), SageDataCacheFileType)
            cacheFileData.priorToInitialDataLoad = CBool(row(StringTable.GetString(-54347645)))
            cacheFileData.keepInMemory = CBool(row(StringTable.GetString(-54050644)))
            cacheFileData.loadOrder = CInt(row(StringTable.GetString(-54348567)))
            cacheConfig.Add(cacheFileData)
        Next

        Return cacheConfig
    End Function

    ''' <summary>
    ''' Returns Nothing unless the lookup matches exactly one row, so zero matches and duplicate
    ''' matches look the same to the caller. loadCompleted is left unset.
    ''' </summary>
    Friend Shared Function FindDataFile(ByVal key As String) As CacheFileSettings
        Dim cacheFileData As CacheFileSettings = Nothing
        Dim row As DataRow
        Dim results As DataTable
        Dim sqlText As String = StringTable.GetString(-54050659)
        Dim parameters As New List(Of Object) From {key}

        results = Globals.Database.ExecuteQuery(sqlText, parameters, 0)

        If results.Rows.Count = 1 Then
            row = results.Rows(0)
            cacheFileData = New CacheFileSettings
            cacheFileData.tableName = CStr(row(StringTable.GetString(-54358764)))
            cacheFileData.dataPath = CStr(row(StringTable.GetString(-54050750)))
            cacheFileData.fileType = CType(CInt(row(StringTable.GetString(-54050625))), SageDataCacheFileType)
            cacheFileData.priorToInitialDataLoad = CBool(row(StringTable.GetString(-54347645)))
            cacheFileData.keepInMemory = CBool(row(StringTable.GetString(-54050644)))
            cacheFileData.loadOrder = CInt(row(StringTable.GetString(-54348567)))
        End If

        Return cacheFileData
    End Function

    ''' <summary>
    ''' Returns False and logs an error unless exactly one row matches, so a missing key reads as
    ''' False.
    ''' </summary>
    Friend Shared Function GetBooleanFlag(ByVal key As String) As Boolean
        Dim result As Boolean = False
        Dim sqlText As String = StringTable.GetString(-54042858)
        Dim parameters As New List(Of Object) From {key}

        Dim results As DataTable = Globals.Database.ExecuteQuery(sqlText, parameters, 0)

        If results.Rows.Count <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54042802) & key & StringTable.GetString(-54301379), 16431, 10, 0)
        Else
            result = CBool(results.Rows(0)(StringTable.GetString(-54050644)))
        End If

        Return result
    End Function

    ''' <summary>
    ''' Reads the JSON list stored under key. Zero or several rows log an error and return an empty
    ''' list, and unparseable text also returns an empty list. The JSON text null deserializes to
    ''' Nothing, so callers must be ready for Nothing.
    ''' </summary>
    Private Shared Function getListFromDatabase(ByVal key As String, ByVal logContext As Integer) As List(Of String)
        Dim listEntries As List(Of String) = New List(Of String)
        Dim sqlText As String = StringTable.GetString(-54042734)
        Dim parameters As New List(Of Object) From {key}

        Dim results As DataTable = Globals.Database.ExecuteQuery(sqlText, parameters, 0)

        If results.Rows.Count <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54042802) & key & StringTable.GetString(-54301379), 16432, 10, logContext)
        Else
            Try
                listEntries = JsonConvert.DeserializeObject(Of List(Of String))(CStr(results.Rows(0)(StringTable.GetString(-54042687))), JsonSettings.DefaultOptions)

            Catch ex As Exception
                listEntries = New List(Of String)
            End Try
        End If

        Return listEntries
    End Function

    ''' <summary>
    ''' Reads, changes and writes back the whole stored list. Example: a stored ["A"] with entry "B"
    ''' and include True becomes ["A","B"]. Include True for "A" leaves the list unchanged, and
    ''' include False removes "A". The log line is written whether or not the list changed.
    ''' </summary>
    Friend Shared Sub SetListMembership(ByVal entry As String, ByVal key As String, ByVal include As Boolean, ByVal logContext As Integer)
        Dim listEntries As List(Of String) = getListFromDatabase(key, logContext)
        If listEntries Is Nothing Then
            listEntries = New List(Of String)
        End If

        If include Then
            If Not listEntries.Contains(entry) Then
                listEntries.Add(entry)
            End If
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54315120) & entry & StringTable.GetString(-54043083) & key & StringTable.GetString(-54301379), 16433, 10, logContext)
        Else
            If listEntries.Contains(entry) Then
                listEntries.Remove(entry)
            End If
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54315120) & entry & StringTable.GetString(-54043113) & key & StringTable.GetString(-54301379), 16434, 10, logContext)
        End If

        Dim sqlText As String = StringTable.GetString(-54043027)
        Dim listText As String = JsonConvert.SerializeObject(listEntries, JsonSettings.DefaultOptions)
        ' The parameter order is list text then key, which must match the placeholders in the
        ' update statement.
        Dim parameters As New List(Of Object) From {listText, key}

        Globals.Database.ExecuteBatch(sqlText, parameters, 0, False)
    End Sub

    ''' <summary>
    ''' A missing row, an unparseable value and a stored null all read as not contained.
    ''' </summary>
    Friend Shared Function ListContains(ByVal entry As String, ByVal key As String, ByVal logContext As Integer) As Boolean
        Dim result As Boolean
        Dim listEntries As List(Of String) = getListFromDatabase(key, logContext)

        If listEntries Is Nothing Then
            result = False
        Else
            result = listEntries.Contains(entry)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Appends the command to a fixed prefix and runs it as one batch with no parameters.
    ''' </summary>
    Friend Shared Sub RunServiceCommand(ByVal command As String)
        Dim sqlText As String = StringTable.GetString(-54268351) & command
        Globals.Database.ExecuteBatch(sqlText, Nothing, 0, False)
    End Sub

    ''' <summary>
    ''' True whenever the returned scalar differs from one fixed string, so any other value counts
    ''' as a positive result.
    ''' </summary>
    Friend Shared Function CheckCommandResult(ByVal command As String) As Boolean
        Dim sqlText As String = StringTable.GetString(-54349428) & command
        Return Globals.Database.ExecuteScalarString(sqlText, 0, True) <> StringTable.GetString(-54385856)
    End Function

    ''' <summary>
    ''' Inserts or updates the record depending on existsInDatabase. Both statements receive the
    ''' same five parameters in the same order, so their placeholders must agree.
    ''' </summary>
    Friend Shared Sub SaveFileData(ByRef fileData As SageDataCacheFileData)
        Dim attempts As Integer
        Dim sqlText As String = Nothing
        Dim saved As Boolean
        Dim result As PageState
        Dim maxAttempts As Integer

        Select Case fileData.existsInDatabase
            Case False
                sqlText = StringTable.GetString(-54042961)
            Case True
                sqlText = StringTable.GetString(-54043365)
        End Select

        Dim parameters As New List(Of Object) From {fileData.timestamp, fileData.updateRunning, fileData.mostRecentRefreshRequestedTimestamp, fileData.table, fileData.sageDataPath}

        attempts = 0
        saved = False
        result = New PageState
        maxAttempts = 3

        ' Makes up to three attempts on SQLiteException. The first two failures log a warning and
        ' wait 30 seconds; the third exits at once, so a total failure costs about 60 seconds of
        ' waiting. Other exception types are not caught and leave at once.
        While attempts < maxAttempts And Not saved
            Try
                result = Globals.Database.ExecuteBatch(sqlText, parameters, 0, False)
                saved = True
                ' Set only on success, so the next save switches from insert to update. ByRef
                ' makes the change visible through the caller's variable.
                fileData.existsInDatabase = True
            Catch ex As SQLiteException
                attempts += 1
                If attempts = maxAttempts Then
                    Exit While
                End If
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.WARNING, StringTable.GetString(-54043233) & fileData.table & StringTable.GetString(-54322193) & fileData.sageDataPath & StringTable.GetString(-54298159), 16426, 10, 0)
                Thread.Sleep(30000)
            End Try
        End While

        ' Success means exactly one affected row. If every attempt failed, result is still the
        ' PageState created before the loop. Any mismatch logs an error and throws
        ' RecoverableException for the caller to handle.
        If result.GetCount() <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54043233) & fileData.table & StringTable.GetString(-54322193) & fileData.sageDataPath & StringTable.GetString(-54298159), 16013, 10, 0)
            Throw New RecoverableException()
        End If
    End Sub

    ''' <summary>
    ''' Returns False for the two names in cachedTables and True for any other name, including
    ''' Nothing.
    ''' </summary>
    Private Shared Function isCachedTable(ByVal tablename As String) As Boolean
        Dim result As Boolean = True

        If cachedTables.Contains(tablename) Then
            result = False
        End If

        Return result
    End Function

    ''' <summary>
    ''' Builds a record keyed by table and folder. With exactly one matching row, each column is
    ''' read separately: a bad date falls back to a fixed early date and a bad flag to False. Any
    ''' other row count gives a record marked as not stored, so the next save inserts it.
    ''' </summary>
    Friend Shared Function LoadFileData(sageDataPath As String, ByVal tablename As String) As SageDataCacheFileData
        Dim fileData As New SageDataCacheFileData

        fileData.sageDataPath = sageDataPath
        fileData.table = tablename

        Dim sqlText As String = StringTable.GetString(-54043160)
        Dim parameters As New List(Of Object) From {tablename, sageDataPath}
        Dim results As DataTable = Globals.Database.ExecuteQuery(sqlText, parameters, 0)

        If results.Rows.Count = 1 Then
            Try
                ' Only InvalidCastException falls back here, while the other columns fall back on
                ' any exception. A null column makes CDate raise InvalidCastException. The
                ' fallback date differs from any real write time, so checkForChangedFiles queues
                ' the table.
                fileData.timestamp = CDate(results.Rows(0)(StringTable.GetString(-54043581)))
            Catch ex As InvalidCastException
                fileData.timestamp = New DateTime(1999, 1, 1)
            End Try

            Try
                fileData.updateRunning = CBool(results.Rows(0)(StringTable.GetString(-54043469)))
            Catch ex As Exception
                fileData.updateRunning = False
            End Try

            Try
                fileData.mostRecentRefreshRequestedTimestamp = CDate(results.Rows(0)(StringTable.GetString(-54043481)))
            Catch ex As Exception
                fileData.mostRecentRefreshRequestedTimestamp = New DateTime(1999, 1, 1)
            End Try

            Try
                fileData.initialDataLoadDone = CBool(results.Rows(0)(StringTable.GetString(-54347764)))
            Catch ex As Exception
                fileData.initialDataLoadDone = False
            End Try

            fileData.existsInDatabase = True
        Else
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54043407) & tablename & StringTable.GetString(-54050087) & sageDataPath, 1103, 10, 0)
            fileData.existsInDatabase = False
        End If

        Return fileData
    End Function

    ''' <summary>
    ''' True as soon as the fixed query returns any row.
    ''' </summary>
    Friend Shared Function AnyDataCached() As Boolean
        Dim result As Boolean = False

        If Globals.Database.ExecuteQuery(StringTable.GetString(-54043441), Nothing, 0).Rows.Count > 0 Then
            result = True
        End If

        Return result
    End Function

    Friend Shared Function ReadSettingValue(key As String) As String
        ' ExecuteScalarString binds no parameters, so the key goes inside the quoted text with each
        ' quote in it doubled.
        Dim sqlText As String = StringTable.GetString(-54043904) & Replace(key, StringTable.GetString(-54301379), StringTable.GetString(-54512500)) & StringTable.GetString(-54301379)
        Dim parameters As New List(Of Object)

        parameters.Add(key)

        Return Globals.Database.ExecuteScalarString(sqlText, 0, True)
    End Function

    ''' <summary>
    ''' Returns every row for key, filling only the table name, data path and file type. The
    ''' pre-load flag, keep-in-memory flag and load order keep their defaults. An unmatched key
    ''' gives an empty list.
    ''' </summary>
    Friend Shared Function LoadFilesForTable(ByVal key As String) As List(Of CacheFileSettings)
        Dim cacheFile As CacheFileSettings
        Dim row As DataRow
        Dim cacheFiles As New List(Of CacheFileSettings)
        Dim sqlText As String = StringTable.GetString(-54043836)
        Dim parameters As New List(Of Object) From {key}

        Dim results As DataTable = Globals.Database.ExecuteQuery(sqlText, parameters, 0)

        For Each row In results.Rows
            cacheFile = New CacheFileSettings
            cacheFile.tableName = CStr(row(StringTable.GetString(-54358764)))
            cacheFile.dataPath = CStr(row(StringTable.GetString(-54050750)))
            cacheFile.fileType = CType(CInt(row(StringTable.GetString(-54050625))), SageDataCacheFileType)
            cacheFiles.Add(cacheFile)
        Next

        Return cacheFiles
    End Function

    ''' <summary>
    ''' Registers the name with the database object, then updates its processBy value.
    ''' </summary>
    Friend Shared Sub RegisterTable(ByVal tableName As String, ByVal processBy As Integer)
        Globals.Database.RegisterTable(tableName)

        Dim sqlText As String = StringTable.GetString(-54043680)
        Dim parameters As New List(Of Object) From {processBy, tableName}

        ' Anything other than exactly one affected row is logged as an error but not thrown. A
        ' table without a configuration row is still registered with the database object.
        If Globals.Database.ExecuteBatch(sqlText, parameters, 0, False).GetCount() <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54044113) & tableName & StringTable.GetString(-54044038), 0, 0, 0)
        End If
    End Sub

    ''' <summary>
    ''' Runs notifyModules for one table under companyDatabaseLock. The name is removed in Finally
    ''' before the lock is released, and SyncLock is reentrant, so the check can be True only for a
    ''' nested call on the same thread; even then it only logs and proceeds. Exceptions from the
    ''' notifications are logged, not rethrown.
    ''' </summary>
    Friend Shared Sub RunGuardedProcess(tableName As String, records As RecordBatch, sageDataType As Integer)
        SyncLock companyDatabaseLock
            'This prevents two different objects from trying to refresh at the same time from the same Sage company.
            If companyDataCacheInProgress(tableName) Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54044063) & tableName & StringTable.GetString(-54044093), 16448, 0, sageDataType)
            End If
            Try
                addCompanyDataCacheInProgress(tableName)
                notifyModules(tableName, records, sageDataType)
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54044063) & tableName & StringTable.GetString(-54044023) & ex.ToString(), 16449, 0, sageDataType)
            Finally
                removeCompanyDataCacheInProgress(tableName)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Creates the list on first use so the check works before any add.
    ''' </summary>
    Private Shared Function companyDataCacheInProgress(login As String) As Boolean
        If companyDataCachesInProgress Is Nothing Then
            companyDataCachesInProgress = New List(Of String)
        End If

        Return companyDataCachesInProgress.Contains(login)
    End Function

    Private Shared Sub addCompanyDataCacheInProgress(login As String)
        If companyDataCachesInProgress Is Nothing Then
            companyDataCachesInProgress = New List(Of String)
        End If
        ' Duplicates are allowed, so a nested call adds a second copy.
        companyDataCachesInProgress.Add(login)
    End Sub

    ''' <summary>
    ''' List.Remove takes out one occurrence, so a nested call removes only its own entry.
    ''' </summary>
    Private Shared Sub removeCompanyDataCacheInProgress(login As String)
        If companyDataCacheInProgress(login) Then
            companyDataCachesInProgress.Remove(login)
        End If
    End Sub

    ''' <summary>
    ''' Dispatches work for each module name stored in the JSON list under this table name, in list
    ''' order. Two module names act the same for any table. Every other name is matched against
    ''' per-table checks, and a name with no matching check does nothing.
    ''' </summary>
    Private Shared Sub notifyModules(tableName As String, records As RecordBatch, sageDataType As Integer)
        Dim headerSettings, customerSettings As Dictionary(Of String, String)
        Dim moduleNames As List(Of String) = getListFromDatabase(tableName, sageDataType)

        For Each moduleName In moduleNames
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54043948) & moduleName & StringTable.GetString(-54044361) & tableName & StringTable.GetString(-54301379), 16447, 0, sageDataType)

            Select Case moduleName
                ' The task's payload is just the table name.
                Case StringTable.GetString(-54518765)
                    Dim dataCacheTask As New ScheduledTask(StringTable.GetString(-54319219), tableName, ModuleNameHelper.ModuleKind.DATA_CACHE)
                    dataCacheTask.Dispatch(True, 0)

                Case StringTable.GetString(-54044389)
                    ' Runs synchronously on this thread while companyDatabaseLock is held.
                    TimesheetCosting.RunProjectCosting()

                Case Else
                    Select Case tableName
                        Case StringTable.GetString(-54384908)
                            If moduleName = StringTable.GetString(-54405191) Then
                                headerSettings = New Dictionary(Of String, String)
                                headerSettings.Add(StringTable.GetString(-54312978), StringTable.GetString(-54044302))
                                ' Records are turned into the task payload together with a
                                ' one-entry settings dictionary, with no document type.
                                Dim headerTask As New ScheduledTask(StringTable.GetString(-54318633), records.BuildPayload(LedgerDocumentFunctions.SageDocumentType.None, headerSettings), ModuleNameHelper.ModuleKind.CUSTOMER_PROCESSING)
                                headerTask.Dispatch(True, 0)
                            End If

                        Case StringTable.GetString(-54385316)
                            If moduleName = StringTable.GetString(-54405221) Then
                                Dim invoiceTask As New ScheduledTask(StringTable.GetString(-54318992), records.BuildPayload(LedgerDocumentFunctions.SageDocumentType.INVOICE, Nothing), ModuleNameHelper.ModuleKind.CUSTOMER_PROCESSING)
                                invoiceTask.Dispatch(False, 0)
                            End If
                            ' One invoice change can dispatch several tasks when several matching
                            ' names appear in the list for this table.
                            If moduleName = StringTable.GetString(-54405586) Then
                                Dim invoiceSyncTask As New ScheduledTask(StringTable.GetString(-54319029), records.BuildPayload(LedgerDocumentFunctions.SageDocumentType.INVOICE, Nothing), ModuleNameHelper.ModuleKind.CUSTOMER_PROCESSING)
                                invoiceSyncTask.Dispatch(False, 0)
                            End If
                            ' And, unlike AndAlso, evaluates records.getRecordsToAdd() for every module
                            ' name listed for this table, so records must not be Nothing when this
                            ' table is notified.
                            If moduleName = StringTable.GetString(-54405446) And records.getRecordsToAdd().Count > 0 Then
                                Dim daybookTask As New ScheduledTask(StringTable.GetString(-54319157), records.BuildPayload(LedgerDocumentFunctions.SageDocumentType.INVOICE, Nothing), ModuleNameHelper.ModuleKind.WELLATIA_DAYBOOK_IMPORTER)
                                daybookTask.Dispatch(False, 0)
                            End If

                        Case StringTable.GetString(-54311163)
                            ' AndAlso here checks the record count only when the name matches, and
                            ' the task is dispatched only when there are records to add.
                            If moduleName = StringTable.GetString(-54405474) AndAlso records.getRecordsToAdd().Count > 0 Then
                                Dim dralanixTask As New ScheduledTask(StringTable.GetString(-54318962), records.BuildPayload(LedgerDocumentFunctions.SageDocumentType.None, Nothing), ModuleNameHelper.ModuleKind.DRALANIX_INTEGRATION)
                                dralanixTask.Dispatch(False, 0)
                            End If

                        Case StringTable.GetString(-54310881)
                            If moduleName = StringTable.GetString(-54405130) Then
                                Dim dralanixOrderTask As New ScheduledTask(StringTable.GetString(-54318944), records.BuildPayload(LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER, Nothing), ModuleNameHelper.ModuleKind.DRALANIX_INTEGRATION)
                                dralanixOrderTask.Dispatch(False, 0)
                            End If
                            If moduleName = StringTable.GetString(-54405586) Then
                                ' Uses the same task name as the invoice and sales order sync
                                ' tasks but a different module kind and document type.
                                Dim orderSyncTask As New ScheduledTask(StringTable.GetString(-54319029), records.BuildPayload(LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER, Nothing), ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING)
                                orderSyncTask.Dispatch(False, 0)
                            End If
                            ' And evaluates records.getRecordsToAdd() for every module name listed for
                            ' this table, not only the matching one.
                            If moduleName = StringTable.GetString(-54405446) And records.getRecordsToAdd().Count > 0 Then
                                Dim daybookOrderTask As New ScheduledTask(StringTable.GetString(-54319157), records.BuildPayload(LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER, Nothing), ModuleNameHelper.ModuleKind.WELLATIA_DAYBOOK_IMPORTER)
                                daybookOrderTask.Dispatch(False, 0)
                            End If

                        Case StringTable.GetString(-54300763)
                            If moduleName = StringTable.GetString(-54405623) Then
                                Dim projectTask As New ScheduledTask(StringTable.GetString(-54319244), records.BuildPayload(LedgerDocumentFunctions.SageDocumentType.None, Nothing), ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING)
                                projectTask.Dispatch(True, 0)
                            End If

                        Case StringTable.GetString(-54352623)
                            If moduleName = StringTable.GetString(-54405221) Then
                                Dim salesOrderTask As New ScheduledTask(StringTable.GetString(-54318992), records.BuildPayload(LedgerDocumentFunctions.SageDocumentType.SALES_ORDER, Nothing), ModuleNameHelper.ModuleKind.CUSTOMER_PROCESSING)
                                salesOrderTask.Dispatch(False, 0)
                            End If
                            If moduleName = StringTable.GetString(-54405586) Then
                                Dim salesOrderSyncTask As New ScheduledTask(StringTable.GetString(-54319029), records.BuildPayload(LedgerDocumentFunctions.SageDocumentType.SALES_ORDER, Nothing), ModuleNameHelper.ModuleKind.CUSTOMER_PROCESSING)
                                salesOrderSyncTask.Dispatch(False, 0)
                            End If

                        Case StringTable.GetString(-54300867)
                            ' The four customer checks are independent, so one name can match at
                            ' most one of them, and the list decides which tasks run.
                            If moduleName = StringTable.GetString(-54405369) Then
                                customerSettings = New Dictionary(Of String, String)
                                customerSettings.Add(StringTable.GetString(-54313016), StringTable.GetString(-54044302))
                                Dim customerTask As New ScheduledTask(StringTable.GetString(-54319052), records.BuildPayload(LedgerDocumentFunctions.SageDocumentType.None, customerSettings), ModuleNameHelper.ModuleKind.CUSTOMER_PROCESSING)
                                customerTask.Dispatch(True, 0)
                            End If
                            If moduleName = StringTable.GetString(-54405274) Then
                                Dim customerSyncTask As New ScheduledTask(StringTable.GetString(-54319086), records.BuildPayload(LedgerDocumentFunctions.SageDocumentType.None, Nothing), ModuleNameHelper.ModuleKind.CUSTOMER_PROCESSING)
                                customerSyncTask.Dispatch(True, 0)
                            End If
                            If moduleName = StringTable.GetString(-54405179) Then
                                Dim bullhornTask As New ScheduledTask(StringTable.GetString(-54319307), records.BuildPayload(LedgerDocumentFunctions.SageDocumentType.None, Nothing), ModuleNameHelper.ModuleKind.BULLHORN_INTEGRATION)
                                bullhornTask.Dispatch(True, 0)
                            End If
                            If moduleName = StringTable.GetString(-54405526) Then
                                Dim creditLimitTask As New ScheduledTask(StringTable.GetString(-54319336), records.BuildPayload(LedgerDocumentFunctions.SageDocumentType.None, Nothing), ModuleNameHelper.ModuleKind.CUSTOMER_PROCESSING)
                                creditLimitTask.Dispatch(True, 0)
                            End If

                        Case StringTable.GetString(-54385020)
                            If moduleName = StringTable.GetString(-54405623) Then
                                Dim splitTask As New ScheduledTask(StringTable.GetString(-54319276), records.BuildPayload(LedgerDocumentFunctions.SageDocumentType.None, Nothing), ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING)
                                splitTask.Dispatch(True, 0)
                            End If

                        Case StringTable.GetString(-54300749)
                            ' Runs the adjuster synchronously rather than dispatching a task.
                            If moduleName = StringTable.GetString(-54044306) Then
                                BomStockAdjuster.Run()
                            End If
                    End Select
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Flushes pending sync work for key once the initial load is done. A timeout in
    ''' WaitForInitialLoad throws RecoverableException out of this method. When Busy is set, or the
    ''' load has not completed, nothing is flushed.
    ''' </summary>
    Friend Shared Sub ProcessWhenReady(ByVal key As String)
        Dim ready As Boolean = WaitForInitialLoad(StringTable.GetString(-54044335) & key & StringTable.GetString(-54044342), StringTable.GetString(-54044254) & key & StringTable.GetString(-54044273))

        If Not Globals.Busy Then
            If ready Then
                ServerSyncJob.FlushAll(key)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Polls every 10 seconds. The limit check runs before each sleep, so after 1000 sleeps (10,000
    ''' seconds, about 2.8 hours) the next check logs and throws RecoverableException. Busy ends the
    ''' wait early, and the method then returns the current flag.
    ''' </summary>
    Friend Shared Function WaitForInitialLoad(ByVal description As String, ByVal timeoutMessage As String) As Boolean
        Dim attempts As Integer = 0
        Dim maxAttempts As Integer = 1000

        While Not IsInitialLoadComplete()
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54044218) & description & StringTable.GetString(-54044662), 16440, 16, 0)

            If attempts >= maxAttempts Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], timeoutMessage, 16442, 0, 0)
                Throw New RecoverableException()
            End If

            If Globals.Busy Then
                Exit While
            End If

            attempts += 1
            Thread.Sleep(10000)
        End While

        Return IsInitialLoadComplete()
    End Function

    ''' <summary>
    ''' A parameterless Boolean predicate type.
    ''' </summary>
    Public Delegate Function ConditionCheck() As Boolean

End Class
