''' <summary>
''' Builds and upgrades the local settings and backup tables through DatabaseBase, using its
''' ExecuteBatch, ExecuteScalarString and SchemaVersion. CreateSchema makes the settings table,
''' records schema version 91 and creates the backup tables in their older shape. It then runs
''' OnSchemaLoaded with SchemaVersion set to 18 for a moment, so the version-19 upgrade adds the
''' newer columns and the default action row. The overridden OnSchemaLoaded runs that same upgrade
''' for any version below 19, and LoadPostBackupActions depends on the upgrade leaving exactly one
''' backupaction row.
''' </summary>
Friend NotInheritable Class DatabaseSetup
    Inherits DatabaseBase

    Friend Sub New(ByVal databasePath As String)
        MyBase.New(databasePath, False)
    End Sub

    Protected Overrides Sub CreateSchema()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Creating the settings table", 53500, 0, 0)
        ' IF NOT EXISTS lets this statement run on a file that already has the table without
        ' failing.
        MyBase.ExecuteBatch("CREATE TABLE IF NOT EXISTS settings (name TEXT PRIMARY KEY, value TEXT)", Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Saving the schema version", 53501, 0, 0)
        Dim sql As String = "INSERT INTO settings (name, value) VALUES ('SchemaVersion', '" & CStr(91) & "')"
        MyBase.ExecuteBatch(sql, Nothing, 0, False)
        CreateBackupTables()
        ' Setting 18 just before OnSchemaLoaded makes Integer.Parse("18") < 19 hold, so the fresh
        ' tables get the version-19 columns. The value is then set back to 91 to match the stored
        ' row.
        SchemaVersion = CStr(18)
        OnSchemaLoaded()
        SchemaVersion = CStr(91)
    End Sub

    Protected Overrides Sub OnSchemaLoaded()
        If Integer.Parse(SchemaVersion) < 19 Then
            UpgradeToVersion19()
        End If
    End Sub

    Private Sub CreateBackupTables()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Creating the backup notification table", 53502, 0, 0)
        MyBase.ExecuteBatch("CREATE TABLE IF NOT EXISTS backupnotification (id INTEGER PRIMARY KEY, userid INTEGER, employeename TEXT, emailaddress TEXT, ccuser INTEGER)", Nothing, 0, False)
        MyBase.ExecuteBatch("CREATE INDEX IF NOT EXISTS ix_backupnotification_userid ON backupnotification (userid)", Nothing, 0, False)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Creating the backup action table", 53503, 0, 0)
        MyBase.ExecuteBatch("CREATE TABLE IF NOT EXISTS backupaction (sendnotifications INTEGER, actiontotake TEXT, movebackupstofolder TEXT)", Nothing, 0, False)
    End Sub

    Private Sub UpgradeToVersion19()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Upgrading the backup action table", 53504, 0, 0)
        ' These two statements add the folder-size columns that CreateBackupTables leaves out.
        ' They have no IF NOT EXISTS, so they must run only on a table that lacks those columns.
        MyBase.ExecuteBatch("ALTER TABLE backupaction ADD COLUMN maintainmaximumbackupfoldersize INTEGER", Nothing, 0, False)
        MyBase.ExecuteBatch("ALTER TABLE backupaction ADD COLUMN maximumbackupfoldersizemb INTEGER", Nothing, 0, False)
        ' Clearing the table before the single insert leaves exactly one action row, which
        ' LoadPostBackupActions requires.
        MyBase.ExecuteBatch("DELETE FROM backupaction", Nothing, 0, False)
        ' This is an UPDATE, so it changes an existing NotificationsEnabled row and adds none if
        ' that row is missing.
        MyBase.ExecuteBatch("UPDATE settings SET value = '0' WHERE name = 'NotificationsEnabled'", Nothing, 0, False)
        ' These defaults are bound to @p0 through @p3 in order: an empty folder, the action
        ' "None", the size limit off, and a limit of 100.
        Dim values As New List(Of Object) From {String.Empty, "None", False, 100}
        Me.ExecuteBatch("INSERT INTO backupaction (movebackupstofolder, actiontotake, maintainmaximumbackupfoldersize, maximumbackupfoldersizemb) VALUES (@p0, @p1, @p2, @p3)", values, 0, False)
    End Sub

    Friend Function IsNotificationEnabled() As Boolean
        Dim enabled As Boolean = False
        Dim value As String = Me.ExecuteScalarString("NotificationsEnabled", 0, True)
        ' The Nothing check guards ToUpper. Only "1" or any casing of "true" counts as enabled.
        If value IsNot Nothing AndAlso (value = "1" Or value.ToUpper() = "TRUE") Then
            enabled = True
        End If
        Return enabled
    End Function

    Friend Function LoadPostBackupActions() As AutoBackupFunctions.PostBackupActions
        Dim actions As New AutoBackupFunctions.PostBackupActions()
        Dim table As DataTable = Globals.Exporter.ExecuteQuery("backupaction_SELECT", Nothing, 0)
        ' Exactly one row is required; zero rows or several rows throw RecoverableException
        ' instead of picking one.
        If table.Rows.Count = 1 Then
            Dim row As DataRow = table.Rows(0)
            actions.actionToTake = CStr(row("ActionToTake"))
            actions.moveBackupsToFolder = CStr(row("MoveBackupsToFolder"))
            actions.maintainMaximumBackupFolderSize = CBool(row("MaintainMaximumBackupFolderSize"))
            actions.maximumBackupFolderSizeMb = CInt(row("MaximumBackupFolderSizeMb"))
        Else
            Throw New AdvantageCommonCode.RecoverableException("The post backup actions could not be loaded")
        End If
        Return actions
    End Function

End Class
