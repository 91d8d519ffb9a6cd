' Refreshes a payroll data cache through a template-method base class. TryUpdateWithRetry
' repeatedly calls the overridable saveDataSection and decides by exception type whether to pause
' and retry, stop quietly, or save the file data and rethrow. UpdateCache pages through the
' overridable getSageData and feeds each batch into one DataCacheWriter, then stores that writer's
' record batch in UpdateResult, which GetUpdateResult exposes. The payroll subclass holds a mutex
' around a COM session, pairs the session's start and end in Finally, and returns all payroll data
' as a single batch.
Imports System.Threading
Imports ZenneRo.DataCacheClasses

Friend NotInheritable Class SageDataCacheUpdater
    Inherits DataCacheUpdaterBase

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Reads three per-company settings and opens a payroll COM session with them, then closes that
    ''' session again in Finally, all while the mutex is held.
    ''' </summary>
    Friend Overrides Sub saveDataSection(ByVal currentCacheData As SageDataCacheFileData,
                                         ByVal lastUpdated As Date,
                                         ByVal updateMethod As DataCacheUpdateType)

        Dim proceed As Boolean = False
        ' The Using disposes the mutex after the Finally has released it. An exception from
        ' openMutex skips the whole block, EndComSession included.
        Using mut As Mutex = SingleInstanceLock.openMutex(0)
            proceed = True

            Try
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "SageDataCacheFileWriter.saveDataSection() [starting]", 16445, 10, 0)

                ' Each key is a StringTable entry followed by CompanySettings.BuildKeySuffix of
                ' the current company id, so the values are stored per company. All three are
                ' passed, in this order, to StartComSession.
                Dim upVal As String = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54441276) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
                Dim udVal As String = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54441700) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
                Dim cfVal As String = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54441602) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))

                PayrollDataGateway.StartComSession(upVal, udVal, cfVal)
                ' Returning inside the Try still runs the Finally, so on the success path the
                ' session is ended and the mutex released as well.
                Return

            Catch rce As AdvantageCommonCode.RecoverableException
                Throw

            Catch tae As Threading.ThreadAbortException
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "SageDataCacheFileWriter.saveDataSection() exiting due to thread abort request", 16452, 10, 0)

            Catch x As Exception
                ' Any other exception is logged and rethrown, so the caller decides whether to
                ' retry or stop.
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "SageDataCacheFileWriter.saveDataSection() [serious unhandled exception]" & x.ToString(), 16453, 10, 0)
                Throw

            Finally
                ' EndComSession runs on every exit from the Try, including when StartComSession
                ' itself threw. It comes before the mutex release, so the session is closed before
                ' the lock is given up.
                PayrollDataGateway.EndComSession()
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "SageDataCacheFileWriter.saveDataSection() exiting at " & Now.ToString("yyyy-MM-dd HH:mm:ss"), 16454, 10, 0)
                If proceed Then
                    mut.ReleaseMutex()
                End If

            End Try

        End Using

    End Sub

    ''' <summary>
    ''' Returns the whole payroll data set, fetched with getSagePayrollData(True), as a one-row
    ''' batch whose hash is 0UI. Because HasMoreData is False, UpdateCache's loop ends after its
    ''' first call.
    ''' </summary>
    Friend Overrides Function getSageData(ByVal dataSectionTable As String, ByVal pageNumber As Integer) _
        As SageDataBatch
        Dim data As SagePayrollData

        data = SagePayrollControl.getSagePayrollData(True)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "SageDataCacheFileWriter.getSageData() [received data]", 16446, 10, 0)

        Dim sdb As New SageDataBatch
        sdb.SetRows(New List(Of SageDataObjectWithHash) From {
            New SageDataObjectWithHash(data, 0UI)
        })
        sdb.SetHasMoreData(False)
        sdb.SetNextBatchStartRecordNumber(0)

        Return sdb

    End Function

End Class

''' <summary>
''' Subclasses supply saveDataSection and getSageData. This class provides the retry loop around the
''' first and the paging loop around the second.
''' </summary>
Friend MustInherit Class DataCacheUpdaterBase

    ''' <summary>
    ''' Backing field for UpdateResult. UpdateCache replaces it with a new batch; it does not modify
    ''' the existing one.
    ''' </summary>
    Private _updateResult As RecordBatch

    Friend MustOverride Sub saveDataSection(ByVal currentCacheData As SageDataCacheFileData,
                                            ByVal lastUpdated As Date,
                                            ByVal updateMethod As DataCacheUpdateType)

    Friend MustOverride Function getSageData(ByVal dataSectionTable As String, ByVal pageNumber As Integer) As SageDataBatch

    ''' <summary>
    ''' UpdateResult starts as an empty RecordBatch, so GetUpdateResult returns an object rather
    ''' than Nothing if called before UpdateCache.
    ''' </summary>
    Friend Sub New()
        UpdateResult = Nothing
        UpdateResult = New RecordBatch()
    End Sub

    Protected Property UpdateResult As RecordBatch
        Get
            Return _updateResult
        End Get
        Set(ByVal value As RecordBatch)
            _updateResult = value
        End Set
    End Property

    Friend Function GetUpdateResult() As RecordBatch
        Return UpdateResult
    End Function

    ''' <summary>
    ''' Returns True only when a call to saveDataSection completes without throwing.
    ''' SageAccountsSession.ShortTimeoutSeconds is used here as an attempt count. With a limit of 3
    ''' and three recoverable failures, the call runs at attempts 0, 1 and 2, each failure sleeps
    ''' MediumTimeoutSeconds, and the method returns False. A limit of 0 or less runs no attempt at
    ''' all.
    ''' </summary>
    Friend Function TryUpdateWithRetry(ByVal fileData As SageDataCacheFileData,
                                       ByVal lastUpdated As Date,
                                       ByVal updateMethod As DataCacheUpdateType,
                                       ByVal fileType As SageDataCacheFileType) As Boolean
        Dim attempt As Integer
        Dim succeeded As Boolean = False
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54356990) & fileData.table & StringTable.GetString(-54356902) & Now.ToString("yyyy-MM-dd HH:mm:ss"), 1104, 10, 0)
        attempt = 0

        While attempt < SageAccountsSession.ShortTimeoutSeconds
            Try
                saveDataSection(fileData, lastUpdated, updateMethod)
                succeeded = True
                Exit While

            Catch mne As AdvantageCommonCode.MutexNotObtainedException
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54356906), 16481, 0, 0)
                Exit While

            Catch eme As AdvantageCommonCode.SageAccountsExclusiveModeException
                Exit While

            Catch ure As UpdateRetryException
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54356781) & ure.Message, 0, 0, 0)
                fileData.updateRunning = False
                DataCacheRefresher.SaveFileData(fileData)
                Throw

            Catch rex As AdvantageCommonCode.RecoverableException
                ' A RecoverableException whose message equals this particular StringTable entry is
                ' handled like UpdateRetryException and rethrown. Any other recoverable message is
                ' retried.
                If rex.Message = StringTable.GetString(-54357208) Then
                    fileData.updateRunning = False
                    DataCacheRefresher.SaveFileData(fileData)
                    Throw
                End If
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54357144) & rex.Message & StringTable.GetString(-54357162) & SageAccountsSession.MediumTimeoutSeconds & StringTable.GetString(-54336831), 16406, 10, 0)
                attempt += 1
                ' The sleep blocks this thread for MediumTimeoutSeconds seconds, and the Busy
                ' check below runs only after it.
                Thread.Sleep(SageAccountsSession.MediumTimeoutSeconds * 1000)

            Catch fex As AdvantageCommonCode.FatalException
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54357072) & fex.Message & StringTable.GetString(-54357162) & SageAccountsSession.MediumTimeoutSeconds & StringTable.GetString(-54336831), 16407, 10, 0)
                attempt += 1
                Thread.Sleep(SageAccountsSession.MediumTimeoutSeconds * 1000)

            Catch sqe As System.Data.SQLite.SQLiteException
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54357096) & sqe.Message & StringTable.GetString(-54357162) & SageAccountsSession.MediumTimeoutSeconds & StringTable.GetString(-54336831), 16460, 10, 0)
                attempt += 1
                Thread.Sleep(SageAccountsSession.MediumTimeoutSeconds * 1000)

            Catch x As Exception
                ' Unrecognised exceptions are logged and end the loop, so the caller sees them
                ' only as a False result.
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54357117) & x.ToString() & StringTable.GetString(-54357009), 16435, 10, 0)
                Exit While

            End Try

            ' Reached only after a retryable failure, because success and the other cases leave
            ' the loop earlier. Globals.Busy stops further attempts even when the limit has not
            ' been reached.
            If Globals.Busy Then
                Exit While
            End If
        End While

        Return succeeded
    End Function

    ''' <summary>
    ''' Pages through getSageData, starting at page 1 and then at each batch's next start record
    ''' number, until a batch is Nothing or reports no more data. One DataCacheWriter serves every
    ''' page. Each batch's rows replace fileData.data before SyncFileData, RemoveStaleRecords runs
    ''' once after the last page, and the writer's record batch becomes UpdateResult.
    ''' </summary>
    Friend Sub UpdateCache(ByVal fileData As SageDataCacheFileData,
                           ByVal lastUpdated As Date,
                           ByVal updateMethod As DataCacheUpdateType)
        Dim moreData As Boolean = True
        Dim pageNumber As Integer = 1
        Dim writer As New DataCacheWriter(fileData.table, updateMethod)

        While moreData
            Dim batch As SageDataBatch = getSageData(fileData.table, pageNumber)
            ' A Nothing batch ends paging without an error; stale-record removal and the result
            ' update still run.
            If batch Is Nothing Then
                Exit While
            End If
            fileData.data = batch.GetRows()
            writer.SyncFileData(fileData)
            moreData = batch.GetHasMoreData()
            pageNumber = batch.GetNextBatchStartRecordNumber()
        End While

        writer.RemoveStaleRecords(fileData)
        UpdateResult = writer.ExposeRecordBatch()
    End Sub

End Class
