Partial Friend NotInheritable Class CacheUpdateWorker

#Region "Names - the processes table, settings and job sources"
    ' The processes table, with the columns ScheduledTask.Dispatch and Publish write.
    Private Const sql_Scheduled_Jobs_List As String = "SELECT id, processData, nextActive, daily, dailyDate, code, description, suspended FROM processes ORDER BY id"
    Private Const CommonDbColumn_ScheduledItemId As String = "id"
    Private Const CommonDbColumn_ScheduledContent As String = "processData"
    Private Const CommonDbColumn_ScheduledTime As String = "nextActive"
    Private Const CommonDbColumn_OnlyRunOnce As String = "daily"
    Private Const CommonDbColumn_LastRunTime As String = "dailyDate"
    Private Const CommonDbColumn_LastRunParameters As String = "code"
    Private Const CommonDbColumn_ScheduledParameters As String = "description"
    Private Const commonSql_Common_ColumnName_jobSuspended As String = "suspended"
    ' Retimes the daily rows to the bulk load hour, which goes between these two parts.
    Private Const sql_RetimeDailyJobsToHour_Start As String = "UPDATE processes SET nextActive = date('now', 'localtime') || ' ' || substr('0' || '"
    Private Const sql_RetimeDailyJobsToHour_End As String = "', -2) || ':00:00' WHERE daily = 1"

    ' Settings keys.
    Private Const Setting_Name_LoopTime As String = "LoopTime"
    Private Const Setting_Name_BroadcastWebMessageCount As String = "BroadcastWebMessageCount"
    Private Const Setting_Name_MessageCount_TriggerLevel As String = "MessageCountTriggerLevel"
    Private Const Setting_Name_ProductsBinLocationSwapDuplication As String = "ProductsBinLocationSwapDuplication"
    Private Const Setting_Name_ProductsBinLocationSwapDuplicationThreshold As String = "ProductsBinLocationSwapDuplicationThreshold"
    Private Const Setting_Name_TSC_BulkLoad_Special_Scheduling_Mode As String = "BulkLoadSpecialSchedulingMode"
    Private Const Setting_Name_BulkLoad_Time_Of_Day As String = "BulkLoadTimeOfDay"
    ' Run as SQL by updateSageUseTimeStamps: moves the one-off rows left from an earlier bulk load to now.
    Private Const sql_RetimeOneOffJobsToNow As String = "UPDATE processes SET nextActive = datetime('now', 'localtime') WHERE daily = 0"

    ' Job sources. Where a producer queues the job under a hidden name, the consumer reads the same one.
    Private Shared ReadOnly skillJob_Scheduled_UpdateSageData As String = StringTable.GetString(-54317969)
    Private Shared ReadOnly skillJob_Scheduled_ConfirmDeliveryInSage As String = StringTable.GetString(-54318676)
    Private Shared ReadOnly skillJob_Scheduled_CancelDeliveriesInSage As String = StringTable.GetString(-54318699)
    Private Const JOB_NAME_Scheduled_DataCacheUpdate As String = ContextCleanup.DataCacheUpdateJobName
    Private Const JOB_NAME_Scheduled_UpdatedDataFile As String = "Updating DataCache"
    Private Const skillJob_Scheduled_UpdateProductOnOrderQuantitySet As String = "UpdateProductOnOrderQuantitySet"
    Private Const skillJob_Scheduled_ExportIntegrationDetailsFromEditionUK As String = "ExportIntegrationDetails"
    Private Const skillJob_Scheduled_UserSpecified_Scheduled_Items As String = "UserSpecifiedScheduledItems"
    Private Const fj_ScheduledTask_PopulateWithOutstandingPos_ExistingOnRecursiveLayers_NewItems_OnOrderQuantities_ForEditedPurchaseOrder As String = "UpdateOnOrderQuantitiesForEditedPurchaseOrder"
    Private Const fj_Scheduled_CreateProductInSage As String = "CreateProductInSage"
    Private Const fj_Scheduled_UpdateProductInSage As String = "UpdateProductInSage"
    Private Const fj_Scheduled_UpdateOrCreateProductInSage As String = "UpdateOrCreateProductInSage"

    ' Keys of the id lists in a job's JSON payload, as RecordBatch.BuildPayload writes them.
    Private Const JsonProperty_objectIdHolder As String = "BuyersToCopy"
    Private Const JsonProperty_documentGroupIdHolder As String = "ShelvesToCopy"
    Private Const JsonProperty_userAssociateIdHolder As String = "UsersToCopy"
    Private Const JsonProperty_SageDocumentType As String = "DocumentType"
#End Region

    ''' <summary>
    ''' Thrown when an update-accounts-data row is reached, so the pass stops and the data cache
    ''' rows run first.
    ''' </summary>
    Private NotInheritable Class DataCacheUpdateNeededException
        Inherits Exception
    End Class

    Partial Friend NotInheritable Class JobContext

        Private Shared ReadOnly jobLock As New Object

        Friend Shared Function getLockingTimeSpan() As TimeSpan
            Return JobTimeouts.DefaultTimeout
        End Function

        ''' <summary>
        ''' Runs one job at a time: the action runs on its own thread with the caller's company
        ''' context, between the start and end log entries. True only if it ended without an
        ''' exception inside the timeout; a job still running then is aborted.
        ''' </summary>
        Friend Shared Function wrapExecutionWithLockingMechanism(action As JobAction, task As ScheduledTask, label As String, startMessage As String, endMessage As String, connectionId As Integer, threadContext As IndexHolder, timeout As TimeSpan) As Boolean
            Dim job As New JobContext With {._action = action, ._task = task, ._label = label, ._startMessage = startMessage,
                                            ._endMessage = endMessage, ._connectionId = connectionId, ._threadContext = threadContext,
                                            ._timeout = timeout, ._moduleKind = task.Target}
            SyncLock jobLock
                Dim worker As New Threading.Thread(AddressOf job.Execute) With {.IsBackground = True, .Name = label}
                worker.Start()
                If Not worker.Join(job._timeout) Then
                    job._timedOut = True
                    worker.Abort()
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, label & " timed out after " & job._timeout.ToString(), 64050, 0, job._connectionId)
                End If
            End SyncLock
            Return job._completed AndAlso Not job._timedOut
        End Function

        Private Sub Execute()
            StartupCoordinator.SetThreadContext(_threadContext)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, _startMessage, 64051, 0, _connectionId)
            Try
                _action()
                _completed = True
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, _endMessage, 64052, 0, _connectionId)
            Catch ex As Threading.ThreadAbortException
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, _label & " (" & _task.TaskId & ") : " & ex.ToString(), 64053, 0, _connectionId)
            End Try
        End Sub

    End Class

End Class
