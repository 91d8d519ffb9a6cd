' Watches three supplier folders for newly created files and runs the product and purchase order
' importers on one background worker thread whenever files arrive; it also writes created, updated
' and deleted purchase orders out as CSV audit files. Run checks a company setting and the
' licence, starts the watchers, then parks its thread until aborted and tears the watchers down in
' its Finally block. File events only set a shared flag and ask enterLock for a worker, and the
' worker loops while that flag stays set, so a burst of arrivals becomes repeated passes rather
' than parallel ones. Folder paths are a configurable root plus a subdirectory per folder, with
' archive and error subfolders used when moving processed files. ProcessOrders exports the batches
' in order, and each stage runs only if the one before it succeeded.
Imports AdvantageCommonCode
Imports System.IO
Imports System.Reflection
Imports System.Threading

Partial Friend NotInheritable Class DralaNixIntegrationService

#Region "Class Variables"
    ''' <summary>
    ''' Filled by createDirectoryHook and emptied by stopMonitoring, which disposes each watcher;
    ''' being Shared, it is one list for the whole process.
    ''' </summary>
    Private Shared fileSystemWatchers As List(Of FileSystemWatcher) = Nothing
    ''' <summary>
    ''' Stored so Run can hand it to SetThreadContext on the thread that starts monitoring.
    ''' </summary>
    Private Shared backgroundServiceManagement As IndexHolder = Nothing
    'Directory the purchase order audit CSV files are written to
    Private Shared supplierOutboundDirectory As String = Nothing

    'flags and locks used to determine whether we are currently processing files or not
    Private Shared triggeredFromCreateFile As Boolean = False
    ''' <summary>
    ''' Guards triggeredFromCreateFile, which every file event sets and the worker clears before
    ''' each pass; finding it set again after a pass means files arrived during that pass.
    ''' </summary>
    Private Shared monitoringLock As Object = New Object()
    ''' <summary>
    ''' Guarded by runningLock; startLockThread sets it on entry and clears it on exit, so at most
    ''' one worker runs import passes at a time.
    ''' </summary>
    Private Shared isRunning As Boolean = False
    Private Shared runningLock As Object = New Object()
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Both fields written here are Shared, so constructing the service replaces the watcher list
    ''' and holder for every instance.
    ''' </summary>
    Friend Sub New(status As BackgroundServiceManagement.BackgroundService, backgroundManagement As IndexHolder)
        fileSystemWatchers = New List(Of FileSystemWatcher)
        backgroundServiceManagement = backgroundManagement
    End Sub

#End Region

#Region "Methods"
    ''' <summary>
    ''' Blocks the calling thread for the whole life of the service; it returns only on the early
    ''' gate checks or when the sleep below is ended by an exception.
    ''' </summary>
    Friend Sub Run()

        ' Unless the numeric setting equals the current company's id, nothing is created or
        ' watched.
        If Settings.getNumericValue(StringTable.GetString(-54311214)) <> Globals.CurrentCompany.GetId() Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "DralaNixIo - Not Starting Integration Service. Not Northwind", 37510, 0, 0)
            Exit Sub
        End If

        'Check if the licence for the operation is enabled
        If Licencing.Licence.getLicence() Is Nothing OrElse Not Licencing.Licence.getLicence().isOperationLicensed(Licencing.Operation.getOperationById(Licencing.OperationId.DRALANIX_INTEGRATION)) Then
            ' A missing licence object and an unlicensed operation both end here, before any
            ' folder is created.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "DralaNixIo - Not starting Integration Service - not licenced", 37521, 0, 0)
            Return
        End If

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "DralaNixIo - Starting IntegrationService", 37500, 0, 0)
        ' Applied to this thread before monitoring starts; the worker threads started later are
        ' separate threads.
        StartupCoordinator.SetThreadContext(backgroundServiceManagement)

        ' The infinite sleep keeps this thread alive; an abort or any other exception ends it, and
        ' in both cases Finally closes the connection and disposes the watchers.
        Try
            startMonitoring()
            'Stay alive until the thread is killed
            Thread.Sleep(Threading.Timeout.Infinite)
        Catch ex As ThreadAbortException
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "DralaNixIo - Thread abort exception caught.", 37501, 0, 0)
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, "DralaNixIo - Monitoring general exception: " & ex.Message & ex.StackTrace, 37502, 0, 0)
        Finally
            ' The connection is closed first and the watchers are stopped after; a worker already
            ' mid-pass is not stopped by this block.
            ContextCleanup.CloseConnection()
            stopMonitoring()
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, "DralaNixIo - stopping the outbound service.", 37503, 0, 0)
        End Try
    End Sub

    Private Sub startMonitoring()

        ' Folders must exist before watchers are made, because the FileSystemWatcher constructor
        ' throws ArgumentException for a missing directory and createDirectoryHook would then
        ' leave that folder unwatched.
        EnsureFolders(WatchFolder.SUPPLIER_PRODUCTION)
        EnsureFolders(WatchFolder.SUPPLIER_TEST)
        EnsureFolders(WatchFolder.SUPPLIER_OTHER)

        'Monitor the directories for new files
        Dim strSageOutboundDirectory As String
        ' The three handlers behave the same; each folder gets its own delegate, but all of them
        ' lead to enterLock.
        Dim eventHandler As FileSystemEventHandler
        strSageOutboundDirectory = GetFolderPath(WatchFolder.SUPPLIER_PRODUCTION)
        eventHandler = New FileSystemEventHandler(AddressOf onProductionFolderChanged)
        createDirectoryHook(strSageOutboundDirectory, eventHandler)
        strSageOutboundDirectory = GetFolderPath(WatchFolder.SUPPLIER_TEST)
        eventHandler = New FileSystemEventHandler(AddressOf onTestFolderChanged)
        createDirectoryHook(strSageOutboundDirectory, eventHandler)
        strSageOutboundDirectory = GetFolderPath(WatchFolder.SUPPLIER_OTHER)
        eventHandler = New FileSystemEventHandler(AddressOf onOtherFolderChanged)
        createDirectoryHook(strSageOutboundDirectory, eventHandler)
        ' Files already waiting in the folders raise no Created event, so an import pass is
        ' requested once here after watching starts.
        enterLock()
    End Sub

    ''' <summary>
    ''' Only the Created event is wired, so changes, renames and deletions of existing files start
    ''' no import pass.
    ''' </summary>
    Private Sub createDirectoryHook(ByVal strDirectory As String, ByRef eventHandler As FileSystemEventHandler)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "DralaNixIo - Creating directory hook: " & strDirectory, 37504, 0, 0)
        Try
            Dim fsw As New FileSystemWatcher(strDirectory)
            ' FileName is the filter that raises Created for files; LastWrite and LastAccess add
            ' nothing while only Created is handled.
            fsw.NotifyFilter = IO.NotifyFilters.FileName Or IO.NotifyFilters.LastWrite Or IO.NotifyFilters.LastAccess
            AddHandler fsw.Created, eventHandler
            fsw.EnableRaisingEvents = True
            fileSystemWatchers.Add(fsw)
        Catch ex As ArgumentException
            ' A bad path is logged and only that folder goes unwatched; the hooks for the other
            ' folders are still made.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, "DralaNixIo - Invalid filesystem path: " & strDirectory & ": " & ex.Message, 37506, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Events are disabled before Dispose so no callback fires during teardown, and clearing the
    ''' list lets a later startMonitoring begin with no stale watchers.
    ''' </summary>
    Private Sub stopMonitoring()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, "DralaNixIo - stopping directory monitoring", 37505, 0, 0)
        For Each watcher In fileSystemWatchers
            watcher.EnableRaisingEvents = False
            watcher.Dispose()
        Next
        fileSystemWatchers.Clear()
    End Sub

    ''' <summary>
    ''' The event arguments are ignored: the file that arrived is not passed on, and the importers
    ''' are run as a whole.
    ''' </summary>
    Private Shared Sub onProductionFolderChanged(source As Object, e As FileSystemEventArgs)
        enterLock()
    End Sub

    Private Shared Sub onTestFolderChanged(source As Object, e As FileSystemEventArgs)
        enterLock()
    End Sub

    Private Shared Sub onOtherFolderChanged(source As Object, e As FileSystemEventArgs)
        enterLock()
    End Sub


    ''' <summary>
    ''' The flag is set before the running check, so a worker that is mid-pass sees it and loops
    ''' again instead of a second thread being started. Two quick events can both find isRunning
    ''' False and each start a thread; the second check inside startLockThread makes the later one
    ''' exit.
    ''' </summary>
    Private Shared Sub enterLock()
        SyncLock monitoringLock
            'Flag a change so the directories are re-checked
            triggeredFromCreateFile = True
        End SyncLock

        SyncLock runningLock
            If Not isRunning Then
                newLockThread()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Failures to create or start the thread are swallowed, so the flag stays set until the next
    ''' file event starts a worker.
    ''' </summary>
    Private Shared Sub newLockThread()
        Try
            Dim lockThread = New Thread(New ThreadStart(AddressOf startLockThread))
            lockThread.Name = "DralaNixIo - LockThread"
            lockThread.Start()
        Catch ex As ThreadStateException
            'Do nothing
        Catch ex As OutOfMemoryException
            'Do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Example: a file arrives at t=0 and sets the flag; the worker sees it, waits two seconds,
    ''' clears it and runs a pass. If another file arrives during that pass, the flag is True again
    ''' at the check, so a further wait and pass follow. Once a pass ends with no new arrivals, the
    ''' worker clears isRunning and exits.
    ''' </summary>
    Private Shared Sub startLockThread()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54311968), 37506, 0, 0)
        Dim triggeredFromFileCreate As Boolean = False
        SyncLock runningLock
            'Exit if the thread is already running
            If isRunning Then
                ' This second check under runningLock is the one that stops duplicates when two
                ' threads were started close together.
                Exit Sub
            Else
                isRunning = True
            End If
        End SyncLock

        SyncLock monitoringLock
            triggeredFromFileCreate = triggeredFromCreateFile
        End SyncLock

        ' The two second wait comes before the flag is cleared, so files created in that window
        ' are covered by the coming pass without needing another loop.
        Do While triggeredFromFileCreate
            'Sleep for a small amount to allow for file copy to complete
            Thread.Sleep(2000)
            'Reset the flag for the next thread loop
            SyncLock monitoringLock
                triggeredFromCreateFile = False
            End SyncLock
            'Perform the action
            Try
                ' One failing pass is logged and does not end the loop; the next pass still runs
                ' if the flag was set again.
                executeMonitoredAction()
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, "DralaNixIo - Monitoring general exception: " & ex.Message & ex.StackTrace, 37502, 0, 0)
            End Try

            SyncLock monitoringLock
                triggeredFromFileCreate = triggeredFromCreateFile
            End SyncLock
        Loop
        'Release the lock on exit
        SyncLock runningLock
            isRunning = False
        End SyncLock
        SyncLock monitoringLock
            triggeredFromFileCreate = triggeredFromCreateFile
        End SyncLock
        If triggeredFromFileCreate Then
            newLockThread()
        End If
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54312402), 37509, 0, 0)
    End Sub

    ''' <summary>
    ''' Products are imported before the two purchase order importers. An exception from any of them
    ''' skips the rest for that pass and is logged by startLockThread.
    ''' </summary>
    Private Shared Sub executeMonitoredAction()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "DralaNixIo - onChanged processing activating", 37507, 0, 0)
        ProductFileImporter.Execute()
        PurchaseOrderImporter2.RunImport()
        PurchaseOrderImporter.Run()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "DralaNixIo - onChange processing completed", 37508, 0, 0)
    End Sub
#End Region

#Region "Utility Methods"
    ''' <summary>
    ''' The root comes from a setting, or a default under the program data path when that setting is
    ''' Nothing. One trailing separator character is trimmed so that exactly one separator sits
    ''' between the root and the subdirectory.
    ''' </summary>
    Friend Shared Function GetFolderPath(folder As WatchFolder) As String
        Dim folderPath As String = Settings.getValue(StringTable.GetString(-54311764))
        If folderPath Is Nothing Then
            folderPath = JsonSettings.programDataPath & StringTable.GetString(-54312308)
        End If
        If Right(folderPath, 1) = StringTable.GetString(-54300513) Then
            folderPath = Left(folderPath, folderPath.Length - 1)
        End If
        folderPath = folderPath & StringTable.GetString(-54300513) & getSubdirectoryLocation(folder)
        Return folderPath
    End Function

    ''' <summary>
    ''' Each of the three base members maps to its own subdirectory string, and any other value
    ''' throws FatalException with the numeric value in the message.
    ''' </summary>
    Private Shared Function getSubdirectoryLocation(folder As WatchFolder) As String
        Dim subdirectory As String
        Select Case folder
            Case WatchFolder.SUPPLIER_PRODUCTION
                subdirectory = StringTable.GetString(-54312196)
            Case WatchFolder.SUPPLIER_TEST
                subdirectory = StringTable.GetString(-54312212)
            Case WatchFolder.SUPPLIER_OTHER
                subdirectory = StringTable.GetString(-54312233)
            Case Else
                Throw New FatalException(StringTable.GetString(-54312653) & CStr(CInt(folder)) & StringTable.GetString(-54312670))
        End Select
        Return subdirectory
    End Function

    ''' <summary>
    ''' The archive and error paths are the watch folder path with a fixed suffix appended, so they
    ''' sit beside or below it depending on that suffix.
    ''' </summary>
    Friend Shared Function GetArchiveFolderPath(folder As WatchFolder) As String
        Return GetFolderPath(folder) & StringTable.GetString(-54312696)
    End Function

    Friend Shared Function GetErrorFolderPath(folder As WatchFolder) As String
        Return GetFolderPath(folder) & StringTable.GetString(-54312583)
    End Function

    Friend Shared Function GetFolderRootPath(folder As WatchFolder) As String
        Return GetFolderPath(folder)
    End Function

    ''' <summary>
    ''' Directory.CreateDirectory does nothing for an existing directory and creates missing
    ''' parents, so this can run on every start.
    ''' </summary>
    Friend Shared Sub EnsureFolders(folder As WatchFolder)
        Directory.CreateDirectory(GetFolderPath(folder))
        Directory.CreateDirectory(GetArchiveFolderPath(folder))
        Directory.CreateDirectory(GetFolderRootPath(folder))
        Directory.CreateDirectory(GetErrorFolderPath(folder))
    End Sub

    Friend Shared Sub MoveToArchive(folder As WatchFolder, fileName As String)
        moveFile(GetArchiveFolderPath(folder), fileName)
    End Sub

    Friend Shared Sub MoveToErrorFolder(folder As WatchFolder, fileName As String)
        moveFile(GetErrorFolderPath(folder), fileName)
    End Sub

    ''' <summary>
    ''' On a name clash a counter prefix is tried, joined to the file name by a fixed string,
    ''' counting up from 1 until a free name is found. Example: if the archive already holds the
    ''' name and the first prefixed name, the second prefixed name is used.
    ''' </summary>
    Private Shared Sub moveFile(destinationFolder As String, sourceFile As String)
        Try
            Dim destinationFile As String = Path.Combine(destinationFolder, Path.GetFileName(sourceFile))
            Dim counter As Integer = 1
            While File.Exists(destinationFile)
                destinationFile = Path.Combine(destinationFolder, CStr(counter) & StringTable.GetString(-54312585) & Path.GetFileName(sourceFile))
                counter += 1
            End While
            File.Move(sourceFile, destinationFile)
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54312593) & sourceFile & StringTable.GetString(-54300417) & destinationFolder & StringTable.GetString(-54312632) & ex.Message, 37511, 0, 0)
        End Try
    End Sub
#End Region

#Region "Purchase Order Export"
    ''' <summary>
    ''' Sets the shared output directory read by ProcessPurchaseOrderBatch and writeDeletedOrders,
    ''' so those use the value from the latest call here. Updated orders run only if the created
    ''' batch succeeded, and deleted orders only if the updated batch did too. An exception leaves
    ''' success False, which skips every later stage.
    ''' </summary>
    Friend Shared Function ProcessOrders(createdOrders As List(Of Integer), updatedOrders As List(Of Integer), deletedOrders As List(Of Integer)) As Boolean
        Dim success As Boolean = False
        supplierOutboundDirectory = Settings.getValue(StringTable.GetString(-54312523))
        SystemHelpers.EnsureDirectory(supplierOutboundDirectory)
        Try
            success = ProcessPurchaseOrderBatch(createdOrders, OrderBatchKind.Created)
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, StringTable.GetString(-54312546) & CStr(createdOrders.Count) & StringTable.GetString(-54312897) & CStr(createdOrders.First()) & StringTable.GetString(-54312944) & ex.ToString(), 37513, 0, 0)
        End Try
        If success Then
            Try
                success = ProcessPurchaseOrderBatch(updatedOrders, OrderBatchKind.Updated)
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, StringTable.GetString(-54312950) & CStr(updatedOrders.Count) & StringTable.GetString(-54312897) & CStr(updatedOrders.First()) & StringTable.GetString(-54312944) & ex.ToString(), 37514, 0, 0)
            End Try
            If success AndAlso deletedOrders IsNot Nothing AndAlso deletedOrders.Count > 0 Then
                success = writeDeletedOrders(deletedOrders)
            End If
        End If
        Return success
    End Function

    ''' <summary>
    ''' A null or empty list returns True, so an empty batch never blocks the later stages of
    ''' ProcessOrders.
    ''' </summary>
    Friend Shared Function ProcessPurchaseOrderBatch(orderIds As List(Of Integer), batchKind As OrderBatchKind) As Boolean
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54312789), 37518, 0, 0)
        Dim result As Boolean = True
        If orderIds Is Nothing OrElse orderIds.Count = 0 Then
            Return result
        End If

        Dim csvRows As New List(Of CsvContentsForCreatedOrUpdatedPurchaseOrders)
        Dim auditAction As String = Nothing
        Select Case batchKind
            Case OrderBatchKind.Created
                auditAction = StringTable.GetString(-54312741)
            Case OrderBatchKind.Updated
                auditAction = StringTable.GetString(-54296728)
            Case Else
                Throw New RecoverableException(StringTable.GetString(-54312746))
        End Select
        Dim csvName As String
        Dim purchaseOrderKey As String = StringTable.GetString(-54310881)
        Dim lineItemKey As String = StringTable.GetString(-54311163)
        Dim orderNumberField As String = StringTable.GetString(-54311138)
        ' Both clauses are built once and given new filter values for each order. They select line
        ' items whose order number equals the id and whose second field is at least the order's
        ' FIRST_ITEM.
        Dim whereClauses As New List(Of WhereClause) From {
            New WhereClause(orderNumberField, 0, CustomerFunctions.WhereClauseComparisonOperator.EQUALS),
            New WhereClause(StringTable.GetString(-54304983), 0, CustomerFunctions.WhereClauseComparisonOperator.GREATER_THAN_OR_EQUAL_TO)
        }
        ' Ids are read from last to first. The first missing order, order with no line items, or
        ' exception while building rows stops the loop with result False, and then no file is
        ' written for the batch.
        For index As Integer = orderIds.Count - 1 To 0 Step -1
            Dim orderId As Integer = orderIds(index)
            Dim purchaseOrder As PurchaseOrderFunctions.PurchaseOrder = Globals.Database.GetRecord(Of PurchaseOrderFunctions.PurchaseOrder)(purchaseOrderKey, CStr(orderId))
            If purchaseOrder Is Nothing Then
                result = False
                Exit For
            End If
            whereClauses(0).SetFilterValue(orderId)
            whereClauses(1).SetFilterValue(purchaseOrder.FIRST_ITEM)
            purchaseOrder.lineItems = Globals.Database.QueryRecordsWithPaging(Of LineItemFunctions.LineItem)(lineItemKey, whereClauses, StringTable.GetString(-54311053), StringTable.GetString(-54311067), 0, 0, Nothing).GetItems()
            If Not purchaseOrder.lineItems.hasItems() Then
                result = False
                Exit For
            End If
            Try
                csvRows.AddRange(buildCsvRows(purchaseOrder, auditAction))
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, StringTable.GetString(-54305005) & CStr(orderId) & StringTable.GetString(-54312944) & ex.ToString(), 37515, 0, 0)
                result = False
            End Try
            If Not result Then
                Exit For
            End If
        Next
        ' One CSV holds every row of the batch, and its name is built from the export time, the
        ' audit action and a fixed name.
        If result AndAlso csvRows.Count > 0 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54304833) & supplierOutboundDirectory & StringTable.GetString(-54304858) & auditAction & StringTable.GetString(-54312585), 0, 0, 0)
            Dim exportTime As DateTime = Now
            csvName = StringTable.GetString(-54309926)
            SimpleExporter.writeCSV(Of CsvContentsForCreatedOrUpdatedPurchaseOrders)(supplierOutboundDirectory, csvRows, csvName, exportTime.ToString(StringTable.GetString(-54304885)) & auditAction & StringTable.GetString(-54312585) & csvName & StringTable.GetString(-54309938), exportTime, False)
        End If
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54304792), 37519, 0, 0)
        Return result
    End Function

    ''' <summary>
    ''' A supplier missing for the account ref, or a non-numeric ANALYSIS_1, returns an empty list
    ''' after a warning; the order then adds no rows, but the batch still counts it as a success.
    ''' </summary>
    Private Shared Function buildCsvRows(purchaseOrder As PurchaseOrderFunctions.PurchaseOrder, auditAction As String) As List(Of CsvContentsForCreatedOrUpdatedPurchaseOrders)
        Dim rows As New List(Of CsvContentsForCreatedOrUpdatedPurchaseOrders)
        Dim supplierCode As SupplierFunctions.SupplierCode = SupplierFunctions.SupplierCode.findByAccountRef(purchaseOrder.ACCOUNT_REF)
        If supplierCode Is Nothing Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54305256) & purchaseOrder.ORDER_NUMBER & StringTable.GetString(-54305164) & purchaseOrder.ACCOUNT_REF & StringTable.GetString(-54305185), 37516, 0, 0)
            Return rows
        ElseIf Not IsNumeric(purchaseOrder.ANALYSIS_1) Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54305214) & purchaseOrder.ORDER_NUMBER & StringTable.GetString(-54305142), 37520, 0, 0)
            Return rows
        End If

        For Each lineItem As LineItemFunctions.LineItem In purchaseOrder.lineItems
            Dim productCode As ProductFunctions.ProductCode = Globals.Database.GetRecord(Of ProductFunctions.ProductCode)(StringTable.GetString(-54300749), lineItem.STOCK_CODE)
            If productCode Is Nothing Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54305256) & purchaseOrder.ORDER_NUMBER & StringTable.GetString(-54305087) & lineItem.STOCK_CODE & StringTable.GetString(-54305185), 37517, 0, 0)
                Return rows
            End If
            Dim row As New CsvContentsForCreatedOrUpdatedPurchaseOrders()
            row.AuditAction = auditAction
            ' The IsNumeric check above guards this conversion.
            row.PoNo = CInt(purchaseOrder.ANALYSIS_1)
            ' A JOB_REFERENCE that cannot be converted is logged, and the field keeps its default
            ' of 0; the row is still added.
            Try
                row.DralaNixReplenishmentLineNumber = CInt(lineItem.JOB_REFERENCE)
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54305495) & lineItem.JOB_REFERENCE & StringTable.GetString(-54305531), 37512, 0, 0)
            End Try
            Try
                row.DralaNixSupplierId = supplierCode.ANALYSIS_1
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54305427) & supplierCode.ANALYSIS_1 & StringTable.GetString(-54305531), 37512, 0, 0)
            End Try
            Try
                row.DralaNixPartCode = productCode.CUSTOM_1
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54305467) & productCode.CUSTOM_1 & StringTable.GetString(-54305531), 37512, 0, 0)
            End Try
            row.QuantityOrdered = lineItem.QTY_ORDER
            row.PricePerUnit = lineItem.UNIT_PRICE
            row.SagePOReference = purchaseOrder.ORDER_NUMBER_AS_INTEGER
            row.SageExpectedDeliveryDate = lineItem.DUE_DATE
            row.OrderTakenBy = purchaseOrder.TAKEN_BY
            rows.Add(row)
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Writes one row for each id in the list, all with the same action string, and returns True
    ''' whenever the write does not throw.
    ''' </summary>
    Private Shared Function writeDeletedOrders(deletedOrders As List(Of Integer)) As Boolean
        Dim rows As New List(Of CsvContentsForDeletedPurchaseOrders)
        For Each orderNumber As Integer In deletedOrders
            Dim row As New CsvContentsForDeletedPurchaseOrders()
            row.AuditAction = StringTable.GetString(-54305384)
            row.SagePOReference = orderNumber
            rows.Add(row)
        Next
        ' The caller only calls this with a non-empty list, so this check matters only for direct
        ' calls.
        If rows.Count > 0 Then
            SimpleExporter.writeCSV(Of CsvContentsForDeletedPurchaseOrders)(supplierOutboundDirectory, rows, StringTable.GetString(-54309926), StringTable.GetString(-54305385), Now, True)
        End If
        Return True
    End Function
#End Region

#Region "Classes"
    ''' <summary>
    ''' The three supplier folders. SolraTec order files arrive in the test folder and delivery
    ''' documents for the companies in the other folder.
    ''' </summary>
    Friend Enum WatchFolder
        ''' <summary>
        ''' These numeric values appear in the FatalException message from getSubdirectoryLocation.
        ''' </summary>
        SUPPLIER_PRODUCTION = 0
        SUPPLIER_TEST = 1
        SUPPLIER_OTHER = 2
        ''' <summary>
        ''' The two alias members share values with the base members, so Select Case and the path
        ''' helpers treat them exactly like those members.
        ''' </summary>
        SolraTec = SUPPLIER_TEST
        Companies = SUPPLIER_OTHER
    End Enum

    ''' <summary>
    ''' Picks the audit action string in ProcessPurchaseOrderBatch; any other value throws
    ''' RecoverableException there.
    ''' </summary>
    Friend Enum OrderBatchKind
        Created
        Updated
    End Enum

    <Serializable()>
    <Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class CsvContentsForCreatedOrUpdatedPurchaseOrders
        ''' <summary>
        ''' Holds the batch's action string, which is the same on every row of one file.
        ''' </summary>
        Public Property AuditAction As String
        'The purchase order number
        Public Property PoNo As Integer

        'Set to be the same as the supplier internal line reference
        Public Property DralaNixReplenishmentLineNumber As Integer
        'The front channel supplier code
        Public Property DralaNixSupplierId As String
        'The DralaNix part code
        Public Property DralaNixPartCode As String
        'The quantity ordered
        Public Property QuantityOrdered As Decimal
        'The price per unit
        Public Property PricePerUnit As Decimal
        'The Sage purchase order number
        Public Property SagePOReference As Integer
        'When AC will be expecting the product
        Public Property SageExpectedDeliveryDate As DateTime
        'The person that raised the order
        Public Property OrderTakenBy As String
    End Class

    ''' <summary>
    ''' Each deleted purchase order id becomes one row of this type in writeDeletedOrders.
    ''' </summary>
    <Serializable()>
    <Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class CsvContentsForDeletedPurchaseOrders
        Public Property AuditAction As String
        'Set to the SageReference for the deleted purchase order
        Public Property SagePOReference As Integer
    End Class
#End Region


End Class
