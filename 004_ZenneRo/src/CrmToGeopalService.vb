' Polls a CRM database for jobs waiting to be scheduled and books each one on an external
' scheduling platform, writing progress and failures back to the CRM. runService applies the
' session state to the thread and calls the main routine. The main routine loads settings into the
' module fields, opens the shared DatabaseConnection and builds the shared CRM-to-platform
' employee map once. It then loops forever: check the licence, reconnect if needed, read job rows,
' then for each row set the CRM status fields, build a JobScheduler and call namedBook. employeeId
' and privateKey must be loaded before the map is built or any job is booked, because every
' platform client here is given them.
Imports System.Data.SqlClient
Imports AdvantageCommonCode
Imports Newtonsoft

Module CrmToGeopal
    ''' <summary>
    ''' Format applied to Now in the log line written at the start of each polling pass.
    ''' </summary>
    Private logDateFormat As String = StringTable.GetString(-54332550)
    ''' <summary>
    ''' Module-level settings filled at the start of the main routine; the JobScheduler code also
    ''' reads employeeId and privateKey when it creates its platform client.
    ''' </summary>
    Private employeeId As String = 0
    Private privateKey As String = String.Empty
    ''' <summary>
    ''' Derived from frequencySeconds as frequencySeconds * 1000, so 60 seconds gives 60000; the
    ''' product is computed in Integer arithmetic, so the setting must stay at or below 2147483
    ''' seconds.
    ''' </summary>
    Private frequencyMillis As Long = 0
    Private frequencySeconds As Integer = 0
    Private daysAhead As Integer = 0
    Private stagingTableName As String = String.Empty

    <Serializable>
    <Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)> Friend Class CrmToGeopalService
        Private bs As BackgroundServiceManagement.BackgroundService = Nothing
        Private sessionState As IndexHolder
        ''' <summary>
        ''' Shared so the nested JobScheduler can read it; keys are CRM user ids and values are
        ''' platform employee ids, and it is rebuilt once each time the main routine starts, before
        ''' the polling loop.
        ''' </summary>
        Private Shared employeeMatchingDict As Dictionary(Of Integer, Integer)

        ''' <summary>
        ''' Only stores its arguments; no settings, database or platform work happens until
        ''' runService is called.
        ''' </summary>
        Sub New(_bs As BackgroundServiceManagement.BackgroundService, _sessionState As IndexHolder)
            bs = _bs
            sessionState = _sessionState
        End Sub

        ''' <summary>
        ''' Entry point for the service thread; it returns only when the main routine returns or
        ''' throws, and the closing verbose log is written on every one of those paths.
        ''' </summary>
        Friend Sub runService()
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54335848), 28000, 28, 0)
            ' Runs before the main routine so the session state is applied to this thread ahead of
            ' any settings or database call.
            StartupCoordinator.SetThreadContext(sessionState)

            Try
                crmToGeopalServiceMainRoutine()
            Catch ex As Threading.ThreadAbortException
                ' Thread aborts raised by the reader-failure paths in lookupJobsToBeScheduled and
                ' getEmployeeMatchingDict end up here and are logged as a normal stop, not as an
                ' error.
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54335760), 28001, 28, 0)
            Catch ex As Exception
                ' Any other escaping exception, such as one from the employee map built before the
                ' loop, stops the service after logging its message and stack trace.
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54335793) + ex.Message + ex.StackTrace, 28002, 28, 0)
            End Try

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54336135), 28003, 28, 0)
        End Sub

        ''' <summary>
        ''' Runs setup once and then polls forever; the only normal return is the early exit when
        ''' the first connection attempt fails.
        ''' </summary>
        Private Sub crmToGeopalServiceMainRoutine()
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54336163), 28016, 28, 0)
            ' Settings are read on every start, so changes take effect only after the service is
            ' restarted.
            employeeId = Settings.getValue(StringTable.GetString(-54336185))
            privateKey = Settings.getValue(StringTable.GetString(-54336091))
            frequencySeconds = Settings.getNumericValue(StringTable.GetString(-54336106))
            daysAhead = Settings.getNumericValue(StringTable.GetString(-54336015))
            stagingTableName = Settings.getValue(StringTable.GetString(-54389016))
            ' Example: a setting of 30 seconds gives a 30000 ms sleep after every pass and after
            ' every failed reconnect.
            frequencyMillis = frequencySeconds * 1000

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54336026), 28013, 28, 0)
            Try
                ' A failure here ends the routine with no retry, unlike the polling loop, which
                ' retries through verifyCrmConnection.
                DatabaseConnection.OpenConnection()
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54336050) + ex.Message, 28006, 28, 0)
                Exit Sub
            End Try

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54336398), 28014, 28, 0)
            ' Built once, outside any Try, so a RecoverableException for a duplicate CRM name or a
            ' platform failure here goes to runService and stops the service.
            employeeMatchingDict = getEmployeeMatchingDict()

            ' There is no exit condition; the loop ends only when an exception escapes both
            ' handlers, such as a thread abort.
            Do
                ' Any exception in the licence block, including the FatalException thrown below,
                ' is caught by the handler after it and only logged as a warning, so the pass goes
                ' on to the job lookup.
                Try
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54336434), 28034, 28, 0)
                    Dim op As New Licencing.Operation(Act.Shared.Collections.CommonEnums.enumClassesToSupportLicencing.ServicesHub, StringTable.GetString(-54336363))

                    If Not LicenceLookup.IsModuleLicensed(op) Then
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54336272), 28035, 28, 0)
                        ' The module test is run again after checkLicence, so the warning and
                        ' FatalException follow only when both tests are negative.
                        Licencing.Licence.checkLicence(Nothing, StringTable.GetString(-54272079))

                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54336314), 28036, 28, 0)
                        If Not LicenceLookup.IsModuleLicensed(op) Then
                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54336765), 28037, 28, 0)
                            Throw New FatalException(StringTable.GetString(-54336765))
                        End If
                    End If

                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54336669), 28038, 28, 0)

                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54336689) + ex.ToString, 0, 0, 0)
                End Try

                Try
                    ' When reconnecting fails, the pass sleeps and Continue Do starts the next
                    ' pass from the licence check, with no job lookup.
                    If Not verifyCrmConnection() Then
                        Threading.Thread.Sleep(frequencyMillis)
                        Continue Do
                    End If

                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54336609) + Now.ToString(logDateFormat), 28018, 28, 0)

                    'lookup jobs that need to be scheduled
                    Dim crmJobsToBeProcessed As List(Of CrmJobRecord) = lookupJobsToBeScheduled()

                    ' An empty lookup is only logged; the For loop below then runs zero times and
                    ' the pass goes straight to the sleep.
                    If crmJobsToBeProcessed.Count = 0 Then
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54336535), 28024, 28, 0)
                    End If

                    For i As Integer = 0 To crmJobsToBeProcessed.Count - 1
                        Dim currentJobToBeScheduled As CrmJobRecord = crmJobsToBeProcessed(i)

                        ' Lists the lower-cased column names of this job row, joined with the
                        ' separator that is also used to join looked-up list values.
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54336563) + String.Join(StringTable.GetString(-54322193), currentJobToBeScheduled.dict.Keys.ToArray), 28025, 28, 0)
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54336967) & currentJobToBeScheduled.dict(StringTable.GetString(-54334935)), 28019, 28, 0)

                        Try
                            ' Both CRM fields are written before the JobScheduler is built, so
                            ' they change even when construction or booking throws; the job id key
                            ' is the same one the JobScheduler reads as CrmJobId.
                            updateGeopalStatusFieldInCRM(currentJobToBeScheduled.dict(StringTable.GetString(-54334946)), StringTable.GetString(-54336985))
                            updateGeopalSchedulingFieldInCRM(currentJobToBeScheduled.dict(StringTable.GetString(-54334946)), StringTable.GetString(-54337013))

                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54337021), 28020, 28, 0)
                            ' The constructor validates the template and the users and throws
                            ' ApplicationException or RecoverableException, so a job that fails
                            ' there is never posted.
                            Dim crmGig As New JobScheduler(currentJobToBeScheduled)

                            'attempt to book the job in geophal
                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54336934), 28029, 28, 0)
                            ' On success namedBook writes the platform's answer into the CRM
                            ' status field, replacing the value written above.
                            crmGig.namedBook()

                        Catch ex As RecoverableException
                            'do nothing. The method that caused this exception should already have set the CRM status field to show why it was thrown
                        Catch ex As Exception
                            ' The exception is logged twice, first as type and message and then in
                            ' full, before the message is written to the CRM status field and a
                            ' notification is created.
                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54336954) + ex.GetType.ToString + StringTable.GetString(-54265416) + ex.Message + StringTable.GetString(-54301312), 28009, 28, 0)
                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54336954) + ex.ToString + StringTable.GetString(-54301312), 28039, 28, 0)
                            ' If this write or scheduleFailNotification throws, the outer handler
                            ' takes over and any remaining jobs in this pass wait for the next
                            ' pass.
                            updateGeopalStatusFieldInCRM(currentJobToBeScheduled.dict(StringTable.GetString(-54334946)), ex.Message)
                            scheduleFailNotification(currentJobToBeScheduled, ex.Message)
                        End Try
                    Next
                Catch ex As Exception
                    ' The message includes the retry period in seconds, since the pass always
                    ' continues to the sleep below.
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error,
                                                StringTable.GetString(-54336873) + ex.Message + StringTable.GetString(-54265416) + ex.StackTrace + StringTable.GetString(-54336806) +
                                                CStr(frequencySeconds) + StringTable.GetString(-54336831), 28010, 28, 0)
                End Try

                ' Reached after every pass, successful or not, so a pass with an error waits the
                ' full period before retrying.
                Threading.Thread.Sleep(frequencyMillis)

            Loop
        End Sub

        ''' <summary>
        ''' Returns True when the shared connection is already open or reopens; on failure it logs,
        ''' including the retry period, and returns False so the caller skips the pass.
        ''' </summary>
        Private Function verifyCrmConnection() As Boolean
            If DatabaseConnection.Connection.State <> ConnectionState.Open Then
                Try
                    DatabaseConnection.OpenConnection()
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54337231) + ex.Message + StringTable.GetString(-54336806) +
                                                CStr(frequencySeconds) + StringTable.GetString(-54336831), 28007, 28, 0)
                    Return False
                End Try
            End If

            Return True
        End Function


        ''' <summary>
        ''' Works in two phases: first every row is read into a CrmJobRecord and the reader is
        ''' closed, then GUID-like values are replaced by looked-up values. The order matters
        ''' because SqlClient does not run further commands on a connection while one of its readers
        ''' is open unless multiple active result sets are enabled.
        ''' </summary>
        Private Function lookupJobsToBeScheduled() As List(Of CrmJobRecord)
            Dim jobsToBeProcessed As New List(Of CrmJobRecord)
            Dim reader As SqlDataReader = Nothing

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54337166), 28012, 28, 0)
            Dim sqlSelect As String = StringTable.GetString(-54337201)

            Dim command = New SqlCommand(sqlSelect, DatabaseConnection.Connection)

            Try
                reader = command.ExecuteReader()
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54337074) + ex.Message + StringTable.GetString(-54301312), 28008, 28, 0)
                ' Aborting leaves reader as Nothing and raises ThreadAbortException; the polling
                ' loop's Catch does not stop it, since the runtime raises it again at the end of
                ' each handler, so it reaches runService.
                Threading.Thread.CurrentThread.Abort()
            End Try

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54337413), 28021, 28, 0)

            Try
                While reader.Read()
                    Dim crmJob As New CrmJobRecord

                    For i As Integer = 0 To reader.FieldCount - 1
                        ' Column names are lower-cased, so every later key lookup must use
                        ' lower-case names; two columns whose names differ only by case make Add
                        ' throw ArgumentException.
                        Dim name = reader.GetName(i).ToLower
                        Dim value = reader(i)

                        ' DBNull becomes Nothing and every other value becomes its String form, so
                        ' dates and numbers are converted back later with CDate and CInt in the
                        ' JobScheduler.
                        If TypeOf value Is System.DBNull Then value = Nothing Else value = CStr(value)

                        crmJob.dict.Add(name, value)
                    Next

                    'write all the fields to the event log
                    Dim sb As New Text.StringBuilder
                    For Each k In crmJob.dict.Keys
                        ' Each key and value pair is wrapped in fixed text and logged at
                        ' Information level for every row.
                        sb.Append(StringTable.GetString(-54265766) + k + StringTable.GetString(-54335633) & crmJob.dict(k) & StringTable.GetString(-54335655))
                    Next

                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54337433) + sb.ToString, 28046, 0, 0)

                    ' The record is added after logging, so every row the query returns becomes
                    ' one job.
                    jobsToBeProcessed.Add(crmJob)
                End While
            Finally
                reader.Close()
            End Try

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54337463), 28022, 28, 0)

            'lookup any crm based fields
            For i As Integer = 0 To jobsToBeProcessed.Count - 1
                ' Second phase: each value that matches the GUID pattern is replaced in place by a
                ' value read with a query built from its column name.
                Dim crmJob = jobsToBeProcessed(i)

                For Each k As String In New List(Of String)(crmJob.dict.Keys) 'use a copy of the keys otherwise we get an error when we modify the value
                    Dim v As String = crmJob.dict(k)

                    Dim isGuid As New System.Text.RegularExpressions.Regex(StringTable.GetString(-54337360))

                    ' In Visual Basic, comparing a String with Nothing treats Nothing as an empty
                    ' string, so both null and empty values are skipped here.
                    If v <> Nothing AndAlso isGuid.IsMatch(v) Then
                        ' The value under this key is left as read and only logged; the
                        ' JobScheduler later reads the same key as the CRM user id with CInt.
                        If k = StringTable.GetString(-54334864) Then
                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54337388), 28032, 28, 0)
                        Else
                            'this value needs looking up
                            Dim parsedGuid As System.Guid
                            Dim newValue As Object = Nothing

                            ' Only a value Guid.TryParse accepts is looked up; ExecuteScalar gives
                            ' the first column of the first row, Nothing when there is no row, and
                            ' DBNull when that column is null.
                            If System.Guid.TryParse(v, parsedGuid) Then
                                sqlSelect = StringTable.GetString(-54337289) + k + StringTable.GetString(-54329589) + v + StringTable.GetString(-54329483)
                                command = New SqlCommand(sqlSelect, DatabaseConnection.Connection)

                                newValue = command.ExecuteScalar
                            End If

                            ' Makes a null column and a missing row both count as not found, so
                            ' either case moves on to the list handling below.
                            If TypeOf newValue Is System.DBNull Then
                                newValue = Nothing
                            End If

                            ' A single found value replaces the string; otherwise the value may be
                            ' a delimited list of GUIDs, handled below.
                            If Not newValue Is Nothing Then
                                crmJob.dict(k) = newValue
                            Else
                                'if we find a comma delimited list of guids then we should be able to translate that to a csv of checkbox texts
                                If v.Length > 2 AndAlso v.StartsWith(StringTable.GetString(-54370969)) AndAlso v.EndsWith(StringTable.GetString(-54370969)) Then
                                    Dim guidList As New List(Of String)(v.Trim.Substring(1, v.Length - 2).Split(","c))

                                    If guidList.Count > 0 Then
                                        Dim newValueArr As New List(Of String)
                                        ' All or nothing: a list item that is not a GUID, or whose
                                        ' lookup gives DBNull, stops the loop and keeps the
                                        ' original string.
                                        Dim allcheckBoxDataOrNone As Boolean = True

                                        For Each guid As String In guidList
                                            If Not System.Guid.TryParse(guid, parsedGuid) Then
                                                allcheckBoxDataOrNone = False
                                                Exit For
                                            End If

                                            sqlSelect = StringTable.GetString(-54337289) + k + StringTable.GetString(-54329589) + guid + StringTable.GetString(-54329483)
                                            command = New SqlCommand(sqlSelect, DatabaseConnection.Connection)
                                            newValue = command.ExecuteScalar

                                            If TypeOf newValue Is System.DBNull Then
                                                allcheckBoxDataOrNone = False
                                                Exit For
                                            End If

                                            newValueArr.Add(newValue)
                                        Next

                                        If allcheckBoxDataOrNone Then
                                            ' The looked-up texts are joined with the same
                                            ' separator used to log key lists and then replace the
                                            ' original value.
                                            Dim newValueStr As String = String.Join(StringTable.GetString(-54322193), newValueArr)
                                            crmJob.dict(k) = newValueStr
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next

            Next

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54329492), 28024, 28, 0)

            ' Values in the returned records are Strings, looked-up objects or Nothing, and keys
            ' are lower-cased column names.
            Return jobsToBeProcessed
        End Function

        ''' <summary>
        ''' Runs three commands in order on the shared connection: the first returns an id, which
        ''' the second is given; the third is given the scalar the second returns. Any failure
        ''' throws to the caller, and nothing is undone, so a later failure leaves earlier rows
        ''' written.
        ''' </summary>
        Private Sub scheduleFailNotification(theCrmJob As CrmJobRecord, failMessage As String)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54329517), 28030, 28, 0)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54336563) + String.Join(StringTable.GetString(-54322193), theCrmJob.dict.Keys.ToArray), 28031, 28, 0)

            Dim sqlSelect As String = StringTable.GetString(-54329420)
            ' The same fragment is appended to the first and second statements; each is run with
            ' ExecuteScalar and its result must be neither DBNull nor zero.
            sqlSelect += StringTable.GetString(-54330052)
            Dim sqlc As New SqlCommand(sqlSelect, DatabaseConnection.Connection)

            ' Parameters mix values from the job record, which can be Nothing, fixed string-table
            ' texts, the constant 1 and the current time.
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54330101), theCrmJob.dict(StringTable.GetString(-54329999)))
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54330012), theCrmJob.dict(StringTable.GetString(-54330034)))
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54329940), StringTable.GetString(-54329953))
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54329976), StringTable.GetString(-54329859))
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54329866), StringTable.GetString(-54364765))
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54329893), StringTable.GetString(-54329906))
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54330309), Now)
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54330322), failMessage)
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54330351), 1)
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54330361), Now)
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54330257), 1)
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54330283), Now)
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54330179), Now)
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54330205), Now)
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54330232), theCrmJob.dict(StringTable.GetString(-54330116)))
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54330143), StringTable.GetString(-54393752))
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54330168), StringTable.GetString(-54330564))

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54330608), 28032, 28, 0)
            ' Runs after every parameter has been added, so parameters whose value is Nothing,
            ' such as empty CRM columns, are covered.
            DatabaseHelpers.ReplaceNullParameters(sqlc)

            Dim notificationId As Object

            ' The bare Throw rethrows the original exception with its stack trace unchanged.
            Try
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54330525) + sqlc.CommandText, 28033, 28, 0)
                notificationId = sqlc.ExecuteScalar
            Catch
                Throw
            End Try

            ' When the query returns no row, ExecuteScalar gives Nothing, which is not DBNull but
            ' makes CInt give 0, so that case also throws with the SQL text.
            If TypeOf notificationId Is System.DBNull OrElse CInt(notificationId) = 0 Then
                Throw New ApplicationException(StringTable.GetString(-54330557) + sqlc.CommandText)
            Else
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54330465), 28031, 28, 0)
            End If

            sqlSelect = StringTable.GetString(-54330379)
            sqlSelect += StringTable.GetString(-54330052)
            ' The second command links the job record's values to the id returned by the first
            ' command.
            sqlc = New SqlCommand(sqlSelect, DatabaseConnection.Connection)
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54330630), theCrmJob.dict(StringTable.GetString(-54330654)))
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54330679), notificationId)
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54331096), 1)
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54331106), Now)
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54331130), 1)
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54331028), Now)
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54331052), Now)
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54330950), theCrmJob.dict(StringTable.GetString(-54330972)))
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54331000), theCrmJob.dict(StringTable.GetString(-54335116)))
            DatabaseHelpers.ReplaceNullParameters(sqlc)

            Try
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54330525) + sqlc.CommandText, 28033, 28, 0)
                ' This result replaces notificationId, so the check below and the third command
                ' use the second command's scalar, not the first.
                notificationId = sqlc.ExecuteScalar
            Catch
                Throw
            End Try

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54330891), 28034, 28, 0)
            If TypeOf notificationId Is System.DBNull OrElse CInt(notificationId) = 0 Then
                Throw New ApplicationException(StringTable.GetString(-54330557) + sqlc.CommandText)
            Else
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54330921), 28031, 28, 0)
            End If

            sqlSelect = StringTable.GetString(-54331345)
            ' The third command is run with ExecuteNonQuery, and its row count is not checked.
            sqlc = New SqlCommand(sqlSelect, DatabaseConnection.Connection)
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54331590), 1)
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54331616), Now)
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54331640), 1)
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54331522), Now)
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54331546), Now)
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54331572), 29)
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54331472), notificationId)
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54331481), Now)
            sqlc.Parameters.AddWithValue(StringTable.GetString(-54331510), theCrmJob.dict(StringTable.GetString(-54330654)))
            DatabaseHelpers.ReplaceNullParameters(sqlc)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54330525) + sqlc.CommandText, 28033, 28, 0)
            sqlc.ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' Shared so the nested JobScheduler can call it; messages over 200 characters keep only
        ''' the first 200, so a 250-character exception message is cut to 200, and a Nothing message
        ''' throws at Length.
        ''' </summary>
        Private Shared Sub updateGeopalStatusFieldInCRM(crmJobId As Integer, message As String)
            If message.Length > 200 Then message = message.Substring(0, 200)
            Dim c As New SqlCommand(StringTable.GetString(-54331393), DatabaseConnection.Connection)
            c.Parameters.AddWithValue(StringTable.GetString(-54331874), message)
            c.Parameters.AddWithValue(StringTable.GetString(-54331783), crmJobId)
            c.ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' Matches CRM users to platform employees by lower-cased full name, both sides built with
        ''' the same separator, and returns a map from CRM id to platform id. A duplicate CRM name
        ''' throws RecoverableException, and two platform employees whose names match the same CRM
        ''' user make Add throw. A platform employee with no CRM match is only logged.
        ''' </summary>
        Private Shared Function getEmployeeMatchingDict() As Dictionary(Of Integer, Integer)
            Dim returnDict As New Dictionary(Of Integer, Integer) '(key = crm, value = geopal)
            Dim crmDict As New Dictionary(Of String, Integer)
            Dim reader As SqlDataReader = Nothing

            Dim command = New SqlCommand(StringTable.GetString(-54331798), DatabaseConnection.Connection)

            Try
                reader = command.ExecuteReader()
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54331774) + ex.Message + StringTable.GetString(-54301312), 28008, 28, 0)
                ' As in lookupJobsToBeScheduled, aborting here raises ThreadAbortException, which
                ' reaches runService through the main routine.
                Threading.Thread.CurrentThread.Abort()
            End Try

            While reader.Read
                Dim record As IDataRecord = reader
                Dim firstName As String = DatabaseHelpers.GetRecordValue(reader, record, StringTable.GetString(-54332098), GetType(String))
                Dim lastName As String = DatabaseHelpers.GetRecordValue(reader, record, StringTable.GetString(-54332123), GetType(String))
                Dim crmId As Integer = DatabaseHelpers.GetRecordValue(reader, record, StringTable.GetString(-54332151), GetType(Integer))
                ' Rows missing either name part are skipped, so those CRM users never get a
                ' platform match.
                If firstName Is Nothing OrElse lastName Is Nothing Then Continue While
                ' Must be built with the same separator as the platform-side name below, or no
                ' name would match.
                Dim fullName As String = firstName + StringTable.GetString(-54301985) + lastName

                ' Lower-casing makes matching ignore case, so "Ann Lee" and "ann lee" count as the
                ' same duplicate.
                If crmDict.ContainsKey(fullName.ToLower) Then
                    Throw New RecoverableException(fullName + StringTable.GetString(-54332037))
                Else
                    crmDict.Add(fullName.ToLower, crmId)
                End If
            End While

            reader.Close()

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54332012), 28015, 28, 0)

            ' Credentials come from the module fields, so this must run after the main routine has
            ' loaded them.
            Dim geopalClient As New Geopal.GeopalClient(StringTable.GetString(-54331916))

            geopalClient.setEmployeeId(employeeId)
            geopalClient.setPrivateKey(privateKey)

            Dim outputStr As String = geopalClient.[get]()
            ' When deserialization gives Nothing, the raw response is logged; an empty map is then
            ' returned and every job later fails its employee lookup.
            Dim employeeResponse As Geopal.GeopalRequestEmployees = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Geopal.GeopalRequestEmployees)(outputStr, JsonSettings.DefaultOptions)

            If employeeResponse Is Nothing Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54331940), 28042, 0, 0)
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54268484) + outputStr, 28043, 0, 0)
            ElseIf employeeResponse.employees Is Nothing Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54332365), 28043, 0, 0)
            Else
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54332416), 28017, 28, 0)
                Dim fullName As String

                For Each employee As Geopal.GeopalEmployee In employeeResponse.employees
                    fullName = employee.first_name + StringTable.GetString(-54301985) + employee.last_name

                    If crmDict.ContainsKey(fullName.ToLower) Then
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54332327) + fullName + StringTable.GetString(-54332352), 28042, 28, 0)
                        ' Keyed by the CRM id found under the lower-cased name and valued by the
                        ' platform employee id.
                        returnDict.Add(crmDict.Item(fullName.ToLower), employee.id)
                    Else
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54332239) + fullName + StringTable.GetString(-54332352), 28011, 28, 0)
                    End If
                Next
            End If

            ' Can be empty; it holds only names found on both sides.
            Return returnDict
        End Function

        ''' <summary>
        ''' Same pattern as the status update, with the same id parameter name and 200-character
        ''' limit, but it writes the scheduling field.
        ''' </summary>
        Private Shared Sub updateGeopalSchedulingFieldInCRM(crmJobId As Integer, text As String)
            If text.Length > 200 Then text = text.Substring(0, 200)
            Dim c As New SqlCommand(StringTable.GetString(-54332265), DatabaseConnection.Connection)
            c.Parameters.AddWithValue(StringTable.GetString(-54332648), text)
            c.Parameters.AddWithValue(StringTable.GetString(-54331783), crmJobId)
            c.ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' Holds one CRM job row as lower-cased column name to value; the JobScheduler reads its
        ''' fields by name.
        ''' </summary>
        Friend NotInheritable Class CrmJobRecord
            Public Sub New()
                ' Created empty here; lookupJobsToBeScheduled adds one entry per column.
                dict = New Dictionary(Of String, Object)
            End Sub

            Friend Property dict As Dictionary(Of String, Object)
        End Class

        Partial Friend NotInheritable Class JobScheduler
            ''' <summary>
            ''' Maps each accepted template name to the name posted to the platform; many entries
            ''' map to themselves, so both a variant and its target name are accepted.
            ''' </summary>
            Private Property TemplateNames As Dictionary(Of String, String)
            ''' <summary>
            ''' Maps lower-cased CRM column names to platform field ids; its first key is the
            ''' template column, the same key checkTemplate is given.
            ''' </summary>
            Private Property FieldIds As Dictionary(Of String, GeopalFieldId)
            Private Property TemplateValidation As ValidationOutcome
            Private Property JobReference As String
            Private Property PlannedStart As Date
            Private Property PlannedEnd As Date
            Private Property CrmJobId As Integer
            Private Property Description As String
            Private Property GeopalOwnerId As Integer
            Private Property GeopalEmployeeId As Integer
            Private Property CrmOwnerId As Integer
            ''' <summary>
            ''' Keyed by the platform field id as an Integer; it becomes the "fields" object posted
            ''' by namedBook.
            ''' </summary>
            Private fieldValues As Dictionary(Of Integer, String)

            ''' <summary>
            ''' Builds the lookup tables, validates the template, copies mapped columns into
            ''' fieldValues and reads dates, ids and users. Every failure throws before namedBook
            ''' can run.
            ''' </summary>
            Public Sub New(crmJob As CrmJobRecord)
                TemplateNames = New Dictionary(Of String, String) From {
                    {StringTable.GetString(-54389833), StringTable.GetString(-54389864)},
                    {StringTable.GetString(-54389864), StringTable.GetString(-54389864)},
                    {StringTable.GetString(-54389876), StringTable.GetString(-54389775)},
                    {StringTable.GetString(-54389775), StringTable.GetString(-54389775)},
                    {StringTable.GetString(-54389787), StringTable.GetString(-54389804)},
                    {StringTable.GetString(-54389823), StringTable.GetString(-54389804)},
                    {StringTable.GetString(-54390221), StringTable.GetString(-54390236)},
                    {StringTable.GetString(-54390236), StringTable.GetString(-54390236)},
                    {StringTable.GetString(-54390264), StringTable.GetString(-54390158)},
                    {StringTable.GetString(-54390158), StringTable.GetString(-54390158)},
                    {StringTable.GetString(-54390177), StringTable.GetString(-54390194)},
                    {StringTable.GetString(-54390194), StringTable.GetString(-54390194)},
                    {StringTable.GetString(-54390096), StringTable.GetString(-54390108)},
                    {StringTable.GetString(-54390108), StringTable.GetString(-54390108)},
                    {StringTable.GetString(-54390133), StringTable.GetString(-54390025)},
                    {StringTable.GetString(-54390025), StringTable.GetString(-54390025)},
                    {StringTable.GetString(-54390062), StringTable.GetString(-54390471)},
                    {StringTable.GetString(-54390471), StringTable.GetString(-54390471)},
                    {StringTable.GetString(-54390481), StringTable.GetString(-54390510)},
                    {StringTable.GetString(-54390510), StringTable.GetString(-54390510)},
                    {StringTable.GetString(-54390408), StringTable.GetString(-54390408)},
                    {StringTable.GetString(-54390423), StringTable.GetString(-54390448)},
                    {StringTable.GetString(-54390337), StringTable.GetString(-54390448)},
                    {StringTable.GetString(-54390376), StringTable.GetString(-54390400)},
                    {StringTable.GetString(-54390400), StringTable.GetString(-54390400)},
                    {StringTable.GetString(-54390284), StringTable.GetString(-54390305)},
                    {StringTable.GetString(-54390305), StringTable.GetString(-54390305)},
                    {StringTable.GetString(-54390727), StringTable.GetString(-54390740)},
                    {StringTable.GetString(-54390768), StringTable.GetString(-54390740)},
                    {StringTable.GetString(-54390662), StringTable.GetString(-54390687)},
                    {StringTable.GetString(-54390687), StringTable.GetString(-54390687)},
                    {StringTable.GetString(-54390697), StringTable.GetString(-54390615)},
                    {StringTable.GetString(-54390619), StringTable.GetString(-54390636)},
                    {StringTable.GetString(-54390650), StringTable.GetString(-54390636)},
                    {StringTable.GetString(-54390636), StringTable.GetString(-54390636)}}

                FieldIds = New Dictionary(Of String, GeopalFieldId) From {
                    {StringTable.GetString(-54390552), GeopalFieldId.JobTemplate},
                    {StringTable.GetString(-54390568), GeopalFieldId.Field62359},
                    {StringTable.GetString(-54390591), GeopalFieldId.Field63175},
                    {StringTable.GetString(-54333646), GeopalFieldId.Field62265},
                    {StringTable.GetString(-54333667), GeopalFieldId.Field62266},
                    {StringTable.GetString(-54333694), GeopalFieldId.Field63176},
                    {StringTable.GetString(-54333592), GeopalFieldId.Field63177},
                    {StringTable.GetString(-54333612), GeopalFieldId.Field63178},
                    {StringTable.GetString(-54333514), GeopalFieldId.Field63179},
                    {StringTable.GetString(-54333539), GeopalFieldId.Field63180},
                    {StringTable.GetString(-54333446), GeopalFieldId.Field63181},
                    {StringTable.GetString(-54333480), GeopalFieldId.Field63182},
                    {StringTable.GetString(-54333894), GeopalFieldId.Field63183},
                    {StringTable.GetString(-54333919), GeopalFieldId.Field63184},
                    {StringTable.GetString(-54333929), GeopalFieldId.Field63185},
                    {StringTable.GetString(-54333839), GeopalFieldId.Field63186},
                    {StringTable.GetString(-54333861), GeopalFieldId.Field63187},
                    {StringTable.GetString(-54333883), GeopalFieldId.Field63188},
                    {StringTable.GetString(-54333780), GeopalFieldId.Field63189},
                    {StringTable.GetString(-54333821), GeopalFieldId.Field63190},
                    {StringTable.GetString(-54333718), GeopalFieldId.Field63191},
                    {StringTable.GetString(-54333738), GeopalFieldId.Field63192},
                    {StringTable.GetString(-54334149), GeopalFieldId.Field63193},
                    {StringTable.GetString(-54334170), GeopalFieldId.Field63194},
                    {StringTable.GetString(-54334195), GeopalFieldId.Field63195},
                    {StringTable.GetString(-54334092), GeopalFieldId.Field63196},
                    {StringTable.GetString(-54334117), GeopalFieldId.Field63197},
                    {StringTable.GetString(-54334130), GeopalFieldId.Field63198},
                    {StringTable.GetString(-54334039), GeopalFieldId.Field63199},
                    {StringTable.GetString(-54334063), GeopalFieldId.Field63200},
                    {StringTable.GetString(-54333953), GeopalFieldId.Field63201},
                    {StringTable.GetString(-54333989), GeopalFieldId.Field63202},
                    {StringTable.GetString(-54334001), GeopalFieldId.Field63203},
                    {StringTable.GetString(-54334423), GeopalFieldId.Field63204},
                    {StringTable.GetString(-54334435), GeopalFieldId.Field63205},
                    {StringTable.GetString(-54334457), GeopalFieldId.Field63206},
                    {StringTable.GetString(-54334368), GeopalFieldId.Field69485},
                    {StringTable.GetString(-54334379), GeopalFieldId.Field74073},
                    {StringTable.GetString(-54334285), GeopalFieldId.Field74074}}

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54334306) & crmJob.dict(StringTable.GetString(-54390552)) & StringTable.GetString(-54301379), 28035, 28, 0)
                ' The template is checked once here; validate returns this stored result.
                TemplateValidation = checkTemplate(CStr(crmJob.dict(StringTable.GetString(-54390552))))
                fieldValues = New Dictionary(Of Integer, String)
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54334232), 28036, 28, 0)

                Dim value As Object
                Dim key As String
                Dim applicableFields As Dictionary(Of String, GeopalFieldId) = Nothing
                Dim crmUserId, crmOwnerUserId As Integer
                Dim outcome As ValidationOutcome = validate()

                If outcome = ValidationOutcome.Valid Then
                    applicableFields = getApplicableFields()
                Else
                    ' CStr of the enum gives its number, so NoTemplate appears as "1" and
                    ' UnknownTemplate as "2" in the message.
                    Throw New ApplicationException(StringTable.GetString(-54334249) + CStr(validate()))
                End If

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54334691), 28037, 28, 0)

                Dim fieldId As GeopalFieldId
                ' Every column in the record is visited; only those whose names appear in the
                ' applicable fields go into fieldValues.
                For Each key In crmJob.dict.Keys
                    value = crmJob.dict(key)

                    If applicableFields.ContainsKey(key) Then
                        fieldId = applicableFields(key)

                        ' The template column is replaced by its target name from TemplateNames
                        ' before it is stored.
                        If key = StringTable.GetString(-54390552) Then
                            If TemplateNames.ContainsKey(CStr(value)) Then
                                value = TemplateNames(CStr(value))
                            Else
                                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54334594) & value & StringTable.GetString(-54334622), 28044, 0, 0)
                                Throw New ApplicationException(StringTable.GetString(-54334569) & value)
                            End If
                        End If

                        ' The enum converts to its Integer value for the key; an empty column is
                        ' stored as Nothing.
                        fieldValues.Add(fieldId, CStr(value))
                    End If
                Next

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54334478), 28038, 28, 0)
                ' Values arrive as Strings or Nothing; CInt(Nothing) gives 0, so an empty user or
                ' owner column fails the zero checks below.
                PlannedStart = CDate(crmJob.dict(StringTable.GetString(-54334511)))
                PlannedEnd = CDate(crmJob.dict(StringTable.GetString(-54334524)))
                JobReference = CStr(crmJob.dict(StringTable.GetString(-54334935)))
                ' Assigned before the employee lookups, which write their failure to the CRM
                ' status field under this id.
                CrmJobId = CInt(crmJob.dict(StringTable.GetString(-54334946)))
                Description = CStr(crmJob.dict(StringTable.GetString(-54334976)))
                crmUserId = CInt(crmJob.dict(StringTable.GetString(-54334864)))
                crmOwnerUserId = CInt(crmJob.dict(StringTable.GetString(-54335116)))

                If crmUserId = 0 Then
                    Throw New ApplicationException(StringTable.GetString(-54334876))
                End If

                If crmOwnerUserId = 0 Then
                    Throw New ApplicationException(StringTable.GetString(-54334819))
                End If

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54334763) + CStr(crmOwnerUserId) + StringTable.GetString(-54335180) + CStr(crmUserId) + StringTable.GetString(-54298159), 28039, 28, 0)
                ' Each lookup writes the CRM status and throws RecoverableException when the user
                ' has no match, so the main loop logs nothing more for this job.
                GeopalEmployeeId = getGeopalEmployeeId(crmUserId)
                GeopalOwnerId = getGeopalEmployeeId(crmOwnerUserId)
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54335210), 28040, 28, 0)
                ' Read from the owner's column, as crmOwnerUserId above, after the employee lookups
                ' have been done.
                CrmOwnerId = CInt(crmJob.dict(StringTable.GetString(-54335116)))
            End Sub

            Private Function checkTemplate(templateName As String) As ValidationOutcome
                ' Nothing and empty both give NoTemplate; other names are matched with the
                ' dictionary's default case-sensitive comparison, so a name differing only in case
                ' is UnknownTemplate.
                If String.IsNullOrEmpty(templateName) Then Return ValidationOutcome.NoTemplate
                Return If(TemplateNames.ContainsKey(templateName), ValidationOutcome.Valid, ValidationOutcome.UnknownTemplate)
            End Function

            Private Function validate() As ValidationOutcome
                ' Returns the outcome stored by the constructor without checking the template
                ' again.
                Return TemplateValidation
            End Function

            ''' <summary>
            ''' Every mapped CRM column applies to a valid template.
            ''' </summary>
            Private Function getApplicableFields() As Dictionary(Of String, GeopalFieldId)
                ' Returns the shared FieldIds dictionary itself, not a copy, so a caller that
                ' changed it would change the mapping.
                Return FieldIds
            End Function

            ''' <summary>
            ''' A CRM user with no matching platform employee is recorded on the CRM job and ends
            ''' this job's booking.
            ''' </summary>
            Private Function getGeopalEmployeeId(crmUserId As Integer) As Integer
                ' Returns the match when the map is built and has the user; for example, CRM user
                ' 42 with no match writes "No platform employee matches CRM user 42" to the status
                ' field and then throws.
                If employeeMatchingDict IsNot Nothing AndAlso employeeMatchingDict.ContainsKey(crmUserId) Then Return employeeMatchingDict(crmUserId)
                updateGeopalStatusFieldInCRM(CrmJobId, "No platform employee matches CRM user " & crmUserId)
                Throw New RecoverableException("No platform employee matches CRM user " & crmUserId)
            End Function

            ''' <summary>
            ''' Books the job on the platform with its template fields, and records the platform's
            ''' answer in the CRM status field.
            ''' </summary>
            Friend Sub namedBook()
                ' Serialized with Newtonsoft's JSON settings; the Integer keys of fieldValues
                ' become JSON property names such as "62265".
                Dim job As New Dictionary(Of String, Object) From {
                    {"job_reference", JobReference}, {"description", Description},
                    {"planned_start", PlannedStart}, {"planned_end", PlannedEnd},
                    {"employee_id", GeopalEmployeeId}, {"owner_id", GeopalOwnerId}, {"fields", fieldValues}}
                Dim geopalClient As New Geopal.GeopalClient(StringTable.GetString(-54331916))
                geopalClient.setEmployeeId(employeeId)
                geopalClient.setPrivateKey(privateKey)
                ' An exception from the post reaches the main loop, which writes the message to
                ' the CRM status and creates a failure notification.
                Dim answer As String = geopalClient.post(Newtonsoft.Json.JsonConvert.SerializeObject(job, JsonSettings.DefaultOptions))
                ' The platform's answer is stored truncated to 200 characters; a Nothing answer
                ' would throw at the length check.
                updateGeopalStatusFieldInCRM(CrmJobId, answer)
            End Sub
        End Class

        ''' <summary>
        ''' Members take the values 0, 1 and 2 in declaration order, and those numbers appear in the
        ''' constructor's error message, so reordering changes the messages.
        ''' </summary>
        Friend Enum ValidationOutcome
            Valid
            NoTemplate
            UnknownTemplate
        End Enum

        ''' <summary>
        ''' Platform field ids; each FieldN member is the field numbered N.
        ''' </summary>
        Friend Enum GeopalFieldId
            ''' <summary>
            ''' Zero is the key under which the template name is placed in the posted fields object.
            ''' </summary>
            JobTemplate = 0
            Field62265 = 62265
            Field62266 = 62266
            Field62359 = 62359
            Field63175 = 63175
            Field63176 = 63176
            Field63177 = 63177
            Field63178 = 63178
            Field63179 = 63179
            Field63180 = 63180
            Field63181 = 63181
            Field63182 = 63182
            Field63183 = 63183
            Field63184 = 63184
            Field63185 = 63185
            Field63186 = 63186
            Field63187 = 63187
            Field63188 = 63188
            Field63189 = 63189
            Field63190 = 63190
            Field63191 = 63191
            Field63192 = 63192
            Field63193 = 63193
            Field63194 = 63194
            Field63195 = 63195
            Field63196 = 63196
            Field63197 = 63197
            Field63198 = 63198
            Field63199 = 63199
            Field63200 = 63200
            Field63201 = 63201
            Field63202 = 63202
            Field63203 = 63203
            Field63204 = 63204
            Field63205 = 63205
            Field63206 = 63206
            Field69485 = 69485
            Field74073 = 74073
            Field74074 = 74074
        End Enum

    End Class

End Module
