' Manages a set of named background services whose on/off and lock-out state is stored as JSON
' rows in the database, and which each run on their own thread. StartServices reads every stored
' service, starts a thread for each one marked on, and records it in _runningServices.
' StopServices aborts those threads and empties the list. ProcessServiceRequest, EnableService and
' DisableService change that list while a process is running, and ApplyLicenceTasks turns stored
' flags on according to the licenced modules. State changes always go through SetServiceState,
' which reads the row, applies the lock-out rules and writes the whole object back through
' setBackgroundServiceOn.
Imports AdvantageCommonCode
Imports Newtonsoft.Json
Imports ZenneRo.CrmToGeopal

Module BackgroundServiceManagement

    <Serializable>
    <Reflection.Obfuscation(Feature:="renaming", StripAfterObfuscation:=False, ApplyToMembers:=True, Exclude:=True)>
    Public Class BackgroundService
        ''' <summary>
        ''' Stored id and name come from their own table columns, and these overwrite whatever the
        ''' JSON copy holds after deserialization.
        ''' </summary>
        Public Property id As Integer
        Public Property serviceName As String
        Public Property serviceOn As Boolean
        Public Property isLockedOut As Boolean
        ''' <summary>
        ''' Set by SetServiceState only when a service goes from on to off, together with
        ''' lockOutUserId.
        ''' </summary>
        Public Property lockOutTime As DateTime
        Public Property lockOutUserId As Int32
        Public Property nextRunDateTime As DateTime
        ''' <summary>
        ''' Holds the worker thread for this instance; it is Nothing when no thread was created or
        ''' after stopThread has run.
        ''' </summary>
        Private Property theThread As Threading.Thread = Nothing
        Public Overrides Function toString() As String
            ' Builds a one-line summary from the name, the on flag, the lock-out flag and the
            ' formatted lock-out time, for use in log text.
            Return serviceName & StringTable.GetString(-54314595) & serviceOn & StringTable.GetString(-54314602) & isLockedOut & StringTable.GetString(-54314502) & lockOutTime.ToString(StringTable.GetString(-54302570))
        End Function
        Public Sub New()
            'default constructor used for Json serialization. 
        End Sub
        Friend Sub New(serviceName As String, serviceOn As Boolean)
            Me.serviceName = serviceName
            Me.serviceOn = serviceOn
        End Sub
        Friend Sub setThread(theThread As Threading.Thread)
            Me.theThread = theThread
        End Sub
        ''' <summary>
        ''' Exceptions from aborting are logged and not rethrown, and the reference is cleared
        ''' either way, so a second call does nothing.
        ''' </summary>
        Friend Sub stopThread()
            If theThread IsNot Nothing Then
                Try
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54314514), 16041, 9, 0)
                    theThread.Abort()
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54314552) & ex.Message & ex.StackTrace, 16042, 9, 0)
                End Try

                theThread = Nothing
            End If

        End Sub


    End Class

    ''' <summary>
    ''' Stays Nothing until StartServices runs, and EnableService, DisableService and
    ''' IsServiceRunning iterate it directly, so StartServices must come first. Membership here, not
    ''' thread state, is what IsServiceRunning reports.
    ''' </summary>
    Friend _runningServices As List(Of BackgroundService) = Nothing
    ''' <summary>
    ''' Keys are a task name and table joined by a separator; a True value means the one-time work
    ''' in stopBackgroundService has already been done for that pair during this process.
    ''' </summary>
    Private doOnceMIUsage As Dictionary(Of String, Boolean) = Nothing

    ''' <summary>
    ''' The list is replaced with a new one holding only services whose stored flag is on. A service
    ''' is added even when CreateServiceThread returns Nothing for an unmatched name, so it still
    ''' counts as running.
    ''' </summary>
    Friend Sub StartServices(userId As Int32)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54314971), 16032, 9, userId)

        Dim availableServices As List(Of BackgroundService) = getAvailableBackgroundServices()
        _runningServices = New List(Of BackgroundService)

        For Each service As BackgroundService In availableServices

            If service.serviceOn Then

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54315002) & service.serviceName, 16033, 9, userId)
                _runningServices.Add(service)
                service.setThread(CreateServiceThread(service, userId))

            End If

        Next

    End Sub

    Friend Sub StopServices()

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54314890), 16030, 9, 0)

        If Not _runningServices Is Nothing Then

            ' The list is cleared afterwards, so IsServiceRunning no longer reports these names.
            For Each bgService As BackgroundService In _runningServices

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54314929) & bgService.serviceName, 16031, 9, 0)
                bgService.stopThread()

            Next
            _runningServices.Clear()

        End If

    End Sub

    ''' <summary>
    ''' operationSucceeded starts True and no branch sets it to False, so callers learn about
    ''' results only through the specific response fields. A command that matches no case returns
    ''' this default response unchanged.
    ''' </summary>
    Friend Function ProcessServiceRequest(message As ServerJsonManipulation.ServerRequestMessage, ipcMessageId As Integer) As ServerJsonManipulation.ResponseMessage

        Dim response As New ServerJsonManipulation.ResponseMessage
        response.operationSucceeded = True
        Dim name As String = message.backgroundServiceName

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54314817), 1122, 28, ipcMessageId)

        Select Case message.command
            Case StringTable.GetString(-54314869)

                ' With an empty name the query is skipped and isBackgroundServiceRunning keeps its
                ' default of False.
                If name <> String.Empty Then
                    response.isBackgroundServiceRunning = IsServiceRunning(name)
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54315146) & name & StringTable.GetString(-54315181) & response.isBackgroundServiceRunning, 1119, 28, ipcMessageId)

                End If

            Case StringTable.GetString(-54314762)

                ' Passes True as the requested state; EnableService does nothing but log when the
                ' name is already in _runningServices.
                EnableService(name, True, ipcMessageId)
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54315146) & name & StringTable.GetString(-54315078), 1120, 28, ipcMessageId)

            Case StringTable.GetString(-54314795)

                ' Passes True as the lock-out flag, so the stored row is left off and locked out
                ' along with its lock-out user.
                DisableService(name, True, message.userId, ipcMessageId)
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54315146) & name & StringTable.GetString(-54315089), _
                                        1121, 28, ipcMessageId)

            Case StringTable.GetString(-54315215)

                Dim taskName As String = message.taskName
                Dim table As String = message.table
                response.isFollowOnTaskSetToRun = DataCacheRefresher.ListContains(taskName, table, ipcMessageId)
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54315120) & taskName &
                                        StringTable.GetString(-54315015) & table & StringTable.GetString(-54315030) &
                                        response.isFollowOnTaskSetToRun, 1130, 28, ipcMessageId)

            Case StringTable.GetString(-54315239)

                Dim taskName As String = message.taskName
                Dim table As String = message.table
                ' Membership is set first, then stopBackgroundService does its one-time table
                ' loading for this task and table pair.
                DataCacheRefresher.SetListMembership(taskName, table, True, ipcMessageId)

                stopBackgroundService(taskName, table)

            Case StringTable.GetString(-54315263)

                Dim taskName As String = message.taskName
                Dim table As String = message.table
                ' Removing membership has no matching one-time step, and leaves doOnceMIUsage
                ' untouched, so adding the pair again later does not repeat the loading.
                DataCacheRefresher.SetListMembership(taskName, table, False, ipcMessageId)

        End Select

        Return response

    End Function

    ''' <summary>
    ''' Only performs one-time table loading: for a key matching one fixed value it loads the
    ''' process tables for that module kind. Every key, matched or not, is then marked done, so
    ''' later calls with the same pair do nothing.
    ''' </summary>
    Private Sub stopBackgroundService(taskName As String, table As String)

        Dim key As String = taskName & StringTable.GetString(-54300459) & table

        ' The dictionary is created lazily on first use.
        If doOnceMIUsage Is Nothing Then doOnceMIUsage = New Dictionary(Of String, Boolean)
        If Not doOnceMIUsage.ContainsKey(key) OrElse doOnceMIUsage(key) = False Then
            If key = StringTable.GetString(-54315043) Then

                DataCacheRefresher.LoadProcessTables(ModuleNameHelper.ModuleKind.CRM_ACCOUNTS_PRODUCTS_INTEGRATION)

            End If
            doOnceMIUsage(key) = True
        End If

    End Sub


    ''' <summary>
    ''' Returns the stored on flag of the first entry with this exact name, or False when no entry
    ''' matches.
    ''' </summary>
    Private Function isServiceOn(serviceName As String, _
    backgroundServices As List(Of BackgroundService)) As Boolean

        Dim running As Boolean = False

        For Each check As BackgroundService In backgroundServices
            If check.serviceName = serviceName Then
                running = check.serviceOn
                Exit For
            End If
        Next

        Return running

    End Function

    ''' <summary>
    ''' Builds a name-to-state map from ReportHeadings.ColumnNames, each starting with its currently
    ''' stored on flag, then forces entries to True for each licenced module and writes every entry
    ''' back. ToDictionary throws if the column names hold a duplicate.
    ''' </summary>
    Friend Sub ApplyLicenceTasks(userId As Int32)

        Dim availableServices As List(Of BackgroundService) = getAvailableBackgroundServices()
        ' Assigning through the indexer below adds a key that is not already present, so services
        ' outside the column names can also be written back.
        Dim bgServicesToStart As Dictionary(Of String, Boolean) = ReportHeadings.ColumnNames.ToDictionary(Function(heading) heading, Function(heading) isServiceOn(heading, availableServices))

        Dim startAdvantageCustomer As Boolean = False
        Dim startAdvantageCustomerSignon As Boolean = False

        ' This service is forced on whatever the licence contains.
        bgServicesToStart(StringTable.GetString(-54315464)) = True

        For Each modules As AdvantageCommonCode.Licencing.LicencedModule In JsonSettings.CurrentLicence.licencedModules

            ' Several module ids share the same service name key, so setting it True more than
            ' once has no further effect; ids with no case leave the map unchanged.
            Select Case modules.id
                Case 51 ' bulk Invoicing
                    DataCacheRefresher.LoadProcessTables(ModuleNameHelper.ModuleKind.BULK_INVOICING)
                    bgServicesToStart(StringTable.GetString(-54315481)) = True
                Case 34, 73, 74, 89
                    DataCacheRefresher.LoadProcessTables(ModuleNameHelper.ModuleKind.CUSTOMER_PROCESSING)
                    bgServicesToStart(StringTable.GetString(-54315481)) = True
                Case 23, 55, 114
                    DataCacheRefresher.LoadProcessTables(ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING)
                    bgServicesToStart(StringTable.GetString(-54315481)) = True
                    bgServicesToStart(StringTable.GetString(-54315520)) = True
                Case 54
                    bgServicesToStart(StringTable.GetString(-54315520)) = True
                Case 42 'Project costing module
                    DataCacheRefresher.LoadProcessTables(ModuleNameHelper.ModuleKind.PROJECT_COSTING)
                    bgServicesToStart(StringTable.GetString(-54315481)) = True
                Case 96 'PI Integration
                    DataCacheRefresher.LoadProcessTables(ModuleNameHelper.ModuleKind.PI_INTEGRATION)
                    bgServicesToStart(StringTable.GetString(-54315481)) = True
                Case 99 ' DralaNix Integration
                    DataCacheRefresher.LoadProcessTables(ModuleNameHelper.ModuleKind.DRALANIX_INTEGRATION)
                    bgServicesToStart(StringTable.GetString(-54315481)) = True
                    bgServicesToStart(StringTable.GetString(-54315423)) = True
                Case 109 ' Bullhorn Integration
                    DataCacheRefresher.LoadProcessTables(ModuleNameHelper.ModuleKind.BULLHORN_INTEGRATION)
                    bgServicesToStart(StringTable.GetString(-54315481)) = True
                Case 110 'Email credit limit breaches
                    DataCacheRefresher.LoadProcessTables(ModuleNameHelper.ModuleKind.CREDIT_LIMIT_BREACH_NOTIFICATIONS)
                    bgServicesToStart(StringTable.GetString(-54315481)) = True
                Case 124, 138
                    DataCacheRefresher.LoadProcessTables(ModuleNameHelper.ModuleKind.TRANSACTION_IMPORTER)
                    bgServicesToStart(StringTable.GetString(-54315481)) = True
                    bgServicesToStart(StringTable.GetString(-54315452)) = True
                Case 125
                    DataCacheRefresher.LoadProcessTables(ModuleNameHelper.ModuleKind.WELLATIA_DAYBOOK_IMPORTER)
                    bgServicesToStart(StringTable.GetString(-54315481)) = True
                    bgServicesToStart(StringTable.GetString(-54315353)) = True
                Case 128 ' BOM Stock Quantity Adjuster
                    DataCacheRefresher.LoadProcessTables(ModuleNameHelper.ModuleKind.BOM_STOCK_QUANTITY_ADJUSTER)
                    bgServicesToStart(StringTable.GetString(-54315481)) = True
                Case 106
                    startAdvantageCustomer = True
                Case 107
                    startAdvantageCustomerSignon = True
            End Select

        Next

        ' Both module 106 and module 107 must be licenced; either alone loads nothing and turns
        ' nothing on.
        If startAdvantageCustomer AndAlso startAdvantageCustomerSignon Then
            DataCacheRefresher.LoadProcessTables(ModuleNameHelper.ModuleKind.DB_SYNC_SALES_LEDGER)
            bgServicesToStart(StringTable.GetString(-54315481)) = True
        End If

        For Each entry As KeyValuePair(Of String, Boolean) In bgServicesToStart

            Dim serviceName As String = entry.Key
            Dim serviceOn As Boolean = entry.Value
            ' Writes with the lock-out flag True and lock-out user 0, and passes userId as the log
            ' message id. An entry set True clears the lock-out inside SetServiceState; a name
            ' with no stored row makes SetServiceState throw, which ends the loop. Only stored
            ' state changes here; no thread is started.
            SetServiceState(serviceName, serviceOn, True, 0, userId)

        Next

    End Sub


    ''' <summary>
    ''' Passes True as the new on state and its own serviceOn argument as the lock-out flag; since
    ''' SetServiceState clears the lock-out whenever the state is on, that argument has no lasting
    ''' effect. A thread is started only if the returned object is actually on.
    ''' </summary>
    Friend Sub EnableService(serviceName As String, _
    serviceOn As Boolean, ipcMessageId As Integer)

        If IsServiceRunning(serviceName) Then

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54315272) & serviceName & StringTable.GetString(-54315288), _
                                    16050, 9, ipcMessageId)

        Else

            Dim srvc As BackgroundService = _
                SetServiceState(serviceName, True, serviceOn, 0, ipcMessageId)

            ' SetServiceState returns the stored, unchanged state when it refuses a change to an
            ' off and locked-out service, so this check keeps such a service from starting.
            If srvc.serviceOn Then
                srvc.setThread(CreateServiceThread(srvc, ipcMessageId))
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54315307) & serviceName & StringTable.GetString(-54315718), _
                                        16049, 9, ipcMessageId)

                _runningServices.Add(srvc)

            End If
        End If

    End Sub

    ''' <summary>
    ''' serviceOn here is passed on as the lock-out flag, while the on state written is always
    ''' False. Only services present in _runningServices are changed; an unknown name only logs a
    ''' warning.
    ''' </summary>
    Friend Sub DisableService(serviceName As String, serviceOn As Boolean, userID As Integer, ipcMessageId As Integer)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54315758) & serviceName & StringTable.GetString(-54301379), _
                                 16047, 9, ipcMessageId)

        Dim found As Boolean = False

        For Each bgs As BackgroundService In _runningServices

            If bgs.serviceName = serviceName Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54314929) & bgs.serviceName, 16048, 9, ipcMessageId)
                ' The stored state is written before the thread is aborted, so a failed abort
                ' still leaves the row off.
                SetServiceState(serviceName, False, serviceOn, userID, ipcMessageId)
                bgs.stopThread()
                _runningServices.Remove(bgs)
                found = True
                ' Leaving the loop right after Remove is required, because continuing a For Each
                ' over a list that was just changed throws.
                Exit For
            End If

        Next

        If Not found Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54315658) & serviceName & StringTable.GetString(-54315712), 16051, 9, ipcMessageId)
        End If

    End Sub

    ''' <summary>
    ''' Compares names exactly against _runningServices and returns on the first match.
    ''' </summary>
    Friend Function IsServiceRunning(serviceName As String) As Boolean

        Dim isIt As Boolean = False

        For Each svc As BackgroundService In _runningServices

            If svc.serviceName = serviceName Then
                isIt = True
                Exit For
            End If

        Next

        Return isIt

    End Function

    ''' <summary>
    ''' Maps the service name to a worker object built with this BackgroundService and a thread
    ''' context from StartupCoordinator, then runs the chosen entry method on a new thread. A name
    ''' matching no case returns Nothing and starts nothing.
    ''' </summary>
    Friend Function CreateServiceThread(bgService As BackgroundService, ipcMessageId As Integer) As Threading.Thread

        Dim theThread As Threading.Thread = Nothing
        Dim startMethod As Threading.ThreadStart = Nothing

        Select Case bgService.serviceName

            Case StringTable.GetString(-54315481)
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54315932), 16043, 9, ipcMessageId)
                startMethod = AddressOf New DataCacheRefresher(bgService, StartupCoordinator.GetThreadContext()).Execute
            Case StringTable.GetString(-54315601)
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54315967), 16044, 9, ipcMessageId)
                startMethod = AddressOf New CrmToGeopalService(bgService, StartupCoordinator.GetThreadContext()).runService
            Case StringTable.GetString(-54315626)
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54315861), 16053, 9, ipcMessageId)
                startMethod = AddressOf New BackgroundServiceHolders.BackgroundServiceHandle(bgService, StartupCoordinator.GetThreadContext()).Run
            Case StringTable.GetString(-54315522)
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54315886), 16054, 9, ipcMessageId)
                startMethod = AddressOf New StringList.ServiceWrapper(bgService, StartupCoordinator.GetThreadContext()).Run
            Case StringTable.GetString(-54309572)
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54315779), 16055, 9, ipcMessageId)
                startMethod = AddressOf New AutoBackupHelper.BackgroundServiceHandle(bgService, StartupCoordinator.GetThreadContext()).Run
            Case StringTable.GetString(-54315520)
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54315801), 16056, 9, ipcMessageId)
                startMethod = AddressOf New PurchaseOrderControlWebIntegration.BackgroundServiceBinding(bgService, StartupCoordinator.GetThreadContext()).Run
            Case StringTable.GetString(-54315558)
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54316239), 16057, 9, ipcMessageId)
                startMethod = AddressOf New CompanySyncWorker(bgService, StartupCoordinator.GetThreadContext()).Run
            ' Shares its log message text with the previous case; only the event id differs.
            Case StringTable.GetString(-54315979)
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54316239), 16059, 9, ipcMessageId)
                startMethod = AddressOf New SyncServiceWorker(bgService, StartupCoordinator.GetThreadContext()).RunService
            Case StringTable.GetString(-54316024)
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54316165), 16060, 9, ipcMessageId)
                startMethod = AddressOf New IxnorexOrderExporter(bgService, StartupCoordinator.GetThreadContext()).Run
            Case StringTable.GetString(-54315423)
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54316219), 16061, 9, ipcMessageId)
                startMethod = AddressOf New DralaNixIntegrationService(bgService, StartupCoordinator.GetThreadContext()).Run
            Case StringTable.GetString(-54315464)
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54316148), 16058, 9, ipcMessageId)
                startMethod = AddressOf New CacheUpdateWorker(bgService, StartupCoordinator.GetThreadContext()).RunLoop
            Case StringTable.GetString(-54315452)
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54316067), 16062, 9, ipcMessageId)
                startMethod = AddressOf New FolderWatchService(bgService, StartupCoordinator.GetThreadContext()).Run
            Case StringTable.GetString(-54315353)
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54316512), 16063, 9, ipcMessageId)
                startMethod = AddressOf New DaybookImportWatcher(bgService, StartupCoordinator.GetThreadContext()).Start
        End Select

        If startMethod IsNot Nothing Then

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54316432) & bgService.serviceName & StringTable.GetString(-54301379), 16045, 9, ipcMessageId)
            ' The thread is named after the service and started at once, so the worker is already
            ' running when the caller stores it with setThread.
            theThread = New Threading.Thread(startMethod)
            theThread.Name = bgService.serviceName
            theThread.Start()
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54316477) & bgService.serviceName & StringTable.GetString(-54301379), 16046, 9, ipcMessageId)

        End If

        Return theThread

    End Function


    ''' <summary>
    ''' Reads every service row and builds one object per row from its JSON column, then overwrites
    ''' id and serviceName from their own columns. An empty table gives an empty list.
    ''' </summary>
    Private Function getAvailableBackgroundServices() As List(Of BackgroundService)

        Dim backgroundServices As New List(Of BackgroundService)
        Dim backgroundServiceTable As DataTable = Globals.Gateway.ExecuteQuery(StringTable.GetString(-54316387), Nothing, 0)

        Dim service As BackgroundServiceManagement.BackgroundService

        For Each row As DataRow In backgroundServiceTable.Rows

            service = JsonConvert.DeserializeObject(Of BackgroundService)(CStr(row.Item(StringTable.GetString(-54316340))), JsonSettings.DefaultOptions)

            service.id = CInt(row.Item(StringTable.GetString(-54309517)))
            service.serviceName = CStr(row.Item(StringTable.GetString(-54316749)))

            backgroundServices.Add(service)

        Next

        Return backgroundServices

    End Function

    ''' <summary>
    ''' Reads the single row for serviceName and applies the new state. A request to leave an off
    ''' and locked-out service unlocked is refused with a warning, and the stored state is returned
    ''' unchanged. Otherwise, going from on to off stamps the lock-out time and user, turning on
    ''' always clears the lock-out, and the result is written back. Zero or several matching rows
    ''' throw a RecoverableException.
    ''' </summary>
    Friend Function SetServiceState(serviceName As String, _
    serviceOn As Boolean, isLockedOut As Boolean, _
    ByVal lockOutUserId As Integer, _
    ByVal ipcMessageId As Integer) As BackgroundService

        Dim service As BackgroundService = Nothing
        Dim query As String = StringTable.GetString(-54316763)
        Dim parameters As New List(Of Object)() From {serviceName}
        Dim results As DataTable = Globals.Gateway.ExecuteQuery(query, parameters, 0)

        If results.Rows.Count = 1 Then
            service = _
                JsonConvert.DeserializeObject(Of BackgroundService)(CStr(results.Rows(0).Item(StringTable.GetString(-54316340))), JsonSettings.DefaultOptions)
            service.id = CInt(results.Rows(0).Item(StringTable.GetString(-54309517)))
            service.serviceName = serviceName

            ' Example: stored off and locked out, called with isLockedOut False, logs and writes
            ' nothing, whatever serviceOn asks for.
            If Not service.serviceOn And service.isLockedOut And Not isLockedOut Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54316723), 16052, 9, ipcMessageId)
            Else
                If service.serviceOn And Not serviceOn Then
                    service.lockOutTime = Now()
                    service.lockOutUserId = lockOutUserId
                End If

                service.serviceOn = serviceOn
                ' Example: serviceOn True with isLockedOut True still stores isLockedOut False.
                If serviceOn Then isLockedOut = False
                service.isLockedOut = isLockedOut

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54316998) & service.serviceName & StringTable.GetString(-54317017) & service.id, _
                                        16002, 9, ipcMessageId)
                setBackgroundServiceOn(service, ipcMessageId)
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54317034), _
                                        16003, 9, ipcMessageId)


            End If

        Else
            Throw New RecoverableException(StringTable.GetString(-54316935) & serviceName & StringTable.GetString(-54301379))
        End If

        Return service

    End Function

    ''' <summary>
    ''' Writes the whole object as JSON, keyed by name and id. Exactly one affected row is expected;
    ''' any other count is logged as an error and not thrown, so callers carry on as though the
    ''' write succeeded.
    ''' </summary>
    Private Sub setBackgroundServiceOn(service As BackgroundService, ipcMessageId As Integer)

        Dim query As String = StringTable.GetString(-54316975)
        Dim backgoundServiceJson As String = JsonConvert.SerializeObject(service, JsonSettings.DefaultOptions)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54316914) & backgoundServiceJson, 16040, 9, ipcMessageId)
        Dim parameters As New List(Of Object)() From {service.serviceName, backgoundServiceJson, service.id}

        If Globals.Gateway.ExecuteBatch(query, parameters, 0, False).GetCount() <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54316809) & CStr(service.id) & StringTable.GetString(-54325444) & service.serviceName & StringTable.GetString(-54325462), 16001, 9, ipcMessageId)
        End If

    End Sub

End Module
