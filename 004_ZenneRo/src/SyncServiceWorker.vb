' Runs an endless synchronization loop. Each pass runs one of two worker methods on a new
' background thread and waits for it, then sleeps for a configured number of minutes plus random
' seconds. processFull and processNext each open one DataAccess connection and read rows with
' ReadTransferObjects. They post the rows as JSON through uploadRecords and then run follow-up
' statements, closing the connection in a Finally. Settings is the state shared between passes:
' processFull writes the key that run tests to pick a path, and both workers store the start time
' that processNext reads back. Most failures are logged through EventLogWriter and swallowed at
' the pass, record or table level.
Imports AdvantageCommonCode
Imports Newtonsoft.Json
Imports System.Threading
Imports System.Text
Imports System.Net
Imports System.Collections.Specialized
Imports System.Data.SqlTypes
Imports ZenneRo.BackgroundServiceManagement

Public NotInheritable Class SyncServiceWorker
    ''' <summary>
    ''' Assigned once in the constructor and applied to the running thread through
    ''' StartupCoordinator.SetThreadContext when RunService starts.
    ''' </summary>
    Dim _indexHolder As IndexHolder

    Friend Sub New(ByVal service As BackgroundService, ByVal holder As IndexHolder)
        _indexHolder = holder
    End Sub

    ''' <summary>
    ''' run never returns normally, so this method ends only through an exception. A
    ''' ThreadAbortException is logged as informational. Any other exception is logged as an error
    ''' with its stack trace. The Finally logs the end in both cases.
    ''' </summary>
    Friend Sub RunService()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Synchronization started", 62530, 19, 0)
        StartupCoordinator.SetThreadContext(_indexHolder)
        Try
            run()
        Catch ex As System.Threading.ThreadAbortException
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Synchronization aborted", 62531, 19, 0)
        Catch cre As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Synchronization failed. " & cre.Message & cre.StackTrace, 62532, 19, 0)
        Finally
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Synchronization process ended.", 62533, 19, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Join blocks this thread until the worker finishes, so two passes never overlap. Sleep then
    ''' spaces the passes out.
    ''' </summary>
    Private Sub run()
        While True
            ' processFull writes this same key, so the path chosen can change from one iteration
            ' to the next.
            If Settings.getBooleanValue(StringTable.GetString(-54328339)) Then
                ' IsBackground means the worker thread does not keep the process alive on its own.
                Dim syncThread As New Thread(AddressOf processNext) With {
                    .Name = StringTable.GetString(-54328383),
                    .IsBackground = True
                }
                syncThread.Start()
                syncThread.Join()
            Else
                Dim syncThread As New Thread(AddressOf processFull) With {
                    .Name = StringTable.GetString(-54328801),
                    .IsBackground = True
                }
                syncThread.Start()
                syncThread.Join()
            End If
            ' The minutes come from settings, and the seconds and milliseconds from
            ' SystemHelpers.NextRandom. For example, a setting of 90 with random values 12 and 500
            ' gives 1 hour, 30 minutes and 12.5 seconds.
            Dim interval As TimeSpan = New TimeSpan(0, 0, Settings.getNumericValue(StringTable.GetString(-54328714)), SystemHelpers.NextRandom(0, 59), SystemHelpers.NextRandom(0, 999))
            ' Minutes above 59 roll into Hours, so the 90-minute example is logged as 1 hour and
            ' 30 minutes. Milliseconds are not shown.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Next progress will start in " & interval.Hours & " hours, " & interval.Minutes & " minutes and " & interval.Seconds & " seconds.", 62534, 19, 0)
            Thread.Sleep(interval)
        End While
    End Sub

    ''' <summary>
    ''' The start time is taken before any work and stored only after the deletes and replay
    ''' succeed. If the connection cannot be opened, the method returns without touching Settings,
    ''' so run takes the same path again on the next pass.
    ''' </summary>
    Private Sub processFull()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Determine full progress", 62535, 0, 0)
        Dim dateCurrentlyStartedProgress As Date = Now
        Dim dal As New DataAccess
        Try
            dal.OpenConnection()
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "full progress failed: " & ex.Message, 62541, 0, 0)
            Exit Sub
        End Try

        Try
            ' Order matters: the deletes run first, then the replay, then the settings writes. If
            ' either of the first two throws, neither setting is written.
            deletePhoneSyncRecords(dal)
            syncPhoneSyncWithPhoneSyncBackups(dal)
            ' Writes the key that run tests to choose between processNext and processFull.
            Settings.setValue(StringTable.GetString(-54328339), StringTable.GetString(-54302385))
            ' Stores the time the pass started, not when it finished, so the next processNext is
            ' measured from this start.
            Settings.setValue(StringTable.GetString(-54328967), dateCurrentlyStartedProgress)
            Settings.saveSettings()
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Determine add progress", 62536, 0, 0)
        Catch e As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54328897) & e.ToString, 62537, 0, 0)
        Finally
            ' Runs on success and on failure, so the connection opened above is always closed.
            dal.CloseConnection()
        End Try
    End Sub

    ''' <summary>
    ''' Five parameterless statements run in a fixed order. If one throws, the rest are skipped and
    ''' processFull's handler logs the error.
    ''' </summary>
    Private Sub deletePhoneSyncRecords(ByRef dal As DataAccess)
        dal.ExecuteNonQueryLogged(StringTable.GetString(-54328955), Nothing)
        dal.ExecuteNonQueryLogged(StringTable.GetString(-54328879), Nothing)
        dal.ExecuteNonQueryLogged(StringTable.GetString(-54329314), Nothing)
        dal.ExecuteNonQueryLogged(StringTable.GetString(-54329271), Nothing)
        dal.ExecuteNonQueryLogged(StringTable.GetString(-54329208), Nothing)
    End Sub

    ''' <summary>
    ''' Opens a connection, logs the stored last-sync time, runs synchronizeChanges, and then stores
    ''' this pass's start time.
    ''' </summary>
    Private Sub processNext()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54329147), 62538, 0, 0)
        Dim dal As New DataAccess
        Dim dateCurrentlyStartedProgress As Date
        Try
            dal.OpenConnection()
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "full progress failed: " & ex.Message, 62541, 0, 0)
            Exit Sub
        End Try
        ' The start time is captured only after the connection opens, so a failed open leaves the
        ' stored time unchanged.
        dateCurrentlyStartedProgress = Now
        ' Any exception while reading or formatting the stored time is ignored, so a bad value
        ' there never stops the sync below.
        Try
            Dim lastSync As Date = Settings.getDateValue(StringTable.GetString(-54328967))
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54321397) & lastSync.ToString(StringTable.GetString(-54302570)), 62539, 0, 0)
            Dim minutesSinceLastSync As Integer = CInt(DateDiff(DateInterval.Minute, lastSync, dateCurrentlyStartedProgress))
        Catch ex As Exception
        End Try
        Try
            synchronizeChanges(dal)
            ' The stored time advances only when synchronizeChanges returns without throwing.
            ' synchronizeTable and uploadRecords catch most of their own errors, so the time can
            ' still advance after a failed table or upload.
            Settings.setValue(StringTable.GetString(-54328967), dateCurrentlyStartedProgress)
            Settings.saveSettings()
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54328897) & ex.ToString, 62540, 0, 0)
        Finally
            dal.CloseConnection()
        End Try
    End Sub

    ''' <summary>
    ''' The backup replay runs first, then deletions. The first four tables repeat those in
    ''' syncPhoneSyncWithPhoneSyncBackups, with the same column lists but a different operation
    ''' string. The last four tables share one operation and one column list.
    ''' </summary>
    Private Sub synchronizeChanges(ByRef dal As DataAccess)
        syncPhoneSyncWithPhoneSyncBackups(dal)
        synchronizeDeletedCompanies(dal)
        synchronizeTable(dal, StringTable.GetString(-54321335), StringTable.GetString(-54321340), StringTable.GetString(-54321229))
        synchronizeTable(dal, StringTable.GetString(-54321172), StringTable.GetString(-54321340), StringTable.GetString(-54321195))
        synchronizeTable(dal, StringTable.GetString(-54321624), StringTable.GetString(-54321340), StringTable.GetString(-54321639))
        synchronizeTable(dal, StringTable.GetString(-54321590), StringTable.GetString(-54321340), StringTable.GetString(-54321483))
        synchronizeTable(dal, StringTable.GetString(-54321526), StringTable.GetString(-54321423), StringTable.GetString(-54321428))
        synchronizeTable(dal, StringTable.GetString(-54321447), StringTable.GetString(-54321423), StringTable.GetString(-54321428))
        synchronizeTable(dal, StringTable.GetString(-54321466), StringTable.GetString(-54321423), StringTable.GetString(-54321428))
        synchronizeTable(dal, StringTable.GetString(-54321873), StringTable.GetString(-54321423), StringTable.GetString(-54321428))
    End Sub

    ''' <summary>
    ''' Companies are handled before the four tables, and every table here uses the same operation
    ''' string.
    ''' </summary>
    Private Sub syncPhoneSyncWithPhoneSyncBackups(ByRef dal As DataAccess)
        synchronizeCompanies(dal)
        synchronizeTable(dal, StringTable.GetString(-54321335), StringTable.GetString(-54321906), StringTable.GetString(-54321229))
        synchronizeTable(dal, StringTable.GetString(-54321172), StringTable.GetString(-54321906), StringTable.GetString(-54321195))
        synchronizeTable(dal, StringTable.GetString(-54321624), StringTable.GetString(-54321906), StringTable.GetString(-54321639))
        synchronizeTable(dal, StringTable.GetString(-54321590), StringTable.GetString(-54321906), StringTable.GetString(-54321483))
    End Sub

    ''' <summary>
    ''' Each record is treated as new when CreatedAt equals SqlDateTime.MinValue and as changed
    ''' otherwise. Its company rows are loaded with getCompanies. Valid rows are posted, and then an
    ''' insert or update statement records the company id and edit date. The loop variable is typed
    ''' TransferRecord, so each element must convert to that type.
    ''' </summary>
    Private Sub synchronizeCompanies(ByRef dal As DataAccess)
        Dim records As List(Of TransferObject) = dal.ReadTransferObjects(StringTable.GetString(-54321795), StringTable.GetString(-54321827), Nothing)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54305726) & records.Count & StringTable.GetString(-54321925), 62548, 0, 0)
        Dim newCompanies As List(Of TransferObject)
        Dim changedCompanies As List(Of TransferObject)
        Dim insertParameters As List(Of KeyValuePair(Of String, Object))
        Dim updateParameters As List(Of KeyValuePair(Of String, Object))
        For Each record As TransferRecord In records
            ' An exception in the new-record path is caught per record. Failures in the changed
            ' path are caught only around the upload.
            If record.CreatedAt = SqlDateTime.MinValue Then
                Try
                    newCompanies = getCompanies(dal, record.RecordId.ToString)
                    For Each newCompany As ActCompanyTO In newCompanies
                        ' A company with an empty id, name, email, password or membership number
                        ' is logged as a warning and is neither posted nor recorded.
                        If String.IsNullOrEmpty(newCompany.COMPANYID.ToString) Or String.IsNullOrEmpty(newCompany.NAME) Or String.IsNullOrEmpty(newCompany.CompanyEmail) Or String.IsNullOrEmpty(newCompany.PASSWORD) Or String.IsNullOrEmpty(newCompany.MEMBERSHIP_NO) Then
                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54321973) & newCompany.COMPANYID.ToString & StringTable.GetString(-54322387), 62555, 0, 0)
                        Else
                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54322309) & record.RecordId.ToString & StringTable.GetString(-54322341) & newCompany.EDITDATE & StringTable.GetString(-54322245), 62550, 0, 0)
                            uploadRecords(StringTable.GetString(-54322257), StringTable.GetString(-54321906), newCompanies)
                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54322273) & record.RecordId.ToString & StringTable.GetString(-54322193) & newCompany.EDITDATE.ToString & StringTable.GetString(-54298159), 62546, 0, 0)
                            insertParameters = New List(Of KeyValuePair(Of String, Object)) From {
                                New KeyValuePair(Of String, Object)(StringTable.GetString(-54322202), newCompany.COMPANYID.ToString),
                                New KeyValuePair(Of String, Object)(StringTable.GetString(-54322218), newCompany.EDITDATE)
                            }
                            ' Runs only after uploadRecords returns, which happens even when the
                            ' post failed, because uploadRecords logs its failures instead of
                            ' rethrowing.
                            dal.ExecuteNonQueryLogged(StringTable.GetString(-54322233), insertParameters)
                        End If
                    Next
                Catch ex As Exception
                    ' Logs the failure and moves on to the next record.
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54322602) & record.RecordId.ToString & StringTable.GetString(-54322524) & ex.ToString, 62544, 0, 0)
                End Try
            Else
                ' This getCompanies call sits outside any Try. An exception here leaves
                ' synchronizeCompanies and skips the remaining records.
                changedCompanies = getCompanies(dal, record.RecordId.ToString)
                For Each company As ActCompanyTO In changedCompanies
                    If String.IsNullOrEmpty(company.COMPANYID.ToString) Or String.IsNullOrEmpty(company.NAME) Or String.IsNullOrEmpty(company.CompanyEmail) Or String.IsNullOrEmpty(company.PASSWORD) Or String.IsNullOrEmpty(company.MEMBERSHIP_NO) Then
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54321973) & company.COMPANYID.ToString & StringTable.GetString(-54322387), 62555, 0, 0)
                    ElseIf company.EDITDATE <> record.CreatedAt Or record.StatusCode = 1 Then
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54322435) & record.RecordId.ToString & StringTable.GetString(-54322341) & company.EDITDATE & StringTable.GetString(-54322467) & record.CreatedAt & StringTable.GetString(-54298159), 62549, 0, 0)
                        Try
                            uploadRecords(StringTable.GetString(-54322257), StringTable.GetString(-54321340), changedCompanies)
                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54322482) & record.RecordId.ToString & StringTable.GetString(-54322193) & company.EDITDATE.ToString & StringTable.GetString(-54298159), 62547, 0, 0)
                            updateParameters = New List(Of KeyValuePair(Of String, Object)) From {
                                New KeyValuePair(Of String, Object)(StringTable.GetString(-54322218), company.EDITDATE),
                                New KeyValuePair(Of String, Object)(StringTable.GetString(-54322202), company.COMPANYID.ToString)
                            }
                            ' The update uses the same two parameter names as the insert, listed
                            ' in the opposite order.
                            dal.ExecuteNonQueryLogged(StringTable.GetString(-54322913), updateParameters)
                        Catch ex As Exception
                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54322602) & record.RecordId.ToString & StringTable.GetString(-54322761) & ex.ToString, 62545, 0, 0)
                        End Try
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds one ActCompanyTO per deleted record, holding only COMPANYID. Uploads and cleanup run
    ''' only when the boolean setting is on and at least one record was read. Otherwise only the log
    ''' entries are written.
    ''' </summary>
    Private Sub synchronizeDeletedCompanies(ByRef dal As DataAccess)
        Dim deletedCompanies As List(Of TransferObject)
        Dim records As List(Of TransferObject) = dal.ReadTransferObjects(StringTable.GetString(-54322806), StringTable.GetString(-54322702), Nothing)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54305726) & records.Count & StringTable.GetString(-54323412), 62552, 0, 0)
        deletedCompanies = New List(Of TransferObject)
        For Each record As TransferRecord In records
            Dim company As New ActCompanyTO
            company.COMPANYID = record.RecordId
            deletedCompanies.Add(company)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54323452) & record.RecordId.ToString, 62553, 0, 0)
        Next
        If Settings.getBooleanValue(StringTable.GetString(-54323366)) AndAlso deletedCompanies.Count > 0 Then
            For Each deletedCompany As ActCompanyTO In deletedCompanies
                ' A one-element batch makes each deletion a separate request with its own retry
                ' cycle.
                Dim batch As New List(Of TransferObject) From {deletedCompany}
                uploadRecords(StringTable.GetString(-54322257), StringTable.GetString(-54321423), batch)
            Next
            ' Six cleanup commands run only after every deletion has been passed to uploadRecords.
            ' Post failures that uploadRecords catches do not stop them.
            dal.ExecuteCommand(StringTable.GetString(-54323386), False, Nothing)
            dal.ExecuteCommand(StringTable.GetString(-54323606), False, Nothing)
            dal.ExecuteCommand(StringTable.GetString(-54323952), False, Nothing)
            dal.ExecuteCommand(StringTable.GetString(-54323718), False, Nothing)
            dal.ExecuteCommand(StringTable.GetString(-54324021), False, Nothing)
            dal.ExecuteCommand(StringTable.GetString(-54324292), False, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Loads the company rows for one id and copies phone fields from a second query onto each row.
    ''' The configured database name is concatenated into both query texts, while the id travels as
    ''' a parameter.
    ''' </summary>
    Private Function getCompanies(ByRef dal As DataAccess, ByVal companyId As String) As List(Of TransferObject)
        Dim phoneNumbers As List(Of TransferObject)
        Dim databaseName As String = Settings.getValue(StringTable.GetString(-54324701))
        Dim query As String = StringTable.GetString(-54324723) & databaseName & StringTable.GetString(-54324860) & databaseName & StringTable.GetString(-54324770)
        Dim parameters As New List(Of KeyValuePair(Of String, Object)) From {
            New KeyValuePair(Of String, Object)(StringTable.GetString(-54325244), companyId)
        }
        Dim companies As List(Of TransferObject) = dal.ReadTransferObjects(StringTable.GetString(-54325132), query, parameters)
        For Each company As ActCompanyTO In companies
            query = StringTable.GetString(-54325145) & databaseName & StringTable.GetString(-54325101)
            ' Reuses the parameters list from the company query, so the phone lookup is keyed by
            ' the same companyId.
            phoneNumbers = dal.ReadTransferObjects(StringTable.GetString(-54268114), query, parameters)
            ' Phone fields are copied only when exactly one row comes back. Zero rows, or two or
            ' more, leave them as they were.
            If phoneNumbers.Count = 1 Then
                company.NUMBERVALUE = CType(phoneNumbers(0), ActPhoneNumberTO).NUMBERVALUE
                company.NUMBERDISPLAY = CType(phoneNumbers(0), ActPhoneNumberTO).NUMBERDISPLAY
                company.SUFFIX = CType(phoneNumbers(0), ActPhoneNumberTO).SUFFIX
                company.COUNTRYCODE = CType(phoneNumbers(0), ActPhoneNumberTO).COUNTRYCODE
            End If
        Next
        Return companies
    End Function

    ''' <summary>
    ''' Reads the given columns from tableName with a where clause chosen by operation. It uploads
    ''' the rows in batches of 1000 and then runs a follow-up statement chosen by the same
    ''' operation. The read sits outside the Try, so a read failure reaches the caller, while upload
    ''' and follow-up failures are only logged as warnings.
    ''' </summary>
    Private Sub synchronizeTable(ByRef dal As DataAccess, ByVal tableName As String, ByVal operation As String, ByVal columns As String)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54300560) & operation & StringTable.GetString(-54268129) & tableName, 62551, 0, 0)
        Dim index As Integer
        Dim whereClause As String = String.Empty
        Dim records As List(Of TransferObject)
        Dim itemIndex As Integer
        ' The third case reads every row. An operation matching none of the cases also reads every
        ' row, and later runs no follow-up statement.
        Select Case operation
            Case StringTable.GetString(-54321906)
                whereClause = StringTable.GetString(-54268159)
            Case StringTable.GetString(-54321340)
                whereClause = StringTable.GetString(-54268085)
            Case StringTable.GetString(-54321423)
                whereClause = String.Empty
        End Select
        records = dal.ReadTransferObjects(tableName, StringTable.GetString(-54267990) & columns & StringTable.GetString(-54268008) & tableName & whereClause, Nothing)
        ' With zero rows there is no upload and no follow-up statement.
        If records.Count <> 0 Then
            Try
                ' Example with 2,500 rows: index takes 0, 1000 and 2000, and the inner loop fills
                ' items 0–999, 1000–1999 and 2000–2499. Math.Min keeps the last batch within the
                ' list.
                For index = 0 To records.Count - 1 Step 1000
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54268009) & tableName & StringTable.GetString(-54268026) & index, 62554, 0, 0)
                    Dim batch As New List(Of TransferObject)
                    For itemIndex = index To Math.Min(index + 1000 - 1, records.Count - 1)
                        batch.Add(records(itemIndex))
                    Next
                    uploadRecords(tableName, operation, batch)
                Next
                ' Runs once, after all batches. uploadRecords does not rethrow post failures, so
                ' this statement runs even if a batch was not accepted.
                Select Case operation
                    Case StringTable.GetString(-54321906)
                        dal.ExecuteNonQueryLogged(StringTable.GetString(-54267944) & tableName & StringTable.GetString(-54267946), Nothing)
                    Case StringTable.GetString(-54321340)
                        dal.ExecuteNonQueryLogged(StringTable.GetString(-54267944) & tableName & StringTable.GetString(-54268410), Nothing)
                    Case StringTable.GetString(-54321423)
                        dal.ExecuteNonQueryLogged(StringTable.GetString(-54268351) & tableName, Nothing)
                End Select
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54268238) & tableName & StringTable.GetString(-54268285) & ex.ToString, 62542, 0, 0)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Serializes the whole list once and posts four form fields with UTF-8 encoding. Only a
    ''' WebException is retried, one second apart, for up to 10 attempts. A reply other than the
    ''' expected string throws a RecoverableException, which is not retried. Failures inside the Try
    ''' are logged and not rethrown, so callers carry on as if the upload succeeded.
    ''' </summary>
    Private Sub uploadRecords(ByVal tableName As String, ByVal operation As String, ByVal records As List(Of TransferObject))
        Dim values As NameValueCollection
        Dim attempts As Short
        Dim response As String
        Dim json As String = JsonConvert.SerializeObject(records, JsonSettings.DefaultOptions)
        ' tableName is ByVal, so stripping this substring changes only the posted field, not the
        ' caller's value.
        tableName = tableName.Replace(StringTable.GetString(-54268199), String.Empty)
        Try
            Using client As New WebClient()
                client.Encoding = Encoding.UTF8
                values = New NameValueCollection
                values.Add(StringTable.GetString(-54268202), StringTable.GetString(-54268222))
                values.Add(StringTable.GetString(-54268626), tableName)
                values.Add(StringTable.GetString(-54268646), operation)
                values.Add(StringTable.GetString(-54268659), json)
                attempts = 0
                While True
                    Try
                        ' values is built once before the loop, so every retry sends the same form
                        ' fields.
                        Dim responseBytes As Byte() = client.UploadValues(StringTable.GetString(-54268666), StringTable.GetString(-54268605), values)
                        response = Encoding.UTF8.GetString(responseBytes)
                        ' The reply must match exactly. Anything else is thrown as a
                        ' RecoverableException, which skips the WebException handler and ends the
                        ' loop through the outer Catch.
                        If response <> StringTable.GetString(-54309504) Then
                            Throw New RecoverableException(StringTable.GetString(-54268484) & response)
                        End If
                        Exit While
                    Catch webEx As WebException
                        attempts += 1S
                        ' Example: with every attempt failing, attempts reaches 10 after 10 tries
                        ' and 9 one-second pauses. The rethrow then reaches the outer handler.
                        If attempts = 10 Then
                            Throw
                        End If
                        Thread.Sleep(1000)
                    End Try
                End While
            End Using
        Catch ex As Exception
            Dim message As String = ex.ToString
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54268497) & message, 62543, 0, 0)
        End Try
    End Sub

End Class
