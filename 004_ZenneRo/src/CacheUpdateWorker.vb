Imports AdvantageCommonCode
Imports AdvantageCommonCode.Licencing
Imports AdvantageCommonCode.TransportClasses
Imports ZenneRo.PurchaseOrderFunctions
Imports ZenneRo.ProductFunctions
Imports Newtonsoft.Json

Partial Friend NotInheritable Class CacheUpdateWorker
#Region "Variables"
    ''' <summary>
    ''' Job row count sent in the last webapp report; together with unbroadcastWebappMessageTime it
    ''' decides in webappBroadcastMessage whether another report is due. It is zero after
    ''' construction, which puts the low-count trigger rule in force from the start.
    ''' </summary>
    Private unbroadcastWebappMessageCount As Integer = 0
    ''' <summary>
    ''' Time of the last report. Date.MinValue means no report has been sent yet, which makes the
    ''' one-hour rule true on the first check and is also used to hold back a first report when
    ''' there are no rows.
    ''' </summary>
    Private unbroadcastWebappMessageTime As DateTime = Date.MinValue

    ''' <summary>
    ''' Wake-up event for the wait between passes. Being Friend Shared, other code in the assembly
    ''' can Set it to end that wait early. RunLoop replaces it with a new event on every outer pass,
    ''' and each inner pass Resets it before processing.
    ''' </summary>
    Friend Shared _wakeSignal As Threading.AutoResetEvent = Nothing
    ''' <summary>
    ''' Context handed to StartupCoordinator.SetThreadContext at the start of every outer pass; job
    ''' handlers read it back through StartupCoordinator.GetThreadContext when they call the locking
    ''' wrapper.
    ''' </summary>
    Private threadContext As IndexHolder
#End Region
#Region "Constructor"
    ''' <summary>
    ''' Keeps the thread context that RunLoop publishes on each outer pass.
    ''' </summary>
    Friend Sub New(ByVal serviceAssociatedWith As BackgroundServiceManagement.BackgroundService, ByVal threadContext As IndexHolder)
        Me.threadContext = threadContext
    End Sub
#End Region
#Region "Threading - Starts the polling for scheduled items that need actioning"
    ''' <summary>
    ''' Outer control loop for the service thread. It returns only when a ThreadAbortException
    ''' reaches it; every other exception is logged and a fresh pass begins after the five-second
    ''' pause, so one failing job does not stop the service.
    ''' </summary>
    Friend Sub RunLoop()
        Dim runAgain As Boolean = True

        Do
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Start of business processing control loop", 64000, 0, 0)

            ' The pause comes before every pass, including the first, so a restart after an error
            ' is delayed by five seconds rather than retried in a tight loop.
            Threading.Thread.Sleep(5000)

            ' The event is created signalled, but the inner loop Resets it before its first wait,
            ' so the initial state never skips a wait.
            _wakeSignal = New Threading.AutoResetEvent(True)

            ' Published on every pass so that job handlers calling
            ' StartupCoordinator.GetThreadContext get this worker's context.
            StartupCoordinator.SetThreadContext(threadContext)

            ' Makes sure the licence-dependent recurring job row exists, and in the special
            ' bulk-load mode retimes jobs, before any rows are read, so the pass below already
            ' sees the result.
            updateSageUseTimeStamps()

            Try
                ' This call never returns normally because it loops forever; control comes back
                ' only through one of the handlers below.
                backgroundScheduledItemProcessing()
            Catch ex1 As Threading.ThreadAbortException
                ' On .NET Framework, a caught ThreadAbortException is raised again at the end of
                ' this handler unless the abort is reset, so the thread still ends; clearing
                ' runAgain also stops the loop if it does not.
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Attempt to shut down the service thread. Thread abort caught, but allowing the thread to be shut down.", 64001, 0, 0)
                runAgain = False
            Catch ex As Exception
                ' The message and stack trace are logged and runAgain stays True, so the outer
                ' loop starts again and re-publishes the context and re-checks the job rows.
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Overall Error Handler caught. Error in background thread: " & ex.Message & ex.StackTrace, 64002, 0, 0)
            Finally
                ' Logged after every exit from the inner processing, whether that exit came from
                ' an abort or an error.
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Exit the business processing control loop", 64003, 0, 0)
            End Try
        Loop While runAgain
    End Sub

    ''' <summary>
    ''' Endless polling loop. Each round makes a full pass over the job rows, then waits about the
    ''' configured number of minutes plus random seconds and milliseconds; a Set on _wakeSignal cuts
    ''' the wait short.
    ''' </summary>
    Private Sub backgroundScheduledItemProcessing()
        Do
            ' Clearing the event before processing means that only a Set made during or after this
            ' pass can end the wait below early; a Set made during the pass makes WaitOne return
            ' at once.
            _wakeSignal.Reset()

            Dim tryAgain As Boolean = True
            ' A normal pass ends with DataCacheUpdateNeededException when it reaches the ledger
            ' update row. The handler then runs a cache-only pass while tryAgain stays True, so a
            ' full pass starts again from the first row. Rows that completed successfully have
            ' already had their outcome recorded by scheduledItemRun before that repeat pass.
            Do While tryAgain

                Try
                    backgroundScheduledItemProcessing(False)
                    tryAgain = False
                Catch ex As DataCacheUpdateNeededException
                    ' Ten-second pause between the pass that ended with the exception and the
                    ' cache-only pass. An exception from the cache-only pass is not caught here
                    ' and reaches RunLoop.
                    Threading.Thread.Sleep(10000)

                    backgroundScheduledItemProcessing(True)
                End Try
            Loop

            ' The TimeSpan arguments are days, hours, minutes, seconds and milliseconds. The
            ' loop-time setting gives the minutes with a floor of 1, and random seconds and
            ' milliseconds from SystemHelpers.NextRandom are added to spread out the polling. For
            ' example, a setting of 0 or less still gives 1 minute plus the random part, and a
            ' setting of 3 gives 3 minutes plus it.
            Dim timespanMaxTime As New TimeSpan(0, 0, Math.Max(Settings.getNumericValue(Setting_Name_LoopTime), 1), SystemHelpers.NextRandom(0, 59), SystemHelpers.NextRandom(0, 999))
            _wakeSignal.WaitOne(timespanMaxTime)

        Loop
    End Sub

    ''' <summary>
    ''' One pass over all job rows in list order. With checkForCacheUpdatingOnly False, every
    ''' unqueued row is offered to RunJobIfScheduled; with True, only rows whose Source is
    ''' JOB_NAME_Scheduled_DataCacheUpdate are offered.
    ''' </summary>
    Private Sub backgroundScheduledItemProcessing(ByVal checkForCacheUpdatingOnly As Boolean)
        ' Rows are re-read from the database on every pass, so changes written by jobs or by other
        ' processes are seen on the next pass.
        Dim scheduledItems As List(Of ScheduledTask) = LoadJobRows()

        ' The broadcast check counts the full row list, including queued rows and rows that are
        ' not yet due.
        If Settings.getBooleanValue(Setting_Name_BroadcastWebMessageCount) Then
            webappBroadcastMessage(scheduledItems)
        End If

        For Each si As ScheduledTask In scheduledItems
            ' Queued comes from the suspended column read in LoadJobRows; such rows are skipped in
            ' both modes.
            If Not si.Queued Then
                If checkForCacheUpdatingOnly Then
                    If si.Source = JOB_NAME_Scheduled_DataCacheUpdate Then
                        RunJobIfScheduled(si)
                    End If
                Else
                    RunJobIfScheduled(si)

                    ' The exception is thrown whenever a normal pass reaches an unqueued row with
                    ' this Source, whether or not RunJobIfScheduled found it due. Any rows after
                    ' it in the list are not reached in this pass.
                    If si.Source = skillJob_Scheduled_UpdateSageData Then
                        Throw New DataCacheUpdateNeededException
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sends the job count to the webapp, where the count is the number of rows loaded in this
    ''' pass. Worked examples: last report at 10:00 with count 5 and the time now 10:03, so the
    ''' two-minute rule fires; last report count 0 and now 30 rows with a trigger level of 20, so
    ''' the trigger rule fires at once; last report count 0 and now 5 rows, so nothing is sent until
    ''' an hour has passed.
    ''' </summary>
    Private Sub webappBroadcastMessage(ByVal scheduledItems As List(Of ScheduledTask))

        Dim unbroadcastWebappMessageCountNow As Integer = scheduledItems.Count

        Dim checkTime_AtMostOneHourAgo As Date = Date.Now.AddHours(-1)
        Dim checkTime_AtMostTwoMinutesAgo As Date = Date.Now.AddMinutes(-2)

        ' Three rules are joined with Or. The first fires when more than an hour has passed since
        ' the last report. The second fires when the last report was nonzero and is older than two
        ' minutes, so a backlog is re-reported every two minutes until a zero report is sent. The
        ' third fires when the last report was zero and the current count is above the trigger
        ' level. The non-short-circuit And and Or evaluate every part, so the setting is read on
        ' each call.
        Dim broadcastWebMessageCount As Boolean =
            (unbroadcastWebappMessageTime < checkTime_AtMostOneHourAgo) _
        Or (unbroadcastWebappMessageCount > 0 And
            unbroadcastWebappMessageTime < checkTime_AtMostTwoMinutesAgo) _
        Or (unbroadcastWebappMessageCount = 0 And
            unbroadcastWebappMessageCountNow > Settings.getNumericValue(Setting_Name_MessageCount_TriggerLevel))

        ' Before anything has ever been sent, an empty job list is not reported, even though the
        ' one-hour rule is true for Date.MinValue.
        If unbroadcastWebappMessageCountNow = 0 And unbroadcastWebappMessageTime = Date.MinValue Then
            broadcastWebMessageCount = False
        End If

        If broadcastWebMessageCount Then
            WebappMessageProcessing.SendJobCountReport(unbroadcastWebappMessageCountNow)
            ' State changes only when a report is sent, so the timing rules measure from the last
            ' send, not from the last check. A report of zero puts the worker back under the
            ' trigger and one-hour rules.
            unbroadcastWebappMessageCount = unbroadcastWebappMessageCountNow
            unbroadcastWebappMessageTime = Now

        End If
    End Sub

    ''' <summary>
    ''' Reads every row of sql_Scheduled_Jobs_List into a ScheduledTask, one per row in query order.
    ''' It is Shared and is also used by the overload of updateSageUseTimeStamps. The id, content,
    ''' time, once-only, last-run and source columns are converted directly, so a DBNull in any of
    ''' them throws InvalidCastException out of this function and the whole pass; only the two
    ''' columns below have fallbacks.
    ''' </summary>
    Friend Shared Function LoadJobRows() As List(Of ScheduledTask)
        Dim scheduledItems As New List(Of ScheduledTask)
        Dim skillsJobResults As DataTable = Globals.Gateway.ExecuteQuery(sql_Scheduled_Jobs_List, Nothing, 0)
        For Each scheduledItemDataRow As DataRow In skillsJobResults.Rows
            Dim jobData = New ScheduledTask

            jobData.TaskId = CInt(scheduledItemDataRow(CommonDbColumn_ScheduledItemId))
            ' The stored integer is cast to ModuleNameHelper.ModuleKind without a range check.
            jobData.Target = CType(CInt(scheduledItemDataRow(CommonDbColumn_ScheduledContent)), ModuleNameHelper.ModuleKind)
            jobData.RunAt = CDate(scheduledItemDataRow(CommonDbColumn_ScheduledTime))
            jobData.Recurring = CBool(scheduledItemDataRow(CommonDbColumn_OnlyRunOnce))
            jobData.LastRun = CDate(scheduledItemDataRow(CommonDbColumn_LastRunTime))
            jobData.Source = CStr(scheduledItemDataRow(CommonDbColumn_LastRunParameters))

            Try
                ' CStr of DBNull throws InvalidCastException, so a null parameters column yields
                ' an empty Destination, and handlers that deserialize Destination then receive an
                ' empty string.
                jobData.Destination = CStr(scheduledItemDataRow(CommonDbColumn_ScheduledParameters))
            Catch ex As InvalidCastException
                jobData.Destination = String.Empty
            End Try

            Try
                ' A null suspended column is treated as not queued, so the row is processed.
                jobData.Queued = CBool(scheduledItemDataRow(commonSql_Common_ColumnName_jobSuspended))
            Catch ex As InvalidCastException
                jobData.Queued = False
            End Try

            scheduledItems.Add(jobData)
        Next
        Return scheduledItems
    End Function

    ''' <summary>
    ''' Runs the job if it is due. A recurring job is due at most once per calendar day: after
    ''' today's time of day taken from RunAt, and only if LastRun is not today. A one-off job is due
    ''' once RunAt itself has passed. Example: a recurring RunAt at 13:00, LastRun yesterday and the
    ''' time now 14:10 give today 13:00 &lt;= now, so the job runs; after a successful run LastRun
    ''' becomes Today, so the job is skipped until midnight.
    ''' </summary>
    Friend Sub RunJobIfScheduled(ByVal jobData As ScheduledTask)
        ' LastRun is compared with Today, which is midnight, so the equality holds only for a
        ' LastRun stored without a time of day, which is how scheduledItemRun writes it.
        If Not jobData.Recurring OrElse jobData.LastRun <> Today Then
            ' Only RunAt's hour, minute and second are used here; its date part matters only for
            ' one-off jobs.
            Dim lastRunTimeToday As Date = New Date(Today.Year, Today.Month, Today.Day,
                                                    jobData.RunAt.Hour, jobData.RunAt.Minute, jobData.RunAt.Second)
            ' With the non-short-circuit And, both sides are evaluated, and each side only
            ' compares dates.
            If (jobData.Recurring And lastRunTimeToday <= Now) Or (Not jobData.Recurring And jobData.RunAt <= Now) Then
                scheduledItemRun(jobData)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Dispatches one due job by its Source text to the matching operation, then records the
    ''' outcome. Destination holds the job's JSON payload, whose shape depends on the case.
    ''' runCompletedSuccessfully stays False for an unknown Source and for handled failures, and in
    ''' that case the row is left as it is and is tried again on the next pass.
    ''' </summary>
    Private Sub scheduledItemRun(ByVal jobData As ScheduledTask)
        ' Cleared only in the bulk-load retiming branch, which then leaves LastRun unchanged even
        ' after a successful run.
        Dim updateLastRunTime As Boolean = True

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Scheduled Job Found and being run: " & jobData.TaskId & " - " & jobData.Source & ".", 64010, 0, 0)

        Dim runCompletedSuccessfully As Boolean = False
        ' Exceptions that a case does not catch, such as JSON that fails to deserialize or a
        ' failing call, propagate through the pass to RunLoop, which logs them and restarts. The
        ' row is not updated and will be met again.
        Select Case jobData.Source
            Case skillJob_Scheduled_UpdateSageData
                ' Destination holds a JSON string giving the path of the file to import; only the
                ' file name appears in the start and end messages.
                Dim filePath As String = JsonConvert.DeserializeObject(Of String)(jobData.Destination)
                Dim importer As New DayBookImporter With {._sourcePath = filePath}
                ' Runs the importer's ImportDayBook through the shared locking wrapper with the
                ' task, a label, start and end messages, connection 0, the thread context and the
                ' standard locking time span; the wrapper's Boolean result becomes the job's
                ' success. Most cases below follow this same pattern with a different action and
                ' different messages.
                runCompletedSuccessfully = JobContext.wrapExecutionWithLockingMechanism(AddressOf importer.ImportDayBook,
                                                                                        jobData,
                                                                                        JOB_NAME_Scheduled_UpdatedDataFile,
                                                                                        "Updating DataCache: " & System.IO.Path.GetFileName(filePath) & " - started",
                                                                                        "Updating DataCache: " & System.IO.Path.GetFileName(filePath) & " - completed",
                                                                                        0,
                                                                                        StartupCoordinator.GetThreadContext(),
                                                                                        JobContext.getLockingTimeSpan())

            Case "InsertOrUpdatePurchaseOrder"
                ' The payload is a serialized PurchaseOrder. Its id is used only in the messages,
                ' and the method bound on the deserialized order performs the save.
                Dim order As PurchaseOrder = JsonConvert.DeserializeObject(Of PurchaseOrder)(jobData.Destination, JsonSettings.DefaultOptions)
                runCompletedSuccessfully = JobContext.wrapExecutionWithLockingMechanism(AddressOf order.insertOrUpdatePo,
                                                                                        jobData,
                                                                                        "Saving Purchase Order",
                                                                                        "Purchase Order " & order.id & " being saved",
                                                                                        "Purchase Order " & order.id & " saved",
                                                                                        0,
                                                                                        StartupCoordinator.GetThreadContext(), JobContext.getLockingTimeSpan())

            Case "InsertOrUpdatePurchaseOrderAndEmailSupplier"
                Dim order As PurchaseOrder = JsonConvert.DeserializeObject(Of PurchaseOrder)(jobData.Destination, JsonSettings.DefaultOptions)
                runCompletedSuccessfully = JobContext.wrapExecutionWithLockingMechanism(AddressOf order.insertOrUpdatePoAndEmailSupplier,
                                                                                        jobData,
                                                                                        "Saving Purchase Order",
                                                                                        "Purchase Order " & order.id & " being saved",
                                                                                        "Purchase Order " & order.id & " saved",
                                                                                        0,
                                                                                        StartupCoordinator.GetThreadContext(), JobContext.getLockingTimeSpan())

            Case "EmailSupplierNewPurchaseOrder"
                ' Only the id is taken from the payload; the order is reloaded by that id, so the
                ' email reflects the stored order. This call is not wrapped in the locking
                ' mechanism.
                runCompletedSuccessfully = PurchaseOrderProcessing.GetPurchaseOrderById(JsonConvert.DeserializeObject(Of PurchaseOrder)(jobData.Destination, JsonSettings.DefaultOptions).id, 0).emailSupplier(PurchaseOrderDocumentType.NEW_PO)

            Case "UpdatePurchaseOrderIfReferenceMatches"
                Dim order As PurchaseOrder = JsonConvert.DeserializeObject(Of PurchaseOrder)(jobData.Destination, JsonSettings.DefaultOptions)
                runCompletedSuccessfully = JobContext.wrapExecutionWithLockingMechanism(AddressOf order.updateIfReferenceMatches,
                                                                                        jobData,
                                                                                        "Updating Purchase Order",
                                                                                        "Purchase Order " & order.id & " being updated",
                                                                                        "Purchase Order " & order.id & " updated",
                                                                                        0,
                                                                                        StartupCoordinator.GetThreadContext(), JobContext.getLockingTimeSpan())

            Case "UpdatePurchaseOrderAndEmailSupplierUpdated"
                Dim order As PurchaseOrder = JsonConvert.DeserializeObject(Of PurchaseOrder)(jobData.Destination, JsonSettings.DefaultOptions)
                runCompletedSuccessfully = JobContext.wrapExecutionWithLockingMechanism(AddressOf order.updateIfReferenceMatchesAndEmailSupplierUpdated,
                                                                                        jobData,
                                                                                        "Updating Purchase Order",
                                                                                        "Purchase Order " & order.id & " being updated",
                                                                                        "Purchase Order " & order.id & " updated",
                                                                                        0,
                                                                                        StartupCoordinator.GetThreadContext(), JobContext.getLockingTimeSpan())

            Case "UpdatePurchaseOrderAndEmailSupplierCancelled"
                Dim order As PurchaseOrder = JsonConvert.DeserializeObject(Of PurchaseOrder)(jobData.Destination, JsonSettings.DefaultOptions)
                runCompletedSuccessfully = JobContext.wrapExecutionWithLockingMechanism(AddressOf order.updateIfReferenceMatchesAndEmailSupplierCancelled,
                                                                                        jobData,
                                                                                        "Updating Purchase Order",
                                                                                        "Purchase Order " & order.id & " being updated",
                                                                                        "Purchase Order " & order.id & " updated",
                                                                                        0,
                                                                                        StartupCoordinator.GetThreadContext(), JobContext.getLockingTimeSpan())

            Case Setting_Name_ProductsBinLocationSwapDuplication
                ' Uses JobTimeouts.DefaultTimeout rather than getLockingTimeSpan. The retiming
                ' below runs whenever the special scheduling mode is on, whether the module job
                ' succeeded or not.
                runCompletedSuccessfully = JobContext.wrapExecutionWithLockingMechanism(AddressOf ScheduledModuleJob.Run,
                                                                                        jobData,
                                                                                        "Running scheduled module job",
                                                                                        "Scheduled module job started",
                                                                                        "Scheduled module job completed",
                                                                                        0,
                                                                                        StartupCoordinator.GetThreadContext(), JobContext.JobTimeouts.DefaultTimeout)
                If Not Settings.getBooleanValue(Setting_Name_TSC_BulkLoad_Special_Scheduling_Mode) Then
                    Exit Select
                End If

                ' Hour of day for daily jobs: a missing or non-numeric setting parses to 0, and
                ' anything below 5 is raised to 5. Examples: "3" gives 5, "7" gives 7, and "x"
                ' gives 5.
                Dim bulkLoadWorkTimeScheduleStr As String = Settings.getValue(Setting_Name_BulkLoad_Time_Of_Day)
                Dim bulkLoadWorkTimeScheduleNumeric As Integer = 0
                Integer.TryParse(bulkLoadWorkTimeScheduleStr, bulkLoadWorkTimeScheduleNumeric)
                If bulkLoadWorkTimeScheduleNumeric < 5 Then
                    bulkLoadWorkTimeScheduleNumeric = 5
                End If

                ' Only the parsed integer is placed between the two SQL fragments, so the setting
                ' text itself never reaches the SQL.
                Dim jobTimeUpdateSql As String = sql_RetimeDailyJobsToHour_Start & bulkLoadWorkTimeScheduleNumeric.ToString() & sql_RetimeDailyJobsToHour_End

                DirectCast(Globals.Gateway, DatabaseBase).ExecuteBatch(jobTimeUpdateSql, Nothing, 0, False)
                ' With LastRun left unchanged, the recurring job stays due, so it runs again on
                ' later passes of the same day.
                updateLastRunTime = False

            Case "CreateSingleTransaction"
                ' HeaderData's ToString supplies the text of the start and end messages.
                Dim headerData As HeaderData = JsonConvert.DeserializeObject(Of HeaderData)(jobData.Destination, JsonSettings.DefaultOptions)
                runCompletedSuccessfully = JobContext.wrapExecutionWithLockingMechanism(AddressOf headerData.createSingleTransactionPostOnceLoggedOn,
                                                                                        jobData,
                                                                                        "Creating Transaction",
                                                                                        "Transaction " & headerData.ToString() & " being created",
                                                                                        "Transaction " & headerData.ToString() & " created",
                                                                                        0,
                                                                                        StartupCoordinator.GetThreadContext(), JobContext.getLockingTimeSpan())

            Case "CreateTransactions"
                Dim creator As TransactionCreator = JsonConvert.DeserializeObject(Of TransactionCreator)(jobData.Destination, JsonSettings.DefaultOptions)
                runCompletedSuccessfully = JobContext.wrapExecutionWithLockingMechanism(AddressOf creator.createTransactions,
                                                                                        jobData,
                                                                                        "Creating Transactions",
                                                                                        "Transactions being created",
                                                                                        "Transactions created",
                                                                                        0,
                                                                                        StartupCoordinator.GetThreadContext(), JobContext.getLockingTimeSpan())

            Case "WebTableUpdate"
                PurchaseOrderControlWebIntegration.BackgroundServiceBinding.SendTableUpdate(JsonConvert.DeserializeObject(Of WebappMessageProcessing.WebTableUpdateJobDetails)(jobData.Destination))
                ' Success is set unconditionally once SendTableUpdate returns; the retry variant
                ' below is handled identically.
                runCompletedSuccessfully = True

            Case "WebTableUpdateRetry"
                PurchaseOrderControlWebIntegration.BackgroundServiceBinding.SendTableUpdate(JsonConvert.DeserializeObject(Of WebappMessageProcessing.WebTableUpdateJobDetails)(jobData.Destination))
                runCompletedSuccessfully = True

            Case "UploadDocument"
                Dim documentWrapper As DocumentWrapper = JsonConvert.DeserializeObject(Of DocumentWrapper)(jobData.Destination)
                ' The upload result decides success; a False result leaves the row for the next
                ' pass.
                runCompletedSuccessfully = WebappMessageProcessing.UploadAttachment(documentWrapper.filename, documentWrapper.document)

            Case "DownloadDocument"
                Dim requestMessage As GeneralRequestMessage = JsonConvert.DeserializeObject(Of GeneralRequestMessage)(jobData.Destination)
                ' Looks up the stored document on the related object and downloads only when that
                ' document is not already present on disk; connection 0 is used.
                runCompletedSuccessfully = checkIfAnyFilesToDownload(requestMessage.document, requestMessage.relatedModule, requestMessage.relatedObjectId, 0)

            Case "DocumentAttachedNotification"
                ' Reloads the order by the payload's id before sending the document-attached
                ' notification; success is set once the send returns.
                PurchaseOrderProcessing.SendPurchaseOrderEmail(PurchaseOrderProcessing.GetPurchaseOrderById(JsonConvert.DeserializeObject(Of PurchaseOrder)(jobData.Destination).id, 0), PurchaseOrderEmailType.DOCUMENT_ATTACHED_NOTIFICATION, 0, Nothing, Nothing)
                runCompletedSuccessfully = True

            Case "PurchaseOrderEmail"
                Dim poEmail As PurchaseOrderEmail = JsonConvert.DeserializeObject(Of PurchaseOrderEmail)(jobData.Destination)
                Dim po As PurchaseOrder = poEmail.po
                Dim emailType As PurchaseOrderEmailType = poEmail.emailType
                ' The payload's order is replaced by the stored one, so the email uses current
                ' data; only id and emailType come from the payload.
                po = PurchaseOrderProcessing.GetPurchaseOrderById(po.id, 0)
                Try
                    PurchaseOrderProcessing.SendPurchaseOrderEmail(po, emailType, 0, Nothing, Nothing)
                    runCompletedSuccessfully = True
                Catch ex As Exception
                    ' Send failures are logged as warnings and the row stays for a retry, instead
                    ' of the exception ending the pass.
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Error sending Purchase Order email: " & ex.ToString(), 64040, 0, 0)
                    runCompletedSuccessfully = False
                End Try

            Case "LinkPurchaseInvoices"
                Try
                    ' Any exception is logged and runCompletedSuccessfully stays False, so the row
                    ' is retried.
                    runCompletedSuccessfully = JsonConvert.DeserializeObject(Of HeaderData)(jobData.Destination, JsonSettings.DefaultOptions).linkPurchaseInvoicesToPurchaseOrders()
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Error linking Purchase Invoices to Purchase Orders: " & ex.ToString(), 64030, 0, 0)
                End Try

            Case skillJob_Scheduled_ConfirmDeliveryInSage
                Dim order As PurchaseOrder = JsonConvert.DeserializeObject(Of PurchaseOrder)(jobData.Destination, JsonSettings.DefaultOptions)
                runCompletedSuccessfully = JobContext.wrapExecutionWithLockingMechanism(AddressOf order.recordDeliveryInSage,
                                                                                        jobData,
                                                                                        "Recording Deliveries in Ledger",
                                                                                        "Purchase Order " & order.id & " delivery being recorded in Ledger",
                                                                                        "Purchase Order " & order.id & " delivery recorded in Ledger",
                                                                                        0,
                                                                                        StartupCoordinator.GetThreadContext(), JobContext.getLockingTimeSpan())

            Case skillJob_Scheduled_CancelDeliveriesInSage
                ' The payload carries a cancellation object; its thePo.id appears in the messages.
                Dim cancellation = JsonConvert.DeserializeObject(Of PurchaseOrderProcessing.PurchaseOrderDeliveryCancellation)(jobData.Destination, JsonSettings.DefaultOptions)
                runCompletedSuccessfully = JobContext.wrapExecutionWithLockingMechanism(AddressOf cancellation.cancelDeliveriesInSage,
                                                                                        jobData,
                                                                                        "Recording Deliveries in Ledger",
                                                                                        "Purchase Order " & cancellation.thePo.id & " deliveries being cancelled in Ledger",
                                                                                        "Purchase Order " & cancellation.thePo.id & " deliveries cancelled in Ledger",
                                                                                        0,
                                                                                        StartupCoordinator.GetThreadContext(), JobContext.getLockingTimeSpan())

            Case fj_ScheduledTask_PopulateWithOutstandingPos_ExistingOnRecursiveLayers_NewItems_OnOrderQuantities_ForEditedPurchaseOrder
                Try
                    Dim editedOrder = JsonConvert.DeserializeObject(Of EditedPurchaseOrder)(jobData.Destination, JsonSettings.DefaultOptions)
                    runCompletedSuccessfully = JobContext.wrapExecutionWithLockingMechanism(AddressOf editedOrder.updateOnOrderQuantitiesForEditedPurchaseOrder,
                                                                                            jobData,
                                                                                            "Updating Product Code Lists",
                                                                                            "Purchase Order " & editedOrder.poPreviousVersion.id & " product code lists being updated",
                                                                                            "Purchase Order " & editedOrder.poPreviousVersion.id & " product code lists updated",
                                                                                            0,
                                                                                            StartupCoordinator.GetThreadContext(), JobContext.getLockingTimeSpan())
                Catch ex As NullReferenceException
                    ' Only a NullReferenceException is caught, such as one from a null payload or
                    ' a payload without poPreviousVersion; the row then stays for a retry, and
                    ' other exceptions still end the pass.
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Database Error - In JobFunctions.vb: Error occurred when running skillJob_Scheduled_UpdateProductOnOrderQuantitySet.", 64027, 0, 0)
                End Try

            Case "CustomerReminders"
                Dim payload As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(jobData.Destination)
                ' DeserializeObject returns Nothing for a JSON null; that case is logged and
                ' leaves success False, so the row is kept.
                If payload Is Nothing Then
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Database Error - In JobFunctions.vb: Error occurred when reading the customer reminder parameters.", 64036, 0, 0)
                    Exit Select
                End If
                Dim firstIdList As List(Of Integer) = Nothing
                ' Each id list is optional. A key that is present with a null value gives an empty
                ' list, but a missing key throws KeyNotFoundException from the Dictionary indexer.
                ' Values are JSON arrays of strings parsed with Integer.Parse, so a non-numeric
                ' entry throws FormatException.
                If payload(JsonProperty_objectIdHolder) Is Nothing Then
                    firstIdList = New List(Of Integer)
                Else
                    firstIdList = JsonConvert.DeserializeObject(Of List(Of String))(payload(JsonProperty_objectIdHolder)).ConvertAll(
                        Function(s As String) Integer.Parse(s))
                End If
                Dim secondIdList As List(Of Integer) = Nothing
                If payload(JsonProperty_documentGroupIdHolder) Is Nothing Then
                    secondIdList = New List(Of Integer)
                Else
                    secondIdList = JsonConvert.DeserializeObject(Of List(Of String))(payload(JsonProperty_documentGroupIdHolder)).ConvertAll(
                        Function(s As String) Integer.Parse(s))
                End If

                ' CBool on the string accepts "True", "False" and numeric text; a missing key
                ' throws.
                Dim integrationEnabled As Boolean = CBool(payload("integrationEnabled"))
                ' Object ids come first, then document-group ids, in the single list passed to
                ' GetCustomersForReminders.
                Dim combinedIdList As New List(Of Integer)
                combinedIdList.AddRange(firstIdList)
                combinedIdList.AddRange(secondIdList)

                ' CBool turns whatever GetCustomersForReminders returns into the success flag.
                runCompletedSuccessfully = CBool(CreditControllerOperations.GetCustomersForReminders(integrationEnabled, combinedIdList))

            Case "CustomerRemindersByAccount"
                Dim dicPara As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(jobData.Destination)
                Dim accountList As List(Of String) = Nothing
                ' Account identifiers stay strings and are not parsed as integers.
                If dicPara(JsonProperty_objectIdHolder) Is Nothing Then
                    accountList = New List(Of String)
                Else
                    accountList = JsonConvert.DeserializeObject(Of List(Of String))(dicPara(JsonProperty_objectIdHolder))
                End If
                runCompletedSuccessfully = CBool(CreditControllerOperations.GetCustomersForReminders(CBool(dicPara("includeAll")), accountList))

            Case "AgencyLinks"
                ' This job reads its list only from the document-group key.
                Dim dicPara As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(jobData.Destination)
                Dim agencyList As List(Of String) = Nothing
                If dicPara(JsonProperty_documentGroupIdHolder) Is Nothing Then
                    agencyList = New List(Of String)
                Else
                    agencyList = JsonConvert.DeserializeObject(Of List(Of String))(dicPara(JsonProperty_documentGroupIdHolder))
                End If
                runCompletedSuccessfully = CreditControllerOperations.UpdateAgencyLinks(agencyList)

            Case "LedgerDocumentFetch"
                Dim payload As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(jobData.Destination)

                Dim productCodeEntriesUpdatedList As List(Of Integer) = Nothing
                If payload(JsonProperty_objectIdHolder) Is Nothing Then
                    productCodeEntriesUpdatedList = New List(Of Integer)
                Else
                    productCodeEntriesUpdatedList = JsonConvert.DeserializeObject(Of List(Of String))(payload(JsonProperty_objectIdHolder)).ConvertAll(Function(s As String) Integer.Parse(s))
                End If

                Dim toolEntriesUpdatedList As List(Of Integer) = Nothing
                If payload(JsonProperty_documentGroupIdHolder) Is Nothing Then
                    toolEntriesUpdatedList = New List(Of Integer)
                Else
                    toolEntriesUpdatedList = JsonConvert.DeserializeObject(Of List(Of String))(payload(JsonProperty_documentGroupIdHolder)).ConvertAll(Function(s As String) Integer.Parse(s))
                End If

                ' Product code entries come first, then tool entries, in one layer list.
                Dim dataCacheUpdatedLayers As List(Of Integer) = New List(Of Integer)
                dataCacheUpdatedLayers.AddRange(productCodeEntriesUpdatedList)
                dataCacheUpdatedLayers.AddRange(toolEntriesUpdatedList)

                ' The document type is an integer string cast to the enum without a range check.
                Dim documentType As LedgerDocumentFunctions.SageDocumentType = CType(CInt(payload(JsonProperty_SageDocumentType)), LedgerDocumentFunctions.SageDocumentType)

                runCompletedSuccessfully = Globals.Database.ProcessLedgerDocuments(documentType, dataCacheUpdatedLayers)

            Case "LedgerDocumentFetchFiltered"
                Dim payload As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(jobData.Destination)
                If payload(JsonProperty_objectIdHolder) IsNot Nothing Then
                    JsonConvert.DeserializeObject(Of List(Of String))(payload(JsonProperty_objectIdHolder)).ConvertAll(Function(s As String) Integer.Parse(s))
                End If

                Dim secondIdList As List(Of Integer) = Nothing
                If payload(JsonProperty_documentGroupIdHolder) Is Nothing Then
                    secondIdList = New List(Of Integer)
                Else
                    secondIdList = JsonConvert.DeserializeObject(Of List(Of String))(payload(JsonProperty_documentGroupIdHolder)).ConvertAll(Function(s As String) Integer.Parse(s))
                End If

                Dim dataCacheUpdatedLayers As List(Of Integer) = New List(Of Integer)
                dataCacheUpdatedLayers.AddRange(secondIdList)

                Dim filterIdList As List(Of Integer) = Nothing
                If payload(JsonProperty_userAssociateIdHolder) Is Nothing Then
                    filterIdList = New List(Of Integer)
                Else
                    filterIdList = JsonConvert.DeserializeObject(Of List(Of String))(payload(JsonProperty_userAssociateIdHolder)).ConvertAll(Function(s As String) Integer.Parse(s))
                End If

                Dim documentType As LedgerDocumentFunctions.SageDocumentType = CType(CInt(payload(JsonProperty_SageDocumentType)), LedgerDocumentFunctions.SageDocumentType)

                ' The layer list holds only the document-group ids; the user-associate ids are
                ' passed separately as a filter.
                runCompletedSuccessfully = Globals.Database.ProcessLedgerDocumentsWithItems(documentType, dataCacheUpdatedLayers, filterIdList)

            Case "DralaNixOrders"
                Dim payload As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(jobData.Destination)
                Dim firstIdList As List(Of Integer) = Nothing
                If payload(JsonProperty_objectIdHolder) Is Nothing Then
                    firstIdList = New List(Of Integer)
                Else
                    firstIdList = JsonConvert.DeserializeObject(Of List(Of String))(payload(JsonProperty_objectIdHolder)).ConvertAll(Function(s As String) Integer.Parse(s))
                End If
                Dim secondIdList As List(Of Integer) = Nothing
                If payload(JsonProperty_documentGroupIdHolder) Is Nothing Then
                    secondIdList = New List(Of Integer)
                Else
                    secondIdList = JsonConvert.DeserializeObject(Of List(Of String))(payload(JsonProperty_documentGroupIdHolder)).ConvertAll(Function(s As String) Integer.Parse(s))
                End If
                Dim thirdIdList As List(Of Integer) = Nothing
                If payload(JsonProperty_userAssociateIdHolder) Is Nothing Then
                    thirdIdList = New List(Of Integer)
                Else
                    thirdIdList = JsonConvert.DeserializeObject(Of List(Of String))(payload(JsonProperty_userAssociateIdHolder)).ConvertAll(Function(s As String) Integer.Parse(s))
                End If
                ' The three lists are passed in key order: object ids, then document-group ids,
                ' then user-associate ids.
                runCompletedSuccessfully = DralaNixIntegrationService.ProcessOrders(firstIdList, secondIdList, thirdIdList)

            Case "PurchaseOrderIdList"
                Dim payload As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(jobData.Destination)
                Dim purchaseOrderIdList As List(Of Integer) = Nothing
                If payload(JsonProperty_documentGroupIdHolder) Is Nothing Then
                    purchaseOrderIdList = New List(Of Integer)
                Else
                    purchaseOrderIdList = JsonConvert.DeserializeObject(Of List(Of String))(payload(JsonProperty_documentGroupIdHolder)).ConvertAll(Function(s As String) Integer.Parse(s))
                End If
                runCompletedSuccessfully = PurchaseOrderProcessing.ApplyExternalInvoices(purchaseOrderIdList)

            Case fj_Scheduled_CreateProductInSage
                Dim product As ProductCode = JsonConvert.DeserializeObject(Of ProductCode)(jobData.Destination, JsonSettings.DefaultOptions)
                runCompletedSuccessfully = JobContext.wrapExecutionWithLockingMechanism(AddressOf product.createProductRecordInSage,
                                                                                        jobData,
                                                                                        "Updating Product in Ledger",
                                                                                        "Product " & product.STOCK_CODE & " being created",
                                                                                        "Product " & product.STOCK_CODE & " created",
                                                                                        0,
                                                                                        StartupCoordinator.GetThreadContext(), JobContext.getLockingTimeSpan())

            Case fj_Scheduled_UpdateProductInSage
                Dim product As ProductCode = JsonConvert.DeserializeObject(Of ProductCode)(jobData.Destination, JsonSettings.DefaultOptions)
                runCompletedSuccessfully = JobContext.wrapExecutionWithLockingMechanism(AddressOf product.updateProductRecordInSage,
                                                                                        jobData,
                                                                                        "Updating Product in Ledger",
                                                                                        "Product " & product.STOCK_CODE & " being updated",
                                                                                        "Product " & product.STOCK_CODE & " updated",
                                                                                        0,
                                                                                        StartupCoordinator.GetThreadContext(), JobContext.getLockingTimeSpan())

            Case fj_Scheduled_UpdateOrCreateProductInSage
                Dim product As ProductCode = JsonConvert.DeserializeObject(Of ProductCode)(jobData.Destination, JsonSettings.DefaultOptions)
                runCompletedSuccessfully = JobContext.wrapExecutionWithLockingMechanism(AddressOf product.updateProductRecordInSageCreatingIfNotPresent,
                                                                                        jobData,
                                                                                        "Updating Product in Ledger",
                                                                                        "Product " & product.STOCK_CODE & " being updated",
                                                                                        "Product " & product.STOCK_CODE & " updated",
                                                                                        0,
                                                                                        StartupCoordinator.GetThreadContext(), JobContext.getLockingTimeSpan())

            Case skillJob_Scheduled_ExportIntegrationDetailsFromEditionUK
                runCompletedSuccessfully = StartupChecks.CheckLicense()

            Case skillJob_Scheduled_UserSpecified_Scheduled_Items
                ' Uses the same three keys as the other list jobs, but keeps the values as
                ' strings.
                Dim dicPara As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(jobData.Destination)
                Dim listDocGroupUserIds As List(Of String) = Nothing
                If dicPara(JsonProperty_objectIdHolder) Is Nothing Then
                    listDocGroupUserIds = New List(Of String)
                Else
                    listDocGroupUserIds = JsonConvert.DeserializeObject(Of List(Of String))(dicPara(JsonProperty_objectIdHolder))
                End If
                Dim docGroupIdList As List(Of String) = Nothing
                If dicPara(JsonProperty_documentGroupIdHolder) Is Nothing Then
                    docGroupIdList = New List(Of String)
                Else
                    docGroupIdList = JsonConvert.DeserializeObject(Of List(Of String))(dicPara(JsonProperty_documentGroupIdHolder))
                End If

                Dim listUserAssociateDocGroupIds As List(Of String) = Nothing
                If dicPara(JsonProperty_userAssociateIdHolder) Is Nothing Then
                    listUserAssociateDocGroupIds = New List(Of String)
                Else
                    listUserAssociateDocGroupIds = JsonConvert.DeserializeObject(Of List(Of String))(dicPara(JsonProperty_userAssociateIdHolder))
                End If
                runCompletedSuccessfully = BullhornIntegrationService.ProcessCustomerAccounts(listDocGroupUserIds, docGroupIdList, listUserAssociateDocGroupIds)

            Case "ReminderEmails"
                Dim dicPara As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(jobData.Destination)
                Dim firstList As List(Of String) = Nothing
                If dicPara(JsonProperty_objectIdHolder) Is Nothing Then
                    firstList = New List(Of String)
                Else
                    firstList = JsonConvert.DeserializeObject(Of List(Of String))(dicPara(JsonProperty_objectIdHolder))
                End If
                Dim secondList As List(Of String) = Nothing
                If dicPara(JsonProperty_documentGroupIdHolder) Is Nothing Then
                    secondList = New List(Of String)
                Else
                    secondList = JsonConvert.DeserializeObject(Of List(Of String))(dicPara(JsonProperty_documentGroupIdHolder))
                End If
                Dim thirdList As List(Of String) = Nothing
                If dicPara(JsonProperty_userAssociateIdHolder) Is Nothing Then
                    thirdList = New List(Of String)
                Else
                    thirdList = JsonConvert.DeserializeObject(Of List(Of String))(dicPara(JsonProperty_userAssociateIdHolder))
                End If
                runCompletedSuccessfully = CustomerCommandProcessor.SendReminderEmails(firstList, secondList, thirdList)

            Case "RefreshCostCaches"
                Dim payload As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(jobData.Destination)
                Dim firstIdList As List(Of Integer) = Nothing
                If payload(JsonProperty_objectIdHolder) Is Nothing Then
                    firstIdList = New List(Of Integer)
                Else
                    firstIdList = JsonConvert.DeserializeObject(Of List(Of String))(payload(JsonProperty_objectIdHolder)).ConvertAll(Function(s As String) Integer.Parse(s))
                End If
                Dim secondIdList As List(Of Integer) = Nothing
                If payload(JsonProperty_documentGroupIdHolder) Is Nothing Then
                    secondIdList = New List(Of Integer)
                Else
                    secondIdList = JsonConvert.DeserializeObject(Of List(Of String))(payload(JsonProperty_documentGroupIdHolder)).ConvertAll(Function(s As String) Integer.Parse(s))
                End If
                Dim thirdIdList As List(Of Integer) = Nothing
                If payload(JsonProperty_userAssociateIdHolder) Is Nothing Then
                    thirdIdList = New List(Of Integer)
                Else
                    thirdIdList = JsonConvert.DeserializeObject(Of List(Of String))(payload(JsonProperty_userAssociateIdHolder)).ConvertAll(Function(s As String) Integer.Parse(s))
                End If
                runCompletedSuccessfully = PurchaseOrderProcessing.RefreshCostCaches(firstIdList, secondIdList, thirdIdList)

            Case "SyncProjectsForSplits"
                Dim payload As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(jobData.Destination)
                Dim firstIdList As List(Of Integer) = Nothing
                If payload(JsonProperty_objectIdHolder) Is Nothing Then
                    firstIdList = New List(Of Integer)
                Else
                    firstIdList = JsonConvert.DeserializeObject(Of List(Of String))(payload(JsonProperty_objectIdHolder)).ConvertAll(Function(s As String) Integer.Parse(s))
                End If
                Dim secondIdList As List(Of Integer) = Nothing
                If payload(JsonProperty_documentGroupIdHolder) Is Nothing Then
                    secondIdList = New List(Of Integer)
                Else
                    secondIdList = JsonConvert.DeserializeObject(Of List(Of String))(payload(JsonProperty_documentGroupIdHolder)).ConvertAll(Function(s As String) Integer.Parse(s))
                End If
                Dim thirdIdList As List(Of Integer) = Nothing
                If payload(JsonProperty_userAssociateIdHolder) Is Nothing Then
                    thirdIdList = New List(Of Integer)
                Else
                    thirdIdList = JsonConvert.DeserializeObject(Of List(Of String))(payload(JsonProperty_userAssociateIdHolder)).ConvertAll(Function(s As String) Integer.Parse(s))
                End If
                runCompletedSuccessfully = PurchaseOrderProcessing.SyncProjectsForSplits(firstIdList, secondIdList, thirdIdList)

            Case JOB_NAME_Scheduled_DataCacheUpdate
                Dim details As UpdateDataCacheScheduledJobDetails = JsonConvert.DeserializeObject(Of UpdateDataCacheScheduledJobDetails)(jobData.Destination)
                ' All four arguments come from the deserialized details object; success is the
                ' result of UpdateDataCache.
                runCompletedSuccessfully = ContextCleanup.UpdateDataCache(details.dataCacheRow, details.fileLastModifiedTime, details.updateType, details.dataFileType)

            Case "ControlWebRequest"
                ' Destination is passed unchanged to the generic response processor, and the job
                ' succeeds only if that response's operationSucceeded flag is True.
                runCompletedSuccessfully = WebappMessageProcessing.processSupportTicketMessagesResponse(Of PurchaseOrderProcessing.PurchaseOrderControlWebResponse)(jobData.Destination).operationSucceeded

            Case "ServerSync"
                ' Destination is passed raw, without JSON deserialization.
                ServerSyncJob.FlushAll(jobData.Destination)
                runCompletedSuccessfully = True

            Case "SendQueuedEmails"
                EmailDispatcher.StartSending(0)
                runCompletedSuccessfully = True

            Case "ExportDayBookDetails"
                ' The non-generic DeserializeObject returns the JSON string value as an object,
                ' and CStr converts it to the argument.
                DayBookImporter.ExportDetailLines(CStr(JsonConvert.DeserializeObject(jobData.Destination)))
                runCompletedSuccessfully = True

            Case "PostDayBookDocuments"
                Dim payload As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(jobData.Destination)
                ' Without document-group ids nothing is posted, yet the job still counts as
                ' completed.
                If payload(JsonProperty_documentGroupIdHolder) IsNot Nothing Then
                    DayBookImporter.PostDocuments(JsonConvert.DeserializeObject(Of List(Of String))(payload(JsonProperty_documentGroupIdHolder)).ConvertAll(Function(s As String) Integer.Parse(s)))
                End If
                runCompletedSuccessfully = True

            Case "NoOperation"
                ' Completes immediately, so a one-off row is cancelled and a recurring row is
                ' marked as run today.
                runCompletedSuccessfully = True

            Case "CheckProjectCommittedValues"
                Try
                    Dim order As PurchaseOrder = JsonConvert.DeserializeObject(Of PurchaseOrder)(jobData.Destination, JsonSettings.DefaultOptions)
                    runCompletedSuccessfully = JobContext.wrapExecutionWithLockingMechanism(AddressOf order.checkProjectCommittedBucketValuesForProjectsOnThisPo,
                                                                                            jobData,
                                                                                            "Checking project committed values",
                                                                                            "Checking project committed values started",
                                                                                            "Checking project committed values completed",
                                                                                            0,
                                                                                            StartupCoordinator.GetThreadContext(), JobContext.getLockingTimeSpan())
                Catch ex As NullReferenceException
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Database Error - In JobFunctions.vb: Error occurred when checking project committed values.", 64027, 0, 0)
                End Try

            Case "ProcessRecordList"
                Try
                    Dim recordList As List(Of String) = JsonConvert.DeserializeObject(Of List(Of String))(jobData.Destination, JsonSettings.DefaultOptions)
                    Dim holder As New ExtendedRecordContainer.StringListHolder(recordList)
                    runCompletedSuccessfully = JobContext.wrapExecutionWithLockingMechanism(AddressOf holder.Process,
                                                                                            jobData,
                                                                                            "Processing record list",
                                                                                            "Processing record list started",
                                                                                            "Processing record list completed",
                                                                                            0,
                                                                                            StartupCoordinator.GetThreadContext(), JobContext.getLockingTimeSpan())
                Catch ex As NullReferenceException
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Database Error - In JobFunctions.vb: Error occurred when running a scheduled job.", 64041, 0, 0)
                End Try

            Case "AssignAgencyCodes"
                Try
                    ' Splits JobTimeouts.TimeoutSeconds into minutes and seconds for the TimeSpan.
                    ' With the default of 600 this gives 10 minutes and 0 seconds; a value of 90
                    ' would give 1 minute and 30 seconds.
                    Dim timeoutMinutes As Integer = CInt(Int(JobContext.JobTimeouts.TimeoutSeconds / 60))
                    Dim timeoutSeconds As Integer = JobContext.JobTimeouts.TimeoutSeconds Mod 60
                    Dim timeout As New TimeSpan(0, timeoutMinutes, timeoutSeconds)
                    runCompletedSuccessfully = JobContext.wrapExecutionWithLockingMechanism(AddressOf CreditControllerOperations.AssignAgencyCodes,
                                                                                            jobData,
                                                                                            "Assigning agency codes",
                                                                                            "Assigning agency codes started",
                                                                                            "Agency codes assigned",
                                                                                            0,
                                                                                            StartupCoordinator.GetThreadContext(), timeout)
                Catch ex As NullReferenceException
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Database Error - In JobFunctions.vb: Error occurred when running a scheduled job.", 64041, 0, 0)
                End Try

            Case "AgencyRequest"
                Try
                    ' The payload is a two-string Tuple. Any exception, including a
                    ' deserialization error, is logged as a warning and leaves success False.
                    Dim requestValues As Tuple(Of String, String) = JsonConvert.DeserializeObject(Of Tuple(Of String, String))(jobData.Destination, JsonSettings.DefaultOptions)
                    Dim holder As New CreditControllerOperations.TupleHolder(requestValues)
                    holder.Process()
                    runCompletedSuccessfully = True
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Error processing agency request: " & ex.ToString(), 64044, 0, 0)
                End Try

            Case "NoOperationPlaceholder"
                runCompletedSuccessfully = True

        End Select

        ' On success, a recurring job gets LastRun = Today and is passed to Publish unless
        ' updateLastRunTime was cleared, and a one-off job is passed to Cancel. On failure nothing
        ' is written, so the row is considered again on the next pass.
        If runCompletedSuccessfully Then
            If jobData.Recurring Then
                If updateLastRunTime Then
                    jobData.LastRun = Today
                    jobData.Publish(0)
                End If
            Else
                jobData.Cancel(0)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Runs at the start of every outer pass. When a licence with a module list is loaded, it makes
    ''' sure the recurring job tied to module id 128 exists, with its hour taken from the threshold
    ''' setting, and in the special bulk-load mode it retimes jobs through two SQL batches.
    ''' </summary>
    Private Sub updateSageUseTimeStamps()

        If (JsonSettings.CurrentLicence IsNot Nothing) AndAlso (JsonSettings.CurrentLicence.licencedModules IsNot Nothing) Then

            ' Called once per outer pass whenever a licence with modules is present, before the
            ' modules are examined.
            ScheduledTask.LogMessage(Setting_Name_ProductsBinLocationSwapDuplication)

            For Each lm As LicencedModule In JsonSettings.CurrentLicence.licencedModules
                Select Case lm.id
                    Case 128

                        ' Hour for a newly created job's RunAt: non-numeric text gives 0, and
                        ' values above 23 are reset to 0. Examples: "25" gives 0 and "6" gives 6.
                        Dim priorityCheckTimeStr As String = Settings.getValue(Setting_Name_ProductsBinLocationSwapDuplicationThreshold)
                        Dim priorityCheckTimeNumeric As Integer = 0
                        Integer.TryParse(priorityCheckTimeStr, priorityCheckTimeNumeric)
                        If priorityCheckTimeNumeric > 23 Then
                            priorityCheckTimeNumeric = 0
                        End If

                        ' Passes operation id 13 and the hour. The overload creates the row only
                        ' if no row with this Source exists, so a later change to the setting does
                        ' not move an existing row.
                        updateSageUseTimeStamps(Setting_Name_ProductsBinLocationSwapDuplication, 13, priorityCheckTimeNumeric)

                        If Settings.getBooleanValue(Setting_Name_TSC_BulkLoad_Special_Scheduling_Mode) Then
                            ' The first batch retimes one-off jobs; the second retimes daily jobs
                            ' to the bulk-load hour, using the same at-least-5 rule as
                            ' scheduledItemRun.
                            Dim unscheduledJobs As String = sql_RetimeOneOffJobsToNow

                            DirectCast(Globals.Gateway, DatabaseBase).ExecuteBatch(unscheduledJobs, Nothing, 0, False)

                            Dim bulkLoadWorkTimeScheduleStr As String = Settings.getValue(Setting_Name_BulkLoad_Time_Of_Day)
                            Dim bulkLoadWorkTimeScheduleNumeric As Integer = 0
                            Integer.TryParse(bulkLoadWorkTimeScheduleStr, bulkLoadWorkTimeScheduleNumeric)
                            If bulkLoadWorkTimeScheduleNumeric < 5 Then
                                bulkLoadWorkTimeScheduleNumeric = 5
                            End If

                            unscheduledJobs = sql_RetimeDailyJobsToHour_Start & bulkLoadWorkTimeScheduleNumeric.ToString() & sql_RetimeDailyJobsToHour_End

                            DirectCast(Globals.Gateway, DatabaseBase).ExecuteBatch(unscheduledJobs, Nothing, 0, False)

                        End If

                End Select
            Next
        End If
    End Sub

    ''' <summary>
    ''' Creates the named recurring job only if no row with that Source exists. Matching is on the
    ''' exact Source text, and an existing row is left unchanged.
    ''' </summary>
    Private Sub updateSageUseTimeStamps(ByVal jobName As String, ByVal operationId As Integer, ByVal priorityCheckTime As Integer)
        Dim items As List(Of ScheduledTask) = LoadJobRows()

        Dim item As ScheduledTask = Nothing
        ' Stops at the first row with a matching Source; it does not look for duplicates.
        For Each row As ScheduledTask In items
            If row.Source = jobName Then
                item = row
                Exit For
            End If
        Next

        If item Is Nothing Then
            ' RunAt is today at the given hour, with minute and second zero; for example, an hour
            ' of 6 gives 06:00 today.
            Dim newItem As New ScheduledTask(jobName, Nothing, CType(operationId, ModuleNameHelper.ModuleKind), True, New Date(Today.Year, Today.Month, Today.Day, priorityCheckTime, 0, 0))
            newItem.Dispatch(True, 0)
        End If
    End Sub

    ''' <summary>
    ''' Handles a DownloadDocument job. The request's document is swapped for the matching stored
    ''' document of the related order. The job succeeds at once if that document is already marked
    ''' downloaded and its file exists at the path from GetDocumentPath; otherwise the document is
    ''' downloaded and recorded on the order.
    ''' </summary>
    Private Function checkIfAnyFilesToDownload(ByVal result As AttachedDocument, ByVal operationId As OperationId, ByVal relatedId As Integer, ByVal connectionId As Integer) As Boolean

        Dim success As Boolean = False

        Dim relatedObjectData As Object
        relatedObjectData = accessRelatedObjectData(operationId, relatedId, connectionId)

        ' result is reassigned locally, so the caller's object is not replaced.
        result = checkIfAnyFilesRequireDownloading(result, operationId, relatedObjectData)

        Dim documentPath As String = WebappMessageProcessing.GetDocumentPath(result)

        If result.fileDownloaded AndAlso System.IO.File.Exists(documentPath) Then
            success = True
        Else
            success = downloadDocumentsAndUpdateData(result, operationId, relatedObjectData, connectionId)
        End If

        Return success
    End Function

    ''' <summary>
    ''' For purchase-order processing, returns the order's first document with the same websiteKey,
    ''' or returns the original document when there is no match or the order has no documents. Any
    ''' other operation id returns the input unchanged.
    ''' </summary>
    Private Function checkIfAnyFilesRequireDownloading(ByVal result As AttachedDocument, ByVal operationId As OperationId, ByVal relatedObjectData As Object) As AttachedDocument
        Dim changedResult As AttachedDocument = result

        Select Case operationId
            Case OperationId.PURCHASE_ORDER_PROCESSING
                Dim po As PurchaseOrder = CType(relatedObjectData, PurchaseOrder)
                If po.documents IsNot Nothing Then
                    For Each doc As AttachedDocument In po.documents
                        If doc.websiteKey = result.websiteKey Then
                            changedResult = doc
                            Exit For
                        End If
                    Next
                End If
        End Select
        Return changedResult
    End Function

    ''' <summary>
    ''' Downloads the attachment and records its file name on the related data. A download that
    ''' reports fileDownloaded False is logged but still returns True, so the job is treated as
    ''' done; only an exception returns False, which leaves the row for a retry.
    ''' </summary>
    Private Function downloadDocumentsAndUpdateData(ByVal result As AttachedDocument, ByVal operationId As OperationId, ByVal relatedObjectData As Object, ByVal connectionId As Integer) As Boolean
        Dim success As Boolean = False
        Try
            Dim downloadDetails As SaveFileInformation = WebappMessageProcessing.DownloadAttachment(result)

            If downloadDetails.fileDownloaded Then
                updateProcessedDataWithDownloadedFileName(operationId, relatedObjectData, downloadDetails, result, connectionId)

                success = True
            Else
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Error in JobFunction.vb running SkillsJob_Sheduled_DownloadFilesInDB_ForGivenOp_and_ModuleId: Failed to find documents to be updated. ", 64029, 0, 0)

                success = True
            End If
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Error in JobFunction.vb running SkillsJob_Sheduled_DownloadFilesInDB_ForGivenOp_and_ModuleId:  " & ex.ToString(), 64028, 0, 0)
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Loads data only for purchase-order processing with a nonzero id; every other case returns
    ''' Nothing.
    ''' </summary>
    Private Function accessRelatedObjectData(ByVal operationId As OperationId, ByVal relatedId As Integer, ByVal connectionId As Integer) As Object
        Dim relatedObjectData As Object = Nothing
        Select Case operationId
            Case OperationId.PURCHASE_ORDER_PROCESSING
                If relatedId <> 0 Then
                    relatedObjectData = PurchaseOrderProcessing.GetPurchaseOrderById(relatedId, connectionId)
                End If
        End Select
        Return relatedObjectData
    End Function

    ''' <summary>
    ''' Writes the downloaded file name onto the order's matching document, or appends the passed
    ''' document when no websiteKey matches, then saves the order. It does nothing for other
    ''' operation ids or when no related data was loaded.
    ''' </summary>
    Private Sub updateProcessedDataWithDownloadedFileName(ByVal operationId As OperationId, ByVal relatedObjectData As Object, ByVal downloadDetails As SaveFileInformation, ByVal attachedDocument As AttachedDocument, ByVal connectionId As Integer)
        Select Case operationId
            Case OperationId.PURCHASE_ORDER_PROCESSING
                If relatedObjectData IsNot Nothing Then
                    Dim po As PurchaseOrder = CType(relatedObjectData, PurchaseOrder)

                    ' The order is reloaded by id, so the save starts from the stored state rather
                    ' than from the copy loaded earlier in the job.
                    po = PurchaseOrderProcessing.GetPurchaseOrderById(po.id, connectionId)

                    If po.documents Is Nothing Then
                        po.documents = New List(Of AttachedDocument)
                    End If

                    Dim documentUpdated As Boolean = False
                    For Each doc As AttachedDocument In po.documents
                        ' The first matching websiteKey wins, and that entry is updated in place.
                        If doc.websiteKey = attachedDocument.websiteKey Then
                            doc.filename = downloadDetails.filename
                            doc.fileDownloaded = True
                            documentUpdated = True
                            Exit For
                        End If
                    Next

                    ' When no entry matches, the passed document object itself is modified and
                    ' appended.
                    If Not documentUpdated Then
                        attachedDocument.filename = downloadDetails.filename
                        attachedDocument.fileDownloaded = True
                        po.documents.Add(attachedDocument)
                    End If

                    ' Nothing is passed as the second argument, and the connection id comes from
                    ' the caller.
                    PurchaseOrderProcessing.UpdatePurchaseOrder(po, Nothing, connectionId)
                End If
        End Select
    End Sub
#End Region
#Region "Classes - Job execution context"
    Partial Friend NotInheritable Class JobContext
        ''' <summary>
        ''' Per-job state: the action to run, its task, the label and messages, a connection id that
        ''' is -1 until set, the thread context, a timeout that is DefaultTimeout unless changed,
        ''' and the completion and time-out flags.
        ''' </summary>
        Private _action As JobAction = Nothing
        Private _task As ScheduledTask = Nothing
        Private _moduleKind As ModuleNameHelper.ModuleKind = ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING
        Private _label As String = Nothing
        Private _startMessage As String = Nothing
        Private _endMessage As String = Nothing
        Private _connectionId As Integer = -1
        Private _threadContext As IndexHolder
        Private _timeout As TimeSpan = JobTimeouts.DefaultTimeout
        Private _completed As Boolean = False
        Private _timedOut As Boolean = False

        ''' <summary>
        ''' These events are shared by all JobContext instances and start unsignalled. Because they
        ''' are ManualResetEvents, once set they stay set until they are reset.
        ''' </summary>
        Friend Shared _stopEvent As New Threading.ManualResetEvent(False)
        Friend Shared _doneEvent As New Threading.ManualResetEvent(False)
        Friend Shared _readyEvent As New Threading.ManualResetEvent(False)

        ''' <summary>
        ''' Private, so instances are created only from within JobContext.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Time limits and intervals used by job runs. The fields are Shared and not ReadOnly, so
        ''' an assignment anywhere changes them for every later job. DefaultTimeout is 5 minutes and
        ''' is used by the module job case above; TimeoutSeconds (600) becomes the 10-minute timeout
        ''' for AssignAgencyCodes.
        ''' </summary>
        Friend NotInheritable Class JobTimeouts
            Friend Shared DefaultTimeout As New TimeSpan(0, 5, 0)
            Friend Shared ShortTimeout As New TimeSpan(0, 1, 0)
            Friend Shared CheckIntervalSeconds As Integer = 60
            Friend Shared TimeoutSeconds As Integer = 600
            Friend Shared ExtendedTimeout As New TimeSpan(0, 30, 0)

            Public Sub New()
            End Sub
        End Class

        ''' <summary>
        ''' Parameterless Sub shape for an action that a JobContext runs.
        ''' </summary>
        Friend Delegate Sub JobAction()
    End Class
#End Region
End Class
