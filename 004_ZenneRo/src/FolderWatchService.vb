' Watches an "Import" folder under a configured root and hands each newly created or renamed file,
' other than ".NSTR" files, to a TransactionImporter. Depending on the result and two settings,
' the file is either moved to "Unknown" or queued for import as a scheduled task and moved to
' "Processed"; a history e-mail can be queued afterwards. Run checks licensing, sets the thread
' context, starts the watcher and then blocks until the thread is aborted, and its Finally block
' disposes the watchers. The watcher list, the instance setup and the list of files being handled
' are Shared, so they are common to every instance and every event handler call.
#Region "Imports"

Imports System.IO
Imports System.Text
Imports System.Threading
Imports AdvantageCommonCode
Imports AdvantageCommonCode.Licencing
Imports ZenneRo.BackgroundServiceManagement
Imports Newtonsoft.Json

#End Region

Friend NotInheritable Class FolderWatchService

#Region "Variables"

    ''' <summary>
    ''' Shared but assigned in the constructor, so each new instance replaces the list and loses any
    ''' watchers already in it.
    ''' </summary>
    Private Shared directoryWatchers As List(Of FileSystemWatcher)
    Private Shared instanceSetup As IndexHolder
    ''' <summary>
    ''' Created lazily on the first file event, not in the constructor.
    ''' </summary>
    Private Shared processedFiles As List(Of String)

#End Region

#Region "Constructors, Destructors & Clean-up"

    ''' <summary>
    ''' Initializes a new instance of the <see cref="FolderWatchService"/> class.
    ''' </summary>
    ''' <param name="background_service">The background service.</param>
    ''' <param name="instance_setup">The instance setup.</param>
    Friend Sub New(ByVal background_service As BackgroundService, ByVal instance_setup As IndexHolder)
        MyBase.New()

        directoryWatchers = New List(Of FileSystemWatcher)
        instanceSetup = instance_setup

    End Sub

#End Region

#Region "Methods"

    Friend Sub Run()

        Const PAYROLL As Int32 = 124
        Const TIME_CLOCKS As Int32 = 138

        ' Uses Or rather than OrElse, so both licence checks are evaluated; the method returns
        ' only when there is no licence or neither operation is licensed.
        If Licence.getLicence Is Nothing OrElse Not (Licence.getLicence.isOperationLicensed(Operation.getOperationById(CType(PAYROLL, OperationId))) Or Licence.getLicence.isOperationLicensed(Operation.getOperationById(CType(TIME_CLOCKS, OperationId)))) Then

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "ZenneRo has been configured to enable the Importing function however neither Payroll nor Time Clocks have been licensed. No Importing will be done.", 37600, 0, 0)
            Return

        Else

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "ZenneRo has been configured to enable the Importing function.", 37601, 0, 0)

        End If

        ' Set before watchImportRootDirectory, which reads settings to locate the folders.
        StartupCoordinator.SetThreadContext(instanceSetup)

        ' The infinite sleep means this Try ends only through a thread abort or an exception
        ' raised while setting up the watcher.
        Try

            watchImportRootDirectory()

            ' Keep ZenneRo running so we can capture any file changes
            Thread.Sleep(Timeout.Infinite)

        Catch ex2 As ThreadAbortException

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Importing process received a thread abort request, most likely termination of Importing because the service is shutting down", 37602, 0, 0)

        Catch ex As Exception

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Failed to start Importing" & ex.Message & ex.StackTrace, 37603, 0, 0)

        Finally

            ' Runs on abort, on error and on a normal exit, so watchers are disposed however the
            ' thread ends.
            ContextCleanup.CloseConnection()
            removeWatchers()
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Importing process exited, in-process files will be imported on restart", 37604, 0, 0)

        End Try

    End Sub

    Private Sub watchImportRootDirectory()

        Dim directory As String
        Dim import_service_file_handler_method As FileSystemEventHandler
        Dim directory_file_renamed_method As RenamedEventHandler

        ' The folders must exist first, because the FileSystemWatcher constructor throws
        ' ArgumentException for a missing directory.
        CreateFolders()
        directory = GetWatchFolder()

        import_service_file_handler_method = AddressOf onDirectoryFileCreated
        directory_file_renamed_method = AddressOf onDirectoryFileRenamed
        watchImportDirectory(directory, import_service_file_handler_method, directory_file_renamed_method)

    End Sub

    Private Sub watchImportDirectory(ByVal directory As String, ByRef import_service_file_handler_method As FileSystemEventHandler, ByRef directory_file_renamed_method As RenamedEventHandler)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Directory to be watched:  " & directory, 37605, 0, 0)

        Try

            ' Create a new FileSystemWatcher and set its properties.
            Dim watcher As FileSystemWatcher = New FileSystemWatcher(directory)

            ' Created and Renamed events depend on FileName changes; LastWrite and LastAccess are
            ' included as well.
            watcher.NotifyFilter = NotifyFilters.FileName Or NotifyFilters.LastWrite Or NotifyFilters.LastAccess

            ' Add event handlers.
            AddHandler watcher.Created, import_service_file_handler_method ' When a file is copied in we will not get a Changed event
            ' Both handlers funnel into singlePointFileCreatedOrRenamed, so a file copied in and a
            ' file renamed into the folder are treated the same way.
            AddHandler watcher.Renamed, directory_file_renamed_method ' We can get a rename from another import handler as this operation is atomic
            watcher.EnableRaisingEvents = True

            ' Reached only when construction succeeded; if ArgumentException is caught, nothing is
            ' watched, and Run still sleeps with an empty list.
            directoryWatchers.Add(watcher)

        Catch ex As ArgumentException

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "An error occurred trying to watch import directory:  " & directory & ", error description:  " & ex.Message, 37606, 0, 0)

        End Try

    End Sub

    Private Sub removeWatchers()

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Stopping watching import directories", 37607, 0, 0)

        For Each watcher As FileSystemWatcher In directoryWatchers

            ' Raising is switched off before Dispose, so no further handler calls start from this
            ' watcher.
            watcher.EnableRaisingEvents = False
            watcher.Dispose()

        Next

        directoryWatchers.Clear()

    End Sub

    Private Shared Sub onDirectoryFileCreated(ByVal sender As Object, ByVal e As FileSystemEventArgs)

        singlePointFileCreatedOrRenamed(e.FullPath)

    End Sub

    Private Shared Sub onDirectoryFileRenamed(ByVal sender As Object, ByVal e As RenamedEventArgs)

        singlePointFileCreatedOrRenamed(e.FullPath)

    End Sub

    Private Shared Sub singlePointFileCreatedOrRenamed(ByVal full_path As String)

        Dim file_extension As String

        ' Runs on the watcher's event thread, so every event waits two seconds before the
        ' extension is even checked.
        Thread.Sleep(2000) ' Workaround for second-based granularity of file system timestamps to ensure upstream copy is complete before moving on

        ' Upper-casing makes the check case-insensitive: "a.nstr" gives ".NSTR" and is skipped,
        ' while a name with no extension gives an empty string and is processed.
        file_extension = Path.GetExtension(full_path).ToUpper

        If file_extension <> ".NSTR" Then

            fileCreatedOrRenamed(full_path)

        End If

    End Sub

    Private Shared Sub fileCreatedOrRenamed(ByVal full_path As String)

        If processedFiles Is Nothing = True Then

            processedFiles = New List(Of String)

        End If

        ' A path stays in the list while its file is handled, so further events for it are
        ' ignored; it leaves the list once the file is done, so a later file arriving with the same
        ' name is imported too. A path whose handling threw stays until restart.
        If processedFiles.Contains(full_path) = False Then

            ' Added before importing, so a Renamed or Created event for the same path that arrives
            ' while this file is being handled is ignored.
            processedFiles.Add(full_path)

            Dim file_data As TransactionImporter
            Dim message As String
            Dim message_for_history_report As StringBuilder = New StringBuilder()

            file_data = New TransactionImporter
            file_data.ImportFile(full_path)

            Dim subject As String

            ' The error test is checked before the reference-match test, and And evaluates both
            ' operands; importFileData is called only in the final Else branch.
            If file_data.HasErrors() And Not Settings.getBooleanValue("abm_import_move_unknown_file_types_to_processed_folder") Then

                message_for_history_report.Append("Leaving file in import directory, unknown file type and option 'Move unknown files to Processed Files Subdirectory' disabled, ")
                RejectFile(full_path)
                file_data.Headers.Clear()

            ElseIf file_data.HasReferenceMatches() And Not Settings.getBooleanValue("abm_enable_moving_system_generated_files_to_processed") Then

                message_for_history_report.Append("Leaving file in import directory, system outbound file type and option 'Move system-generated files to processed folder' disabled, ")
                RejectFile(full_path)
                file_data.Headers.Clear()

            Else

                Try

                    ' The import is dispatched before the file is moved; if dispatch throws,
                    ' ArchiveFile is skipped and the file stays in the Import folder, while the
                    ' e-mail and reject-row steps below still run.
                    importFileData(file_data.Headers)
                    ArchiveFile(full_path)

                Catch ex As Exception

                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], ex.GetType.ToString & " trying to intercept and process and import file: " & ex.Message, 0, 0, 0)

                End Try

            End If

            ' The same setting value is used below as the sender address and as the only
            ' recipient.
            message = Settings.getValue("abm_advantage_email_addresses_for_import_history")

            ' Both an empty value and the literal "<no value>" count as "no recipients" and only
            ' log a warning.
            If message <> String.Empty AndAlso message <> "<no value>" Then

                Dim file_type_information As String = file_data.BuildExportDocument(full_path)
                Dim attachments As List(Of String)
                ' Writes the export text into the "Logs" folder, because GetImportFolder returns
                ' base + "\Logs".
                Dim export_file_path As String = file_data.WriteTextFile(GetImportFolder(), full_path, file_type_information)
                Dim sender_name As String = StringTable.GetString(-54107824)

                subject = StringTable.GetString(-54107824)

                Dim sender_address As String

                If file_data.HasErrors() Then

                    Dim error_details As String = Trim(Settings.getValue(StringTable.GetString(-54023860)))
                    subject = subject & StringTable.GetString(-54301985) & error_details

                End If

                sender_address = message

                Dim boolean_send_file_with_email As Boolean = Settings.getBooleanValue("abm_send_file_with_email")

                attachments = New List(Of String)

                ' The report either attaches the written file or carries the file-type text inline
                ' in the body, never both.
                If boolean_send_file_with_email = True Then

                    attachments.Add(export_file_path)

                    message_for_history_report.Append("Sending file to history report recipients")

                Else

                    message_for_history_report.Append(file_type_information)

                End If

                Try

                    EmailDispatcher.QueueEmail(sender_name, sender_address, New List(Of String)({message}), String.Empty, String.Empty, New List(Of String), subject, message_for_history_report.ToString, String.Empty, 0, attachments, False)
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54019830) & message, 37608, 2, 0)

                Catch an_ex As Exception

                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54384531) & message & StringTable.GetString(-54384576) & an_ex.ToString, 37609, 2, 0)
                    ' Called only when queueing throws; the follow-up emailMessageSend below runs
                    ' whether or not queueing succeeded.
                    Settings.updateSettings(Nothing)

                End Try

                emailMessageSend()

            Else

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54107689), 37610, 0, 0)

            End If

            ' Rejected rows are written as CSV into "Unknown" only when the move-unknown-files
            ' setting is on, independent of which branch handled the file above.
            If Settings.getBooleanValue("abm_import_move_unknown_file_types_to_processed_folder") And file_data.RejectedRows.Count > 0 Then

                file_data.WriteCsvFile(GetRejectFolder(), full_path, file_data.RejectedRows)

            End If

            processedFiles.Remove(full_path)

        End If

    End Sub

    Private Shared Sub importFileData(ByVal header_data As List(Of HeaderData))

        ' The creator is serialised to JSON with JsonSettings.DefaultOptions and carried as the
        ' task payload.
        Dim transaction_creator As TransactionCreator = New TransactionCreator(header_data, False, False, Nothing, 0)
        Dim message_with_attachment As ScheduledTask = New ScheduledTask(StringTable.GetString(-54318373), JsonConvert.SerializeObject(transaction_creator, JsonSettings.DefaultOptions), ModuleNameHelper.ModuleKind.TRANSACTION_IMPORTER)

        message_with_attachment.Dispatch(True, 0)

    End Sub

    Private Shared Sub emailMessageSend()

        ' Same module kind as importFileData, but with no payload.
        Dim message_without_attachment As ScheduledTask = New ScheduledTask(StringTable.GetString(-54319120), Nothing, ModuleNameHelper.ModuleKind.TRANSACTION_IMPORTER)
        message_without_attachment.Dispatch(True, 0)

    End Sub

    Friend Shared Function GetBaseFolder() As String

        ' The key gets a suffix built from the current company's id, so each company can have its
        ' own root.
        Dim root_directory As String = Settings.getValue("abm_import_root_directory_path" & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))

        ' Only Nothing triggers the fallback under the program-data path.
        If root_directory Is Nothing = True Then

            root_directory = JsonSettings.programDataAltPath & "ASH Importing"

        End If

        ' Removes at most one trailing character, so the "\Import" and other suffixes below can be
        ' appended directly.
        If Right(root_directory, 1) = StringTable.GetString(-54300513) Then

            root_directory = Left(root_directory, root_directory.Length - 1)

        End If

        Return root_directory

    End Function

    Friend Shared Function GetWatchFolder() As String

        ' Each folder getter re-reads the setting through GetBaseFolder, so a changed setting
        ' affects later calls.
        Return GetBaseFolder() & "\Import"

    End Function

    Friend Shared Function GetArchiveFolder() As String

        Return GetBaseFolder() & "\Processed"

    End Function

    Friend Shared Function GetRejectFolder() As String

        Return GetBaseFolder() & "\Unknown"

    End Function

    Friend Shared Function GetImportFolder() As String

        Return GetBaseFolder() & "\Logs"

    End Function

    Friend Shared Sub CreateFolders()

        ' CreateDirectory does nothing for a folder that already exists, so this is safe to repeat
        ' on every start.
        System.IO.Directory.CreateDirectory(GetBaseFolder)
        System.IO.Directory.CreateDirectory(GetWatchFolder)
        System.IO.Directory.CreateDirectory(GetArchiveFolder)
        System.IO.Directory.CreateDirectory(GetRejectFolder)
        System.IO.Directory.CreateDirectory(GetImportFolder)

    End Sub

    Friend Shared Sub ArchiveFile(ByVal file_path As String)

        moveFileToDirectory(GetArchiveFolder, file_path)

    End Sub

    Friend Shared Sub RejectFile(ByVal file_path As String)

        moveFileToDirectory(GetRejectFolder, file_path)

    End Sub

    Private Shared Sub moveFileToDirectory(ByVal directory_path As String, ByVal source_file_path As String)

        Try

            ' Name clashes get a counter prefix: if "pay.csv" exists, "1 - pay.csv" is tried, then
            ' "2 - pay.csv", until a free name is found.
            Dim target_file_path As String = Path.Combine(directory_path, Path.GetFileName(source_file_path))
            Dim count As Int32 = 1

            While System.IO.File.Exists(target_file_path) = True

                target_file_path = Path.Combine(directory_path, count & " - " & Path.GetFileName(source_file_path))
                count += 1

            End While

            File.Move(source_file_path, target_file_path)

        Catch ex As Exception
            ' Failures are logged and swallowed, so callers continue as if the move succeeded and
            ' the source file stays where it was.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Error moving file:  " & source_file_path & " to directory:  " & directory_path & StringTable.GetString(-54312632) & ex.Message, 37511, 0, 0)
        End Try

    End Sub

#End Region

End Class
