''' <summary>
''' Names of the settings the data cache writer reads: the cache database file, the MySQL server of
''' the unified-access mirror, the SQL Server of the unified-access services, and the debug flag.
''' Each key is its own name.
''' </summary>
Friend Module SettingKeys
    Friend Const DB_FILE As String = "DB_FILE"
    Friend Const IS_DEBUG As String = "IS_DEBUG"
    Friend Const AB_SERVER As String = "AB_SERVER"
    Friend Const AB_PORT As String = "AB_PORT"
    Friend Const AB_DB As String = "AB_DB"
    Friend Const UA_SQL_SERVER_SERVER As String = "UA_SQL_SERVER_SERVER"
    Friend Const UA_SQL_SERVER_PORT As String = "UA_SQL_SERVER_PORT"
    Friend Const UA_SQL_SERVER_DB As String = "UA_SQL_SERVER_DB"
    Friend Const UA_SQL_SERVER_USERNAME As String = "UA_SQL_SERVER_USERNAME"
    Friend Const UA_SQL_SERVER_PASSWORD As String = "UA_SQL_SERVER_PASSWORD"
End Module
