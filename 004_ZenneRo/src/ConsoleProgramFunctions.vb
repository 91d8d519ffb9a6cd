''' <summary>
''' Queues outgoing emails as rows through a batch command and drains that queue on a background
''' thread. QueueEmail stores the address and file-name lists as JSON text. StartSending launches
''' sendBatchEmailsThread unless the shared _sendingBatchEmails flag shows a run is already in
''' progress. The thread repeatedly calls getItemList, which turns each queue row into an
''' EmailDispatch, then sends each item and reports the outcome by key ID through
''' sendBatchCreditorMonthlySummaries or sendBatchItemFailed. ReminderSettings, in the same file,
''' only stores a name, an email and a communication code, plus a recipient and file names in its
''' attachment form.
''' </summary>
Friend Module EmailDispatcher
    ''' <summary>
    ''' StartSending sets this before the thread starts, and sendBatchEmailsThread clears it at the
    ''' end; while it is True, further StartSending calls only log.
    ''' </summary>
    Private _sendingBatchEmails As Boolean = False
    Friend Sub QueueEmail(ByVal orgSubject As String, ByVal orgBody As String, ByVal toAddresses As List(Of String), ByVal toName As String, ByVal orgHTMLBody As String, ByVal orgCCAddresses As List(Of String), ByVal replyToEmail As String, ByVal replyToName As String,
                          ByVal errEmailSubject As String, orgConnID As Integer, fileNames As List(Of String), sendBatchAsIndividualEmails As Boolean)
        Dim orgVisibleFields As String = StringTable.GetString(-54407655)
        ' The lists are stored as JSON text, and getItemList later deserializes JSON columns back
        ' into List(Of String) with the same JsonSettings.DefaultOptions.
        Dim toAddressesJson As String = Newtonsoft.Json.JsonConvert.SerializeObject(toAddresses, JsonSettings.DefaultOptions)
        Dim ccAddressesJson As String = Newtonsoft.Json.JsonConvert.SerializeObject(orgCCAddresses, JsonSettings.DefaultOptions)
        Dim fileNamesJson As String = Newtonsoft.Json.JsonConvert.SerializeObject(fileNames, JsonSettings.DefaultOptions)
        Dim params As New Generic.List(Of Object) From {
            orgSubject, orgBody, toAddressesJson, toName, orgHTMLBody, ccAddressesJson, replyToEmail, replyToName, errEmailSubject, fileNamesJson
            }
        Globals.Gateway.ExecuteBatch(orgVisibleFields, params, orgConnID, False)
    End Sub
    Friend Sub StartSending(ByVal orgConnID As Integer)
        ' A second call while a run is active logs a different message and starts no thread.
        If Not _sendingBatchEmails Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, SystemHelpers.BuildTimestampLabel() & StringTable.GetString(-54407880), 34511, 0, orgConnID)
            ' The flag is raised before Start, so it is already set before the new thread can run
            ' and clear it at its end.
            _sendingBatchEmails = True
            Dim thread As New System.Threading.Thread(AddressOf sendBatchEmailsThread)
            thread.Name = StringTable.GetString(-54407923)
            thread.Start()
        Else
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54407818), 34515, 0, orgConnID)
        End If
    End Sub
    Private Sub sendBatchEmailsThread()
        ' This stays 0 for the whole run, so every query, batch call and log entry on this thread
        ' uses connection ID 0, whatever ID was given to StartSending.
        Dim orgConnID As Integer = 0
        Dim batchItem As ZenneRo.Email.EmailDispatch
        Dim sentItems As Integer = 0
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54407777), 34508, 0, orgConnID)
        Try
            Dim batchItemList As List(Of ZenneRo.Email.EmailDispatch) = Nothing
            ' The queue is re-read after each pass, and the loop stops only when getItemList
            ' returns no rows.
            Do
                batchItemList = getItemList(orgConnID)
                For Each batchItem In batchItemList
                    ' Items of this one type are not sent; they go straight to
                    ' sendBatchCreditorMonthlySummaries with their key ID.
                    If batchItem.getItemType() = StringTable.GetString(-54373649) Then
                        sendBatchCreditorMonthlySummaries(batchItem.getKeyID(), orgConnID)
                    Else
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54407688) & batchItem.getKeyID(), 34509, 0, orgConnID)
                        Dim success As Boolean = False
                        ' An exception from sendEmail is logged and forwarded, and it leaves
                        ' success False, so the item takes the failure path below.
                        Try
                            success = batchItem.sendEmail(orgConnID, False)
                        Catch ex As Exception
                            Dim errDesc As String = StringTable.GetString(-54407714) & batchItem.getKeyID() & StringTable.GetString(-54408147)
                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, errDesc, 34517, 0, 0)
                            LogForwarder.ForwardLog(EventLogWriter.LogLevel.Critical, ModuleNameHelper.ModuleKind.SYSTEM, errDesc,
                                0)
                        End Try
                        If success Then
                            sendBatchCreditorMonthlySummaries(batchItem.getKeyID(), orgConnID)
                            sentItems += 1
                            ' The thread pauses 2000 ms only after a successful send. For example,
                            ' three sent items add at least six seconds to the run, and failed
                            ' items add no delay.
                            Threading.Thread.Sleep(2000)
                        Else
                            ' Failed items go to sendBatchItemFailed by key ID and are not counted
                            ' in sentItems.
                            sendBatchItemFailed(batchItem.getKeyID(), orgConnID)
                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, StringTable.GetString(-54408172), 34512, 0, orgConnID)
                        End If
                    End If
                Next
            Loop While batchItemList.Count <> 0
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54408018) & sentItems & StringTable.GetString(-54408042), 34510, 0, orgConnID)
        Catch ex As Exception
            ' Any exception outside the per-item send, such as a bad address list in getItemList,
            ' ends the whole run after logging, and the remaining items are not processed.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, StringTable.GetString(-54407942) & ex.ToString & StringTable.GetString(-54298159), 34514, 0, orgConnID)
        End Try
        ' This line is reached after normal completion and after a caught exception, so a later
        ' StartSending can begin a new run.
        _sendingBatchEmails = False
    End Sub
    Private Function getItemList(orgConnID As Integer) As List(Of ZenneRo.Email.EmailDispatch)
        Dim batchItemList As New List(Of ZenneRo.Email.EmailDispatch)
        ' This setting is read once per call; when it is non-empty, it replaces the sender address
        ' of every row below.
        Dim orgDefaultFromEmail As String = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54436560))
        Dim params As Generic.List(Of Object) = Nothing
        ' params is Nothing, so the query runs with no parameters.
        Dim queueDataTbl As DataTable = Globals.Gateway.ExecuteQuery(StringTable.GetString(-54408325), params, orgConnID)
        Dim itemNo As Integer = 1
        For Each dr As System.Data.DataRow In queueDataTbl.Rows
            Dim itemType As String = dr.Item(StringTable.GetString(-54383077))
            Dim fromEmail As String = dr.Item(StringTable.GetString(-54408244))
            Dim orgToAddressesJson As String = dr.Item(StringTable.GetString(-54408642))
            Dim subject As String = dr.Item(StringTable.GetString(-54408677))
            Dim body As String = dr.Item(StringTable.GetString(-54408691))
            Dim orgCCAddressesJson As String = Nothing
            ' Converting a database null to a String throws InvalidCastException, so a null column
            ' falls back to a fixed default string and the row is still used.
            Try
                orgCCAddressesJson = dr.Item(StringTable.GetString(-54408592))
            Catch ex As InvalidCastException
                orgCCAddressesJson = StringTable.GetString(-54408624)
            End Try
            Dim visibleFieldsJson As String = Nothing
            Try
                visibleFieldsJson = dr.Item(StringTable.GetString(-54408629))
            Catch ex As InvalidCastException
                visibleFieldsJson = StringTable.GetString(-54408624)
            End Try
            Dim replyToEmail As String = dr.Item(StringTable.GetString(-54373547))
            Dim replyToName As String = dr.Item(StringTable.GetString(-54408534))
            Dim toName As String = dr.Item(StringTable.GetString(-54408549))
            Dim orgFilenamesJson As String = Nothing
            Try
                orgFilenamesJson = dr.Item(StringTable.GetString(-54408571))
            Catch ex As InvalidCastException
                orgFilenamesJson = StringTable.GetString(-54408624)
            End Try
            ' This parse has no guard, unlike the lists below, so malformed address JSON throws
            ' out of getItemList and into the thread's outer handler.
            Dim toAddresses As List(Of String) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of String))(orgToAddressesJson,
                JsonSettings.DefaultOptions)
            Dim orgCCAddresses As List(Of String) = Nothing
            ' A parse failure here gives an empty list and the row is still used.
            Try
                orgCCAddresses = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of String))(orgCCAddressesJson,
                    JsonSettings.DefaultOptions)
            Catch ex As Exception
                orgCCAddresses = New List(Of String)
            End Try
            Dim visibleFields As List(Of String) = Nothing
            Try
                visibleFields = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of String))(visibleFieldsJson,
                    JsonSettings.DefaultOptions)
            Catch ex As Exception
                visibleFields = New List(Of String)
            End Try
            Dim fileNames As List(Of String) = Nothing
            ' A parse failure leaves fileNames as Nothing, not an empty list, and the item is
            ' still built.
            Try
                fileNames = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of String))(orgFilenamesJson,
                    JsonSettings.DefaultOptions)
            Catch ex As Exception
            End Try
            Dim attachFileField As String = Nothing
            Try
                ' This catch takes any exception, not only a null cast, and falls back to a fixed
                ' default.
                attachFileField = dr.Item(StringTable.GetString(-54408457))
            Catch ex As Exception
                attachFileField = StringTable.GetString(-54407349)
            End Try
            If orgDefaultFromEmail <> String.Empty Then
                fromEmail = orgDefaultFromEmail
            End If
            ' Besides the row values, each item receives several application settings, which are
            ' read again for every row.
            Dim itm As New ZenneRo.Email.EmailDispatch(itemType, fromEmail, toAddresses, subject, body, orgCCAddresses,
                visibleFields, replyToEmail, replyToName, toName, AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54436218)), attachFileField,
                AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54436127)), AdvantageCommonCode.Settings.getNumericValue(StringTable.GetString(-54436144)), AdvantageCommonCode.Settings.getBooleanValue(StringTable.GetString(-54436159)),
                AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54436579)), AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54436593)), AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54407179)),
                itemNo,
                AdvantageCommonCode.Settings.getNumericValue(StringTable.GetString(-54407218)), fileNames,
                False)
            ' The thread later passes this key ID to the success and failure batch commands.
            itm.setKeyID(dr.Item(StringTable.GetString(-54309517)))
            batchItemList.Add(itm)
        Next
        Return batchItemList
    End Function
    Private Sub sendBatchCreditorMonthlySummaries(itemId As Integer, orgConnID As Integer)
        ' Logs the item ID, then runs a fixed batch command with that ID as its only parameter. It
        ' is called for items sent successfully and for items of the type that is never sent.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54408473) & itemId, 34513, 0, orgConnID)
        Dim params As Generic.List(Of Object) = New List(Of Object) From {
                     itemId
                }
        Globals.Gateway.ExecuteBatch(StringTable.GetString(-54408910), params, orgConnID, False)
    End Sub
    Private Sub sendBatchItemFailed(itemId As Integer, orgConnID As Integer)
        ' Logs the item ID, then runs a separate fixed batch command with the ID as its only
        ' parameter. It is called only when a send returns False or throws.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54408948) & itemId & StringTable.GetString(-54408871), 34516, 0, orgConnID)
        Dim params As Generic.List(Of Object) = New List(Of Object) From {
                     itemId
                }
        Globals.Gateway.ExecuteBatch(StringTable.GetString(-54408888), params, orgConnID, False)
    End Sub
End Module

Partial Friend Module ReminderSettingsHolder
    Partial Friend NotInheritable Class ReminderSettings
        Private saName As String
        Private saEmail As String
        Private communicationCode As String
        Private includeAttachment As Boolean
        Private toEmail As String
        Private fileNames As List(Of String)
        ''' <summary>
        ''' This short form sets no attachment and leaves toEmail and fileNames as Nothing; the long
        ''' form below sets includeAttachment True together with the recipient and file list.
        ''' </summary>
        Friend Sub New(name As String, email As String, communicationCode As String)
            setSAName(name)
            setSAEmail(email)
            setCommunicationCode(communicationCode)
            setIncludeAttachment(False)
        End Sub
        Friend Sub New(name As String, email As String, communicationCode As String, toEmail As String, fileNames As List(Of String))
            setSAName(name)
            setSAEmail(email)
            setCommunicationCode(communicationCode)
            setIncludeAttachment(True)
            setToEmail(toEmail)
            ' The list reference is stored as given, so later changes to the caller's list are
            ' visible through this field.
            setFileNames(fileNames)
        End Sub

        Private Sub setSAName(value As String)
            saName = value
        End Sub

        Private Sub setSAEmail(value As String)
            saEmail = value
        End Sub

        Private Sub setCommunicationCode(value As String)
            communicationCode = value
        End Sub

        Private Sub setIncludeAttachment(value As Boolean)
            includeAttachment = value
        End Sub

        Private Sub setToEmail(value As String)
            toEmail = value
        End Sub

        Private Sub setFileNames(value As List(Of String))
            fileNames = value
        End Sub
    End Class
End Module
