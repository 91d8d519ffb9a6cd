' Exchanges data with the web app over HTTP form posts: it uploads documents and web-table
' updates, pulls queued messages and answers licence requests from licences stored locally. A
' message cycle runs ProcessOperationMessages, which fetches messages, records each in the local
' webapp_messages table, hands them to processMessages and then rereads rows still at status 0.
' processMessages routes each message by operation code to the purchase-order, project-costing or
' contacts handler and, when the handler returns True, marks the row status 2 and acknowledges it
' to the web app. Two module-level lists remember message ids and voucher batch ids for the life
' of the process, so neither is handled twice. Attachment upload and download build file paths
' under the hub store folder and reject names that are rooted or climb out of it.
Imports System.Collections.Specialized
Imports System.IO
Imports AdvantageCommonCode.ServerCommunication
Imports AdvantageCommonCode
Imports AdvantageCommonCode.Licencing
Imports AdvantageCommonCode.TransportClasses

Imports Newtonsoft.Json
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports Ionic.Zlib

''' <summary>
''' Module members are shared by every caller, and the two lists below keep their contents for the
''' lifetime of the process, since nothing in this module clears them.
''' </summary>
Module WebappMessageProcessing


    ''' <summary>
    ''' Web app message ids already handled in this process. processMessages adds an id before
    ''' dispatching it, so a message whose handler fails is not retried by a later pass even though
    ''' its local row stays at status 0; only a process restart empties the list.
    ''' </summary>
    Private processedMessageIds As New List(Of Integer)


    ''' <summary>
    ''' Batch ids of voucher transaction messages already seen. BatchAlreadyReceived fills it, so
    ''' each batch is queued for transaction creation once per process.
    ''' </summary>
    Private outstandingWebHooks As New List(Of String)


#Region "Document Functions"


    ''' <summary>
    ''' Uploads one document to the web app as a URL-encoded POST. Nothing is sent when there is no
    ''' current licence. The response body must equal file_uploaded_ followed by the website key, so
    ''' for key ABC the expected body is file_uploaded_ABC.
    ''' </summary>
    Friend Sub PostDataToWebapp(websiteKey As String, base64Contents As String, objectType As String)
        If Not JsonSettings.CurrentLicence Is Nothing Then
            ' Uploading is only allowed while at least one of the two string-table background
            ' services is running. If neither is running, the call logs and returns without error.
            If (BackgroundServiceManagement.IsServiceRunning(StringTable.GetString(-54315522)) Or
                BackgroundServiceManagement.IsServiceRunning(StringTable.GetString(-54315481))) = False Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Not uploading document: only standalone licenses can upload documents", 21019, 0, 0)
                Exit Sub
            End If

            ' Every failure below ends in the outer Catch, is logged with the full exception text
            ' and reaches the caller as a plain RecoverableException. This includes the
            ' SiteBusyException raised for a file_exists reply and any WebException.
            Try
                Using webClient As New AdvantageCommonCode.NoKeepAliveWebClient
                    webClient.Encoding = System.Text.Encoding.UTF8
                    ' The same fixed user-agent value is sent by every web request in this module.
                    webClient.Headers.Add("user-agent", "QWxsb2NhdGU=")

                    Dim parameters As New System.Collections.Specialized.NameValueCollection

                    ' These are the common credential fields: licence id, company id, the current
                    ' user's email address sent as serialKey, and the token. If
                    ' JsonSettings.CurrentUser or Globals.CurrentCompany is Nothing, the read
                    ' throws and ends in the outer Catch.
                    parameters.Add("licence_id", JsonSettings.CurrentLicence.id)
                    parameters.Add("company_id", Globals.CurrentCompany.GetId())
                    parameters.Add("serialKey", JsonSettings.CurrentUser.emailAddress)
                    parameters.Add("token", "YOUR_WEBAPP_TOKEN")
                    parameters.Add("websiteKey", websiteKey)


                    ' Bodies of up to 800,000 characters go in one field; longer ones are split
                    ' across numbered fields. For example, 1,900,000 characters become three
                    ' fields of 800,000, 800,000 and 300,000 characters, with numberOfZips set to
                    ' 3.
                    If base64Contents.Length <= 800000 Then
                        parameters.Add("base64EncodedContents", base64Contents)
                    Else
                        ' NameValueCollection.Add(collection) merges every key from the chunk
                        ' collection into the request parameters. The string is passed ByRef, and
                        ' the split leaves it empty.
                        parameters.Add(FileContentsAsBase64EncodedZip(base64Contents))
                    End If


                    parameters.Add("objectType", objectType)

                    Try

                        ' UploadValues blocks until the server replies. Non-success HTTP statuses
                        ' raise WebException, which is rethrown unchanged to the outer Catch.
                        Dim bResponse() As Byte = webClient.UploadValues("https://webapp.example/", "POST", parameters)
                        Dim sReturnData As String = System.Text.Encoding.UTF8.GetString(bResponse)

                        If sReturnData <> "file_uploaded_" & websiteKey Then

                            If sReturnData = "file_exists" Then
                                Throw New AdvantageCommonCode.SiteBusyException
                            End If

                            ' Any other unexpected body is logged with its text as warning 21022
                            ' and then thrown as a RecoverableException that carries the same
                            ' text.
                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Error uploading document.  Website_key: " & sReturnData, 21022, 0, 0)

                            Throw New RecoverableException("Error uploading document.  Website_key: " & sReturnData)
                        End If

                    Catch ex As WebException

                        Throw

                    End Try
                End Using


            Catch ex As Exception
                ' ex.ToString includes the stack trace and inner exceptions, so the log shows
                ' where inside the upload the failure started.
                Dim msg As String = ex.ToString
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Failure to upload document " & websiteKey & ": " & msg, 21000, 21, 0)

                Throw New RecoverableException()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Splits a string into 800,000-character fields named base64EncodedContents0,
    ''' base64EncodedContents1 and so on, and records the field count in numberOfZips.
    ''' compressionUsed is set to gzip for every split upload. The parameter is ByRef and the loop
    ''' consumes it, so the caller's variable is empty on return.
    ''' </summary>
    Private Function FileContentsAsBase64EncodedZip(ByRef filePath As String) As NameValueCollection
        Dim files As New NameValueCollection()
        Dim zipCounter As Integer = 0


        files.Add("compressionUsed", "gzip")


        'split the contents into chunks that are small enough to upload
        While filePath.Length > 0
            ' Math.Min keeps the last chunk short. With 300,000 characters left, length is
            ' 300,000, and Substring(length) leaves an empty string, which ends the loop.
            Dim length As Integer = Math.Min(filePath.Length, 800000)
            Dim zipString As String = filePath.Substring(0, length)
            files.Add("base64EncodedContents" & CStr(zipCounter), zipString)
            filePath = filePath.Substring(length)
            zipCounter += 1
        End While

        ' numberOfZips equals the number of chunk fields, so the receiver can read
        ' base64EncodedContents0 through base64EncodedContents(numberOfZips − 1).
        files.Add("numberOfZips", CStr(zipCounter))

        Return files
    End Function

    ''' <summary>
    ''' Posts one web-table update to the web app's table update endpoint, sending the table name as
    ''' websiteKey, the update type as objectType and the user's email. There is no
    ''' background-service check and no chunking here, so base64txt is sent in a single field
    ''' whatever its length.
    ''' </summary>
    Friend Sub SendWebTableUpdate(details As WebTableUpdateJobDetails, base64txt As String)
        If Not JsonSettings.CurrentLicence Is Nothing Then
            Try
                Using webClient As New AdvantageCommonCode.NoKeepAliveWebClient
                    webClient.Encoding = System.Text.Encoding.UTF8
                    webClient.Headers.Add("user-agent", "QWxsb2NhdGU=")

                    Dim parameters As New System.Collections.Specialized.NameValueCollection

                    parameters.Add("licence_id", JsonSettings.CurrentLicence.id)
                    parameters.Add("company_id", Globals.CurrentCompany.GetId())
                    parameters.Add("serialKey", JsonSettings.CurrentUser.emailAddress)
                    parameters.Add("token", "YOUR_WEBAPP_TOKEN")
                    parameters.Add("websiteKey", details.tableName)
                    parameters.Add("base64EncodedContents", base64txt)
                    parameters.Add("objectType", details.updateType)
                    parameters.Add("userEmailAddress", details.userEmailAddress)


                    Try

                        Dim bResponse() As Byte = webClient.UploadValues("https://webapp.example/update_web_table.php", "POST", parameters)
                        Dim sReturnData As String = System.Text.Encoding.UTF8.GetString(bResponse)

                        ' The success reply must be file_uploaded_ followed by the table name.
                        If sReturnData <> "file_uploaded_" & details.tableName Then
                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Error uploading document.  Website_key: " & sReturnData, 21022, 0, 0)

                            Throw New RecoverableException("Error uploading document.  Website_key: " & sReturnData)
                        End If

                    Catch ex As WebException

                        Throw

                    End Try
                End Using
            Catch ex2 As SiteBusyException

                ' Only SiteBusyException is rethrown to the caller. Every other failure is logged
                ' at error level as event 21020 with the full payload, and the method returns
                ' normally; this includes the RecoverableException above and any WebException.
                Throw

            Catch ex As Exception
                Dim msg As String = ex.ToString


                ' The log line includes the entire base64txt, so large updates produce equally
                ' large log entries.
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Failure to upload document " & details.tableName & ": " & msg & " update_type = " & details.updateType & " with base64txt " & base64txt & " so requeueing", 21020, 21, 0)
            End Try
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Gzip-compresses a byte array in memory with Ionic.Zlib. Only InvalidOperationException is
    ''' caught; it is logged with the input decoded as UTF-8, and Nothing is returned. Other
    ''' exceptions propagate to the caller, such as the NullReferenceException from bytes.Length on
    ''' a null input.
    ''' </summary>
    Friend Function CompressGzip(bytes As Byte()) As Byte()
        Try
            Dim compressedDataArray As Byte()

            Using mem As New IO.MemoryStream()
                ' leaveOpen is True so that disposing the GZipStream, which writes the final
                ' compressed block and trailer, does not close mem. ToArray is therefore called
                ' only after the inner Using ends, when the compressed data is complete.
                Using gzip As New GZipStream(mem, CompressionMode.Compress, True)
                    gzip.Write(bytes, 0, bytes.Length)
                End Using
                compressedDataArray = mem.ToArray()
                Return compressedDataArray
            End Using
        Catch ex As InvalidOperationException
            ' The decoded input is appended to the log message, so a large input produces a large
            ' log entry.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], ex.Message & ex.StackTrace & " base64encodedStr " & SystemHelpers.DecodeUtf8(bytes), 1116, 0, 0)
        End Try
        Return Nothing
    End Function

#Region "Processing messages"


#Region "Get and Monitor WebApp messages"

    ''' <summary>
    ''' Runs one full message cycle for an operation: fetch messages from the web app, record each
    ''' one locally, process and acknowledge them, then reprocess any status-0 rows stored for this
    ''' licence, company and operation. The order matters, because InsertMessage sets each message's
    ''' localId, which SetMessageStatus needs when processMessages marks the message handled.
    ''' </summary>
    Friend Sub ProcessOperationMessages(operationId As OperationId)
        Dim messages As List(Of WebappMessage) = FetchWebappMessages(operationId)

        ' FetchWebappMessages returns an empty list rather than Nothing when the request fails.
        ' This branch is therefore reached only when the response body deserializes to Nothing,
        ' such as a JSON null.
        If messages Is Nothing Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Get messages failed", 21023, 0, 0)
            Exit Sub
        Else
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "getWebappMessages: " & messages.Count & " messages found to process", 21002, 21, 0)

        End If

        ' Messages are inserted before any processing, so even those that processMessages later
        ' skips for another licence or company get a local row.
        For Each m In messages
            'log the message has been read
            InsertMessage(m)
        Next


        'now process and acknowledge
        processMessages(messages)

        ' This is logged after processMessages returns, whether or not each message was actually
        ' acknowledged.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Messages acknowledged", 21043, 0, 0)

        'now check for new messages, we do this to help us stay in synch with other users actions
        CheckForNewMessages(operationId)

    End Sub


    ''' <summary>
    ''' Posts the credentials plus the numeric operation id to the web app's message endpoint and
    ''' deserializes the reply as a list of WebappMessage. Before the request it sleeps for a delay
    ''' derived from the licence id. Any failure, whether network or JSON, is logged as warning
    ''' 21001 and an empty list is returned, which callers cannot tell apart from having no
    ''' messages.
    ''' </summary>
    Friend Function FetchWebappMessages(operationId As OperationId) As List(Of WebappMessage)
        Dim messages As New List(Of WebappMessage)

        'start off by sleeping for a period based on our licence number.  There will be multiple licences accessing the
        'messages at the same time, staggering the requests reduces the risk of duplicate communication
        Dim sleepForMinutes As Integer = CInt(Rnd(5000))
        ' If the licence lookup throws, the value from Rnd is kept as the delay basis.
        Try
            sleepForMinutes = Licence.getLicence.id
        Catch
            'no licence id, so just ignore
        End Try
        Thread.Sleep(sleepForMinutes * 60)

        Try
            Using webClient As New AdvantageCommonCode.NoKeepAliveWebClient
                webClient.Encoding = System.Text.Encoding.UTF8
                webClient.Headers.Add("user-agent", "QWxsb2NhdGU=")

                Dim parameters As New System.Collections.Specialized.NameValueCollection

                parameters.Add("licence_id", JsonSettings.CurrentLicence.id)
                parameters.Add("company_id", Globals.CurrentCompany.GetId())
                parameters.Add("serialKey", JsonSettings.CurrentUser.emailAddress)
                parameters.Add("token", "YOUR_WEBAPP_TOKEN")
                ' CInt(operationId) sends the enum's numeric value, which is the same number later
                ' stored in the operation column.
                parameters.Add("operation", CInt(operationId))

                Try

                    Dim bResponse() As Byte = webClient.UploadValues("https://webapp.example/pull_getwebappmessages.php", "POST", parameters)

                    messages = JsonConvert.DeserializeObject(Of List(Of WebappMessage))(System.Text.Encoding.UTF8.GetString(bResponse), JsonSettings.DefaultOptions)

                Catch

                    Throw

                End Try
            End Using

        Catch ex As Exception
            Dim msg As String = ex.ToString
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Get messages failed with exception: " & msg, 21001, 21, 0)
        End Try

        Return messages
    End Function


    Private Sub InsertMessage(ByRef message As WebappMessage)
        Dim sql As String = "INSERT INTO webapp_messages (webapp_id, licence_id, company_id, operation, status, " &
                "action, message, uuid) VALUES (@p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)"

        Dim values As New List(Of Object) From {message.id, message.licenceId, message.companyId, message.operation,
                                                message.status, message.action, message.message, message.uuid}

        Dim inserted As PageState = Globals.Gateway.ExecuteBatch(sql, values, 0, True)

        If inserted.GetCount() <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "processSingleMessage: Failed to insert message", 21003, 0, 0)
        End If

        message.localId = inserted.GetLimit()

    End Sub

    ''' <summary>
    ''' Reprocesses locally stored messages that are still at status 0 for this operation, including
    ''' ones inserted in the current cycle. processMessages skips any id already in
    ''' processedMessageIds, so only rows whose id has not been seen since the process started reach
    ''' a handler.
    ''' </summary>
    Private Sub CheckForNewMessages(operationId As OperationId)
        Dim operationName As String = System.Enum.GetName(GetType(OperationId), operationId)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "checkForNewMessages: " & operationName, 21044, 0, 0)

        processMessages(GetUnprocessedMessages(operationId, 0))

    End Sub

    ''' <summary>
    ''' Loads status-0 rows that match the current licence, company and operation and have an
    ''' internal_id equal to jobCount, which defaults to 0. Only the columns listed below are copied
    ''' back; uuid, createdAt and internalId keep their constructor defaults. Because the filter
    ''' already matches the current licence and company, these messages pass the ownership check in
    ''' processMessages.
    ''' </summary>
    Private Function GetUnprocessedMessages(operationId As OperationId, Optional jobCount As Integer = 0) As List(Of WebappMessage)
        Dim messages As New List(Of WebappMessage)

        Dim dt As DataTable = Globals.Gateway.ExecuteQuery("SELECT * FROM webapp_messages " &
                                       "WHERE status=0 " &
                                       "AND licence_id = @p1 " &
                                       "AND company_id = @p2 " &
                                       "AND operation = @p3 " &
                                       "AND internal_id = @p4", New List(Of Object) From {
                                                    Licence.getLicence.id,
                                                    Globals.CurrentCompany.GetId(),
                                                    operationId,
                                                    jobCount}, 0)

        For Each dr As DataRow In dt.Rows
            Dim m As New WebappMessage
            ' dr.Item returns Object, and each assignment converts it implicitly to the property
            ' type, so a NULL in an integer column throws InvalidCastException here.
            m.localId = dr.Item("id")
            m.id = dr.Item("webapp_id")
            m.licenceId = dr.Item("licence_id")
            m.companyId = dr.Item("company_id")
            m.operation = dr.Item("operation")
            m.status = dr.Item("status")
            m.action = dr.Item("action")
            m.message = dr.Item("message")
            messages.Add(m)
        Next

        Return messages

    End Function

    ''' <summary>
    ''' Handles each message at most once per process and routes it by operation code: 23 for
    ''' purchase orders, 42 for project costing, 60 for contacts. When the handler returns True, the
    ''' local row is marked status 2 and the message is acknowledged. Other codes leave success
    ''' False, so those messages stay unacknowledged. After the loop it prunes old rows and reruns
    ''' project costing if any code-42 message was seen. An exception escaping a handler exits
    ''' before pruning and skips the remaining messages.
    ''' </summary>
    Private Sub processMessages(messages As List(Of WebappMessage))
        Dim purchaseOrderApprovalMessageFound As Boolean = False

        For Each m In messages
            ' The id is recorded before dispatch, so a failing or throwing handler does not get a
            ' second attempt in this process.
            If processedMessageIds.Contains(m.id) = False Then
                processedMessageIds.Add(m.id)

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "processSingleMessage: processing message id=" & m.id, 21005, 0, 0)
                ' Both sides of And are always evaluated, so getLicence and GetId are
                ' called for every new message. Messages for another licence or company stay at
                ' status 0 and are never acknowledged.
                If m.licenceId = Licence.getLicence.id And m.companyId = Globals.CurrentCompany.GetId() Then
                    Dim success As Boolean = False
                    Select Case m.operation
                        Case 23
                            success = processPurchaseOrderMessages(m)
                        Case 42
                            success = processProjectCostingMessages(m)
                            ' This flag is set for every code-42 message whether or not its
                            ' handler succeeded, so project costing reruns once after the loop
                            ' rather than once per message.
                            purchaseOrderApprovalMessageFound = True
                        Case 60
                            success = processContactsMessages(m)
                    End Select
                    If success Then
                        'acknowledge receipt of this message
                        m.status = 2
                        ' The local row is updated before the web app is told. AcknowledgeMessage
                        ' logs its failures rather than throwing them, so a failed acknowledgement
                        ' still leaves the local row at status 2.
                        SetMessageStatus(m)

                        'tell the webapp the message has been read
                        AcknowledgeMessage(m)
                    Else
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "processSingleMessage: not acknowledging receipt of this message", 21007, 0, 0)
                    End If
                Else
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "processSingleMessage: Message for different licence, so skipping", 21006, 0, 0)
                End If
            End If
        Next


        'tidy up
        PruneOldMessages()

        ' TimesheetCosting.RunProjectCosting runs after pruning and at most once per batch.
        If purchaseOrderApprovalMessageFound Then
            'recalculate project costs
            TimesheetCosting.RunProjectCosting()
        End If

    End Sub

    ''' <summary>
    ''' Rewrites every stored column of the row whose local id is message.localId, not just status,
    ''' so the row ends up mirroring the in-memory message. If the update affects a number of rows
    ''' other than 1, event 21008 is logged and processing continues.
    ''' </summary>
    Private Sub SetMessageStatus(message As WebappMessage)
        'set status
        Dim sql As String = "UPDATE webapp_messages SET webapp_id=@p1, licence_id=@p2, company_id=@p3, operation=@p4, status=@p5, " &
            "action=@p6, message=@p7 " &
            "WHERE id=@p8"

        Dim values As New List(Of Object) From {message.id, message.licenceId, message.companyId, message.operation, message.status, message.action, message.message, message.localId}

        If Globals.Gateway.ExecuteBatch(sql, values, 0, False).GetCount() <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "SetMessageStatus: Failed to update message " & CStr(message.localId), 21008, 0, 0)
        End If
    End Sub


    ''' <summary>
    ''' Deletes acknowledged (status 2) messages and all history rows older than one week, using the
    ''' database's NOW() and DATE_SUB functions. Unacknowledged rows are kept whatever their age, so
    ''' CheckForNewMessages keeps finding them. The results of both deletes are ignored.
    ''' </summary>
    Private Sub PruneOldMessages()
        'prune old messages
        Dim sql As String = "DELETE FROM webapp_messages " &
            "WHERE status=2 " &
            "AND created_at<DATE_SUB(NOW(),INTERVAL 1 WEEK);"

        Globals.Gateway.ExecuteBatch(sql, Nothing, 0, False)

        sql = "DELETE FROM webapp_messages_history WHERE created_at<DATE_SUB(NOW(),INTERVAL 1 WEEK);"

        Globals.Gateway.ExecuteBatch(sql, Nothing, 0, False)

    End Sub


    ''' <summary>
    ''' Tells the web app a message was read by posting its web app id as record_id; the reply must
    ''' be message_status_updated. An unexpected reply body throws RecoverableException, which is
    ''' not retried. Every failure ends in the outer Catch and is only logged as event 21009, never
    ''' thrown to processMessages.
    ''' </summary>
    Private Sub AcknowledgeMessage(message As WebappMessage)
        Dim sleepOffsetMs As Integer = CInt(Rnd(5000))
        Try
            sleepOffsetMs = Licence.getLicence.id
        Catch
            'no licence id, so just ignore
        End Try

        Try
            Using webClient As New AdvantageCommonCode.NoKeepAliveWebClient
                webClient.Encoding = System.Text.Encoding.UTF8
                webClient.Headers.Add("user-agent", "QWxsb2NhdGU=")

                Dim parameters As New System.Collections.Specialized.NameValueCollection

                parameters.Add("licence_id", JsonSettings.CurrentLicence.id)
                parameters.Add("company_id", Globals.CurrentCompany.GetId())
                parameters.Add("serialKey", JsonSettings.CurrentUser.emailAddress)
                parameters.Add("token", "YOUR_WEBAPP_TOKEN")
                parameters.Add("record_id", message.id)
                Dim attempts As Int16 = 0

                While True
                    Try
                        Dim bResponse() As Byte = webClient.UploadValues("https://webapp.example/pull_setmessagestatustoreadbywebapp.php", "POST", parameters)
                        Dim sReturnData As String = System.Text.Encoding.UTF8.GetString(bResponse)

                        If sReturnData <> "message_status_updated" Then
                            Throw New RecoverableException("Error updating webapp (" & sReturnData)
                        End If
                        Exit While
                    Catch we As WebException

                        'this can happen when the gateways are overloaded with downloads, add a timeout to allow them to catch up
                        attempts = attempts + 1
                        ' Only WebException is retried, for up to ten attempts, pausing 10,000 ms
                        ' plus the licence id between attempts. For licence id 250 each pause is
                        ' 10,250 ms, and nine pauses (about 92 seconds) pass before the tenth
                        ' failure is rethrown.
                        If attempts = 10 Then
                            'that's ten attempts, it isn't going to happen
                            Throw
                        End If
                        Thread.Sleep(10000 + sleepOffsetMs)
                    End Try
                End While

            End Using

        Catch ex As Exception
            Dim msg As String = ex.ToString
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Update Receipt Status of messages failed with exception: " & msg, 21009, 21, 0)

        End Try
    End Sub

#End Region

#Region "Attachments"

    ''' <summary>
    ''' Uploads a local file to the web app with WebClient.UploadFile, which sends it as a multipart
    ''' POST; the identifying fields travel in the query string rather than the body. Returns True
    ''' only when the reply is message_status_updated. Any other reply or exception is logged with
    ''' ex.Message only, as event 21029, and False is returned.
    ''' </summary>
    Friend Function UploadAttachment(filePath As String, attachedDocument As AdvantageCommonCode.TransportClasses.AttachedDocument) As Boolean
        Dim uploadSuccessful As Boolean = False

        Try
            Using webClient As New AdvantageCommonCode.NoKeepAliveWebClient
                webClient.Encoding = System.Text.Encoding.UTF8
                webClient.Headers.Add("user-agent", "QWxsb2NhdGU=")

                Dim parameters As New System.Collections.Specialized.NameValueCollection

                parameters.Add("licence_id", Licence.getLicence.id)
                parameters.Add("company_id", Globals.CurrentCompany.GetId())
                parameters.Add(StringTable.GetString(-54309543), Licence.getUser.name)
                parameters.Add("serialKey", Licence.getUser.emailAddress)
                parameters.Add("websiteKey", attachedDocument.websiteKey)
                ' The document name is sent as base64 of its UTF-8 bytes, so it arrives as
                ' ASCII-only text whatever characters it contains.
                Dim encodedName As String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(attachedDocument.name))
                parameters.Add(StringTable.GetString(-54112987), encodedName)
                ' A fresh GUID is generated on every call, so repeated uploads of the same
                ' document carry different values.
                parameters.Add(StringTable.GetString(-54286195), Guid.NewGuid.ToString)
                parameters.Add(StringTable.GetString(-54504049), StringTable.GetString(-54384831))
                webClient.QueryString = parameters

                Dim bResponse() As Byte = webClient.UploadFile(StringTable.GetString(-54113014), filePath)
                Dim sReturnData As String = System.Text.Encoding.UTF8.GetString(bResponse)

                If sReturnData <> "message_status_updated" Then
                    Throw New RecoverableException("Error updating webapp (" & sReturnData)
                End If

                uploadSuccessful = True
            End Using

        Catch ex As Exception
            Dim msg As String = ex.Message
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54112952) & msg, 21029, 0, 0)
        End Try

        Return uploadSuccessful
    End Function

    ''' <summary>
    ''' Checks each document attached to a purchase order. Any document not yet downloaded, or
    ''' missing from disk, gets a scheduled download task and its attempt count goes up. Once a
    ''' document's downloadAttempts reaches the max_attachment_download_attempts setting, it is
    ''' flagged maxDownloadsExceeded instead and no longer queued. For example, with a limit of 3, a
    ''' document at 2 attempts is queued and moves to 3, and the next call only sets the flag.
    ''' </summary>
    Friend Sub EnqueueAttachmentDownloads(document As PurchaseOrderFunctions.PurchaseOrder, object_id As Integer)
        'Throw an exception to high level which should be displayed to user if the documents are not all available
        Dim uploadSuccessful As Boolean = True
        Dim likelyToGetNewAuthGroupId As Boolean = False


        'if there are no document attached then no problem, it probably uploaded ok
        If document.documents IsNot Nothing Then

            Dim maxDownloadAttempts As Integer = AdvantageCommonCode.Settings.getNumericValue("max_attachment_download_attempts")

            For Each ad In document.documents
                ' GetDocumentPath throws ArgumentException for a filename that leaves the document
                ' folder. That exception ends the loop, so later documents are not checked.
                Dim filePath As String = GetDocumentPath(ad)

                ' OrElse means the file-existence check only runs for documents already marked
                ' downloaded, which catches files deleted after they were downloaded.
                If ad.fileDownloaded = False OrElse System.IO.File.Exists(filePath) = False Then
                    If ad.downloadAttempts >= maxDownloadAttempts Then
                        ad.maxDownloadsExceeded = True
                    Else

                        Dim request As New TransportClasses.GeneralRequestMessage
                        request.document = ad
                        ' The email address is left unset when the document carries none, and
                        ' lowercased when present.
                        If ad.userEmailAddress IsNot Nothing Then request.emailAddress = ad.userEmailAddress.ToLower
                        request.relatedModule = OperationId.PURCHASE_ORDER_PROCESSING
                        request.relatedObjectId = document.id

                        Dim requestserialized As String = JsonConvert.SerializeObject(request)


                        Dim requestMsgWD As New ScheduledTask(StringTable.GetString(-54318725), requestserialized, ModuleNameHelper.ToModuleKind(request.relatedModule))
                        requestMsgWD.Dispatch(False, object_id)

                        uploadSuccessful = False

                        ' The incremented count lives on the document object passed in, and
                        ' UpdatePurchaseOrder below receives that same object.
                        ad.downloadAttempts += 1
                        likelyToGetNewAuthGroupId = True
                    End If
                End If

            Next

        End If

        If likelyToGetNewAuthGroupId Then
            'expensive fail safe: if the pdf / documents can't be downloaded then we have lost the
            'opportunity for the purchase order to listen and correct the authorisation groups if needs be
            PurchaseOrderProcessing.UpdatePurchaseOrder(document, Nothing, object_id)
        End If

        ' A document that has exceeded its attempt limit does not trigger this exception; only
        ' documents queued in this call do.
        If Not uploadSuccessful Then
            Throw New RecoverableException(StringTable.GetString(-54112865))
        End If
    End Sub

    ''' <summary>
    ''' get the filename of the attached document to save or locate if it's already been saved
    ''' </summary>
    ''' <param name="attachedDocument"></param>
    ''' <returns></returns>
    Friend Function GetDocumentPath(attachedDocument As AdvantageCommonCode.TransportClasses.AttachedDocument) As String
        ' The filename is validated before it is joined, so a name such as ..\x or an absolute
        ' path throws instead of pointing outside the folder.
        If Not IsContainedRelativePath(attachedDocument.filename) Then
            Throw New ArgumentException("Attached document filename must be a relative path within the document folder")
        End If
        Return GetDocumentFolder(attachedDocument) & StringTable.GetString(-54300513) & attachedDocument.filename
    End Function

    ''' <summary>
    ''' Accepts a path only if it is relative and has no segment made solely of spaces and dots that
    ''' contains two or more dots. Null or empty counts as contained, so a missing filename or sub
    ''' folder is allowed. For example, reports/po1.pdf passes, ../x fails on its .. segment, C:\x
    ''' fails as rooted, and a single . segment or a..b passes.
    ''' </summary>
    Private Function IsContainedRelativePath(relativePath As String) As Boolean
        If String.IsNullOrEmpty(relativePath) Then Return True
        Try
            ' On .NET Framework, IsPathRooted can throw ArgumentException for invalid path
            ' characters, and such paths are rejected here.
            If Path.IsPathRooted(relativePath) Then Return False
        Catch ex As ArgumentException
            Return False
        End Try
        For Each segment As String In relativePath.Split(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            ' Trimming spaces and dots catches padded forms such as " .. " and "...", while the
            ' dot count keeps a lone "." segment allowed.
            If segment.Trim(" "c, "."c).Length = 0 AndAlso segment.Count(Function(c) c = "."c) >= 2 Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns the hub_store_file_path setting, with the document's sub folder appended after the
    ''' string-table separator when the sub folder is non-blank. The sub folder is validated first,
    ''' and an ArgumentException is thrown if it could leave the store. No trailing separator is
    ''' added, so GetDocumentPath supplies one before the filename.
    ''' </summary>
    Friend Function GetDocumentFolder(attachedDocument As AdvantageCommonCode.TransportClasses.AttachedDocument) As String
        Dim returnvalue As String = AdvantageCommonCode.Settings.getValue("hub_store_file_path")

        If attachedDocument.hubStoreSubFolder IsNot Nothing AndAlso attachedDocument.hubStoreSubFolder.isNullEmptyOrWhiteSpace = False Then
            If Not IsContainedRelativePath(attachedDocument.hubStoreSubFolder) Then
                Throw New ArgumentException("Attached document sub folder must be a relative path within the document store")
            End If
            returnvalue &= StringTable.GetString(-54300513) & attachedDocument.hubStoreSubFolder
        End If

        Return returnvalue
    End Function

    ''' <summary>
    ''' Downloads a document from the web app by licence id and website key and saves it under the
    ''' document folder, at the path FileHelpers.UniqueFilePath returns. If validation fails, an
    ''' empty SaveFileInformation is returned without touching disk. If the download fails, it is
    ''' logged as event 21035 and the result has filename set but fileDownloaded still False, so
    ''' callers must check fileDownloaded.
    ''' </summary>
    Friend Function DownloadAttachment(attachedDocument As AdvantageCommonCode.TransportClasses.AttachedDocument) As AdvantageCommonCode.TransportClasses.SaveFileInformation
        Dim returnvalue As New AdvantageCommonCode.TransportClasses.SaveFileInformation()

        If Not IsContainedRelativePath(attachedDocument.filename) OrElse Not IsContainedRelativePath(attachedDocument.hubStoreSubFolder) Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Attached document name or folder is not a relative path within the document store: " & attachedDocument.filename & " for webkey " & attachedDocument.websiteKey, 21035, 0, 0)
            Return returnvalue
        End If

        Dim rootPath As String = GetDocumentFolder(attachedDocument)

        ' EnsureDirectory runs before the download because WebClient.DownloadFile throws when the
        ' target folder does not exist.
        SystemHelpers.EnsureDirectory(rootPath)
        Dim fullFilePath As String
        Dim fileName As String = FileHelpers.ParentPath(attachedDocument.filename)
        Dim fileExtension As String = FileHelpers.LastSegment(attachedDocument.filename)

        fullFilePath = FileHelpers.UniqueFilePath(rootPath, fileName, fileExtension, -1)


        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "File received from webapp: " & attachedDocument.filename & " and wil save locally as " & fullFilePath & " for webkey " & attachedDocument.websiteKey, 21036, 61, 0)

        ' Only the file-name part of the chosen path is returned. It is set before the download,
        ' so it is present even when the download fails.
        returnvalue.filename = IO.Path.GetFileName(fullFilePath)

        Try

            Using webClient As New AdvantageCommonCode.NoKeepAliveWebClient
                webClient.Encoding = System.Text.Encoding.UTF8
                webClient.Headers.Add("user-agent", "QWxsb2NhdGU=")

                Dim parameters As New System.Collections.Specialized.NameValueCollection

                parameters.Add("licence_id", Licence.getLicence.id)
                parameters.Add("websiteKey", attachedDocument.websiteKey)
                webClient.QueryString = parameters

                ' Only the licence id and website key are sent as query parameters, with no
                ' company id or token.
                webClient.DownloadFile("https://webapp.example/retrieve_document.php", fullFilePath)
                returnvalue.fileDownloaded = True

            End Using

        Catch ex As Exception
            Dim msg As String = ex.Message
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Failure to retrieve file from receiver of improperly formatted file: " & msg, 21035, 0, 0)
        End Try

        Return returnvalue
    End Function


#End Region
#Region "Process messages"

    ''' <summary>
    ''' Dispatches a purchase-order message by its action string. Each branch deserializes
    ''' message.message with JsonSettings.DefaultOptions into that action's payload type and returns
    ''' True when the message can be acknowledged. Most branches wrap their work in Try and log
    ''' failures, returning False so the message stays at status 0. Several treat business-level
    ''' failures, such as stale versions or failed outcomes, as handled and still return True.
    ''' Unknown actions return False.
    ''' </summary>
    Private Function processPurchaseOrderMessages(ByVal message As WebappMessage) As Boolean

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "processPurchaseOrderMessages: Action - " & message.action & " message - " & message.message, 21010, 0, 0)

        Dim success As Boolean = False

        Select Case message.action
            Case "purchase_order_approval_completed"
                Try
                    PurchaseOrderProcessing.ProcessApprovalMessage(JsonConvert.DeserializeObject(Of PurchaseOrderApprovalMessage)(message.message, JsonSettings.DefaultOptions))
                    success = True
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Exception during processing Approval Completed Message " & ex.ToString, 21013, 0, 0)
                End Try

            Case "purchase_order_rejection_completed"
                Try
                    PurchaseOrderProcessing.ProcessApprovalRights(JsonConvert.DeserializeObject(Of PurchaseOrderApprovalMessage)(message.message, JsonSettings.DefaultOptions))
                    success = True
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Exception during processing Rejection Completed Message " & ex.ToString, 21014, 0, 0)
                End Try

            Case "purchase_order_approval_action"
                Try
                    Dim approvalMessage As PurchaseOrderApprovalMessage = JsonConvert.DeserializeObject(Of PurchaseOrderApprovalMessage)(message.message, JsonSettings.DefaultOptions)
                    ' Deserialization and ToLower both run inside the Try, so a payload without
                    ' emailAddress fails here and the message is not acknowledged.
                    Dim rejectionEmailAddress As String = approvalMessage.emailAddress.ToLower

                    Dim po As PurchaseOrderFunctions.PurchaseOrder = PurchaseOrderProcessing.GetPurchaseOrderById(approvalMessage.poId, 0)

                    'if the auth group has changed then ignore
                    If po.poVersion = approvalMessage.poVersion And po.awaitingAuthorisationInGroup = approvalMessage.awaitingAuthorisationInGroupId Then
                        po.approvalMessage = approvalMessage.approvalMessage
                        ' The approval note is saved before authorising, so it is kept even if
                        ' AuthorisePurchaseOrder then refuses the approval.
                        PurchaseOrderProcessing.UpdatePurchaseOrder(po, rejectionEmailAddress, 0)

                        Try
                            ' A ValidationException is answered with an email to the approver
                            ' carrying the exception message, and the branch still returns True.
                            ' Other exceptions from AuthorisePurchaseOrder reach the outer Catch
                            ' and leave the message unacknowledged.
                            PurchaseOrderProcessing.AuthorisePurchaseOrder(po, rejectionEmailAddress, 0)
                        Catch ex As ValidationException
                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Exception during processing Approve PO via email.  send notification that PO cannot be approved via email: " & ex.Message, 21039, 0, 0)
                            'send notification that PO cannot be approved via email
                            Dim user As New PurchaseOrderFunctions.PurchaseOrderUserRights
                            user.emailAddress = rejectionEmailAddress
                            user = PurchaseOrderProcessing.LoadUserRights(user, rejectionEmailAddress, 0)

                            'send the email
                            Dim request As New PurchaseOrderFunctions.ItemSummary
                            request.SetDescription(user.getName)
                            request.SetCode(user.emailAddress)
                            Dim emailTo As New List(Of String)
                            ' The recipient entry is built by ItemSummary.FormatLabel from the
                            ' approver's name and address set just above.
                            emailTo.Add(request.FormatLabel(True))

                            PurchaseOrderProcessing.SendPurchaseOrderEmail(po, PurchaseOrderFunctions.PurchaseOrderEmailType.UNABLE_TO_APPROVE_PO_VIA_WEBAPP_EMAIL, 0, emailTo, ex.Message)

                        End Try
                    End If

                    success = True
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Exception during processing Approval Action Message " & ex.ToString, 21024, 0, 0)
                End Try


            Case "purchase_order_rejection_action"
                Try
                    Dim approvalMessage As PurchaseOrderApprovalMessage = JsonConvert.DeserializeObject(Of PurchaseOrderApprovalMessage)(message.message, JsonSettings.DefaultOptions)
                    Dim rejectionEmailAddress As String = approvalMessage.emailAddress.ToLower

                    Dim po As PurchaseOrderFunctions.PurchaseOrder = PurchaseOrderProcessing.GetPurchaseOrderById(approvalMessage.poId, 0)

                    'if the auth group has changed then ignore
                    If po.poVersion = approvalMessage.poVersion And po.awaitingAuthorisationInGroup = approvalMessage.awaitingAuthorisationInGroupId Then
                        po.rejectionMessage = approvalMessage.rejectionMessage
                        PurchaseOrderProcessing.UpdatePurchaseOrder(po, rejectionEmailAddress, 0)
                        ' The rejection note is saved first. The status change then uses the
                        ' rights sent inside the message, not rights loaded locally.
                        PurchaseOrderProcessing.ChangePurchaseOrderStatus(po, rejectionEmailAddress, approvalMessage.userRights, StringTable.GetString(-54474362), 0)
                    End If

                    success = True
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Exception during processing Rejection Action Message " & ex.ToString, 21025, 0, 0)
                End Try

            Case "purchase_order_reject_auth"
                Try
                    Dim approvalMessage As PurchaseOrderApprovalMessage = JsonConvert.DeserializeObject(Of PurchaseOrderApprovalMessage)(message.message, JsonSettings.DefaultOptions)
                    Dim rejectionEmailAddress As String = approvalMessage.emailAddress.ToLower

                    Dim userRights As New PurchaseOrderFunctions.PurchaseOrderUserRights
                    userRights.emailAddress = rejectionEmailAddress
                    ' Rights are loaded locally from the lowercased address, unlike the rejection
                    ' action, which uses the rights in the payload.
                    userRights = PurchaseOrderProcessing.LoadUserRights(userRights, rejectionEmailAddress, 0)

                    Dim po As PurchaseOrderFunctions.PurchaseOrder = PurchaseOrderProcessing.GetPurchaseOrderById(approvalMessage.poId, 0)


                    ' There are three outcomes, and all return True. If the order is missing, an
                    ' error is logged. If it is in a ShortColumnNames awaiting status with
                    ' matching version and group, its status is changed with html as the source.
                    ' If it is in a FullColumnNames awaiting status, UpdatePurchaseOrder runs with
                    ' the loaded rights. Any other status does nothing.
                    If po Is Nothing Then
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Purchase Order Rejected from reject auth email but PO not found.  PO Id = " & approvalMessage.poId & StringTable.GetString(-54113822), 21042, 0, 0)
                    ElseIf PurchaseOrderFunctions.AwaitingAuthorisationStatuses.ShortColumnNames.Contains(po.poStatus) And po.poVersion = approvalMessage.poVersion And po.awaitingAuthorisationInGroup = approvalMessage.awaitingAuthorisationInGroupId Then
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Purchase Order Rejected from reject auth email.  PO Id = " & po.id & "rejected via html", 21040, 0, 0)
                        PurchaseOrderProcessing.ChangePurchaseOrderStatus(po, rejectionEmailAddress, userRights, "html", 0)

                    ElseIf PurchaseOrderFunctions.AwaitingAuthorisationStatuses.FullColumnNames.Contains(po.poStatus) Then
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Purchase Order Rejected from reject auth email.  PO Id = " & po.id & "rejected via webapp", 21041, 0, 0)
                        PurchaseOrderProcessing.UpdatePurchaseOrder(po, rejectionEmailAddress, userRights, 0)
                    End If

                    success = True
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Exception during processing Rejection Action Message " & ex.ToString, 21026, 0, 0)
                End Try

            ' The action name comes from the string table. This branch uncancels the order as the
            ' user in the payload; when the order is missing, it logs an error and still returns
            ' True.
            Case StringTable.GetString(-54113130)
                Try
                    Dim approvalMessage As PurchaseOrderApprovalMessage = JsonConvert.DeserializeObject(Of PurchaseOrderApprovalMessage)(message.message, JsonSettings.DefaultOptions)
                    Dim uncancelEmailAddress As String = approvalMessage.emailAddress.ToLower

                    Dim userRights As New PurchaseOrderFunctions.PurchaseOrderUserRights
                    userRights.emailAddress = uncancelEmailAddress
                    userRights = PurchaseOrderProcessing.LoadUserRights(userRights, uncancelEmailAddress, 0)

                    Dim po As PurchaseOrderFunctions.PurchaseOrder = PurchaseOrderProcessing.GetPurchaseOrderById(approvalMessage.poId, 0)

                    If po Is Nothing Then
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54114072) & approvalMessage.poId & StringTable.GetString(-54113822), 21062, 0, 0)
                    Else
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54114519) & po.id, 21063, 0, 0)
                        PurchaseOrderProcessing.UncancelPurchaseOrder(po, uncancelEmailAddress, userRights, 0)
                    End If

                    success = True
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54114560) & ex.ToString, 21064, 0, 0)
                End Try

            ' The action name comes from the string table. There is no null check on po here, so a
            ' missing order throws inside the Try and the message is not acknowledged. The status
            ' change runs only when the version, the group and a ShortColumnNames awaiting status
            ' all match.
            Case StringTable.GetString(-54113025)
                Try
                    Dim approvalMessage As PurchaseOrderApprovalMessage = JsonConvert.DeserializeObject(Of PurchaseOrderApprovalMessage)(message.message, JsonSettings.DefaultOptions)
                    Dim statusEmailAddress As String = approvalMessage.emailAddress.ToLower

                    Dim po As PurchaseOrderFunctions.PurchaseOrder = PurchaseOrderProcessing.GetPurchaseOrderById(approvalMessage.poId, 0)

                    If po.poVersion = approvalMessage.poVersion And po.awaitingAuthorisationInGroup = approvalMessage.awaitingAuthorisationInGroupId And PurchaseOrderFunctions.AwaitingAuthorisationStatuses.ShortColumnNames.Contains(po.poStatus) Then
                        PurchaseOrderProcessing.ChangePurchaseOrderStatus(po, statusEmailAddress, approvalMessage.userRights, StringTable.GetString(-54470069), 0)
                    End If

                    success = True
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54114489) & ex.ToString, 21027, 0, 0)
                End Try

            Case "purchase_order_set"
                Try
                    Dim po As PurchaseOrderFunctions.PurchaseOrder = JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PurchaseOrder)(message.message, JsonSettings.DefaultOptions)

                    'first off - we need to calculate the invoice totals
                    'following JSON serialisation this is important
                    For Each li In po.lineItems
                        ' Each line item's back-reference to its order is restored before
                        ' calculateInvoiceTotals runs.
                        li.parentDocument = po
                    Next
                    po.calculateInvoiceTotals()

                    ' Version 1 orders are processed only when no order with the same poGuid
                    ' exists, so a resent new order is acknowledged without creating a duplicate.
                    ' Later versions are always processed, because OrElse skips the lookup for
                    ' versions above 1.
                    If po.poVersion > 1 OrElse PurchaseOrderProcessing.GetPurchaseOrderByReference(po.poGuid, 0) Is Nothing Then
                        Dim userRights As New PurchaseOrderFunctions.PurchaseOrderUserRights
                        ' Rights are loaded for the admin who edited the order when isAdminEdit is
                        ' set, and otherwise for the person who raised it.
                        If po.isAdminEdit Then
                            userRights.emailAddress = po.adminEditEmailAddress
                        Else
                            userRights.emailAddress = po.raisedByEmailAddress
                        End If
                        userRights = PurchaseOrderProcessing.LoadUserRights(userRights, userRights.emailAddress, 0)

                        Dim result As ServerMessaging.Outcome = PurchaseOrderProcessing.ProcessPurchaseOrder(po, userRights, 0)

                        ' A failed outcome is thrown and caught below, so the order message stays
                        ' unacknowledged and its reason is logged as event 21028.
                        If Not result._succeeded Then
                            Throw New RecoverableException(result._message)
                        End If

                    End If

                    success = True
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Exception during processing PO Add/Update Message " & ex.ToString, 21028, 0, 0)
                End Try


            Case "purchase_order_mark_district_authorisations_complete"
                Try
                    Dim approvalMessage As PurchaseOrderApprovalMessage = JsonConvert.DeserializeObject(Of PurchaseOrderApprovalMessage)(message.message, JsonSettings.DefaultOptions)
                    Dim rejectionEmailAddress As String = approvalMessage.emailAddress.ToLower

                    Dim po As PurchaseOrderFunctions.PurchaseOrder = PurchaseOrderProcessing.GetPurchaseOrderById(approvalMessage.poId, 0)

                    Dim userRights As New PurchaseOrderFunctions.PurchaseOrderUserRights
                    userRights.emailAddress = rejectionEmailAddress
                    userRights = PurchaseOrderProcessing.LoadUserRights(userRights, rejectionEmailAddress, 0)

                    ' The outcome message is logged and forwarded at information or warning level;
                    ' either way, the message is acknowledged.
                    Dim result As ServerMessaging.Outcome = PurchaseOrderProcessing.CancelDeliveries(po, userRights, 0)

                    If result._succeeded Then
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, result._message, 21047, 0, 0)
                        LogForwarder.ForwardLog(EventLogWriter.LogLevel.Information, ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING, result._message, 0)
                    Else
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, result._message, 21049, 0, 0)
                        LogForwarder.ForwardLog(EventLogWriter.LogLevel.Warning, ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING, result._message, 0)
                    End If
                    success = True
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Exception during processing mark district authorisation complete Message " & ex.ToString, 21048, 0, 0)
                End Try


            Case "purchase_order_delete"
                Try
                    ' The payload is deserialized as PurchaseOrderUserRights and passed to
                    ' SaveUserRights, and a False result throws so the message stays
                    ' unacknowledged. The purchase_orders_set branch below does the same with a
                    ' different error text.
                    If Not PurchaseOrderProcessing.SaveUserRights(JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PurchaseOrderUserRights)(message.message, JsonSettings.DefaultOptions), Nothing) Then
                        Throw New RecoverableException(StringTable.GetString(-54114802))
                    End If

                    success = True
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Exception during processing PO Deleted Message " & ex.ToString, 21030, 0, 0)
                End Try

            Case "purchase_orders_set"
                Try
                    If Not PurchaseOrderProcessing.SaveUserRights(JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PurchaseOrderUserRights)(message.message, JsonSettings.DefaultOptions), Nothing) Then
                        Throw New RecoverableException(StringTable.GetString(-54114649))
                    End If

                    success = True
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Exception during processing POs Added/Updated Message " & ex.ToString, 21031, 0, 0)
                End Try


            Case "auth_group_added"
                Try
                    If Not PurchaseOrderProcessing.UpdateAuthorisationGroup(JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PurchaseOrderAuthorisationGroup)(message.message, JsonSettings.DefaultOptions), Nothing, 0) Then
                        Throw New RecoverableException(StringTable.GetString(-54115012))
                    End If

                    success = True
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Exception during processing auth group Added/Updated Message " & ex.ToString, 21032, 0, 0)
                End Try

            Case "auth_group_deleted_immediate_resend"
                Try
                    Dim pag As PurchaseOrderFunctions.PurchaseOrderAuthorisationGroup = JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PurchaseOrderAuthorisationGroup)(message.message, JsonSettings.DefaultOptions)
                    Dim database As DatabaseBase = Nothing
                    Dim result As ServerMessaging.Outcome = PurchaseOrderProcessing.CreateAuthorisationGroup(pag, database)

                    ' A failed outcome throws and leaves the message unacknowledged, unlike
                    ' auth_group_deleted below, which only logs.
                    If Not result._succeeded Then
                        Throw New RecoverableException("Error updating Deleted Auth Group Immediate Resend: " & result._message & " likely already deleted")
                    End If


                    success = True
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Exception during processing auth group deleted Message " & ex.ToString, 21033, 0, 0)
                End Try

            Case "auth_group_deleted"
                Try
                    Dim pag As PurchaseOrderFunctions.PurchaseOrderAuthorisationGroup = JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PurchaseOrderAuthorisationGroup)(message.message, JsonSettings.DefaultOptions)
                    ' A failure here is only logged, with event id 0, and the message is still
                    ' acknowledged.
                    Dim result As ServerMessaging.Outcome = PurchaseOrderProcessing.DeleteAuthorisationGroup(pag, 0)

                    If Not result._succeeded Then
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Error updating Deleted Auth Group: " & result._message & " likely already deleted", 0, 0, 0)
                    End If

                    success = True
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Exception during processing auth group deleted Message " & ex.ToString, 21034, 0, 0)
                End Try

            Case "user_rights_deleted"
                Try
                    ' False results from DeleteUserRights and from CreateUserRights below are
                    ' logged with the payload and still acknowledged; only exceptions leave these
                    ' messages unacknowledged.
                    If Not PurchaseOrderProcessing.DeleteUserRights(JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PurchaseOrderUserRights)(message.message, JsonSettings.DefaultOptions), 0) Then
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Error deleting user: " & message.message, 21055, 0, 0)
                    End If

                    success = True
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54115260) & ex.ToString, 21052, 0, 0)
                End Try

            Case "user_rights_added_updated"
                Try
                    If Not PurchaseOrderProcessing.CreateUserRights(JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PurchaseOrderUserRights)(message.message, JsonSettings.DefaultOptions), Nothing, 0) Then
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Error updating user: " & message.message, 21056, 0, 0)
                    End If

                    success = True
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54115260) & ex.ToString, 21053, 0, 0)
                End Try

            Case "new_po_web_attached_document"
                ' This branch has no Try. A deserialization or lookup failure, or a null
                ' emailAddress, throws out of processPurchaseOrderMessages and out of
                ' processMessages, which stops the rest of the batch.
                Dim approvalMessage As AdvantageCommonCode.TransportClasses.PurchaseOrderWebAttachDocumentMessage = JsonConvert.DeserializeObject(Of PurchaseOrderWebAttachDocumentMessage)(message.message, JsonSettings.DefaultOptions)

                'write the document to the hub server
                Dim docRequest As New TransportClasses.GeneralRequestMessage
                docRequest.document = approvalMessage.attachedDocument
                docRequest.emailAddress = approvalMessage.emailAddress.ToLower
                docRequest.relatedModule = OperationId.PURCHASE_ORDER_PROCESSING
                docRequest.relatedObjectId = approvalMessage.poId

                ' Downloading the file is handed to a scheduled task rather than done here.
                Dim docRequestserialized As String = JsonConvert.SerializeObject(docRequest)
                Dim docRequestWD As New ScheduledTask(StringTable.GetString(-54318725), docRequestserialized, ModuleNameHelper.ToModuleKind(docRequest.relatedModule))
                docRequestWD.Dispatch(False, 0)


                ' success is set before the notification step. If that step throws, the exception
                ' still propagates and this value is never returned.
                success = True

                'notify about the new document while the order is awaiting authorisation
                Dim po As PurchaseOrderFunctions.PurchaseOrder = PurchaseOrderProcessing.GetPurchaseOrderById(approvalMessage.poId, 0)
                ' The document-attached notification is queued only while the order is in a
                ' ShortColumnNames awaiting status. po is not null-checked here.
                If PurchaseOrderFunctions.AwaitingAuthorisationStatuses.ShortColumnNames.Contains(po.poStatus) Then
                    Dim emailB As New PurchaseOrderFunctions.PurchaseOrderEmail
                    emailB.po = po
                    emailB.emailType = PurchaseOrderFunctions.PurchaseOrderEmailType.DOCUMENT_ATTACHED_NOTIFICATION

                    Dim request2 As String = JsonConvert.SerializeObject(emailB)

                    Dim aprWD2 As New ScheduledTask(StringTable.GetString(-54318767), request2, ModuleNameHelper.ToModuleKind(docRequest.relatedModule))
                    aprWD2.Dispatch(True, 0)
                End If


            Case "po_web_attached_document_removed"
                ' Deserialization is outside the Try, so malformed JSON propagates. A failure
                ' inside RemoveWebAttachedDocument is logged as a missing document and the message
                ' is still acknowledged.
                Dim approvalMessage As AdvantageCommonCode.TransportClasses.PurchaseOrderWebRemoveDocumentMessage = JsonConvert.DeserializeObject(Of AdvantageCommonCode.TransportClasses.PurchaseOrderWebRemoveDocumentMessage)(message.message, JsonSettings.DefaultOptions)

                Try
                    PurchaseOrderProcessing.RemoveWebAttachedDocument(approvalMessage)
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Document To Del WKey: " & approvalMessage.documentToDeleteWebsiteKey & "  PoId: " & approvalMessage.poId & "  did not exist to delete so ignore error. error: " & ex.ToString, 21054, 0, 0)
                End Try
                success = True

            Case "delivery_recorded"
                Try
                    Dim deliveryReceipt As PurchaseOrderFunctions.PoDelivery = JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PoDelivery)(message.message, JsonSettings.DefaultOptions)
                    Dim po As PurchaseOrderFunctions.PurchaseOrder = PurchaseOrderProcessing.GetPurchaseOrderById(deliveryReceipt.poId, 0)

                    ' deliveryHasAlreadyBeenRecorded makes a redelivered receipt a no-op, and the
                    ' message is still acknowledged.
                    If po.deliveryHasAlreadyBeenRecorded(deliveryReceipt) = False Then
                        Dim userRights As New PurchaseOrderFunctions.PurchaseOrderUserRights
                        userRights.emailAddress = po.raisedByEmailAddress

                        userRights = PurchaseOrderProcessing.LoadUserRights(userRights, userRights.emailAddress, 0)

                        Dim result As ServerMessaging.Outcome = PurchaseOrderProcessing.DeliverPurchaseOrder(po, deliveryReceipt, userRights, 0)

                        ' A failed delivery is logged, forwarded and reported by a
                        ' DELIVERY_NOT_SAVED email, but the message is still acknowledged and not
                        ' retried.
                        If result._succeeded = False Then
                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, result._message, 21038, 0, 0)
                            LogForwarder.ForwardLog(EventLogWriter.LogLevel.Warning, ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING, result._message, 0)
                            'send an email to support notifying them there has been a failure to save a delivery
                            PurchaseOrderProcessing.SendPurchaseOrderEmail(po, PurchaseOrderFunctions.PurchaseOrderEmailType.DELIVERY_NOT_SAVED, 0, Nothing, Nothing)
                        End If
                    End If

                    success = True
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Exception during processing delivery saved Message " & ex.ToString, 21037, 0, 0)
                End Try

            Case "pdfemailrequest"
                Try
                    Dim pdfEmailRequest As PurchaseOrderFunctions.PoPdfEmailRequest = JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PoPdfEmailRequest)(message.message, JsonSettings.DefaultOptions)
                    Dim po As PurchaseOrderFunctions.PurchaseOrder = PurchaseOrderProcessing.GetPurchaseOrderById(pdfEmailRequest.poId, 0)
                    Dim docType As PurchaseOrderFunctions.PurchaseOrderDocumentType
                    ' Version 1 orders are sent as NEW_PO documents, and any later version as
                    ' UPDATED.
                    If po.poVersion = 1 Then
                        docType = PurchaseOrderFunctions.PurchaseOrderDocumentType.NEW_PO
                    Else
                        docType = PurchaseOrderFunctions.PurchaseOrderDocumentType.UPDATED
                    End If

                    Dim poUserRights As New PurchaseOrderFunctions.PurchaseOrderUserRights
                    poUserRights.emailAddress = po.raisedByEmailAddress
                    poUserRights = PurchaseOrderProcessing.LoadUserRights(poUserRights, Nothing, 0)

                    Dim loggedOnUserRights As New PurchaseOrderFunctions.PurchaseOrderUserRights
                    loggedOnUserRights.emailAddress = pdfEmailRequest.loggedOnUserEmailAddress
                    loggedOnUserRights = PurchaseOrderProcessing.LoadUserRights(loggedOnUserRights, loggedOnUserRights.emailAddress, 0)

                    Dim response As New ServerMessaging.Outcome
                    ' When both flags are set, the supplier result overwrites the internal one, so
                    ' only the supplier send is checked below.
                    If pdfEmailRequest.sendToUser Then
                        response = PurchaseOrderProcessing.SendPurchaseOrderEmail(po, loggedOnUserRights, CreditControllerFunctions.EmailTarget.INTERNAL, docType, pdfEmailRequest.includeAttachments, 0)
                    End If
                    If pdfEmailRequest.sendToSupplier Then
                        response = PurchaseOrderProcessing.SendPurchaseOrderEmail(po, poUserRights, CreditControllerFunctions.EmailTarget.SUPPLIER, docType, pdfEmailRequest.includeAttachments, 0)
                    End If
                    ' If neither flag is set, response is still the Outcome created above, and its
                    ' _succeeded value decides whether a PDF_NOT_SENT email goes out.
                    If response._succeeded = False Then
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, response._message, 21038, 0, 0)
                        LogForwarder.ForwardLog(EventLogWriter.LogLevel.Warning, ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING, response._message, 0)
                        'send an email to support notifying them there has been a failure to send the pdf
                        PurchaseOrderProcessing.SendPurchaseOrderEmail(po, PurchaseOrderFunctions.PurchaseOrderEmailType.PDF_NOT_SENT, 0, Nothing, Nothing)
                    End If
                    success = True
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Exception during processing PDF Email request " & ex.ToString, 21057, 0, 0)
                End Try

            Case "pocvoucherdocumenttransaction"

                Try
                    Dim poCreateTransactionMessage As PurchaseOrderFunctions.PocCreateTransactionMessage = JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PocCreateTransactionMessage)(message.message, JsonSettings.DefaultOptions)
                    ' BatchAlreadyReceived records the batch id before the work below runs, so a
                    ' batch id already seen in this process is acknowledged without queueing its
                    ' transactions again, even if the first attempt threw.
                    If BatchAlreadyReceived(poCreateTransactionMessage.batchId) = False Then
                        For Each header In poCreateTransactionMessage.headers
                            ' In each account reference, and in each split's details, extra
                            ' reference, project and cost code, one string-table value is replaced
                            ' by another before queueing.
                            header.ACCOUNT_REF = Replace(header.ACCOUNT_REF, StringTable.GetString(-54106567), StringTable.GetString(-54106571))
                            For Each splitLn In header.splits
                                splitLn.details = Replace(splitLn.details, StringTable.GetString(-54106567), StringTable.GetString(-54106571))
                                splitLn.extraRef = Replace(splitLn.extraRef, StringTable.GetString(-54106567), StringTable.GetString(-54106571))
                                splitLn.projectRef = Replace(splitLn.projectRef, StringTable.GetString(-54106567), StringTable.GetString(-54106571))
                                splitLn.costCodeRef = Replace(splitLn.costCodeRef, StringTable.GetString(-54106567), StringTable.GetString(-54106571))
                            Next
                        Next

                        QueueTransactionCreation(poCreateTransactionMessage)
                    End If
                    success = True
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54115372) & ex.ToString, 21045, 0, 0)
                End Try

            Case "purchase_order_approve_auth"
                ' There is no Try here, so an exception propagates out of processMessages. The
                ' payload's emailAddress is passed as-is, without the lowercasing the other
                ' branches apply.
                Dim approvalMessage As PurchaseOrderApprovalMessage = JsonConvert.DeserializeObject(Of PurchaseOrderApprovalMessage)(message.message, JsonSettings.DefaultOptions)
                PurchaseOrderProcessing.UpdatePurchaseOrder(PurchaseOrderProcessing.GetPurchaseOrderById(approvalMessage.poId, 0), approvalMessage.emailAddress, 0)
                success = True

            Case "purchase_order_control_update"
                Try
                    Dim approvalMessage As PurchaseOrderControlObjectUpdateMessage = JsonConvert.DeserializeObject(Of PurchaseOrderControlObjectUpdateMessage)(message.message, JsonSettings.DefaultOptions)
                    ' Writes one named control value through InsertOrUpdateRecord on behalf of the
                    ' given user.
                    PurchaseOrderProcessing.InsertOrUpdateRecord(approvalMessage.objectName, approvalMessage.objectValue, approvalMessage.userEmailAddress, 0)
                    success = True
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Exception during processing purchase settings control update Message " & ex.ToString, 21058, 0, 0)
                End Try

            Case "purchase_order_email_update"
                Try
                    Dim approvalMessage As PurchaseOrderControlTemplateUpdateMessage = JsonConvert.DeserializeObject(Of PurchaseOrderControlTemplateUpdateMessage)(message.message, JsonSettings.DefaultOptions)
                    Dim template As New PurchaseOrderFunctions.PocEmailTemplate
                    template.id = approvalMessage.pocId
                    template.templateType = approvalMessage.templateTypeId

                    ' Template types other than the three listed leave name unset.
                    Select Case template.templateType
                        Case PurchaseOrderFunctions.PurchaseOrderTemplateTypes.PDF
                            template.name = StringTable.GetString(-54291439)
                        Case PurchaseOrderFunctions.PurchaseOrderTemplateTypes.COVERING_EMAIL
                            template.name = StringTable.GetString(-54460799)
                        Case PurchaseOrderFunctions.PurchaseOrderTemplateTypes.INTERNAL_EMAIL
                            template.name = StringTable.GetString(-54461184)
                    End Select
                    template.subject = StringTable.GetString(-54424080)
                    ' Header and footer are built by the Email helpers; only html and webFooter
                    ' come from the message.
                    template.header = Email.BuildMessageBody(True, False, Nothing)
                    template.html = approvalMessage.html

                    ' In Visual Basic a Nothing string compares equal to String.Empty, so a
                    ' missing footer is skipped; a present one is appended after an empty
                    ' paragraph tag.
                    If approvalMessage.webFooter <> String.Empty Then template.html &= "<p/>" & approvalMessage.webFooter

                    template.footer = CStr(Email.BuildSignature())

                    PurchaseOrderProcessing.SaveEmailTemplate(template, True, 0)
                    success = True
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Exception during processing purchase settings control update Message " & ex.ToString, 21058, 0, 0)
                End Try

            Case "purchase_order_admin_edit"
                Try
                    Dim approvalMessage As PurchaseOrderApprovalMessage = JsonConvert.DeserializeObject(Of PurchaseOrderApprovalMessage)(message.message, JsonSettings.DefaultOptions)

                    Dim editEmailAddress As String = approvalMessage.emailAddress.ToLower
                    Dim userRights As New PurchaseOrderFunctions.PurchaseOrderUserRights
                    userRights.emailAddress = editEmailAddress
                    userRights = PurchaseOrderProcessing.LoadUserRights(userRights, editEmailAddress, 0)

                    Dim po As PurchaseOrderFunctions.PurchaseOrder = PurchaseOrderProcessing.GetPurchaseOrderById(approvalMessage.poId, 0)

                    If po Is Nothing Then
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Purchase Order edit requested from webapp admin but PO not found.  PO Id = " & approvalMessage.poId & StringTable.GetString(-54113822), 21059, 0, 0)
                    Else
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Purchase Order Edit Requested from reject auth email.  PO Id = " & po.id, 21060, 0, 0)
                        ' The status change uses a string-table status value and rights loaded for
                        ' the lowercased address.
                        PurchaseOrderProcessing.ChangePurchaseOrderStatus(po, editEmailAddress, userRights, StringTable.GetString(-54475861), 0)
                    End If

                    success = True
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Exception during processing Rejection Action Message " & ex.ToString, 21061, 0, 0)
                End Try


        End Select

        Return success
    End Function

    ''' <summary>
    ''' Returns True when the batch id was already seen in this process; otherwise it records the id
    ''' and returns False. Only the first call for an id returns False, so calls with B1, B2, B1
    ''' return False, False, True. The null check recreates the list if the field has been set to
    ''' Nothing.
    ''' </summary>
    Private Function BatchAlreadyReceived(batchId As String) As Boolean
        If outstandingWebHooks Is Nothing Then outstandingWebHooks = New List(Of String)
        Dim alreadyExists As Boolean = outstandingWebHooks.Contains(batchId)
        If Not alreadyExists Then outstandingWebHooks.Add(batchId)
        Return alreadyExists
    End Function

    ''' <summary>
    ''' Wraps the message's headers in a TransactionCreator, passing the updatePocWebapp flag and
    ''' user email from the message. It then serializes the creator and dispatches it as a scheduled
    ''' purchase-order task that creates the transactions.
    ''' </summary>
    Private Sub QueueTransactionCreation(poCreateTransactionMessage As PurchaseOrderFunctions.PocCreateTransactionMessage)
        'now send the transactions to Act
        Dim transactionCreation As List(Of HeaderData) = poCreateTransactionMessage.headers
        Dim creator As New TransactionCreator(transactionCreation, False, poCreateTransactionMessage.updatePocWebapp, poCreateTransactionMessage.userEmailAddress, 0)
        Dim initiateStorageMessage As New ScheduledTask(StringTable.GetString(-54318373), JsonConvert.SerializeObject(creator, JsonSettings.DefaultOptions), ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING)
        initiateStorageMessage.Dispatch(True, 0)
    End Sub

    ''' <summary>
    ''' Sends the given JSON through HttpRequester.SendRequest and deserializes the reply as T. Any
    ''' failure in sending or parsing yields a fresh T with operationSucceeded False, so callers
    ''' always get an object back. The New constraint lets the method build that fallback, and
    ''' IWebResponseMessage supplies operationSucceeded and errorMessage.
    ''' </summary>
    Friend Function processSupportTicketMessagesResponse(Of T As {IWebResponseMessage, New})(returnData As String) As T
        Dim response As New T
        Try
            response = JsonConvert.DeserializeObject(Of T)(HttpRequester.SendRequest(returnData), JsonSettings.DefaultOptions)
        Catch ex As Exception
            response = New T
            response.operationSucceeded = False
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Problem retrieving support ticket response " & ex.ToString & ". Result: " & response.errorMessage, 21046, 0, 0)
        End Try
        Return response
    End Function


    ''' <summary>
    ''' Handles code-42 messages by action. create_transaction queues an accounting transaction,
    ''' create_timesheet stores a timesheet through a stored procedure, and setting_changed applies
    ''' a setting. Exceptions are logged and return False, and unknown actions also return False.
    ''' </summary>
    Private Function processProjectCostingMessages(ByVal message As WebappMessage) As Boolean
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54116092) & message.message, 21050, 0, 0)

        Dim success As Boolean = False
        Select Case message.action
            Case "create_transaction"

                Try
                    Dim transaction As CreateTransactionMessage = JsonConvert.DeserializeObject(Of CreateTransactionMessage)(message.message, JsonSettings.DefaultOptions)
                    CreateTransaction(transaction)
                    success = True
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54115372) & ex.ToString, 21011, 0, 0)
                End Try
            Case "create_timesheet"

                Try
                    Dim timesheet As CreateTimesheetMessage = JsonConvert.DeserializeObject(Of CreateTimesheetMessage)(message.message, JsonSettings.DefaultOptions)

                    SaveTimesheet(timesheet)


                    success = True
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Exception during processing Create Timesheet Message " & ex.ToString, 21012, 0, 0)
                End Try

            Case "setting_changed"
                Try
                    Dim settingChanged As SettingChangedMessage = JsonConvert.DeserializeObject(Of SettingChangedMessage)(message.message, JsonSettings.DefaultOptions)
                    ApplySettingChange(settingChanged)
                    success = True
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54115372) & ex.ToString, 21011, 0, 0)
                End Try


        End Select

        Return success
    End Function

    ''' <summary>
    ''' Builds a single-split HeaderData from the flat message and queues it. transactionDate is
    ''' read by fixed positions: characters 0–3 are the year, 5–6 the month and 8–9 the day, so the
    ''' string needs at least ten characters with separators at positions 4 and 7; anything after
    ''' that is ignored. Shorter strings throw ArgumentOutOfRangeException, and impossible values
    ''' throw from the Date constructor; the caller catches both.
    ''' </summary>
    Private Sub CreateTransaction(transaction As CreateTransactionMessage)
        'convert to a HeaderData object, then call down to main add transaction function
        Dim newTransaction As New HeaderData
        newTransaction.type = transaction.transactionType
        newTransaction.typeAsSdoInteger = HeaderData.getSdoIntegerForTypeString(newTransaction.type)
        newTransaction.DATE = New Date(CInt(transaction.transactionDate.Substring(0, 4)),
                                       CInt(transaction.transactionDate.Substring(5, 2)),
                                       CInt(transaction.transactionDate.Substring(8, 2)))
        newTransaction.ACCOUNT_REF = transaction.accountRef
        newTransaction.ref = transaction.reference
        newTransaction.splits.Add(New SplitData)
        newTransaction.splits(0).nominalCode = transaction.nominalAccountRef
        ' CUShort throws OverflowException for department or tax code values outside 0 to 65,535,
        ' and the caller logs it.
        newTransaction.splits(0).departmentCode = CUShort(transaction.department)
        newTransaction.splits(0).details = transaction.details
        newTransaction.splits(0).extraRef = transaction.exref
        newTransaction.splits(0).netAmount = transaction.net
        newTransaction.splits(0).taxCode = CUShort(transaction.taxCode)
        newTransaction.splits(0).taxAmount = transaction.vat

        QueueTransaction(newTransaction)

    End Sub

    ''' <summary>
    ''' Serializes the header and dispatches a create_transaction scheduled task for the project
    ''' costing module; the transaction itself is created by that task.
    ''' </summary>
    Private Sub QueueTransaction(transaction As HeaderData)

        'now send the transaction to Act

        Dim initiateStorageMessage As New ScheduledTask("create_transaction", JsonConvert.SerializeObject(transaction, JsonSettings.DefaultOptions), ModuleNameHelper.ModuleKind.PROJECT_COSTING)
        initiateStorageMessage.Dispatch(True, 0)

    End Sub

    ''' <summary>
    ''' Visual Basic Select Case does not fall through, so allocate_enter_submit_separately matches
    ''' an empty case and changes nothing. allow_multiple_allocate_accounts registers a string-table
    ''' table using the setting value converted by CInt, then adds it to two lists. A non-numeric
    ''' value throws InvalidCastException, which the caller logs. Other setting names are ignored.
    ''' </summary>
    Private Sub ApplySettingChange(settingChanged As SettingChangedMessage)

        Select Case settingChanged.settingName
            Case "allocate_enter_submit_separately"
            Case "allow_multiple_allocate_accounts"
                DataCacheRefresher.RegisterTable(StringTable.GetString(-54352294), CInt(settingChanged.settingValue))
                DataCacheRefresher.SetListMembership(StringTable.GetString(-54518765), StringTable.GetString(-54352294), True, 0)
                DataCacheRefresher.SetListMembership(StringTable.GetString(-54044389), StringTable.GetString(-54352294), True, 0)
        End Select
    End Sub

    ''' <summary>
    ''' Serializes the whole timesheet to JSON and calls pep_insert_webapp_timesheet with the
    ''' timesheet id and that JSON as its two parameters. The procedure name is passed where other
    ''' calls pass SQL text, and the result is not checked.
    ''' </summary>
    Friend Sub SaveTimesheet(timesheet As CreateTimesheetMessage)

        Dim storedProcedureName As String = "pep_insert_webapp_timesheet"
        Dim storedProcedureData As String = JsonConvert.SerializeObject(timesheet, JsonSettings.DefaultOptions)

        'Now call our stored procedure
        Dim parameters As New List(Of Object) From {timesheet.id, storedProcedureData}
        Globals.Gateway.ExecuteBatch(storedProcedureName, parameters, 0, False)

    End Sub

    ''' <summary>
    ''' Handles code-60 messages. Only ticket_action is recognised: its payload is a
    ''' CreateContactMessage passed to CompanySyncWorker.CreateContact. Other actions return False
    ''' and stay unacknowledged.
    ''' </summary>
    Private Function processContactsMessages(message As WebappMessage) As Boolean
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54116092) & message.message, 21015, 0, 0)
        Dim success As Boolean = False
        Select Case message.action
            Case "ticket_action"
                Try
                    Dim createContactMessage As CreateContactMessage = JsonConvert.DeserializeObject(Of CreateContactMessage)(message.message, JsonSettings.DefaultOptions)
                    CompanySyncWorker.CreateContact(createContactMessage)
                    success = True
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Exception during processing Create Contact Message " & ex.ToString, 21016, 0, 0)
                End Try
        End Select

        Return success
    End Function

#End Region
#End Region


#Region "Support"


    ''' <summary>
    ''' Sends a job count report through HttpRequester with a string-table message type; the reply
    ''' is discarded.
    ''' </summary>
    Friend Sub SendJobCountReport(reportValue As Integer)
        HttpRequester.SendRequest(BuildJobCountRequest(StringTable.GetString(-54116184), reportValue))
    End Sub


    ''' <summary>
    ''' Sends a support ticket through HttpRequester with a string-table message type; the reply is
    ''' discarded.
    ''' </summary>
    Friend Sub SendSupportTicket(ticket As SupportTicketTO)
        HttpRequester.SendRequest(BuildSupportTicketRequest(StringTable.GetString(-54116193), ticket))
    End Sub

    ''' <summary>
    ''' Serializes a version-1 JobCountReportWebRequest with the current licence and company ids. If
    ''' Licence.getLicence or Globals.CurrentCompany is unavailable, this throws.
    ''' </summary>
    Friend Function BuildJobCountRequest(messageType As String, jobCount As Integer) As String
        Dim minimalRequest As New JobCountReportWebRequest
        minimalRequest.messageType = messageType
        minimalRequest.licenceId = Licence.getLicence.id
        minimalRequest.companyId = Globals.CurrentCompany.GetId()
        minimalRequest.jobCount = jobCount
        Dim serialisedRequest As String = JsonConvert.SerializeObject(minimalRequest, JsonSettings.DefaultOptions)
        Return serialisedRequest
    End Function


    ''' <summary>
    ''' Serializes a version-1 SupportTicketWebRequest carrying the ticket and the current licence
    ''' and company ids.
    ''' </summary>
    Friend Function BuildSupportTicketRequest(messageType As String, ticket As SupportTicketTO) As String
        Dim ticketRequest As New SupportTicketWebRequest
        ticketRequest.messageType = messageType
        ticketRequest.licenceId = Licence.getLicence.id
        ticketRequest.companyId = Globals.CurrentCompany.GetId()
        ticketRequest.theTicket = ticket
        Dim serialisedRequest As String = JsonConvert.SerializeObject(ticketRequest, JsonSettings.DefaultOptions)
        Return serialisedRequest
    End Function
#End Region


    ''' <summary>
    ''' Answers a licence request from the hub by command: logon checks credentials,
    ''' licenceInfoRegistered stores a licence and its users, and allLicences returns a licence's
    ''' users. Each branch turns its own exception into operationSucceeded False with a message, and
    ''' an unknown command returns the initial response with operationSucceeded True. The verbose
    ''' log reads webRequest.command before the Try, so a null request throws to the caller.
    ''' </summary>
    Friend Function HandleLicenceRequest(webRequest As JsonManipulation.LicenceRequestMessage, armJobNumber As Integer) As LicenceResponseMessage
        Dim response As New LicenceResponseMessage
        response.operationSucceeded = True

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "processApplicationWebRequestFromHub: new command " & webRequest.command, 21017, 21, armJobNumber)

        Try


            Select Case webRequest.command
                Case "logon"
                    Try
                        ' logon and allLicences replace the response object, so their flags come
                        ' from the helper. licenceInfoRegistered keeps the initial True unless it
                        ' throws.
                        response = ProcessLogon(webRequest.webRequest.emailAddress, webRequest.webRequest.password)
                    Catch ex As Exception
                        response.operationSucceeded = False
                        response.message = "Error while processing login request: " & ex.Message
                    End Try

                Case "licenceInfoRegistered"
                    Try
                        SaveLicenceRegistration(webRequest.licenceId, webRequest.licence, webRequest.allUsersList)
                    Catch ex As Exception
                        response.operationSucceeded = False
                        response.message = "Error while processing new registration: " & ex.Message
                    End Try
                Case "allLicences"
                    Try
                        response = GetAllLicenceUsers(webRequest.webRequest.licenceId)
                    Catch ex As Exception
                        response.operationSucceeded = False
                        response.message = "Error while processing getAllLicences Request: " & ex.Message
                    End Try
            End Select

        Catch ex As Exception
            response.operationSucceeded = False
            response.message = ex.Message
        End Try

        Return response

    End Function

    ''' <summary>
    ''' Searches every stored licence's users for a case-insensitive email match and checks the
    ''' password against that user's salt and hash. The first licence containing the email ends the
    ''' search whether or not the password matched, so the same email in a later licence is never
    ''' tried. operationSucceeded is True even when nothing matches; a match is seen only in the
    ''' licence and user being replaced.
    ''' </summary>
    Private Function ProcessLogon(emailAddress As String, password As String) As LicenceResponseMessage
        Dim response As New LicenceResponseMessage

        response.licence.found = False
        response.user.found = False
        response.operationSucceeded = False

        Dim licenceScenarios As List(Of LicenceCacheEntry) = LoadAllLicences()

        Dim user As User

        'get user information based on email / password
        Dim userLookupSuccessful As Boolean = False
        For Each s In licenceScenarios
            If s.Users IsNot Nothing Then
                For Each user In s.Users
                    ' ToLower on both sides compares using the current culture. A stored user with
                    ' no email address throws NullReferenceException here, and the caller reports
                    ' that as a failed logon request.
                    If user.emailAddress.ToLower = emailAddress.ToLower Then
                        If PasswordMatches(password, user.salt, user.hash) = True Then

                            response.licence = s.ActiveLicence

                            response.user = user
                        End If

                        'but either way, we have processed this licence so don't return the allLicence objects (except the little ones)
                        userLookupSuccessful = True
                        'Finished with this database now
                        Exit For
                    End If
                Next
            End If
            If userLookupSuccessful Then Exit For
        Next
        response.operationSucceeded = True

        Return response
    End Function

    ''' <summary>
    ''' Returns the users of the stored licence whose id matches, with hash and salt set to Nothing
    ''' on each. The list is freshly deserialized by LoadAllLicences, so clearing these fields
    ''' changes no stored data. If no licence matches, allUsers keeps its initial value. If a
    ''' matching licence has no users list, the For Each throws and the caller reports failure.
    ''' </summary>
    Private Function GetAllLicenceUsers(licenceId As Integer) As LicenceResponseMessage
        Dim response As New LicenceResponseMessage

        response.licence.found = False
        response.user.found = False
        response.operationSucceeded = False

        Dim licenceScenarios As List(Of LicenceCacheEntry) = LoadAllLicences()
        'go through the users + get info
        For Each s In licenceScenarios
            If s.LicenceId = licenceId Then
                response.allUsers = s.Users

                For Each u In response.allUsers
                    u.hash = Nothing
                    u.salt = Nothing
                Next

                Exit For
            End If
        Next

        response.operationSucceeded = True

        Return response
    End Function

    ''' <summary>
    ''' Recomputes the stored hash as HashString(HashString(password) &amp; salt): the password is
    ''' hashed to 128 lowercase hex characters, the salt is appended and the result is hashed again.
    ''' The comparison is plain string equality, so the stored hash must be lowercase hex without
    ''' separators.
    ''' </summary>
    Private Function PasswordMatches(password As String, salt As String, hashedPassword As String) As Boolean

        Dim hashattempt As String = HashString(HashString(password) & salt)
        Return hashattempt = hashedPassword

    End Function

    ''' <summary>
    ''' SHA-512 yields 64 bytes, and BitConverter.ToString writes them as pairs like AB-CD, so
    ''' removing dashes and lowercasing gives 128 hex characters. Encoding.Default depends on the
    ''' runtime (the system ANSI code page on .NET Framework, UTF-8 on .NET Core), so non-ASCII
    ''' passwords only match hashes made under the same encoding.
    ''' </summary>
    Private Function HashString(input As String) As String
        Dim myHash As New SHA512Managed
        Dim byteValue() As Byte = Encoding.Default.GetBytes(input)
        Dim hashValue() As Byte = myHash.ComputeHash(byteValue)

        Return BitConverter.ToString(hashValue).Replace("-", String.Empty).ToLower
    End Function


    ''' <summary>
    ''' Loads all stored licences and the users of each
    ''' </summary>
    ''' <returns>the id, licence and users of each stored licence</returns>
    Private Function LoadAllLicences() As List(Of LicenceCacheEntry)
        Dim allLicences As New List(Of LicenceCacheEntry)

        ' Every row is decrypted and parsed on each call, and one unreadable row throws and aborts
        ' the whole load. ProcessLogon and GetAllLicenceUsers each call this once per request.
        ' LicenceId is taken from the webapp_id column.
        Dim dt As DataTable = Globals.Gateway.ExecuteQuery("SELECT * FROM webapp_licences;", Nothing, 0)

        For Each record As DataRow In dt.Rows
            'first the active licence
            Dim licence As New LicenceCacheEntry
            licence.LicenceId = record.Item("webapp_id")
            licence.ActiveLicence = JsonConvert.DeserializeObject(Of Licence)(CipherHelper.DecryptString(CStr(record.Item("licence_binary_string")), False, True), JsonSettings.DefaultOptions)
            licence.Users = JsonConvert.DeserializeObject(Of List(Of User))(CipherHelper.DecryptString(CStr(record.Item("users_binary_string")), False, True), JsonSettings.DefaultOptions)
            allLicences.Add(licence)
        Next
        Return allLicences
    End Function

    ''' <summary>
    ''' Stores a licence and its users under the given id with INSERT OR REPLACE, so an existing row
    ''' with the same key is overwritten and a new id adds a row. The strings are stored as
    ''' received, and LoadAllLicences later passes them through CipherHelper.DecryptString before
    ''' JSON parsing. An affected count other than 1 is logged but not thrown, so
    ''' HandleLicenceRequest still reports success.
    ''' </summary>
    Private Sub SaveLicenceRegistration(licenceId As Integer, licenceString As String, userstring As String)
        Dim sql As String = "INSERT OR REPLACE INTO webapp_licences(id, licence_binary_string, users_binary_string) values(@p1, @p2, @p3)"

        'write over the top old normal licences and add any new ones
        Dim values As List(Of Object) = New List(Of Object) From {licenceId, licenceString, userstring}

        If Globals.Gateway.ExecuteBatch(sql, values, 0, True).GetCount() <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "New licence wasn't inserted", 21018, 0, 0)
        End If

    End Sub

    ''' <summary>
    ''' Holds one decrypted webapp_licences row: the web app licence id, its licence and its user
    ''' list. LoadAllLicences rebuilds these on every call.
    ''' </summary>
    Friend NotInheritable Class LicenceCacheEntry
        Public Property LicenceId As Integer
        Public Property ActiveLicence As Licence
        Public Property Users As List(Of User)
    End Class

    ''' <summary>
    ''' Payload of a ticket_action contacts message, deserialized from WebappMessage.message and
    ''' handed to CompanySyncWorker.CreateContact.
    ''' </summary>
    <Serializable>
    <System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class CreateContactMessage
        Public Property licenceId As Integer
        Public Property actCompanyName As String
        Public Property userId As Integer
        Public Property firstName As String
        Public Property surname As String
        Public Property emailAddress As String
    End Class

    ''' <summary>
    ''' Payload of create_transaction, which CreateTransaction maps to one HeaderData with a single
    ''' split. transactionDate is a string parsed by fixed character positions, and department and
    ''' taxCode must fit in an unsigned 16-bit value.
    ''' </summary>
    <Serializable>
    <System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class CreateTransactionMessage
        Public Property totalCost As Decimal
        Public Property transactionType As String
        Public Property accountRef As String
        Public Property transactionDate As String
        Public Property reference As String
        Public Property nominalAccountRef As String
        Public Property department As Integer
        Public Property exref As String
        Public Property details As String
        Public Property net As Decimal
        Public Property taxCode As Integer
        Public Property vat As Decimal
    End Class

    ''' <summary>
    ''' Serialized by BuildJobCountRequest; the constructor sets version to 1, so every request
    ''' carries it.
    ''' </summary>
    <Serializable>
    <System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class JobCountReportWebRequest
        Public Sub New()
            version = 1
        End Sub

        Public Property version As Integer
        Public Property messageType As String
        Public Property licenceId As Integer
        Public Property companyId As Integer
        Public Property jobCount As Integer
    End Class

    ''' <summary>
    ''' Shared payload for most purchase-order actions. poVersion and awaitingAuthorisationInGroupId
    ''' are compared with the stored order, so messages about an older version or group are skipped.
    ''' userRights is used directly by the rejection-action and status branches, while the others
    ''' load rights from emailAddress.
    ''' </summary>
    <Serializable>
    <System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class PurchaseOrderApprovalMessage
        Public Property poId As Integer
        Public Property poVersion As Integer
        Public Property emailAddress As String
        Public Property awaitingAuthorisationInGroupId As Integer
        Public Property userRights As PurchaseOrderFunctions.PurchaseOrderUserRights
        Public Property approvalMessage As String
        Public Property rejectionMessage As String
    End Class

    ''' <summary>
    ''' Payload of purchase_order_control_update: one named value and the user making the change.
    ''' </summary>
    <Serializable>
    <System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class PurchaseOrderControlObjectUpdateMessage
        Public Property objectName As String
        Public Property userEmailAddress As String
        Public Property objectValue As String
    End Class

    ''' <summary>
    ''' Payload of purchase_order_email_update. templateTypeId selects the template name, and html
    ''' plus a non-empty webFooter form the body.
    ''' </summary>
    <Serializable>
    <System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class PurchaseOrderControlTemplateUpdateMessage
        Public Property templateType As String
        Public Property templateTypeId As Integer
        Public Property pocId As Integer
        Public Property webHeader As String
        Public Property html As String
        Public Property webFooter As String
    End Class

    ''' <summary>
    ''' Payload of setting_changed. settingValue is a string, and ApplySettingChange converts it
    ''' with CInt.
    ''' </summary>
    <Serializable>
    <System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class SettingChangedMessage
        Public Sub New()
            settingName = Nothing
            settingValue = Nothing
        End Sub

        Public Property settingName As String
        Public Property settingValue As String
    End Class

    ''' <summary>
    ''' Ticket body sent inside SupportTicketWebRequest.theTicket by SendSupportTicket.
    ''' </summary>
    <Serializable>
    <System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class SupportTicketTO
        Public Property licenceId As Integer
        Public Property companyId As Integer
        Public Property userId As Integer
        Public Property assignedToUserId As Integer
        Public Property moduleId As Integer
        Public Property priority As Integer
        Public Property summary As String
        Public Property productArea As String
        Public Property details As String
    End Class

    ''' <summary>
    ''' Envelope built by BuildSupportTicketRequest; the constructor fixes version at 1.
    ''' </summary>
    <Serializable>
    <System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class SupportTicketWebRequest
        Public Sub New()
            version = 1
        End Sub

        Public Property version As Integer
        Public Property messageType As String
        Public Property licenceId As Integer
        Public Property companyId As Integer
        Public Property theTicket As SupportTicketTO
    End Class

    ''' <summary>
    ''' Passed to SendWebTableUpdate. tableName becomes websiteKey and the expected reply suffix,
    ''' and updateType becomes objectType.
    ''' </summary>
    <Serializable>
    <System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class WebTableUpdateJobDetails
        Public Property tableName As String
        Public Property updateType As String
        Public Property userEmailAddress As String
    End Class

    ''' <summary>
    ''' One queued web app message, as sent by the server and as stored in webapp_messages. id is
    ''' the web app's own id and drives deduplication and acknowledgement. status 0 marks a row not
    ''' yet handled and 2 one that was acknowledged. operation selects the handler, and action
    ''' selects the branch within it.
    ''' </summary>
    <Serializable>
    <System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class WebappMessage
        Public Sub New()
            localId = 0
            id = 0
            licenceId = 0
            companyId = 0
            operation = 0
            createdAt = DateTime.MinValue
            status = 0
            action = Nothing
            internalId = 0
            message = Nothing
            uuid = Nothing
        End Sub

        ''' <summary>
        ''' localId is the local row id, set by InsertMessage or GetUnprocessedMessages and used by
        ''' SetMessageStatus. It is Friend, unlike the other properties.
        ''' </summary>
        Friend Property localId As Integer
        Public Property id As Integer
        Public Property licenceId As Integer
        Public Property companyId As Integer
        Public Property operation As Integer
        Public Property createdAt As DateTime
        Public Property status As Integer
        Public Property action As String
        Public Property internalId As Integer
        Public Property message As String
        Public Property uuid As String
    End Class

    ''' <summary>
    ''' The minimum a reply type needs for processSupportTicketMessagesResponse, which sets
    ''' operationSucceeded to False on failure.
    ''' </summary>
    <System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Interface IWebResponseMessage
        Property operationSucceeded As Boolean
        Property errorMessage As String
    End Interface


End Module
