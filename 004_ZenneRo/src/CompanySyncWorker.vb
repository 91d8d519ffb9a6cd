' Runs an endless background loop that first processes pending web-app operation messages and then
' pushes company records to a remote service, either every company or only companies touched since
' the stored time of the last push, chosen each pass by a boolean setting. Each push runs on its
' own background thread that is joined at once, so passes never overlap, and the loop then sleeps
' for a configured number of minutes plus random seconds. Companies are filtered by the leading
' characters of a hash field, turned into transfer objects with their support contracts and
' qualifying contacts, wrapped with the licence and company ids as JSON, and sent with retries. A
' shared dictionary of the last acknowledged body per company id stops identical payloads from
' being sent again within the process. When at least one company is acknowledged, a second message
' type is sent once with its own retry loop.
Imports System.Text
Imports System.ComponentModel
Imports AdvantageCommonCode
Imports AdvantageCommonCode.Licencing
Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports Act.Framework.MutableEntities
Imports Act.Framework.CustomEntities
Imports Act.Shared.Collections
Imports Newtonsoft.Json
Imports ZenneRo.BackgroundServiceManagement

''' <summary>
''' Holds only the thread context between construction and Run; all push state that outlives a pass
''' lives in Settings or in the shared fields below.
''' </summary>
Friend NotInheritable Class CompanySyncWorker

#Region "\\Fields\\"

    ''' <summary>
    ''' Applied once through StartupCoordinator.SetThreadContext at the start of Run, on the thread
    ''' that calls Run.
    ''' </summary>
    Private threadContext As IndexHolder
    ''' <summary>
    ''' Set only by the incremental push's error handler and never cleared in this class, so after
    ''' the first logged incremental failure later ones stay silent unless other code resets it.
    ''' </summary>
    Friend Shared _errorLogged As Boolean = False
    ''' <summary>
    ''' Created on the first acknowledged send and kept for the life of the process; the key is the
    ''' company ID string and the value is the exact request JSON last acknowledged for it, which
    ''' sendCompany compares before sending.
    ''' </summary>
    Private Shared hashCodesSent As Dictionary(Of String, String) = Nothing
#End Region

#Region "\\ Constructor \\"

    Friend Sub New(ByVal inService As BackgroundService, ByVal inThreadContext As IndexHolder)
        Me.threadContext = inThreadContext
    End Sub

#End Region


    ''' <summary>
    ''' Entry point for the worker thread. The loop it calls never returns normally, so Run only
    ''' leaves through an exception: a thread abort is logged as information, any other exception as
    ''' an error with message and stack trace, and the finally block logs the exit either way.
    ''' </summary>
    Friend Sub Run()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54301583), 62000, 19, 0)
        StartupCoordinator.SetThreadContext(threadContext)

        Try

            runPeriodListCompanies()

        Catch ex As Threading.ThreadAbortException
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54301507), 62001, 19, 0)
        Catch ex As Exception

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54301444) & ex.Message & ex.StackTrace, 62002, 19, 0)
        Finally
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54301926), 62003, 19, 0)
        End Try
    End Sub

    Private Sub runPeriodListCompanies()
        While True
            ' Operation messages are handled before the company push in every pass, including the
            ' first.
            publishContacts()

            ' The mode flag is read again each pass, so the flag that sendCompaniesFull writes
            ' takes effect from the next pass on.
            If Settings.getBooleanValue(StringTable.GetString(-54301854)) Then
                ' Start followed at once by Join makes the pass wait for the push; IsBackground
                ' keeps this thread from holding the process open on shutdown.
                Dim workerThread1 As New Threading.Thread(AddressOf sendCompaniesIncremental) With {.Name = "IncrementalCompanyPush", .IsBackground = True}
                workerThread1.Start()
                workerThread1.Join()
            Else
                Dim workerThread2 As New Threading.Thread(AddressOf sendCompaniesFull) With {.Name = "FullCompanyPush", .IsBackground = True}
                workerThread2.Start()
                workerThread2.Join()
            End If
            ' A fixed 20 second pause with a forced collection in the middle comes before the
            ' configured wait.
            Threading.Thread.Sleep(10000)
            GC.Collect()
            Threading.Thread.Sleep(10000)

            ' The five-argument TimeSpan is days, hours, minutes, seconds, milliseconds, so the
            ' setting counts minutes and random seconds and milliseconds are added; for example a
            ' setting of 90 gives 1 hour 30 minutes plus the random seconds, since TimeSpan
            ' carries minutes over into hours.
            Dim spanToSleep As TimeSpan = New TimeSpan(0, 0, Settings.getNumericValue(StringTable.GetString(-54301720)), SystemHelpers.NextRandom(0, 59), SystemHelpers.NextRandom(0, 999))

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54301756) & spanToSleep.Hours & " hours, " & spanToSleep.Minutes & " minutes, " & spanToSleep.Seconds & " seconds till next run", 62004, 19, 0)
            ' Sleep for the time value in the settings
            Threading.Thread.Sleep(spanToSleep)
        End While

    End Sub

    ''' <summary>
    ''' Starts at the current hour with minute zero and a random second, then steps forward by the
    ''' configured minutes until it is no longer in the past; for example at 10:47 with 30 minutes
    ''' it tries 10:00, 10:30 and returns 11:00 with the random second.
    ''' </summary>
    Private Function getNextPublishDateTime() As Date
        Dim publishEveryMinutes As Integer = Settings.getNumericValue(StringTable.GetString(-54301720))
        Dim returnValue As Date = New Date(Now.Year, Now.Month, Now.Day, Now.Hour, 0, SystemHelpers.NextRandom(0, 59))

        While returnValue < Now
            returnValue = returnValue.AddMinutes(publishEveryMinutes)
        End While

        Return returnValue
    End Function

    Private Sub publishContacts()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54302140), 62008, 19, 0)
        ' All message handling for this operation id happens inside WebappMessageProcessing; this
        ' method only frames it with start and end log entries.
        WebappMessageProcessing.ProcessOperationMessages(OperationId.ACT_SUPPORT_PORTAL_INTEGRATION)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54302060), 62010, 19, 0)
    End Sub

    ''' <summary>
    ''' Shared, so it logs on from settings by itself rather than relying on a push session. Update
    ''' failures are logged with event 62014 and still reach LogOff in the inner finally; failures
    ''' during logon or field setup land in the outer handler with event 62015.
    ''' </summary>
    Friend Shared Sub CreateContact(message As WebappMessageProcessing.CreateContactMessage)
        Try
            ActSessionManager.LogOnFromSettings()
            Dim companyName As String = message.actCompanyName
            Dim newContact As Contact = ActSessionManager.Session.Contacts.CreateContact()
            newContact.Company = companyName
            ' The full name is first name, one space, then surname, joined in that order.
            newContact.FullName = message.firstName + " " + message.surname
            newContact.Fields(StringTable.GetString(-54301993), FieldNameType.Column) = message.emailAddress

            Try
                newContact.Update()
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54302401) & ex.ToString, 62014, 0, 0)
            Finally
                ActSessionManager.LogOff()
            End Try

        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54302401) & ex.ToString, 62015, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Pushes every company from GetCompanies(Nothing, Nothing). The companies are copied into a
    ''' List first because sendCompanies takes a List. Settings change only after sendCompanies
    ''' returns without throwing, so a failed run leaves both the mode flag and the last-sent time
    ''' as they were.
    ''' </summary>
    Private Sub sendCompaniesFull()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54302452), 62020, 0, 0)

        ' Taken before the companies are read, so a change made while the push runs falls inside
        ' the next incremental window instead of being missed.
        Dim currentTime As Date = Now

        Try
            ActSessionManager.LogOnFromSettings()

            Dim companiesList As List(Of Act.Framework.Companies.Company) = New List(Of Act.Framework.Companies.Company)
            Dim companies As CompanyList = ActSessionManager.Session.Companies.GetCompanies(Nothing, Nothing)

            For Each currentCompany As Act.Framework.Companies.Company In companies
                companiesList.Add(currentCompany)
            Next

            sendCompanies(companiesList)
            companiesList.Clear()
            companiesList = Nothing
            companies = Nothing

            ' The mode flag and the run start time are written together and saved in one call,
            ' only on success.
            Settings.setValue(StringTable.GetString(-54301854), StringTable.GetString(-54302385))
            Settings.setValue(StringTable.GetString(-54302280), currentTime)
            Settings.saveSettings()

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54302302), 62021, 0, 0)

        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54302235) & ex.ToString, 62022, 0, 0)

        Finally
            ActSessionManager.LogOff()


        End Try
    End Sub

    ''' <summary>
    ''' Pushes only companies found through ActSessionManager's modified and created lookups over a
    ''' window in minutes ending now. The window defaults to 1440 minutes when the stored last-sent
    ''' time cannot be read, because the empty Catch leaves the default in place.
    ''' </summary>
    Private Sub sendCompaniesIncremental()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54302696), 62018, 0, 0)
        Dim weeksStartTime As Integer = 60 * 24 ' 1 day
        Dim lastSentTime As Date
        Try
            ActSessionManager.LogOnFromSettings()
            ' Captured before the lookups and stored only after a successful send, for the same
            ' reason as in the full push.
            Dim currentTime As Date = Now


            Try
                lastSentTime = Settings.getDateValue(StringTable.GetString(-54302280))
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "left date: " & lastSentTime.ToString(StringTable.GetString(-54302570)), 62034, 0, 0)
                ' Whole minutes from the stored time to now; for example a last send at 09:00 and
                ' a current time of 09:45 give a 45 minute window.
                weeksStartTime = CInt(DateDiff(DateInterval.Minute, lastSentTime, currentTime))
            Catch ex As Exception

            End Try


            ' If sendCompanies throws, the stored time is not advanced, so the next pass covers
            ' the same window again plus the time since.
            Dim companiesToSend As List(Of Act.Framework.Companies.Company) = getCompaniesToPush(weeksStartTime)
            sendCompanies(companiesToSend)
            companiesToSend.Clear()
            companiesToSend = Nothing

            Settings.setValue(StringTable.GetString(-54302280), currentTime)
            Settings.saveSettings()

        Catch ex As Exception

            ' Only the first incremental failure is written to the log; see _errorLogged.
            If Not _errorLogged Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54302235) & ex.ToString, 62016, 0, 0)
                _errorLogged = True
            End If
        Finally
            ActSessionManager.LogOff()

        End Try

    End Sub

    ''' <summary>
    ''' Builds the union of four sets: companies modified in the window, companies created in it,
    ''' and the companies linked to contacts modified or created in it. Modified companies are added
    ''' without a check, and each later source is de-duplicated with List.Contains, which relies on
    ''' the Company type's equality. A contact whose linked companies cannot be read is logged as a
    ''' warning with its name and skipped, so one bad link does not drop the rest.
    ''' </summary>
    Private Function getCompaniesToPush(minutes As Integer) As List(Of Act.Framework.Companies.Company)
        Dim returnValue As List(Of Act.Framework.Companies.Company) = New List(Of Act.Framework.Companies.Company)

        Dim modifiedCompanies As CompanyList = ActSessionManager.FindCompaniesModifiedSince(minutes)

        For Each currentCompany As Act.Framework.Companies.Company In modifiedCompanies
            returnValue.Add(currentCompany)
        Next

        Dim createdCompanies As CompanyList = ActSessionManager.FindCompaniesCreatedSince(minutes)

        For Each currentCompany As Act.Framework.Companies.Company In createdCompanies
            If Not returnValue.Contains(currentCompany) Then
                returnValue.Add(currentCompany)
            End If
        Next
        createdCompanies = Nothing

        Dim modifiedCompanyContacts As ContactList = ActSessionManager.FindContactsModifiedSince(minutes)

        ' The contact lookups are checked for Nothing; the company lookups above are iterated
        ' directly.
        If modifiedCompanyContacts IsNot Nothing Then

            For Each contactItem As Contact In modifiedCompanyContacts
                Try

                    Dim modifiedCompanies3 As CompanyList = contactItem.GetLinkedCompany()

                    If modifiedCompanies3 IsNot Nothing Then

                        For Each currentCompany As Act.Framework.Companies.Company In modifiedCompanies3
                            If Not returnValue.Contains(currentCompany) Then
                                returnValue.Add(currentCompany)
                            End If
                        Next

                    End If

                    modifiedCompanies3 = Nothing

                Catch ex As Exception

                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "contact firstname and lastname: " & contactItem.FirstName & " " & contactItem.LastName & vbNewLine & ex.ToString, 62036, 0, 0)
                End Try
            Next

        End If

        modifiedCompanyContacts = Nothing

        Dim createdContacts As ContactList = ActSessionManager.FindContactsCreatedSince(minutes)

        If createdContacts IsNot Nothing Then

            For Each contactItem As Contact In createdContacts
                Try

                    Dim modifiedCompanies4 As CompanyList = contactItem.GetLinkedCompany()

                    If modifiedCompanies4 IsNot Nothing Then

                        For Each currentCompany As Act.Framework.Companies.Company In modifiedCompanies4
                            If Not returnValue.Contains(currentCompany) Then
                                returnValue.Add(currentCompany)
                            End If
                        Next
                    End If

                    modifiedCompanies4 = Nothing

                Catch ex As Exception

                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "contact firstname and lastname: " + contactItem.FirstName + " " + contactItem.LastName + vbNewLine + ex.ToString, 62037, 0, 0)
                End Try
            Next

        End If

        createdContacts = Nothing


        Return returnValue


    End Function

    ''' <summary>
    ''' Sends only companies whose hash field is at least 4 characters long and whose uppercased
    ''' first 1, 2 or 4 characters match one of the configured prefixes; for a hash "ab12xyz" the
    ''' compared parts are "A", "AB" and "AB12". The length check runs first, so the
    ''' non-short-circuit Or never reads past the end. A RecoverableException from sendCompany stops
    ''' the loop and skips the follow-up message, and it propagates to the push method's handler.
    ''' </summary>
    Private Sub sendCompanies(companiesToSend As List(Of Act.Framework.Companies.Company))
        Dim sentOneCompanyOrMore As Boolean = False

        For Each currentCompany As Act.Framework.Companies.Company In companiesToSend

            Dim hashCode As String = getCompanyHash(currentCompany)
            If hashCode IsNot Nothing AndAlso hashCode <> String.Empty AndAlso hashCode.Length >= 4 _
            AndAlso (hashCode.Substring(0, 2).ToUpper = StringTable.GetString(-54302941) _
                 Or hashCode.Substring(0, 4).ToUpper = StringTable.GetString(-54302950) _
                 Or hashCode.Substring(0, 4).ToUpper = StringTable.GetString(-54302953) _
                 Or hashCode.Substring(0, 1).ToUpper = StringTable.GetString(-54302976)) Then
                ' The uppercased hash becomes the company's reference in the request, so case
                ' differences in the field do not change the payload.
                If sendCompany(currentCompany, hashCode.ToUpper) Then
                    sentOneCompanyOrMore = True
                End If
            End If

        Next

        ' The follow-up message is sent once per run, and only when at least one company was
        ' acknowledged in this run.
        If sentOneCompanyOrMore Then
            SendWithRetry()
        End If

    End Sub

    ''' <summary>
    ''' Builds the transfer object, with the name percent-encoded by Uri.EscapeDataString, then
    ''' posts it until the response reports success. Contract and contact loading happen outside the
    ''' retry loop, so their failures propagate to the caller instead of being retried. Returns True
    ''' only for an acknowledged send; the duplicate-body exit returns False.
    ''' </summary>
    Private Function sendCompany(theCompany As Act.Framework.Companies.Company, asReference As String) As Boolean
        Dim companyTransferObject As New CompanyTO() With {.actId = theCompany.ID.ToString,
                      .name = Uri.EscapeDataString(theCompany.Name),
                      .customerValue = ActSessionManager.GetFieldValue(theCompany, StringTable.GetString(-54302856))}
        getCompanyHash(theCompany)
        companyTransferObject.asReference = asReference
        companyTransferObject.supportContracts = getCompanyContracts(theCompany)
        companyTransferObject.contacts = getCompanyActivityContacts(theCompany)

        ' Both builders exist only for the information log entry written after each send attempt.
        Dim sb As New Text.StringBuilder()

        For Each sct As SupportContractTO In companyTransferObject.supportContracts
            sb.Append(StringTable.GetString(-54302865))
            sb.AppendLine(sct.ToString)
        Next

        Dim sb2 As New Text.StringBuilder()
        For Each ct As ContactTO In companyTransferObject.contacts
            sb2.Append(StringTable.GetString(-54302865))
            sb2.AppendLine(ct.ToString)
        Next

        Dim success As Boolean = False
        Dim maxAttemps As Integer = 20
        Dim attempt As Integer = 0

        Dim responseJson As String = Nothing
        Dim companyId As String
        Dim json As String
        While Not success
            Try
                ' Rebuilt on every attempt, so the licence and company ids are read fresh each
                ' time before the duplicate check.
                json = BuildRequestJson(StringTable.GetString(-54302874), companyTransferObject)

                companyId = theCompany.ID.ToString()

                ' If the body matches the last body acknowledged for this company in this
                ' process, the loop ends before sending, without logging or setting success. The
                ' company then returns False and does not count toward the follow-up message in
                ' sendCompanies.
                If hashCodesSent IsNot Nothing AndAlso hashCodesSent.ContainsKey(companyId) AndAlso hashCodesSent.Item(companyId) = json Then
                    Exit While
                End If

                ' If SendRequest throws, responseJson keeps its value from the previous attempt,
                ' Nothing on the first, and that is what the warning log shows.
                responseJson = HttpRequester.SendRequest(json)

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information,
                                        StringTable.GetString(-54302899) + theCompany.Name + StringTable.GetString(-54302795) + asReference + StringTable.GetString(-54302801) +
                                        sb.ToString + StringTable.GetString(-54302721) +
                                        sb2.ToString, 62017, 0, 0)

                ' A response that parses but reports failure raises no exception, so that attempt
                ' is retried without a warning entry.
                If JsonConvert.DeserializeObject(Of SupportMessageResponse)(responseJson, JsonSettings.DefaultOptions).operationSucceeded Then
                    success = True

                    If hashCodesSent Is Nothing Then
                        hashCodesSent = New Dictionary(Of String, String)
                    End If

                    If hashCodesSent.ContainsKey(companyId) Then
                        hashCodesSent.Item(companyId) = json
                    Else
                        hashCodesSent.Add(companyId, json)
                    End If
                End If
            Catch e As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "responseJson:" + responseJson + StringTable.GetString(-54303207) + e.ToString(), 62027, 0, 0)
            End Try

            ' Every pass that reaches this point, successful or not, counts as an attempt and
            ' waits one second; once the counter passes 20 the method logs an error and throws
            ' instead of retrying.
            attempt += 1
            Threading.Thread.Sleep(1000)

            If attempt > maxAttemps Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54303219) + CStr(maxAttemps) + ". Failed.", 62028, 0, 0)
                Throw New RecoverableException()
            End If
        End While

        Return success
    End Function

    ''' <summary>
    ''' Posts a CompanyTO with no fields set here under a different message type, using the same
    ''' pattern as sendCompany: log, send, parse operationSucceeded, sleep one second. It throws a
    ''' RecoverableException once the counter passes 10.
    ''' </summary>
    Friend Sub SendWithRetry()
        Dim theCompany = New CompanyTO()
        Dim success As Boolean = False
        Dim maxAttemps As Integer = 10
        Dim attempt As Integer = 0

        While Not success
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54303165), 62029, 0, 0)
            Dim responseJson As String

            Try
                responseJson = HttpRequester.SendRequest(BuildRequestJson(StringTable.GetString(-54303074), theCompany))

                If JsonConvert.DeserializeObject(Of SupportMessageResponse)(responseJson, JsonSettings.DefaultOptions).operationSucceeded Then
                    success = True
                End If

            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54303102) & ex.ToString, 62030, 0, 0)
            End Try

            attempt += 1
            Threading.Thread.Sleep(1000)

            If attempt > maxAttemps Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54303034) + CStr(maxAttemps) + ". Failed.", 62031, 0, 0)
                Throw New RecoverableException()
            End If
        End While
    End Sub

    ''' <summary>
    ''' The message type, the licence id, the current company id from Globals and the transfer
    ''' object form one request body. The duplicate check in sendCompany compares this exact string,
    ''' so a change in any of these forces a resend.
    ''' </summary>
    Friend Function BuildRequestJson(ByVal messageType As String, theCompany As CompanyTO) As String
        Dim companyobject = New SupportCompanyWebRequest() With {
        .messageType = messageType,
        .licenceId = Licence.getLicence.id,
        .companyId = Globals.CurrentCompany.GetId(),
        .theCompany = theCompany
    }

        Return JsonConvert.SerializeObject(companyobject, JsonSettings.DefaultOptions)
    End Function

    ''' <summary>
    ''' Its result may be Nothing or short; sendCompanies checks both before using it.
    ''' </summary>
    Private Shared Function getCompanyHash(actCompany As Act.Framework.Companies.Company) As String
        Return ActSessionManager.GetFieldValue(actCompany, StringTable.GetString(-54303484))
    End Function

    ''' <summary>
    ''' Collects the company's contacts as transfer objects: names and email are trimmed and both
    ''' phone numbers are trimmed and cut to at most 20 characters. Each trim sits in its own empty
    ''' Catch, so a field that is Nothing stays Nothing instead of stopping the loop.
    ''' </summary>
    Private Shared Function getCompanyActivityContacts(actcompany As Act.Framework.Companies.Company) As List(Of ContactTO)
        Dim returnValue As List(Of ContactTO) = New List(Of ContactTO)
        Dim companyContacts As ContactList = actcompany.GetContacts(Nothing)

        For Each currentContact As Contact In companyContacts
            Dim theContactTO As New ContactTO() With {.actId = currentContact.ID.ToString(),
                                                      .firstName = currentContact.FirstName,
                                                      .surname = currentContact.LastName,
                                                      .emailAddress = CStr(currentContact.Fields(StringTable.GetString(-54303392), FieldNameType.Column)),
                                                      .contactNumber = CStr(currentContact.Fields(StringTable.GetString(-54303421), FieldNameType.Column)),
                                                      .contactNumber2 = CStr(currentContact.Fields(StringTable.GetString(-54303326), FieldNameType.Column))}

            Try
                theContactTO.firstName = theContactTO.firstName.Trim
            Catch

            End Try

            Try
                theContactTO.surname = theContactTO.surname.Trim
            Catch

            End Try

            Try
                theContactTO.emailAddress = theContactTO.emailAddress.Trim
            Catch

            End Try

            Try
                theContactTO.contactNumber = theContactTO.contactNumber.Trim
                ' Trimming comes before the length cut, so surrounding spaces never use up the 20
                ' characters; a 26 character number keeps only its first 20.
                If theContactTO.contactNumber.Length > 20 Then
                    theContactTO.contactNumber = theContactTO.contactNumber.Substring(0, 20)
                End If
            Catch

            End Try

            Try
                theContactTO.contactNumber2 = theContactTO.contactNumber2.Trim
                If theContactTO.contactNumber2.Length > 20 Then
                    theContactTO.contactNumber2 = theContactTO.contactNumber2.Substring(0, 20)
                End If
            Catch

            End Try

            ' VB string comparison treats Nothing as equal to String.Empty, so a contact with a
            ' missing first name, surname or email fails here as well; the email must also contain
            ' the configured marker text.
            If theContactTO.firstName <> String.Empty And theContactTO.surname <> String.Empty And theContactTO.emailAddress <> String.Empty _
                And (theContactTO.emailAddress IsNot Nothing AndAlso theContactTO.emailAddress.Contains(StringTable.GetString(-54303357))) Then
                returnValue.Add(theContactTO)
            End If

        Next

        Return returnValue
    End Function

    ''' <summary>
    ''' Reads the company's support contract sub-entities, sorted ascending on the same field later
    ''' read as the end date. Fields are read through table.column names from GetFieldColumnName,
    ''' and a CInt, CDate or CBool conversion failure is not caught here or in sendCompany, so it
    ''' ends the push run. For each software and support-type pair the list keeps a single contract.
    ''' </summary>
    Private Shared Function getCompanyContracts(actCompany As Act.Framework.Companies.Company) As List(Of SupportContractTO)
        Dim returnValue As List(Of SupportContractTO) = New List(Of SupportContractTO)

        Dim entityName As String = StringTable.GetString(-54303237)
        Dim subEntityDescriptor As CustomEntityDescriptor = ActSessionManager.Session.CustomEntities.GetCustomEntityDescriptor(entityName)
        Dim subEntityManager As CustomSubEntityManager(Of ExtendedSubEntity) = ActSessionManager.Session.CustomEntities.GetSubEntityManager(Of ExtendedSubEntity)(subEntityDescriptor)

        If subEntityManager IsNot Nothing Then
            Dim customSubEntities As CustomEntityList(Of ExtendedSubEntity) = subEntityManager.GetCustomSubEntities(actCompany, New Act.Framework.SortCriteria() {New Act.Framework.SortCriteria(subEntityManager.GetCustomEntityFieldDescriptor(StringTable.GetString(-54303263), FieldNameType.Display), ListSortDirection.Ascending)})

            If customSubEntities IsNot Nothing AndAlso customSubEntities.Count > 0 Then

                For supportContractUniqueCounter As Integer = 0 To customSubEntities.Count - 1
                    Dim theSupportContract As SupportContractTO = New SupportContractTO()
                    theSupportContract.software = CStr(customSubEntities(supportContractUniqueCounter).Fields(GetFieldColumnName(subEntityManager, StringTable.GetString(-54303269)), FieldNameType.Column))
                    theSupportContract.supportType = CStr(customSubEntities(supportContractUniqueCounter).Fields(GetFieldColumnName(subEntityManager, StringTable.GetString(-54303288)), FieldNameType.Column))
                    theSupportContract.paygMinutesBought = CInt(customSubEntities(supportContractUniqueCounter).Fields(GetFieldColumnName(subEntityManager, StringTable.GetString(-54303683)), FieldNameType.Column))
                    theSupportContract.paygMinutesRemaining = CInt(customSubEntities(supportContractUniqueCounter).Fields(GetFieldColumnName(subEntityManager, StringTable.GetString(-54303705)), FieldNameType.Column))
                    Dim startDate As Date = CDate(customSubEntities(supportContractUniqueCounter).Fields(GetFieldColumnName(subEntityManager, StringTable.GetString(-54303742)), FieldNameType.Column))
                    theSupportContract.cancelled = CBool(customSubEntities(supportContractUniqueCounter).Fields(GetFieldColumnName(subEntityManager, StringTable.GetString(-54303618)), FieldNameType.Column))

                    Dim endDate As Date = CDate(customSubEntities(supportContractUniqueCounter).Fields(GetFieldColumnName(subEntityManager, StringTable.GetString(-54303263)), FieldNameType.Column))

                    ' Contracts that start after today are skipped entirely; dates before 1970 are
                    ' replaced with the fixed defaults below before formatting.
                    If startDate <= Today Then
                        If startDate < New Date(1970, 1, 1) Then
                            startDate = New Date(2013, 1, 1)
                        End If

                        If endDate < New Date(1970, 1, 1) Then
                            endDate = New Date(2020, 12, 31)
                        End If

                        theSupportContract.startDate = startDate.ToString(StringTable.GetString(-54303642))
                        theSupportContract.endDate = endDate.ToString(StringTable.GetString(-54303642))

                        Dim alreadyAdded As Boolean = False

                        ' After RemoveAt the loop exits at once, so the shifted indices are never
                        ' read.
                        For snCounter As Integer = 0 To returnValue.Count - 1
                            Dim existingSupportContract As SupportContractTO = returnValue(snCounter)

                            If existingSupportContract.software = theSupportContract.software And existingSupportContract.supportType = theSupportContract.supportType Then
                                ' The end dates are compared as formatted strings, so this orders
                                ' them by date only when the format string sorts chronologically.
                                ' With ascending input, a later contract for the same pair
                                ' replaces the earlier one, and an equal or earlier one is
                                ' dropped.
                                If existingSupportContract.endDate < theSupportContract.endDate Then
                                    returnValue.RemoveAt(snCounter)
                                    Exit For
                                Else
                                    alreadyAdded = True
                                    Exit For
                                End If
                            End If
                        Next

                        If Not alreadyAdded Then
                            returnValue.Add(theSupportContract)
                        End If
                    End If
                Next
            End If
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Turns a field's display name into the table.column form that Fields expects with
    ''' FieldNameType.Column, joined by a single dot.
    ''' </summary>
    Friend Shared Function GetFieldColumnName(subEntityManager As CustomSubEntityManager(Of ExtendedSubEntity), fieldName As String) As String
        Dim subEntityFieldDescriptor As CustomEntityFieldDescriptor = subEntityManager.GetCustomEntityFieldDescriptor(fieldName, FieldNameType.Display)
        Return subEntityFieldDescriptor.TableName + "." + subEntityFieldDescriptor.ColumnName
    End Function

End Class
