Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json
Imports ZenneRo.DataCacheClasses

''' <summary>
''' Turns changes of the accounts and payroll data files into data cache updates. A changed table
''' is queued as a scheduled data cache job, which CacheUpdateWorker runs through UpdateDataCache.
''' Until StartProcessing, after the initial load, queued tables are only remembered.
''' </summary>
Friend Module ContextCleanup

    Friend Const DataCacheUpdateJobName As String = "DataCacheUpdate"

    ''' <summary>
    ''' Set by DataCacheRefresher once the initial load and the licensed follow-on tasks are done.
    ''' </summary>
    Friend InitialLoadSignal As New ManualResetEvent(False)

    Private ReadOnly pendingTables As New List(Of String)
    Private processing As Boolean = False

    Friend Sub OpenConnection()
        SyncLock pendingTables
            processing = False
            pendingTables.Clear()
        End SyncLock
        InitialLoadSignal.Reset()
    End Sub

    ''' <summary>
    ''' Releases the accounts session the worker used; called as a data worker ends.
    ''' </summary>
    Friend Sub CloseConnection()
        SageAccountsSession.ResetSession()
    End Sub

    Friend Sub StartProcessing()
        Dim tables As List(Of String)
        SyncLock pendingTables
            processing = True
            tables = New List(Of String)(pendingTables)
            pendingTables.Clear()
        End SyncLock
        For Each tableName In tables
            QueueRefresh(tableName)
        Next
    End Sub

    Friend Sub QueueRefresh(tableName As String)
        SyncLock pendingTables
            If Not processing Then
                If Not pendingTables.Contains(tableName) Then pendingTables.Add(tableName)
                Return
            End If
        End SyncLock
        For Each cacheFile In DataCacheRefresher.LoadFilesForTable(tableName)
            Dim folder As String = DataFolder(cacheFile.fileType)
            Dim fileData As SageDataCacheFileData = DataCacheRefresher.LoadFileData(folder, cacheFile.tableName)
            Dim lastWrite As Date = File.GetLastWriteTime(folder & cacheFile.dataPath)
            fileData.mostRecentRefreshRequestedTimestamp = lastWrite
            Dim details As New UpdateDataCacheScheduledJobDetails(fileData, lastWrite, DataCacheUpdateType.UPDATE, cacheFile.fileType)
            Dim task As New ScheduledTask(DataCacheUpdateJobName, JsonConvert.SerializeObject(details, JsonSettings.DefaultOptions), ModuleNameHelper.ModuleKind.DATA_CACHE)
            task.Dispatch(True, 0)
        Next
    End Sub

    ''' <summary>
    ''' A watched data file changed: every table read from that file is queued.
    ''' </summary>
    Friend Sub QueueRefresh(sender As Object, e As FileSystemEventArgs)
        For Each cacheFile In DataCacheRefresher.LoadFilesForTable(e.Name)
            QueueRefresh(cacheFile.tableName)
        Next
    End Sub

    ''' <summary>
    ''' Loads the request's tables: at once when queued is False (the initial load), otherwise as
    ''' scheduled jobs.
    ''' </summary>
    Friend Sub QueueRefresh(request As DataCacheRequest, queued As Boolean)
        For Each cacheFile In request.Entries2
            If queued Then
                QueueRefresh(cacheFile.tableName)
            Else
                Dim fileData As SageDataCacheFileData = DataCacheRefresher.LoadFileData(request.Source2, cacheFile.tableName)
                UpdateDataCache(fileData, request.StartedAt2, request.UpdateKind2, cacheFile.fileType)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads the table from the accounts or payroll data and writes it to the cache, then hands the
    ''' changed records to the licensed modules. The stored timestamp moves on only on success.
    ''' </summary>
    Friend Function UpdateDataCache(dataCacheRow As SageDataCacheFileData, fileLastModifiedTime As DateTime, updateType As DataCacheUpdateType, dataFileType As SageDataCacheFileType) As Boolean
        Dim updater As DataCacheUpdaterBase
        If dataFileType = SageDataCacheFileType.PAYROLL Then
            updater = New SageDataCacheUpdater()
        Else
            updater = New SageDataCacheUpdater2()
        End If
        dataCacheRow.updateRunning = True
        DataCacheRefresher.SaveFileData(dataCacheRow)
        Dim succeeded As Boolean = updater.TryUpdateWithRetry(dataCacheRow, fileLastModifiedTime, updateType, dataFileType)
        dataCacheRow.updateRunning = False
        If succeeded Then
            dataCacheRow.timestamp = fileLastModifiedTime
            DataCacheRefresher.RunGuardedProcess(dataCacheRow.table, updater.GetUpdateResult(), CInt(dataFileType))
        End If
        DataCacheRefresher.SaveFileData(dataCacheRow)
        Return succeeded
    End Function

    ''' <summary>
    ''' Company 0 passes on a changed setting: this company reloads its settings.
    ''' </summary>
    Friend Sub SyncSettingsChange(sChange As String)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "settings changed : " & sChange, 51020, 0, 0)
        AdvantageCommonCode.Settings.loadSettings(Nothing)
    End Sub

    Private Function DataFolder(fileType As SageDataCacheFileType) As String
        Dim key As Integer = If(fileType = SageDataCacheFileType.PAYROLL, -54441276, -54343222)
        Return AdvantageCommonCode.Settings.getValue(StringTable.GetString(key) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId())) & StringTable.GetString(-54300513)
    End Function

End Module
