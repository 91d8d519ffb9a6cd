Imports AdvantageCommonCode
Imports AdvantageCommonCode.Licencing
Imports AdvantageCommonCode.TransportClasses
Imports Newtonsoft.Json

Friend Module GeneralRequestHandler
    ''' <summary>
    ''' Picks a branch by comparing request.command with string-table values. The response starts as
    ''' succeeded, and each branch clears that only on its own failure, so a command that matches no
    ''' case returns success with no data. Each branch catches its own errors and writes a prefixed
    ''' message. The outer Catch handles exceptions raised outside those inner blocks, such as in
    ''' the transaction branch before its Try.
    ''' </summary>
    Friend Function HandleRequest(ByVal request As GeneralRequestMessage, ByVal companyId As Integer, ByVal callerId As Integer) As GeneralResponseMessage
        Dim response As New GeneralResponseMessage()
        response.operationSucceeded = True
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54405389) & request.command, 61000, 61, companyId)

        Try
            Select Case request.command
                Case StringTable.GetString(-54405420)
                    Try
                        ' The returned name is the file name only, which may differ from the
                        ' uploaded name because SaveAttachedDocument picks a unique path.
                        Dim saveInfo As SaveFileInformation = SaveAttachedDocument(request.document, request.fileContent, request.relatedModule, companyId)
                        response.serverFilename = saveInfo.filename
                        response.fileUploaded = saveInfo.fileUploaded
                    Catch ex As Exception
                        response.operationSucceeded = False
                        response.message = StringTable.GetString(-54405886) & ex.Message
                    End Try

                Case StringTable.GetString(-54405435)
                    Try
                        response.fileContent = ReadAttachedDocument(request.document, companyId)
                        response.fileFound = True
                    Catch ex As IO.FileNotFoundException
                        response.operationSucceeded = False
                        response.fileFound = False
                        response.message = StringTable.GetString(-54405802)
                        Dim requestJson As String = JsonConvert.SerializeObject(request)
                        Dim scheduled As New ScheduledTask(StringTable.GetString(-54318725), requestJson, ModuleNameHelper.ToModuleKind(request.relatedModule))
                        scheduled.Dispatch(True, companyId)
                    Catch ex As Exception
                        response.operationSucceeded = False
                        response.fileFound = False
                        response.message = StringTable.GetString(-54405679) & ex.Message
                    End Try

                Case StringTable.GetString(-54405838)
                    Try
                        response.settingValues = GetSettings(request.serverSettings)
                    Catch ex As Exception
                        response.operationSucceeded = False
                        response.message = StringTable.GetString(-54406106) & ex.Message
                    End Try

                Case StringTable.GetString(-54405862)
                    Try
                        UpdateSettings(request.serverSettingsToUpdate)
                    Catch ex As Exception
                        response.operationSucceeded = False
                        response.message = StringTable.GetString(-54406045) & ex.Message
                    End Try

                Case StringTable.GetString(-54318373)
                    ' Linked purchase orders are processed with the caller's loaded rights before
                    ' any transaction is created. Errors here are not caught by the inner Try and
                    ' reach the outer Catch.
                    Dim transactions As List(Of ZenneRo.HeaderData) = ZenneRo.HeaderData.fromTransportHeaderDataList(request.transactions)
                    Dim creator As New TransactionCreator(transactions, request.linkToPoc, False, request.emailAddress, companyId)
                    If request.linkToPoc Then
                        Dim rights As New PurchaseOrderFunctions.PurchaseOrderUserRights()
                        rights.emailAddress = request.emailAddress
                        rights = PurchaseOrderProcessing.LoadUserRights(rights, request.emailAddress, companyId)
                        PurchaseOrderProcessing.ProcessInvoicedPurchaseOrders(transactions, rights, companyId)
                    End If
                    Try
                        ' The returned state supplies the status text. Failures are logged with
                        ' event id 61005 and company 0 rather than the caller's company.
                        Dim state As ServiceState = RetryingRunner.ExecuteGuarded(New RetryingRunner.WorkItem(AddressOf creator.createTransactions), ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING, StringTable.GetString(-54320140), StringTable.GetString(-54320162), StringTable.GetString(-54320596), companyId, StartupCoordinator.GetThreadContext(), False)
                        response.operationSucceeded = True
                        response.message = state.GetStatusText()
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54405973), 61004, 29, companyId)
                    Catch ex As Exception
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54406014) & ex.ToString(), 61005, 0, 0)
                        response.operationSucceeded = False
                        response.message = ex.Message
                    End Try
            End Select
        Catch ex As Exception
            response.operationSucceeded = False
            response.message = ex.Message
        End Try

        Return response
    End Function

    ''' <summary>
    ''' Builds the target folder from the stored setting plus an optional subfolder, creates it,
    ''' picks a unique file path, writes the bytes and then may queue a link task. Both the folder
    ''' and the final path are checked to stay inside their base, and a breach throws
    ''' UnauthorizedAccessException before anything is written.
    ''' </summary>
    Private Function SaveAttachedDocument(ByVal document As AttachedDocument, ByRef content As Byte(), ByVal relatedModule As OperationId, ByVal companyId As Integer) As SaveFileInformation
        Dim folder As String, filePath As String
        Dim info As New SaveFileInformation()
        folder = Settings.getValue(StringTable.GetString(-54405914))
        Dim storeFolder As String = folder
        If Not document.hubStoreSubFolder.isNullEmptyOrWhiteSpace() Then
            folder = folder & StringTable.GetString(-54300513) & document.hubStoreSubFolder
            ' Rejects a subfolder, such as one built from parent-directory steps, that resolves
            ' outside the store folder.
            If Not IsWithinFolder(storeFolder, folder & StringTable.GetString(-54300513)) Then
                Throw New UnauthorizedAccessException()
            End If
        End If
        SystemHelpers.EnsureDirectory(folder)
        ' The base name and extension come from document.name, while the log line below uses
        ' document.filename.
        Dim baseName As String = FileHelpers.ParentPath(document.name)
        Dim extension As String = FileHelpers.LastSegment(document.name)
        filePath = FileHelpers.UniqueFilePath(folder, baseName, extension, -1)
        ' Checked again on the final path, because the name parts could themselves carry path
        ' steps.
        If Not IsWithinFolder(folder, filePath) Then
            Throw New UnauthorizedAccessException()
        End If
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54405948) & document.filename & StringTable.GetString(-54406360) & filePath & StringTable.GetString(-54301379), 61001, 61, companyId)
        ' Passing False for append means any existing file at that path would be overwritten, but
        ' UniqueFilePath is there to avoid that.
        My.Computer.FileSystem.WriteAllBytes(filePath, content, False)
        info.filename = IO.Path.GetFileName(filePath)
        info.fileUploaded = QueueDocumentLink(document, relatedModule, filePath, companyId)
        Return info
    End Function

    ''' <summary>
    ''' Only the OperationId 23 case can queue, and only when operation 54 is licensed. For every
    ''' other value, or when the operation is not licensed, nothing is dispatched and False is
    ''' returned, which becomes fileUploaded.
    ''' </summary>
    Private Function QueueDocumentLink(ByVal document As AttachedDocument, ByVal relatedModule As OperationId, ByVal filePath As String, ByVal companyId As Integer) As Boolean
        Dim queued As Boolean = False
        Dim moduleKind As ModuleNameHelper.ModuleKind = ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING
        Dim wrapper As DocumentWrapper

        Select Case relatedModule
            Case CType(23, OperationId)
                If Licence.getLicence().isOperationLicensed(Operation.getOperationById(CType(54, OperationId))) Then
                    queued = True
                    moduleKind = ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING
                End If
        End Select

        wrapper = New DocumentWrapper(document, filePath)
        If queued Then
            Dim scheduled As New ScheduledTask(StringTable.GetString(-54318840), JsonConvert.SerializeObject(wrapper, JsonSettings.DefaultOptions), moduleKind)
            scheduled.Dispatch(True, companyId)
        End If

        Return queued
    End Function

    ''' <summary>
    ''' The subfolder is joined before any check, and both checks below guard the combined path. The
    ''' existence check runs after the path checks, so an out-of-bounds name gives
    ''' UnauthorizedAccessException rather than FileNotFoundException.
    ''' </summary>
    Private Function ReadAttachedDocument(ByVal document As AttachedDocument, ByVal companyId As Integer) As Byte()
        Dim folder As String = Settings.getValue(StringTable.GetString(-54405914))
        Dim storeFolder As String = folder
        If Not document.hubStoreSubFolder.isNullEmptyOrWhiteSpace() Then
            folder = folder & StringTable.GetString(-54300513) & document.hubStoreSubFolder
        End If
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54406361) & document.filename & StringTable.GetString(-54406390) & folder & StringTable.GetString(-54301379), 61002, 61, companyId)
        Dim filePath As String = folder & StringTable.GetString(-54300513) & document.filename
        ' The first check stops the subfolder from escaping the store root. The second stops the
        ' file name from escaping the subfolder.
        If Not IsWithinFolder(storeFolder, filePath) OrElse Not IsWithinFolder(folder, filePath) Then
            Throw New UnauthorizedAccessException()
        End If
        If Not IO.File.Exists(filePath) Then
            Throw New IO.FileNotFoundException()
        End If
        Return My.Computer.FileSystem.ReadAllBytes(filePath)
    End Function

    ''' <summary>
    ''' Normalizes the base so that it ends in exactly one separator, then tests whether the
    ''' candidate's full path starts with it, ignoring case. With a base of C:\store, a candidate
    ''' that resolves to C:\other\f.txt fails. C:\storeX\f.txt also fails, because the prefix must
    ''' end in a separator.
    ''' </summary>
    Private Function IsWithinFolder(ByVal baseFolder As String, ByVal candidate As String) As Boolean
        Dim basePath As String = IO.Path.GetFullPath(baseFolder & StringTable.GetString(-54300513)).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        Dim fullPath As String = IO.Path.GetFullPath(candidate)
        Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Per-company settings are read under the parameter name plus a company suffix, but the result
    ''' is always keyed by the plain parameter name. The suffix comes from Globals.CurrentCompany,
    ''' not from the request's companyId.
    ''' </summary>
    Private Function GetSettings(ByVal parameters As List(Of Settings.ServerParameter)) As Dictionary(Of String, Settings.Parameter)
        Dim serverParameter As Settings.ServerParameter
        Dim settingName As String
        Dim values As New Dictionary(Of String, Settings.Parameter)()
        Dim companySuffix As String

        For Each serverParameter In parameters
            settingName = Nothing
            If serverParameter.isPerCompanySetting Then
                companySuffix = CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId())
                ' Company id 0 drops the suffix, so the shared setting is read instead.
                If Globals.CurrentCompany.GetId() = 0 Then
                    companySuffix = String.Empty
                End If
                settingName = serverParameter.paramName & companySuffix
            Else
                settingName = serverParameter.paramName
            End If
            ' Dictionary.Add throws on a repeated parameter name, which fails the whole request.
            values.Add(serverParameter.paramName, Settings.getParameter(settingName))
        Next

        Return values
    End Function

    ''' <summary>
    ''' Writes each value under its Parameter.key rather than under the dictionary key. For one
    ''' watched dictionary key, it also dispatches a task carrying the old and new values. The
    ''' settings are saved only once, after the loop, so an exception partway through means
    ''' saveSettings is never reached.
    ''' </summary>
    Private Sub UpdateSettings(ByVal values As Dictionary(Of String, Settings.Parameter))
        Dim key As String, value As String
        Dim notify As Boolean
        Dim previousValue As String
        Dim change As Tuple(Of String, String)

        For Each key In values.Keys
            notify = False
            previousValue = Nothing
            ' The old value has to be read before setValue below overwrites it.
            If key = StringTable.GetString(-54370949) Then
                notify = True
                previousValue = Settings.getValue(values(key).key)
            End If
            value = values(key).value
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54406277) & key, 61003, 0, 0)
            Settings.setValue(values(key).key, value)
            If notify AndAlso key = StringTable.GetString(-54370949) Then
                change = New Tuple(Of String, String)(previousValue, value)
                Dim scheduled As New ScheduledTask(StringTable.GetString(-54319440), JsonConvert.SerializeObject(change, JsonSettings.DefaultOptions), ModuleNameHelper.ModuleKind.CUSTOMER_PROCESSING)
                scheduled.Dispatch(True, 0)
            End If
        Next

        ' A single save after all changes keeps every update in one write.
        Settings.saveSettings()
    End Sub
End Module
