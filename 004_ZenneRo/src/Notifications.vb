' Keeps per-type lists of notification recipients in the database as JSON rows, and raises support
' tickets through WebappMessageProcessing. NotifyLicensedUser uses a user's licence to decide
' whether to subscribe or unsubscribe them. NotifyUser loads the current list with
' LoadNotificationUsers and then calls AddNotificationUser or UpdateNotificationUser.
' RaiseSupportTicket relies on module-level state: a Boolean that blocks overlapping tickets, and
' a dictionary of last send times per ticket type that throttles repeats. The ticket body comes
' from BuildTicketDetails, which ends with the newest event log entries from
' GetRecentEventLogEntries.
Imports AdvantageCommonCode
Imports System.Text
Imports System.Reflection
Imports System.Reflection.Assembly
Imports System.Security.Cryptography.X509Certificates
Imports AdvantageCommonCode.Licencing
Imports Newtonsoft.Json

Friend Module Notifications

    ''' <summary>
    ''' Every list returned by LoadNotificationUsers contains a user with this address, matched by
    ''' exact string equality.
    ''' </summary>
    Private defaultEmailAddress As String = StringResolver.GetString(-54299127)
    ''' <summary>
    ''' Throttle window per ticket type. 1440 minutes is 24 hours, so a second ticket of the same
    ''' type within a day of the last one is dropped.
    ''' </summary>
    Private minutesBetweenTickets As Integer = 1440
    ''' <summary>
    ''' Created on first use by GetLastSentTime or SetLastSentTime and held only in memory, so it
    ''' starts empty each time the process starts.
    ''' </summary>
    Private lastSentTimes As Dictionary(Of String, DateTime) = Nothing
    ''' <summary>
    ''' True only while RaiseSupportTicket is working. Any call that arrives meanwhile returns
    ''' without raising anything.
    ''' </summary>
    Private raisingTicket As Boolean = False
    ''' <summary>
    ''' For these error codes RaiseSupportTicket does nothing at all, and does not even record a
    ''' send time.
    ''' </summary>
    Private ignoredErrorCodes As New List(Of Integer) From {34003, 34512}

    ''' <summary>
    ''' Matches the recipient by exact email address against the stored list. If subscribe is True
    ''' and there is no match, the recipient is added; if a match exists, nothing is written. If
    ''' subscribe is False, each match triggers UpdateNotificationUser with the recipient's current
    ''' data; with no match nothing happens.
    ''' </summary>
    Friend Sub NotifyUser(recipient As NotificationUser, notificationType As String, subscribe As Boolean, threadId As Integer)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringResolver.GetString(-54426792) & recipient.name & StringResolver.GetString(-54426801) & notificationType & StringResolver.GetString(-54426711), 33008, 33, threadId)
        ' The list always includes the default recipient, so subscribing a user whose address
        ' equals defaultEmailAddress never adds a row.
        Dim existingUsers As List(Of NotificationUser) = LoadNotificationUsers(notificationType, True)
        Dim found As Boolean = False
        For Each existing As NotificationUser In existingUsers
            If existing.emailAddress = recipient.emailAddress Then
                found = True
                ' Duplicate stored rows with the same address each cause their own update call.
                If Not subscribe Then
                    UpdateNotificationUser(recipient, notificationType, threadId)
                End If
            End If
        Next
        If subscribe And Not found Then
            AddNotificationUser(recipient, notificationType, threadId)
        End If
    End Sub

    ''' <summary>
    ''' Returns the stored recipients for notificationType, each row's JSON deserialized into a
    ''' NotificationUser. The query always runs, but rows are read only when the type is not the one
    ''' excluded outright, and not the second type that is included only when includeAll is True.
    ''' For a skipped type the result is just the single default user.
    ''' </summary>
    Friend Function LoadNotificationUsers(notificationType As String, includeAll As Boolean) As List(Of NotificationUser)
        Dim users As New List(Of NotificationUser)
        Dim defaultUser As NotificationUser
        Dim defaultFound As Boolean
        Dim loadedUser As NotificationUser
        Dim sql As String = StringResolver.GetString(-54426724)
        Dim parameters As New List(Of Object) From {notificationType}
        ' The type goes in as a query parameter, not as text concatenated into the SQL.
        Dim table As DataTable = Globals.Gateway.ExecuteQuery(sql, parameters, 0)
        defaultFound = False
        If (includeAll Or notificationType <> StringResolver.GetString(-54426682)) And notificationType <> StringResolver.GetString(-54427089) Then
            For Each row As Object In table.Rows
                ' CallByName reads the named column late-bound, and the text is deserialized with
                ' the shared JsonSettings options.
                loadedUser = JsonConvert.DeserializeObject(Of NotificationUser)(CStr(CallByName(row, StringResolver.GetString(-54304267), CallType.Get, StringResolver.GetString(-54427106))), JsonSettings.DefaultOptions)
                users.Add(loadedUser)
                If loadedUser.emailAddress = defaultEmailAddress Then
                    defaultFound = True
                End If
            Next
        End If
        ' The synthetic default entry is added only when no stored row already carries its
        ' address.
        If Not defaultFound Then
            defaultUser = New NotificationUser()
            defaultUser.name = StringResolver.GetString(-54298970)
            defaultUser.emailAddress = defaultEmailAddress
            users.Add(defaultUser)
        End If
        Return users
    End Function

    ''' <summary>
    ''' Stores the recipient as JSON together with the type. An affected count other than exactly 1,
    ''' whether 0 or more, is logged as error 33004 and not thrown, so callers see no failure.
    ''' </summary>
    Friend Sub AddNotificationUser(recipient As NotificationUser, notificationType As String, threadId As Integer)
        Dim sql As String = StringResolver.GetString(-54427125)
        Dim json As String = JsonConvert.SerializeObject(recipient, JsonSettings.DefaultOptions)
        Dim parameters As New List(Of Object) From {json, notificationType}
        If Globals.Gateway.ExecuteBatch(sql, parameters, 0, False).GetCount() <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringResolver.GetString(-54426948) & recipient.emailAddress & StringResolver.GetString(-54426981) & notificationType, 33004, 33, threadId)
        End If
    End Sub

    ''' <summary>
    ''' Writes the recipient's current JSON for the type. Unlike AddNotificationUser, the affected
    ''' count is not checked.
    ''' </summary>
    Friend Sub UpdateNotificationUser(recipient As NotificationUser, notificationType As String, threadId As Integer)
        Dim sql As String = StringResolver.GetString(-54427002)
        Dim json As String = JsonConvert.SerializeObject(recipient, JsonSettings.DefaultOptions)
        Dim parameters As New List(Of Object) From {json, notificationType}
        Globals.Gateway.ExecuteBatch(sql, parameters, 0, False)
    End Sub

    Friend Sub NoOp(threadId As Integer)
    End Sub

    ''' <summary>
    ''' A user without an address who is licensed for notifications causes a ticket with no error
    ''' code; an unlicensed user without an address is ignored. Otherwise the user's name and
    ''' address are applied to two notification types, subscribing or unsubscribing according to the
    ''' licence.
    ''' </summary>
    Friend Sub NotifyLicensedUser(licensedUser As User, threadId As Integer)
        ' VB string equality treats Nothing as empty, so a null address also takes this branch.
        If licensedUser.emailAddress = String.Empty Then
            If licensedUser.isActionLicensed(ProductAction.ProductActions.ReceiveNotifications) Then
                RaiseSupportTicket(StringResolver.GetString(-54427338), threadId, 0, StringResolver.GetString(-54427366))
                Return
            End If
        Else
            Dim recipient As New NotificationUser(licensedUser)
            Dim receivesTickets As Boolean = licensedUser.isActionLicensed(ProductAction.ProductActions.ReceiveNotifications)
            Dim receivesAlerts As Boolean = licensedUser.isActionLicensed(ProductAction.ProductActions.ReceiveNotifications)
            NotifyUser(recipient, StringResolver.GetString(-54441312), receivesTickets, threadId)
            NotifyUser(recipient, StringResolver.GetString(-54426682), receivesAlerts, threadId)
        End If
    End Sub

    ''' <summary>
    ''' Sends nothing if the application is busy, another ticket is in progress, or errorCode is
    ''' ignored. Otherwise it applies, in order: the per-type throttle, a check that a licence is
    ''' loaded, and a filter that drops tickets whose details contain any of three marker strings.
    ''' The send time is recorded before the licence and marker checks, so a ticket stopped by those
    ''' still starts the throttle window.
    ''' </summary>
    Friend Sub RaiseSupportTicket(ticketType As String, threadId As Integer, errorCode As Integer, extraInfo As String)
        Dim ticket As WebappMessageProcessing.SupportTicketTO
        Dim details As String
        Dim assignedUserId As Integer
        Dim priorityErrorCodes As New List(Of Integer)
        ' raisingTicket stops a ticket from being raised while another is in progress. The Finally
        ' clears it on every way out, a thrown error included, so no later ticket stays blocked.
        If Not Globals.Busy AndAlso Not raisingTicket AndAlso Not ignoredErrorCodes.Contains(errorCode) Then
            raisingTicket = True
            Try
                Dim moduleId As OperationId
                ' An unseen type yields DateTime.MinValue, and MinValue plus 1440 minutes is long
                ' past, so the first ticket of each type always passes the throttle.
                Dim lastSent As DateTime = GetLastSentTime(ticketType, threadId)
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringResolver.GetString(-54427294) & ticketType & StringResolver.GetString(-54427216) & lastSent.ToString(StringResolver.GetString(-54302570)), 33005, 33, threadId)
                ' Example: last sent at 09:00, checked at 08:59 the next day. 09:00 plus 1440
                ' minutes is 09:00 the next day, which is later, so the call returns; at 09:01 it
                ' proceeds.
                If lastSent.AddMinutes(minutesBetweenTickets) > Now Then
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringResolver.GetString(-54427217), 33006, 33, threadId)
                    raisingTicket = False
                    Return
                End If
                SetLastSentTime(ticketType, Now, threadId)
                If JsonSettings.CurrentLicence Is Nothing Then
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringResolver.GetString(-54427150), 33010, 33, threadId)
                    raisingTicket = False
                    Return
                End If
                moduleId = OperationId.SupportTicket
                ' BuildTicketDetails reads CurrentLicence.id, which is why it runs after the
                ' Nothing check above.
                details = BuildTicketDetails(ticketType, threadId, errorCode, extraInfo)
                If details.Contains(StringResolver.GetString(-54427615)) OrElse details.Contains(StringResolver.GetString(-54427636)) OrElse details.Contains(StringResolver.GetString(-54427541)) Then
                    raisingTicket = False
                    Return
                End If
                ' Each later branch is tested only when the earlier ones fail; the final fallback
                ' assignee is 1.
                If JsonSettings.CurrentLicence IsNot Nothing AndAlso JsonSettings.CurrentLicence.id = 1376 OrElse priorityErrorCodes.Contains(errorCode) Then
                    assignedUserId = 3298
                ElseIf JsonSettings.CurrentLicence IsNot Nothing AndAlso JsonSettings.CurrentLicence.id = 3069 Then
                    assignedUserId = 7521
                Else
                    assignedUserId = 1
                End If
                ticket = New WebappMessageProcessing.SupportTicketTO()
                ticket.licenceId = JsonSettings.CurrentLicence.id
                ticket.companyId = Globals.CurrentCompany.GetId()
                ticket.userId = JsonSettings.CurrentUser.id
                ticket.assignedToUserId = assignedUserId
                ticket.moduleId = moduleId
                ticket.priority = 0
                ' One ticket type gets a fixed summary. Every other type gets a generic summary
                ' with the error code appended when it is non-zero.
                Select Case ticketType
                    Case StringResolver.GetString(-54308517)
                        ticket.summary = StringResolver.GetString(-54427562)
                    Case Else
                        ticket.summary = StringResolver.GetString(-54427472)
                        If errorCode <> 0 Then
                            ticket.summary &= StringResolver.GetString(-54427495) & CStr(errorCode)
                        End If
                End Select
                ' The error code as text, so "0" when no code was given.
                ticket.productArea = CStr(errorCode)
                ticket.details = details
                ' If sending throws, the Finally still clears raisingTicket, but the send time
                ' recorded earlier stays, so this type cannot send again for a day.
                WebappMessageProcessing.SendSupportTicket(ticket)
                raisingTicket = False
            Finally
                raisingTicket = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns DateTime.MinValue for a type never recorded, which the throttle in
    ''' RaiseSupportTicket treats as long ago.
    ''' </summary>
    Friend Function GetLastSentTime(ticketType As String, threadId As Integer) As DateTime
        If lastSentTimes Is Nothing Then
            lastSentTimes = New Dictionary(Of String, DateTime)
        End If
        Dim lastSent As DateTime
        If lastSentTimes.ContainsKey(ticketType) Then
            lastSent = lastSentTimes(ticketType)
        Else
            lastSent = DateTime.MinValue
        End If
        Return lastSent
    End Function

    ''' <summary>
    ''' Inserts or overwrites the time for the type; the dictionary's default comparer makes keys
    ''' case-sensitive.
    ''' </summary>
    Friend Sub SetLastSentTime(ticketType As String, sentTime As DateTime, threadId As Integer)
        If lastSentTimes Is Nothing Then
            lastSentTimes = New Dictionary(Of String, DateTime)
        End If
        If lastSentTimes.ContainsKey(ticketType) Then
            lastSentTimes(ticketType) = sentTime
        Else
            lastSentTimes.Add(ticketType, sentTime)
        End If
    End Sub

    ''' <summary>
    ''' Builds the ticket body from a header, a text for known ticket types (nothing for others),
    ''' licence and company ids, assembly version, timestamp and machine name. Thread id, error code
    ''' and extra info follow, each omitted when zero or empty. The latest 40 event log entries come
    ''' last.
    ''' </summary>
    Private Function BuildTicketDetails(ticketType As String, threadId As Integer, errorCode As Integer, extraInfo As String) As String
        Dim details As New StringBuilder(StringResolver.GetString(-54427509))
        Select Case ticketType
            Case StringResolver.GetString(-54427089)
                details.Append(StringResolver.GetString(-54419687))
            Case StringResolver.GetString(-54441312)
                details.Append(StringResolver.GetString(-54419635))
            Case StringResolver.GetString(-54426682)
                details.Append(StringResolver.GetString(-54419494))
            Case StringResolver.GetString(-54427338)
                details.Append(StringResolver.GetString(-54419750))
            Case StringResolver.GetString(-54427440)
                details.Append(StringResolver.GetString(-54420161))
            Case StringResolver.GetString(-54419659)
                details.Append(StringResolver.GetString(-54420151))
            Case StringResolver.GetString(-54308517)
                details.Append(StringResolver.GetString(-54420432))
        End Select
        details.Append(StringResolver.GetString(-54420403))
        details.Append(StringResolver.GetString(-54420410))
        ' Needs JsonSettings.CurrentLicence to be set; RaiseSupportTicket checks this before
        ' calling.
        details.Append(StringResolver.GetString(-54420328) & CStr(JsonSettings.CurrentLicence.id) & StringResolver.GetString(-54300467))
        details.Append(StringResolver.GetString(-54420337) & CStr(Globals.CurrentCompany.GetId()) & StringResolver.GetString(-54300467))
        Try
            ' A failure reading the version is written into the details instead of stopping the
            ' ticket; the machine name below works the same way.
            Dim assemblyVersion As Version = GetExecutingAssembly().GetName().Version
            details.Append(StringResolver.GetString(-54420238) & CStr(assemblyVersion.Major) & StringResolver.GetString(-54301312) & CStr(assemblyVersion.Minor) & StringResolver.GetString(-54301312) & CStr(assemblyVersion.Build) & StringResolver.GetString(-54300467))
        Catch ex As Exception
            details.Append(StringResolver.GetString(-54420264) & ex.ToString() & StringResolver.GetString(-54300467))
        End Try
        details.Append(StringResolver.GetString(-54420703) & Now.ToString(StringResolver.GetString(-54302570)) & StringResolver.GetString(-54300467))
        Try
            Dim machineName As String = Environment.MachineName
            details.Append(StringResolver.GetString(-54420715) & machineName & StringResolver.GetString(-54300467))
        Catch ex As Exception
            details.Append(StringResolver.GetString(-54420614) & ex.ToString() & StringResolver.GetString(-54300467))
        End Try
        If threadId <> 0 Then
            details.Append(StringResolver.GetString(-54420671) & CStr(threadId) & StringResolver.GetString(-54300467))
        End If
        If errorCode <> 0 Then
            details.Append(StringResolver.GetString(-54420556) & CStr(errorCode) & StringResolver.GetString(-54300467))
        End If
        If extraInfo <> String.Empty Then
            ' Control characters are removed from the caller's text before it is appended.
            details.Append(StringResolver.GetString(-54420583) & SystemHelpers.StripControlCharacters(extraInfo) & StringResolver.GetString(-54300467))
        End If
        details.Append(StringResolver.GetString(-54300467))
        details.Append(StringResolver.GetString(-54420596))
        details.Append(StringResolver.GetString(-54300467))
        details.Append(StringResolver.GetString(-54300467))
        details.Append(GetRecentEventLogEntries(40))
        details.Append(StringResolver.GetString(-54300467))
        Return details.ToString()
    End Function

    ''' <summary>
    ''' Walks the log from the newest entry backwards, taking at most maxEntries. With 100 entries
    ''' and maxEntries 40 it visits indices 99 down to 60. With 10 entries, Math.Max gives a lower
    ''' bound of 0, so it visits 9 down to 0. With no entries the loop does not run and an empty
    ''' string is returned.
    ''' </summary>
    Private Function GetRecentEventLogEntries(maxEntries As Integer) As String
        Dim entry As EventLogEntry
        Dim entryIndex As Integer
        Dim entriesText As New StringBuilder()
        Dim entries As EventLogEntryCollection = JsonSettings.GetEventLog().Entries
        For entryIndex = entries.Count - 1 To Math.Max(0, entries.Count - maxEntries) Step -1
            entry = entries(entryIndex)
            ' Writes the time, instance id, entry type, message and category, joined with resolved
            ' separators.
            entriesText.Append(entry.TimeGenerated.ToString(StringResolver.GetString(-54302570)) & StringResolver.GetString(-54301985) & CStr(entry.InstanceId) & StringResolver.GetString(-54308140) & entry.EntryType.ToString() & StringResolver.GetString(-54436310) & entry.Message & StringResolver.GetString(-54301985) & entry.Category)
            entriesText.Append(StringResolver.GetString(-54300467))
        Next
        Return entriesText.ToString()
    End Function

    ''' <summary>
    ''' Stored as the JSON in each recipient row, holding only name and emailAddress.
    ''' </summary>
    <Serializable>
    <Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class NotificationUser

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Copies only name and address from the User; NotifyUser matches recipients on
        ''' emailAddress alone.
        ''' </summary>
        Public Sub New(userToCreateFrom As User)
            name = userToCreateFrom.name
            emailAddress = userToCreateFrom.emailAddress
        End Sub

        Public Property name As String
        Public Property emailAddress As String
    End Class

End Module
