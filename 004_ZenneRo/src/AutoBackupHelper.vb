' Serves requests to read or change the backup notification settings. BuildMonitorMessage checks
' the caller's passcode, then either reads the notification users, the notifications flag and the
' post-backup actions through Globals.Exporter, or writes them back and enables or disables the
' background backup service to match the flag. The recipient list is kept through queries named
' backupnotification_*, and the flag and actions go through backupaction_UPDATE. Exceptions from
' either command's steps are caught and returned in the message instead of thrown, so callers must
' check operationSucceeded rather than rely on exceptions.
Imports System.IO

Module AutoBackupHelper

    Private defaultInterval As Integer = 45
    Private lockObject As Object = New Object()

    ''' <summary>
    '''  Processes requests to change back up settings
    ''' </summary>
    ''' <param name="backupMonitorRequestMessage">Contains current and past backup settings</param>
    ''' <param name="logId"></param>
    ''' <param name="auditId">Passcode that the caller must match</param>
    ''' <returns>The current back up settings</returns>
    ''' <remarks></remarks>
    Friend Function _
        BuildMonitorMessage(ByVal backupMonitorRequestMessage As AutoBackupFunctions.AutoBackupMonitorRequestMessage,
                            ByVal logId As Integer,
                            ByVal auditId As Integer) As AutoBackupFunctions.AutoBackupMonitorMessage
        ' The result starts as a success, and each failure path below sets operationSucceeded to
        ' False and fills errorMessage. As a result, errors in the command steps come back in the
        ' message and are not thrown.
        Dim newAutoBackupMonitorMessage As New AutoBackupFunctions.AutoBackupMonitorMessage
        newAutoBackupMonitorMessage.operationSucceeded = True
        ' The request is logged before the passcode check, so rejected requests are still recorded
        ' along with the command they asked for.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information,
                                "Processing Auto backup updates : " & backupMonitorRequestMessage.command,
                                52001, 52, logId)

        ' The passcode is compared with the apiAuditId setting on every call. A mismatch returns
        ' at once, with no data loaded and nothing saved.
        If auditId <> AdvantageCommonCode.Settings.getNumericValue("apiAuditId") Then
            newAutoBackupMonitorMessage.operationSucceeded = False
            newAutoBackupMonitorMessage.errorMessage = "Invalid API passcode"
            Return newAutoBackupMonitorMessage
        End If

        ' Any command other than these two falls through and returns operationSucceeded True with
        ' no fields filled.
        Select Case backupMonitorRequestMessage.command
            Case "loadNotificationAndPostBackupActions"
                ' If one of the three reads throws, fields filled before it keep their values
                ' while operationSucceeded is False, so callers should not use partial data.
                Try
                    newAutoBackupMonitorMessage.usersToBeNotified = getUsersToBeNotified(logId)
                    newAutoBackupMonitorMessage.sendNotifications = canSendNotifications(logId)
                    newAutoBackupMonitorMessage.thePostBackupActions = Globals.Exporter.LoadPostBackupActions()
                Catch ex As Exception
                    newAutoBackupMonitorMessage.operationSucceeded = False
                    newAutoBackupMonitorMessage.errorMessage = ex.Message
                End Try
            Case "saveNotificationAndPostBackupActions"
                ' The three writes run in this order, and the first exception skips the rest.
                ' Writes that already finished are not undone in this method.
                Try
                    updateUsersToBeNotified(backupMonitorRequestMessage.usersToBeNotified, logId)
                    ' This call resolves to the Sub overload that writes the flag and the actions,
                    ' not the Boolean reader of the same name, because it passes three arguments.
                    canSendNotifications(backupMonitorRequestMessage.sendNotifications,
                                         backupMonitorRequestMessage.thePostBackupActions,
                                         logId)
                    ' The sendNotifications flag that was just saved also decides whether the
                    ' background service is enabled or disabled.
                    toggleBackupServices(backupMonitorRequestMessage.sendNotifications,
                                         backupMonitorRequestMessage.userId,
                                         logId)
                Catch ex As Exception
                    newAutoBackupMonitorMessage.operationSucceeded = False
                    newAutoBackupMonitorMessage.errorMessage = ex.Message
                End Try
        End Select


        Return newAutoBackupMonitorMessage
    End Function


    ''' <summary>
    ''' Based on the autobackup setting it either starts or stops the background backup services
    ''' </summary>
    ''' <param name="autoBackupActive">Specifies if autoBackupActive is turned on or off </param>
    ''' <param name="userId"></param>
    ''' <param name="logid"></param>
    ''' <remarks></remarks>
    Private Sub toggleBackupServices(ByVal autoBackupActive As Boolean, ByVal userId As Integer, ByVal logid As Integer)


        If autoBackupActive = True Then
            ' On enable, Globals.Importer is replaced with a new AdvantageRepository first. A
            ' FileNotFoundException from that constructor propagates, so the service is not
            ' enabled and BuildMonitorMessage reports the exception text.
            Try
                Globals.Importer = New AdvantageRepository()
            Catch ex As FileNotFoundException
                Throw
            End Try
            ' Enable and disable use the same service name from StringTable, and only the disable
            ' call passes the requesting userId.
            BackgroundServiceManagement.EnableService(StringTable.GetString(-54309572), True, logid)
        Else
            BackgroundServiceManagement.DisableService(StringTable.GetString(-54309572), True, userId, logid)
        End If
    End Sub

    ''' <summary>
    ''' Loads the users to be notified about backups
    ''' </summary>
    ''' <param name="logId"></param>
    ''' <remarks></remarks>
    Private Function getUsersToBeNotified(ByVal logId As Integer) _
        As _
        List(Of AutoBackupFunctions.UserToBeNotified)
        ' One entry is built per row returned by backupnotification_SELECT, in the order the rows
        ' come back. No rows gives an empty list, not Nothing.
        Dim usersToBeNotified As New List(Of AutoBackupFunctions.UserToBeNotified)
        Dim aUser As AutoBackupFunctions.UserToBeNotified
        Dim getNotificationDataWithId As System.Data.DataTable
        getNotificationDataWithId = Globals.Exporter.ExecuteQuery("backupnotification_SELECT",
                                                                  Nothing,
                                                                  logId)
        For Each eachRow As System.Data.DataRow In getNotificationDataWithId.Rows
            aUser = New AutoBackupFunctions.UserToBeNotified()
            ' CInt, CStr and CBool throw on a DBNull column. That ends the whole load, and the
            ' error surfaces as the request's errorMessage.
            aUser.id = CInt(eachRow("Id"))
            aUser.userId = CInt(eachRow("UserId"))
            aUser.name = CStr(eachRow("EmployeeName"))
            aUser.emailAddress = CStr(eachRow("EmailAddress"))
            aUser.ccUser = CBool(eachRow("CcUser"))
            usersToBeNotified.Add(aUser)
        Next


        Return usersToBeNotified
    End Function

    ''' <summary>
    ''' Only "1" or any casing of "true" counts as on. For example, "True" gives True, while "0",
    ''' "yes" or an empty string give False.
    ''' </summary>
    Private Function canSendNotifications(ByVal logId As Integer) As Boolean
        Dim sendNotificationSetting As Boolean = False
        Dim action As String = String.Empty
        ' The third argument is True only when logId is nonzero; for example, a logId of 0 passes
        ' False.
        action = Globals.Exporter.ExecuteScalarString(
            "NotificationsEnabled", 0, logId <> 0)
        If action = "1" Or action.ToUpper = "TRUE" _
            Then

            Return True
        End If

        Return sendNotificationSetting
    End Function

    Private Sub updateUsersToBeNotified(
        ByVal usersToBeNotified As List(Of AutoBackupFunctions.UserToBeNotified), ByVal logId As Integer)
        ' The null check comes before the delete, so a missing list leaves the stored recipients
        ' untouched. An empty list, by contrast, clears them all.
        If usersToBeNotified Is Nothing Then
            Throw New ArgumentNullException("usersToBeNotified")
        End If
        ' The list is replaced wholesale: every stored row is deleted first, then each entry is
        ' inserted, so duplicates in the input become duplicate rows.
        deleteAnyNotificationUsers(logId)
        For Each aUser As AutoBackupFunctions.UserToBeNotified In usersToBeNotified
            ' Only userId, name, emailAddress and ccUser are sent, in that positional order; the
            ' entry's id is not written.
            Globals.Exporter.ExecuteBatch("backupnotification_INSERT",
                                          New List(Of Object) From {aUser.userId, aUser.name, aUser.emailAddress, aUser.ccUser},
                                          logId,
                                          False)
        Next

    End Sub

    Private Sub deleteAnyNotificationUsers(ByVal logId As Integer)
        Globals.Exporter.ExecuteBatch("backupnotification_DELETE",
                                      Nothing,
                                      logId,
                                      False)
    End Sub

    ''' <summary>
    ''' This overload writes rather than reads. The flag and four action fields go to
    ''' backupaction_UPDATE as positional parameters, so their order must match that query. A
    ''' Nothing backupActions throws NullReferenceException before anything is written.
    ''' </summary>
    Private Sub canSendNotifications(ByVal sendNotifications As Boolean,
                                     ByVal backupActions As AutoBackupFunctions.PostBackupActions,
                                     ByVal logId As Integer)
        Globals.Exporter.ExecuteBatch("backupaction_UPDATE",
                                      New List(Of Object) From {
                                          sendNotifications, backupActions.actionToTake, backupActions.moveBackupsToFolder,
                                          backupActions.maintainMaximumBackupFolderSize, backupActions.maximumBackupFolderSizeMb
                                      }, logId, False)

    End Sub

    ''' <summary>
    ''' Keeps only the holder passed to its constructor, and Run hands that holder to
    ''' BackgroundServiceHolders.HoldThread.
    ''' </summary>
    Friend NotInheritable Class BackgroundServiceHandle
        Private _holder As IndexHolder

        Friend Sub New(ByVal bs As BackgroundServiceManagement.BackgroundService, ByVal holder As IndexHolder)
            _holder = holder
        End Sub

        Friend Sub Run()
            BackgroundServiceHolders.HoldThread(_holder)
        End Sub
    End Class

End Module
