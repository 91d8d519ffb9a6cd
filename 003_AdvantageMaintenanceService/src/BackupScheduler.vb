' Runs a daily maintenance job on a thread-pool timer. Each run connects a network share, copies a
' fixed set of numbered files into a new time-stamped folder under a configured backup root,
' removes backup folders older than the retention window, then disconnects the share.
' StartScheduler must run before StopScheduler, because only it creates the shared timer. Each
' tick goes from OnTimerTick to RunMaintenance to PerformBackup, which runs CopyBackupFiles and
' then DeleteOldBackups; both read the backup root afresh through GetBackupRoot. Each step writes
' an event-log entry with its own event id, and failures are logged rather than rethrown.
Imports System.IO

Public NotInheritable Class BackupScheduler

    ''' <summary>
    ''' Six file-name suffixes are copied for each numeric prefix. Entry 0 also serves as the probe
    ''' that decides whether a prefix exists in the source folder.
    ''' </summary>
    Private Shared Property BackupFiles As List(Of String) = New List(Of String) From {
        StringResolver.ResolveString(-722276892),
        StringResolver.ResolveString(-722276908),
        StringResolver.ResolveString(-722276922),
        StringResolver.ResolveString(-722276937),
        StringResolver.ResolveString(-722276954),
        StringResolver.ResolveString(-722276976)}
    ''' <summary>
    ''' Age in days passed to DeleteOldBackups; folders created at or before now minus this many
    ''' days are removed.
    ''' </summary>
    Private Shared Property RetentionDays As Integer = 5
    ''' <summary>
    ''' Set only by StartScheduler; StopScheduler uses it without a null check, so calling Stop
    ''' before Start throws.
    ''' </summary>
    Private Shared Property SchedulerTimer As Threading.Timer = Nothing

    Friend Shared Sub StartScheduler()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringResolver.ResolveString(-722367767), 3, 0, 0)
        ' The first tick is always tomorrow at 03:00 local time, even if 03:00 today is still
        ' ahead. For example, starting at 01:00 gives a dueTime of 26 hours, and starting at 23:00
        ' gives 4 hours.
        Dim firstRun As New DateTime(Today.Year, Today.Month, Today.Day, 3, 0, 0)
        firstRun = firstRun.AddDays(1)
        Dim dueTime As TimeSpan = firstRun - Now
        Dim period As New TimeSpan(1, 0, 0, 0)
        ' Each later tick fires one day after the previous one on a thread-pool thread, which
        ' calls OnTimerTick with a null state.
        SchedulerTimer = New Threading.Timer(AddressOf OnTimerTick, Nothing, dueTime, period)
    End Sub

    Friend Shared Sub StopScheduler()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringResolver.ResolveString(-722367794), 4, 0, 0)
        ' Passing -1 (Timeout.Infinite) for both values stops further callbacks before the timer
        ' is disposed.
        SchedulerTimer.Change(-1, -1)
        SchedulerTimer.Dispose()
    End Sub

    Friend Shared Sub OnTimerTick(state As Object)
        ' Every exception is caught here because an unhandled exception on a thread-pool timer
        ' thread would end the process.
        Try
            RunMaintenance()
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringResolver.ResolveString(-722367837) & ex.ToString(), 111, 0, 0)
        End Try
    End Sub

    Private Shared Sub RunMaintenance()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringResolver.ResolveString(-722367922), 5, 0, 0)
        ' The backup and the disconnect run only after a successful connect; a failed connect logs
        ' a warning and skips straight to the closing log entry.
        If ConnectBackupShare() Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringResolver.ResolveString(-722367954), 7, 0, 0)
            ' Blocks this timer thread for one minute between connecting and copying.
            Threading.Thread.Sleep(60000)
            Try
                PerformBackup()
            Catch ex As UnauthorizedAccessException
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringResolver.ResolveString(-722367495) & ex.Message, 11, 0, 0)
            Catch ex As PathTooLongException
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringResolver.ResolveString(-722367495) & ex.Message, 12, 0, 0)
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringResolver.ResolveString(-722367495) & ex.Message, 13, 0, 0)
            End Try
            ' Disconnect is attempted whether or not PerformBackup threw, because every exception
            ' from it was caught above.
            If Not DisconnectBackupShare() Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringResolver.ResolveString(-722367539), 109, 0, 0)
            End If
        Else
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringResolver.ResolveString(-722367600), 10, 0, 0)
        End If
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringResolver.ResolveString(-722367660), 9, 0, 0)
    End Sub

    Private Shared Function ConnectBackupShare() As Boolean
        Dim connected As Boolean = False
        Dim attempts As Integer = 0
        ' There is no delay between retries. attempts rises after each failure and the loop exits
        ' once it reaches 11, so at most 11 connect calls are made before returning False.
        While Not connected
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringResolver.ResolveString(-722367709), 6, 0, 0)
            Try
                DirectoryHelper.ConnectShare(StringResolver.ResolveString(-722368259))
                connected = True
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringResolver.ResolveString(-722368296) & ex.Message, 110, 0, 0)
                attempts += 1
                If attempts > 10 Then
                    Exit While
                End If
            End Try
        End While
        Return connected
    End Function

    Private Shared Function DisconnectBackupShare() As Boolean
        Dim disconnected As Boolean = False
        Dim attempts As Integer = 0
        ' Same retry rule as ConnectBackupShare: up to 11 back-to-back disconnect attempts against
        ' the same share path.
        While Not disconnected
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringResolver.ResolveString(-722368414), 8, 0, 0)
            Try
                DirectoryHelper.DisconnectShare(StringResolver.ResolveString(-722368259))
                disconnected = True
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringResolver.ResolveString(-722368452) & ex.Message, 108, 0, 0)
                attempts += 1
                If attempts > 10 Then
                    Exit While
                End If
            End Try
        End While
        Return disconnected
    End Function

    Private Shared Sub PerformBackup()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringResolver.ResolveString(-722368058), 100, 0, 0)
        ' Copy and cleanup are wrapped separately, so a failed copy still lets old backups be
        ' deleted.
        Try
            CopyBackupFiles()
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringResolver.ResolveString(-722368126) & ex.ToString(), 114, 0, 0)
        End Try
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringResolver.ResolveString(-722368179) & CStr(RetentionDays) & StringResolver.ResolveString(-722368247), 101, 0, 0)
        Try
            DeleteOldBackups(RetentionDays)
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringResolver.ResolveString(-722366728) & ex.ToString(), 115, 0, 0)
        End Try
    End Sub

    Private Shared Sub CopyBackupFiles()
        Dim backupFolder As String
        Dim index As Integer
        Dim sourceFolder As String = GetBackupRoot()
        ' The new folder name is the backup root, a fixed separator and the current local time in
        ' a fixed format. Two runs within the same formatted time therefore share one folder.
        backupFolder = sourceFolder & StringResolver.ResolveString(-722366783) & Now.ToString(StringResolver.ResolveString(-722257500))
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringResolver.ResolveString(-722366798) & backupFolder, 102, 0, 0)
        DirectoryHelper.EnsureDirectory(backupFolder)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringResolver.ResolveString(-722366820) & backupFolder, 112, 0, 0)
        ' The check looks for a path under the new folder and copies a file from the program data
        ' folder only if that path is absent.
        If Not File.Exists(backupFolder & StringResolver.ResolveString(-722366887)) Then
            CopyFile(AppPaths.ProgramDataPath, StringResolver.ResolveString(-722366900), backupFolder)
        End If
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringResolver.ResolveString(-722366928) & backupFolder, 103, 0, 0)
        ' Numeric prefixes 0 to 19 are scanned in order, and the loop stops at the first prefix
        ' whose probe file is missing. If files exist for 0, 1 and 2 but not 3, then 3 to 19 are
        ' never checked, even if higher ones exist.
        For index = 0 To 19
            If Not File.Exists(sourceFolder & StringResolver.ResolveString(-722260634) & CStr(index) & BackupFiles(0)) Then
                Exit For
            End If
            For Each fileName As String In BackupFiles
                ' Files already present in the target are skipped, so rerunning into the same
                ' folder copies only what is missing.
                If Not File.Exists(backupFolder & StringResolver.ResolveString(-722260634) & CStr(index) & fileName) Then
                    CopyFile(sourceFolder, CStr(index) & fileName, backupFolder)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Runs StartupHelper.ReloadSettings(0) before each read, so both copy and delete read the setting afresh.
    ''' </summary>
    Private Shared Function GetBackupRoot() As String
        StartupHelper.ReloadSettings(0)
        ' Both copy and delete work under this returned root, so a setting changed between them
        ' moves where deletion looks.
        Return AdvantageCommonCode.Settings.getValue(StringResolver.ResolveString(-722275725))
    End Function

    Private Shared Sub CopyFile(sourceFolder As String, fileName As String, targetFolder As String)
        Try
            ' File.Copy is called without overwrite; an existing target throws and is logged
            ' below.
            File.Copy(sourceFolder & StringResolver.ResolveString(-722260634) & fileName, targetFolder & StringResolver.ResolveString(-722260634) & fileName)
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringResolver.ResolveString(-722366469) & sourceFolder & StringResolver.ResolveString(-722260634) & fileName, 116, 0, 0)
        End Try
    End Sub

    Private Shared Sub DeleteOldBackups(days As Integer)
        Dim folder As DirectoryInfo
        Dim backupRoot As String = GetBackupRoot()
        Dim oldFolders As IEnumerable(Of DirectoryInfo)
        ' The cutoff is in UTC to match CreationTimeUtc. With days = 5 and a run at 03:00 UTC on
        ' the 10th, folders created at or before 03:00 UTC on the 5th qualify.
        Dim cutoffUtc As DateTime = Now.ToUniversalTime().AddDays(-days)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringResolver.ResolveString(-722366514) & CStr(days) & StringResolver.ResolveString(-722366556), 104, 0, 0)
        Dim root As New DirectoryInfo(backupRoot)
        ' Only immediate subfolders are considered, and a folder must meet both the age test and
        ' the fixed name prefix; other folders under the root are left alone.
        oldFolders = root.EnumerateDirectories().Where(Function(candidate As DirectoryInfo) DateTime.Compare(candidate.CreationTimeUtc, cutoffUtc) <= 0 And candidate.Name.StartsWith(StringResolver.ResolveString(-722367745)))
        For Each folder In oldFolders
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringResolver.ResolveString(-722366576) & folder.Name, 105, 0, 0)
            Try
                ' Deletes recursively; a failure is logged and the loop moves on to the next
                ' folder.
                folder.Delete(True)
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringResolver.ResolveString(-722366594) & folder.Name & StringResolver.ResolveString(-722271974) & ex.Message, 113, 0, 0)
            End Try
        Next
    End Sub

End Class
