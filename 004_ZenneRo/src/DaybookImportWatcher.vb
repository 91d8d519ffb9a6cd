' Watches a per-company import folder for new or renamed files and hands each file once to a
' scheduled task, passing its path serialized as JSON. Start checks a licence and the current
' company, builds the folder tree, attaches a watcher and then blocks its thread indefinitely.
' When the thread is aborted or an error occurs, the Finally block closes the context connection
' and disposes the watchers. Watcher events run HandleFile, which waits, filters by extension and
' queues the path. A shared list of queued paths prevents duplicate dispatch until MoveToProcessed
' or MoveToError moves the file out and clears its entry. All state is Shared, so constructing a
' new instance resets it.
Imports Newtonsoft.Json

Public NotInheritable Class DaybookImportWatcher
    ''' <summary>
    ''' Shared, so all instances use one list, and each constructor call replaces it.
    ''' </summary>
    Private Shared watchers As List(Of System.IO.FileSystemWatcher) = Nothing
    Private Shared indexHolder As IndexHolder = Nothing
    Friend Sub New(service As ZenneRo.BackgroundServiceManagement.BackgroundService, holder As IndexHolder)
        watchers = New List(Of System.IO.FileSystemWatcher)
        indexHolder = holder
    End Sub

    Friend Sub Start()
        Dim licence As AdvantageCommonCode.Licencing.Licence = AdvantageCommonCode.Licencing.Licence.getLicence()
        ' A missing licence counts as unlicensed; the operation check runs only when a licence
        ' exists.
        Dim licensed As Boolean = (Not licence Is Nothing AndAlso licence.isOperationLicensed(AdvantageCommonCode.Licencing.Operation.getOperationById(AdvantageCommonCode.Licencing.OperationId.PH_HULL_DAYBOOK_IMPORT_PROCESS)))

        If Not licensed Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54515259), 37600US, 0S, 0)
            Exit Sub
        End If

        ' Watching proceeds only when the current company id is 0; any other id logs a warning and
        ' returns.
        If Globals.CurrentCompany.GetId() <> 0 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54515618), 37606US, 0S, 0)
            Exit Sub
        End If


        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54515572), 37601US, 0S, 0)
        ' The context set here is released by ContextCleanup.CloseConnection in the Finally block.
        StartupCoordinator.SetThreadContext(indexHolder)
        Try
            StartWatching()
            ' Sleep(-1) is Timeout.Infinite, so the thread parks here while watcher events arrive
            ' on other threads. It leaves only through an exception, normally
            ' ThreadAbortException.
            Threading.Thread.Sleep(-1)
        Catch ex As Threading.ThreadAbortException
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54515495), 37602US, 0S, 0)
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54515920) & ex.Message & ex.StackTrace, 37603US, 0S, 0)
        Finally
            ContextCleanup.CloseConnection()
            RemoveWatchers()
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54515849), 37604US, 0S, 0)
        End Try
    End Sub

    Private Sub StartWatching()
        ' FileSystemWatcher's constructor throws ArgumentException for a missing folder, so the
        ' folders are created first.
        EnsureFolders()
        Dim importFolder As String = GetImportFolder()
        AddWatcher(importFolder, AddressOf OnFileCreated, AddressOf OnFileRenamed)
    End Sub

    Private Sub AddWatcher(folder As String, ByRef createdHandler As System.IO.FileSystemEventHandler, ByRef renamedHandler As System.IO.RenamedEventHandler)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54311786) & folder, 37605US, 0S, 0)
        Try
            Dim watcher As New System.IO.FileSystemWatcher(folder)
            ' Only Created and Renamed get handlers, so a file copied or renamed into the folder
            ' is picked up, while edits to an existing file are not.
            watcher.NotifyFilter = IO.NotifyFilters.FileName Or IO.NotifyFilters.LastWrite Or IO.NotifyFilters.LastAccess
            AddHandler watcher.Created, createdHandler
            AddHandler watcher.Renamed, renamedHandler
            watcher.EnableRaisingEvents = True
            watchers.Add(watcher)
        Catch ex As ArgumentException
            ' A failed watcher is logged and not added, and Start still goes on to sleep with
            ' nothing watching.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54311704) & folder & StringTable.GetString(-54311731) & ex.Message, 37606US, 0S, 0)
        End Try
    End Sub

    Private Sub RemoveWatchers()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54312029), 37607US, 0S, 0)
        For Each watcher As System.IO.FileSystemWatcher In watchers
            ' Raising is switched off before Dispose so no new events fire during teardown.
            watcher.EnableRaisingEvents = False
            watcher.Dispose()
        Next
        watchers.Clear()
    End Sub

    Private Shared Sub OnFileCreated(sender As Object, e As System.IO.FileSystemEventArgs)
        HandleFile(e.FullPath)
    End Sub
    Private Shared Sub OnFileRenamed(sender As Object, e As System.IO.RenamedEventArgs)
        HandleFile(e.FullPath)
    End Sub

    Private Shared Sub HandleFile(filePath As String)
        ' Each event waits two seconds on its callback thread before the path is examined.
        Threading.Thread.Sleep(2000)
        ' Upper-casing makes the comparison case-insensitive, e.g. "data.txt" yields ".TXT"; a
        ' matching extension is never queued.
        Dim extension As String = System.IO.Path.GetExtension(filePath).ToUpper
        If extension = StringTable.GetString(-54515884) Then Exit Sub
        QueueFile(filePath)
    End Sub
    Private Shared queuedFiles As List(Of String) = Nothing
    Private Shared Sub QueueFile(filePath As String)
        If queuedFiles Is Nothing Then queuedFiles = New List(Of String)
        ' A full path is queued only once while it is still waiting. MoveFile removes the entry
        ' after the file is moved away, so a later file arriving at the same path is queued again.
        If queuedFiles.Contains(filePath) Then Exit Sub
        queuedFiles.Add(filePath)
        ' The payload is the path as a JSON string, with backslashes escaped.
        Dim task As New ScheduledTask(StringTable.GetString(-54317969), JsonConvert.SerializeObject(filePath, JsonSettings.DefaultOptions), ModuleNameHelper.ModuleKind.WELLATIA_DAYBOOK_IMPORTER)
        task.Dispatch(False, 0)
    End Sub
    Friend Shared Function GetBaseFolder() As String
        Dim folder As String = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54515903))
        If folder Is Nothing Then
            folder = JsonSettings.programDataPath & StringTable.GetString(-54515790)
            ' The company id is padded to three digits: 7 becomes "007", and the id 0 that Start
            ' requires gives "000". PadLeft never truncates, so 1234 stays "1234".
            folder &= StringTable.GetString(-54515814) & Globals.CurrentCompany.GetId().ToString.PadLeft(3, "0"c)
        End If
        ' At most one trailing character equal to the table string is dropped, and the getters
        ' below append their suffixes to this trimmed base.
        If Right(folder, 1) = StringTable.GetString(-54300513) Then
            folder = Left(folder, folder.Length - 1)
        End If
        Return folder
    End Function
    Friend Shared Function GetImportFolder() As String
        Return GetBaseFolder() & StringTable.GetString(-54515839)
    End Function
    Friend Shared Function GetProcessedFolder() As String
        Return GetBaseFolder() & StringTable.GetString(-54515713)
    End Function
    Friend Shared Function GetErrorFolder() As String
        Return GetBaseFolder() & StringTable.GetString(-54515730)
    End Function

    Friend Shared Function GetArchiveFolder() As String
        Return GetBaseFolder() & StringTable.GetString(-54515748)
    End Function

    Friend Shared Sub EnsureFolders()
        ' CreateDirectory builds missing parent folders and does nothing for folders that already
        ' exist.
        System.IO.Directory.CreateDirectory(GetBaseFolder())
        System.IO.Directory.CreateDirectory(GetImportFolder())
        System.IO.Directory.CreateDirectory(GetProcessedFolder())
        System.IO.Directory.CreateDirectory(GetErrorFolder())
        System.IO.Directory.CreateDirectory(GetArchiveFolder())
    End Sub

    Friend Shared Sub MoveToProcessed(filePath As String)
        MoveFile(GetProcessedFolder(), filePath)
    End Sub
    Friend Shared Sub MoveToError(filePath As String)
        MoveFile(GetErrorFolder(), filePath)
    End Sub
    Private Shared Sub MoveFile(targetFolder As String, filePath As String)
        Try
            Dim target As String = System.IO.Path.Combine(targetFolder, System.IO.Path.GetFileName(filePath))
            ' File.Move throws when the destination exists, so a same-named file already in the
            ' target folder is deleted and replaced.
            If IO.File.Exists(target) Then
                IO.File.Delete(target)
            End If
            IO.File.Move(filePath, target)
            ' The entry is removed only after a successful move. If the move throws, the path
            ' stays queued and later events for it are ignored.
            If queuedFiles IsNot Nothing Then queuedFiles.Remove(filePath)
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54312593) & filePath & StringTable.GetString(-54300417) & targetFolder & StringTable.GetString(-54312632) & ex.Message, 37608US, 0S, 0)
        End Try
    End Sub
End Class
