Imports System.Data.Common
Imports System.Data.SQLite
Imports System.IO
Imports System.Threading
Imports AdvantageCommonCode
Imports MySql.Data.MySqlClient

''' <summary>
''' Subclasses supply CreateSchema and OnSchemaLoaded. Each instance owns one connection and one
''' lock, and all statements run under that lock.
''' </summary>
Friend MustInherit Class DatabaseBase

    ' Declarations
    Protected DatabaseName As String = Nothing
    Protected DataDirectory As String = Nothing
    Private databaseFullPath As String = String.Empty ' set in Initialize()
    Protected FileMustExist As Boolean = False

    Private isMySqlDatabase As Boolean = False

    ' SQLite and MySQL connection objects
    Protected SqliteConnection As SQLiteConnection = Nothing
    Protected MySqlConnection As MySqlConnection = Nothing
    Private connectionString As String = String.Empty
    ''' <summary>
    ''' One lock per instance serializes ExecuteBatch, ExecuteQuery and ExecuteScalarString on this
    ''' instance's connection. FillTable takes no lock when called directly.
    ''' </summary>
    Private threadLock As New Object
    ''' <summary>
    ''' Nothing until the schema check has run. After the check it holds CurrentSchemaVersion as
    ''' text.
    ''' </summary>
    Friend SchemaVersion As String

    ''' <summary>
    ''' The table returned by the last column lookup
    ''' </summary>
    Protected LastTable As DataTable = Nothing

    ''' <summary>
    ''' Set only at the end of getCurrentDbVersion.
    ''' </summary>
    Private schemaReady As Boolean = False

    ' Current version of the database schema
    Private Const CurrentSchemaVersion As Integer = 91

    Protected MustOverride Sub CreateSchema()
    Protected MustOverride Sub OnSchemaLoaded()

    ''' <summary>
    ''' Constructor - the data directory comes from the settings
    ''' </summary>
    ''' <param name="pDatabaseName"></param>
    ''' <param name="pIsMySqlDatabase"></param>
    ''' <remarks></remarks>
    Friend Sub New(ByVal pDatabaseName As String, ByVal pIsMySqlDatabase As Boolean)

        ' Set the database name
        Me.DatabaseName = pDatabaseName

        ' MySQL specific
        SetIsMySql(pIsMySqlDatabase)

        ' Set the database directory from the settings
        Me.DataDirectory = Settings.getValue(StringTable.GetString(-54360876))

        ' Call the sub to see if the database exists or not
        Initialize()

    End Sub

    ''' <summary>
    ''' This overload leaves the MySQL flag False, so commands and parameters use SQLite.
    ''' </summary>
    Friend Sub New(ByVal pDatabaseName As String, ByVal pDatabaseDirectory As String, ByVal pFileMustExist As Boolean)

        ' Set the database name and path from the provided values
        Me.DatabaseName = pDatabaseName
        Me.DataDirectory = pDatabaseDirectory

        ' Set whether the database file has to exist already
        Me.FileMustExist = pFileMustExist

        ' Call the sub to see if the database exists or not
        Initialize()

    End Sub

    ''' <summary>
    ''' Whether we are a MySQL database
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function IsMySql() As Boolean
        Return isMySqlDatabase
    End Function

    Protected Sub SetIsMySql(ByVal value As Boolean)
        isMySqlDatabase = value
    End Sub

    Friend Function IsSchemaReady() As Boolean
        Return schemaReady
    End Function

    Friend Sub SetSchemaReady(ByVal value As Boolean)
        schemaReady = value
    End Sub

    ''' <summary>
    ''' This sub goes through all the methods to set up the DB
    ''' </summary>
    ''' <remarks></remarks>
    Protected Friend Overridable Sub Initialize()

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54431886) & DatabaseName & StringTable.GetString(-54431913) & DataDirectory & StringTable.GetString(-54298159), 53000, 53, 0)

        Try

            ' Create the database directory if it doesn't exist
            createDatabaseDirectory(DataDirectory)

            ' Add the directory separator
            If Right(DataDirectory, 1) <> StringTable.GetString(-54300513) Then
                ' DataDirectory itself gains the trailing separator, so a second Initialize does
                ' not add another.
                DataDirectory &= StringTable.GetString(-54300513)
            End If

            ' Set the database full path
            databaseFullPath = DataDirectory & DatabaseName

            ' The file has to be there if so directed
            If FileMustExist AndAlso Not File.Exists(databaseFullPath) Then
                Throw New FileNotFoundException()
            End If

        Catch ex As Exception

            ' Log the failure
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, StringTable.GetString(-54431933) & databaseFullPath & StringTable.GetString(-54312632) & ex.Message, 53063, 0, 0)
            ' Rethrow it, so the constructor fails instead of building an object with no connection
            Throw

        End Try

        ' Set the connection string
        connectionString = StringTable.GetString(-54431847) & databaseFullPath & StringTable.GetString(-54431862)

        ' Try to open the file
        Try

            ' Log the opening of the database connection
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54431774) & DatabaseName & StringTable.GetString(-54431808) & databaseFullPath, 53001, 53, 0)

            ' Create the connection object
            SqliteConnection = New SQLiteConnection(connectionString)

            ' Try to open the connection
            Try

                ' Log an attempt to open the database file
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54432211) & DatabaseName & StringTable.GetString(-54432135), 53002, 53, 0)

                ' Attempt to open the DB connection
                SqliteConnection.Open()

            Catch ex As SQLiteException

                ' Log that we couldn't open, so it may not be there
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54431774) & DatabaseName & StringTable.GetString(-54432146) & databaseFullPath, 53003, 40, 0)

                ' Now try to create the file by appending the "create" flag to the end
                SqliteConnection = New SQLiteConnection(connectionString & StringTable.GetString(-54432170))

                ' Make another attempt to open the DB
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54432211) & DatabaseName, 53004, 40, 0)

                ' Open the DB connection
                SqliteConnection.Open()

            End Try

            ' Check the schema unless the file had to exist already
            If Not FileMustExist Then

                ' Log an attempt to check the database
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54432077) & DatabaseName & StringTable.GetString(-54432098), 53005, 40, 0)

                ' Check the version and create the schema if needed
                getCurrentDbVersion()

            End If

        Catch ex As Exception

            ' Log the exception and rethrow it
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, ex.GetType.ToString & StringTable.GetString(-54265416) & ex.Message & ex.StackTrace, 53006, 0, 0)

            ' Throw the exception, so that the application can shut itself down gracefully
            Throw

        End Try

    End Sub

    Private Sub setupMySQLdb()

        ' Log what we are doing
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54431886) & DatabaseName & StringTable.GetString(-54432113), 53064, 53, 0)

        ' Set the connection string
        connectionString = StringTable.GetString(-54432015) & Settings.getValue(StringTable.GetString(-54361295)) & StringTable.GetString(-54432017) & Settings.getValue(StringTable.GetString(-54361309)) & StringTable.GetString(-54432038) & Settings.getValue(StringTable.GetString(-54361325)) & StringTable.GetString(-54432456) & DatabaseName

        ' Attempt to open the DB connection
        Try

            ' Try to open the connection
            Try

                MySqlConnection = New MySqlConnection(connectionString)

                ' Attempt to open the DB connection
                MySqlConnection.Open()

            Catch myEx As MySqlException

                ' Only these two messages are acted on. Any other MySqlException falls through,
                ' and the schema check still runs.
                If myEx.Message.Contains(StringTable.GetString(-54432469)) Then

                    ' Log what happened
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, StringTable.GetString(-54432394), 53065, 0, 0)

                    ' We will assume that the database just hasn't been created
                ElseIf myEx.Message.Contains(StringTable.GetString(-54432346)) Then

                    ' Create the database
                    setupMySqlDatabase()

                End If

            Catch innerEx As Exception

                ' Stop here, no database, or some other exception
                Debugger.Break()

            End Try

            ' Check the schema unless the database had to exist already
            If Not FileMustExist Then

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54432077) & DatabaseName & StringTable.GetString(-54432098), 53066, 0, 0)

                ' Check the version and create the schema if needed
                getCurrentDbVersion()

            End If

        Catch ex As Exception

            ' Log the exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, StringTable.GetString(-54432369) & DatabaseName & StringTable.GetString(-54432292) & ex.ToString, 53078, 0, 0)

        End Try

        Debugger.Break()

    End Sub

    Private Sub setupMySqlDatabase()

        ' Set the connection string without a schema
        connectionString = StringTable.GetString(-54432015) & Settings.getValue(StringTable.GetString(-54361295)) & StringTable.GetString(-54432017) & Settings.getValue(StringTable.GetString(-54361309)) & StringTable.GetString(-54432038) & Settings.getValue(StringTable.GetString(-54361325))

        Try

            ' Close the current connection
            MySqlConnection.Close()
            MySqlConnection = Nothing

            ' Open a connection to the server
            MySqlConnection = New MySqlConnection(connectionString)

            MySqlConnection.Open()

            ' Create the command
            Dim sqlCmd As String = StringTable.GetString(-54432316) & DatabaseName

            ' Create the database
            ExecuteBatch(sqlCmd, CType(Nothing, List(Of Object)), 0, False)

            ' Set the connection string with the schema
            connectionString = StringTable.GetString(-54432015) & Settings.getValue(StringTable.GetString(-54361295)) & StringTable.GetString(-54432017) & Settings.getValue(StringTable.GetString(-54361309)) & StringTable.GetString(-54432038) & Settings.getValue(StringTable.GetString(-54361325)) & StringTable.GetString(-54432456) & DatabaseName

            ' Close the connection
            MySqlConnection.Close()
            MySqlConnection = Nothing

            ' Open a new connection
            MySqlConnection = New MySqlConnection(connectionString)

            ' Attempt to open the DB connection
            MySqlConnection.Open()

        Catch ex As MySqlException

            ' Log it
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, StringTable.GetString(-54432741) & DatabaseName & StringTable.GetString(-54432679) & ex.Message, 53066, 0, 0)

        End Try

    End Sub

    ''' <summary>
    ''' Only the SQLite connection is closed here, and MySqlConnection is left as it is. CShort
    ''' throws OverflowException for a callingLine above 32767.
    ''' </summary>
    Friend Sub CloseConnection(ByVal callingLine As Integer)

        ' Log what we're doing
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54432700) & DatabaseName, 53007, CShort(callingLine), 0)

        ' Do we have a connection already - Close and set to Nothing
        If SqliteConnection IsNot Nothing Then

            ' If we have an open connection, close it
            If SqliteConnection.State = ConnectionState.Open Then

                ' Log a database closing
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54432615) & DatabaseName & StringTable.GetString(-54432631), 53008, CShort(callingLine), 0)

                ' Close the database if still open
                SqliteConnection.Close()

            End If

            ' Release the object
            SqliteConnection = Nothing

        End If

        ' Log that the connection is closed
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54432615) & DatabaseName & StringTable.GetString(-54432544), 53009, CShort(callingLine), 0)

    End Sub

    ''' <summary>
    ''' IO and access errors are logged and swallowed, and Initialize goes on to fail later at open.
    ''' Other exceptions, such as an invalid path, reach the first catch in Initialize.
    ''' </summary>
    Private Sub createDatabaseDirectory(ByVal dbDirectory As String)

        Try

            ' Attempt to create the directory
            If Not Directory.Exists(dbDirectory) Then

                ' Create the directory if it does not exist
                Directory.CreateDirectory(dbDirectory)

            End If

        Catch ex As IOException

            ' Log it and bail
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, StringTable.GetString(-54432570) & dbDirectory & StringTable.GetString(-54432998), 53010, 0, 0)
            Exit Sub

        Catch ex As UnauthorizedAccessException

            ' Log it and bail
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, StringTable.GetString(-54432570) & dbDirectory & StringTable.GetString(-54432957), 53011, 0, 0)
            Exit Sub

        End Try

    End Sub

    Private Sub getCurrentDbVersion()

        Dim sqlQuery As String = StringTable.GetString(-54433276)

        Try

            ' Store the version
            SchemaVersion = ExecuteScalarString(sqlQuery, 0, False)

            ' Did we get a null reply, if so, create this from scratch
            If SchemaVersion Is Nothing Then

                ' Log what we are doing
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54432615) & DatabaseName & StringTable.GetString(-54433186), 53012, 0, 0)

                ' Now create it
                CreateSchema()

            End If

            ' Runs on both a fresh and an existing schema, before the stored version number is
            ' raised.
            OnSchemaLoaded()

            ' Upgrade the stored version number if it is older
            If Integer.Parse(SchemaVersion) < Integer.Parse(CStr(CurrentSchemaVersion)) Then

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54433101) & DatabaseName & StringTable.GetString(-54433117) & CStr(CurrentSchemaVersion), 53013, 0, 0)

                Dim sqlCmd As String = StringTable.GetString(-54433137) & CStr(CurrentSchemaVersion) & StringTable.GetString(-54301379)
                ExecuteBatch(sqlCmd, CType(Nothing, List(Of Object)), 0, False)

            End If

            ' Save the current version number
            SchemaVersion = CStr(CurrentSchemaVersion)

            ' Log the version number
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54433064) & DatabaseName & StringTable.GetString(-54433067) & SchemaVersion, 53014, 0, 0)

        Catch ex As SQLiteException

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54432615) & DatabaseName & StringTable.GetString(-54433186), 53015, 0, 0)
            CreateSchema()

        Catch ex As MySqlException

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54432615) & DatabaseName & StringTable.GetString(-54433186), 53077, 0, 0)
            CreateSchema()

        End Try

        ' Not reached if CreateSchema throws again from a catch above, or if the version fails to
        ' parse.
        SetSchemaReady(True)

    End Sub

    Friend Function ExecuteBatch(ByVal sqlCommand As String,
                                 ByVal parameters As List(Of Object),
                                 ByVal callingLine As Integer,
                                 ByVal getLastRowId As Boolean) As PageState

        Dim retCode As New PageState

        Try

            Try

                ' Loop trying to obtain database resources so we don't barf and close something out from under ourselves
                Dim retries As Integer = 0
                ' Each attempt takes the lock, runs the statement and leaves with Exit Do on
                ' success. A failure sleeps 1000 ms while still holding the lock, so other threads
                ' on this instance wait too. Retries 0 to 4 each sleep, and the failure at retries
                ' = 5 rethrows, so a call can hold the lock for about five seconds.
                SyncLock threadLock
                    Do

                        ' Does this happen one thread at a time?
                        SyncLock threadLock

                            Try

                                Using sqlCmd As DbCommand = commandObject(sqlCommand)

                                    If parameters IsNot Nothing Then
                                        For Each param As Object In parameters
                                            ' List order must match placeholder order in sqlCommand.
                                            Dim newParam As DbParameter = parameter()
                                            newParam.Value = param
                                            sqlCmd.Parameters.Add(newParam)
                                        Next
                                    End If

                                    retCode.SetCount(sqlCmd.ExecuteNonQuery)

                                    retCode.SetEnabled(True)

                                    Exit Do

                                End Using

                            Catch ex As Exception

                                ' These errors are not retried
                                If ex.Message.StartsWith(StringTable.GetString(-54433476)) Then
                                    Throw
                                End If

                                If ex.Message.Contains(StringTable.GetString(-54433500)) Then
                                    Throw
                                End If

                                If ex.Message = StringTable.GetString(-54433536) Then
                                    Throw
                                End If

                                ' Give up after five retries
                                If retries >= 5 Then

                                    Dim parameterList As String = String.Empty
                                    If parameters IsNot Nothing Then
                                        For Each param As Object In parameters
                                            parameterList &= StringTable.GetString(-54354758) & param.ToString
                                        Next
                                    End If

                                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54433453) & ex.Message & StringTable.GetString(-54433400) & sqlCommand & StringTable.GetString(-54433284) & parameterList, 53052, 0, callingLine)
                                    Throw

                                End If

                                If ex.Message.Contains(StringTable.GetString(-54433300)) Then
                                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54433735), 53020, 0, callingLine)
                                Else
                                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54433772) & ex.Message & StringTable.GetString(-54298159), 53051, 0, callingLine)
                                End If

                                ' Stop retrying when the application is busy
                                If Globals.Busy Then
                                    Exit Do
                                End If

                                Thread.Sleep(1000)
                                retries += 1

                            End Try

                        End SyncLock

                    Loop

                    ' Get the last inserted row id if so directed
                    If getLastRowId Then

                        ' Read while the lock is still held, this is the last insert of this call.
                        ' An id above 2147483647 makes CInt throw, and the outer
                        ' catch logs it.
                        retCode.SetLimit(CInt(SqliteConnection.LastInsertRowId))

                    End If
                End SyncLock

            Catch sqlEx As SQLiteException

                Dim message As String = sqlEx.Message
                Dim eventLogLevel As EventLogWriter.LogLevel = EventLogWriter.LogLevel.Critical
                ' A message equal to this string is rethrown out of this catch. The outermost
                ' catch then logs it, so ExecuteBatch still returns normally.
                If sqlEx.Message = StringTable.GetString(-54433536) Then
                    Throw
                End If
                If message.StartsWith(StringTable.GetString(-54433476)) Then
                    Dim parameterList As String = String.Empty
                    If parameters IsNot Nothing Then
                        ' Report the first parameter of the statement
                        For Each param As Object In parameters
                            parameterList &= StringTable.GetString(-54354758) & param.ToString
                            Exit For
                        Next
                    End If

                    message &= StringTable.GetString(-54433709) & parameterList
                    eventLogLevel = EventLogWriter.LogLevel.Warning
                End If

                EventLogWriter.WriteLog(eventLogLevel, StringTable.GetString(-54433607) & sqlEx.GetType.ToString & StringTable.GetString(-54265416) & message, 53021, 0, callingLine)

            Catch myEx As MySqlException

                Dim message As String = myEx.Message
                Dim eventLogLevel As EventLogWriter.LogLevel = EventLogWriter.LogLevel.Critical
                If myEx.Message = StringTable.GetString(-54433536) Then
                    Throw
                End If
                If message.StartsWith(StringTable.GetString(-54433476)) Then
                    Dim parameterList As String = String.Empty
                    If parameters IsNot Nothing Then
                        ' Report the first parameter of the statement
                        For Each param As Object In parameters
                            parameterList &= StringTable.GetString(-54354758) & param.ToString
                            Exit For
                        Next
                    End If

                    message &= StringTable.GetString(-54433709) & parameterList
                    eventLogLevel = EventLogWriter.LogLevel.Warning
                End If

                EventLogWriter.WriteLog(eventLogLevel, StringTable.GetString(-54433607) & myEx.GetType.ToString & StringTable.GetString(-54265416) & message, 53074, 0, callingLine)

            Catch opEx As InvalidOperationException

                ' Logged at Warning and swallowed, and the caller gets the unset result.
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54433618) & opEx.Message & opEx.StackTrace, 53023, 0, callingLine)

            End Try

        Catch abortEx As ThreadAbortException

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54433600), 53079, 0, callingLine)

        Catch ex As Exception

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, StringTable.GetString(-54434040) & ex.GetType.ToString & StringTable.GetString(-54265416) & ex.Message, 53024, 0, callingLine)

        End Try

        Return retCode

    End Function

    Friend Function ExecuteBatch(Of T As List(Of Object))(ByVal sqlCommand As String,
                                 ByVal parameterList As List(Of T),
                                 ByVal callingLine As Integer,
                                 ByVal getLastRowId As Boolean) As PageState

        ' Init the return object
        Dim retCode As New PageState

        ' Set the default to fail
        retCode.SetEnabled(False)

        Try

            Try

                ' Loop trying to obtain database resources so we don't barf and close something out from under ourselves
                Dim retries As Integer = 0
                Do

                    ' Does this happen one thread at a time?
                    SyncLock threadLock

                        Try

                            Using sqlCmd As DbCommand = commandObject(sqlCommand)

                                ' All rows run in one transaction. If any row fails before Commit,
                                ' disposing the uncommitted transaction rolls it back, so a retry
                                ' runs every row again from the first.
                                Using transaction As SQLiteTransaction = SqliteConnection.BeginTransaction()

                                    If parameterList IsNot Nothing Then

                                        ' Set up the parameters
                                        For Each firstValue As Object In parameterList.First

                                            ' Add the parameter generically so it works with both SQLite and MySQL
                                            sqlCmd.Parameters.Add(parameter())

                                        Next

                                        ' Now loop through the rows and execute the statement for each
                                        For Each parameterListItem As List(Of Object) In parameterList

                                            If parameterListItem IsNot Nothing Then

                                                ' Values are bound by position. A row shorter than
                                                ' the first keeps the previous row's values in its
                                                ' trailing slots. A Nothing row runs again with all
                                                ' of the previous row's values.
                                                For i As Integer = 0 To parameterListItem.Count - 1

                                                    ' Set the value to the current row's value
                                                    sqlCmd.Parameters(i).Value = parameterListItem(i)

                                                Next

                                            End If

                                            ' Count is overwritten for each row. Rows affecting 1,
                                            ' 1 and 0 rows leave Count at 0.
                                            retCode.SetCount(sqlCmd.ExecuteNonQuery)

                                        Next

                                    Else

                                        ' Call the method
                                        retCode.SetCount(sqlCmd.ExecuteNonQuery)

                                    End If

                                    ' Commit the transaction
                                    transaction.Commit()

                                End Using

                                ' Flag success
                                retCode.SetEnabled(True)

                                Exit Do

                            End Using

                        Catch ex As Exception

                            ' Give up after five retries
                            If retries >= 5 Then

                                Dim parameterCount As String = String.Empty
                                parameterCount = CStr(parameterList.Count)
                                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54433453) & ex.Message & StringTable.GetString(-54433400) & sqlCommand & StringTable.GetString(-54433284) & parameterCount, 53053, 0, callingLine)
                                Throw

                            End If

                            If ex.Message.Contains(StringTable.GetString(-54433300)) Then
                                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54433735), 53054, 0, callingLine)
                            Else
                                ' When this message appears, the batch stops without retrying and
                                ' is flagged Locked with Enabled still False. The row id is not
                                ' read after that.
                                If ex.Message.Contains(StringTable.GetString(-54433476)) Then
                                    retCode.SetLocked(True)
                                    Exit Do
                                End If
                                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54433772) & ex.Message & StringTable.GetString(-54298159), 53055, 0, callingLine)
                            End If

                            Thread.Sleep(1000)
                            retries += 1

                        End Try

                    End SyncLock

                Loop

                ' Get the last inserted row id if so directed
                If getLastRowId And Not retCode.GetLocked() Then
                    ' And evaluates both sides. The row id is read after the lock is released, so
                    ' it is the last insert on the connection at that moment. CInt throws
                    ' OverflowException above 2147483647, and the outer catch logs it.
                    retCode.SetLimit(CInt(SqliteConnection.LastInsertRowId))
                End If

            Catch sqlEx As SQLiteException

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, StringTable.GetString(-54433607) & sqlEx.GetType.ToString & StringTable.GetString(-54265416) & sqlEx.Message, 53056, 0, callingLine)

            Catch myEx As MySqlException

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, StringTable.GetString(-54433607) & myEx.GetType.ToString & StringTable.GetString(-54265416) & myEx.Message, 53071, 0, callingLine)

            Catch opEx As InvalidOperationException

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54433618) & opEx.Message & opEx.StackTrace, 53059, 0, callingLine)

            End Try

        Catch ex As Exception

            ' Log the exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, StringTable.GetString(-54434040) & ex.GetType.ToString & StringTable.GetString(-54265416) & ex.Message, 53060, 0, callingLine)

        End Try

        ' Return an object
        Return retCode

    End Function

    ''' <summary>
    ''' Execute a SQL query and return the result as a table
    ''' </summary>
    ''' <param name="sqlStatement"></param>
    ''' <param name="sqlParameters"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ExecuteQuery(ByVal sqlStatement As String, ByVal sqlParameters As List(Of Object), ByVal callingLine As Integer) As DataTable

        ' Init the return object
        Dim retDataTable As DataTable = Nothing

        Try

            ' One thread at a time
            SyncLock threadLock

                Try

                    'Execute the SQL and get a table back
                    retDataTable = FillTable(SqliteConnection, sqlStatement, sqlParameters, callingLine)

                Catch sqlEx As SQLiteException

                    ' Log the error message
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, StringTable.GetString(-54433607) & sqlEx.GetType.ToString & StringTable.GetString(-54265416) & sqlEx.Message & sqlEx.StackTrace, 53028, 0, callingLine)

                Catch myEx As MySqlException

                    ' Log the error message
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, StringTable.GetString(-54433607) & myEx.GetType.ToString & StringTable.GetString(-54265416) & myEx.Message & myEx.StackTrace, 53068, 0, callingLine)

                End Try

            End SyncLock

        Catch ex As Exception

            ' Do nothing if we are aborting the thread
            If ex.GetType IsNot GetType(ThreadAbortException) Then

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, StringTable.GetString(-54434040) & ex.GetType.ToString & StringTable.GetString(-54265416) & ex.Message, 53032, 0, callingLine)

            End If

        End Try

        ' Return the result
        Return retDataTable

    End Function

    ''' <summary>
    ''' The command is bound to whichever connection object the field holds at call time.
    ''' </summary>
    Private Function commandObject(ByVal sqlQuery As String) As DbCommand

        Dim dbCmd As DbCommand = Nothing
        If Me.IsMySql() Then
            dbCmd = New MySqlCommand(sqlQuery, MySqlConnection)
        Else
            dbCmd = New SQLiteCommand(sqlQuery, SqliteConnection)
        End If
        Return dbCmd

    End Function

    ''' <summary>
    ''' Parameters are unnamed, so they bind to placeholders in list order.
    ''' </summary>
    Private Function parameter() As DbParameter

        Dim dbPrm As DbParameter = Nothing

        If Me.IsMySql() Then

            ' Add a MySQL parameter
            dbPrm = New MySqlParameter

        Else

            ' Add a SQLite parameter
            dbPrm = New SQLiteParameter

        End If

        Return dbPrm

    End Function

    ''' <summary>
    ''' Execute a SQL query and load the result into a table
    ''' </summary>
    ''' <param name="dbConn"></param>
    ''' <param name="sqlQuery"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function FillTable(ByRef dbConn As SQLiteConnection, ByVal sqlQuery As String, ByVal parameters As List(Of Object), ByVal pCallingLine As Integer) As DataTable

        ' Create a new object
        Dim dt As New DataTable

        Try

            Using dbCmd As DbCommand = commandObject(sqlQuery)

                dbCmd.CommandText = sqlQuery

                If parameters IsNot Nothing Then
                    For Each param As Object In parameters
                        ' Add the parameter generically so it works with both SQLite and MySQL
                        Dim newParam As DbParameter = parameter()

                        newParam.Value = param
                        dbCmd.Parameters.Add(newParam)
                    Next
                End If

                Using dbReader As DbDataReader = dbCmd.ExecuteReader()
                    ' DataTable.Load applies key and null constraints taken from the reader
                    ' schema. Loading inside a DataSet with EnforceConstraints off keeps duplicate
                    ' or null values from throwing.
                    Using ds As New DataSet
                        ds.EnforceConstraints = False
                        ds.Tables.Add(dt)
                        dt.Load(dbReader)
                        ' The table is detached before the DataSet is disposed so it can be
                        ' returned on its own.
                        ds.Tables.Remove(dt)
                        dbReader.Close()
                    End Using
                End Using

            End Using

        Catch ex As Exception

            ' Do nothing if we are aborting the thread
            If ex.Message <> StringTable.GetString(-54433536) AndAlso
                ex.GetType IsNot GetType(ThreadAbortException) Then

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, StringTable.GetString(-54434040) & ex.GetType.ToString & StringTable.GetString(-54265416) & ex.Message & StringTable.GetString(-54433937) & sqlQuery & StringTable.GetString(-54433961) & ex.StackTrace, 53035, 0, pCallingLine)

            End If

        End Try

        ' Return the datatable
        Return dt

    End Function

    ''' <summary>
    ''' Returns Nothing on any error. With logErrors False the inner failure is not logged at all.
    ''' </summary>
    Friend Function ExecuteScalarString(ByVal sqlQuery As String, ByVal callingLine As Integer, ByVal logErrors As Boolean) As String

        Try

            ' One thread at a time
            SyncLock threadLock

                Try

                    Dim dbCmd As DbCommand

                    If Me.IsMySql() Then
                        dbCmd = New MySqlCommand(sqlQuery, MySqlConnection)
                    Else
                        dbCmd = New SQLiteCommand(sqlQuery, SqliteConnection)
                    End If

                    ' Return the value from the table
                    Using dbCmd
                        Return dbCmd.ExecuteScalar.ToString
                    End Using

                Catch ex As Exception

                    ' Do nothing if we are aborting the thread
                    If logErrors AndAlso
                        ex.Message <> StringTable.GetString(-54433536) AndAlso
                        ex.GetType IsNot GetType(ThreadAbortException) Then

                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, StringTable.GetString(-54433859) & ex.GetType.ToString & StringTable.GetString(-54265416) & ex.Message & StringTable.GetString(-54433937) & sqlQuery & StringTable.GetString(-54433961) & ex.StackTrace, 53042, 0, callingLine)

                    End If

                End Try

            End SyncLock

        Catch ex As Exception

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, StringTable.GetString(-54434040) & ex.GetType.ToString & StringTable.GetString(-54265416) & ex.Message, 53045, 0, callingLine)

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' The argument is only read, even though it is passed ByRef.
    ''' </summary>
    Friend Shared Function CreateMySqlParameter(ByRef pValue As Object) As MySqlParameter

        ' Return a MySqlParameter object
        Return New MySqlParameter With {.Value = pValue}

    End Function

    ''' <summary>
    ''' The statement takes two positional values, key first and value second.
    ''' </summary>
    Friend Sub InsertLogEntry(ByVal key As Integer, ByVal value As String, ByVal callingLine As Integer)

        ExecuteBatch(StringTable.GetString(-54433894), New List(Of Object) From {key, value}, callingLine, False)

    End Sub

    ''' <summary>
    ''' Write a message to the log table
    ''' </summary>
    ''' <param name="level"></param>
    ''' <param name="moduleKind"></param>
    ''' <param name="message"></param>
    ''' <param name="callingLine"></param>
    ''' <remarks></remarks>
    Friend Sub LogMessage(ByVal level As EventLogWriter.LogLevel, ByVal moduleKind As ModuleNameHelper.ModuleKind, ByVal message As String, ByVal callingLine As Integer)

        Dim sqlCmd As String = StringTable.GetString(-54433838)

        ' Three positional values, in the order level tag, module display name, message.
        Dim parameters As New List(Of Object) From {EventLogWriter.GetLevelTag(level), ModuleNameHelper.GetModuleDisplayName(moduleKind), message}

        ExecuteBatch(sqlCmd, parameters, callingLine, False)

    End Sub

    Protected Sub UpdateRowIfExists(ByVal tableName As String, ByVal columnName As String, ByVal sourceColumnName As String, ByVal whereClause As String, ByVal parameters As List(Of Object))

        ' Check that there is something to update
        Dim sqlQuery As String = StringTable.GetString(-54434302) & tableName & StringTable.GetString(-54434202) & columnName & StringTable.GetString(-54434119) & tableName & StringTable.GetString(-54301379)
        Dim dt As DataTable = ExecuteQuery(sqlQuery, Nothing, 0)

        ' A failed count query comes back as an empty table and ends here with a warning.
        If dt.Rows.Count = 0 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54434166) & columnName & StringTable.GetString(-54434060), 0, 0, 0)
            Return
        End If

        If dt.Rows(0)(0) = 0 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54354958) & tableName & StringTable.GetString(-54434060), 0, 0, 0)
            Return
        End If

        ' Create the SQL statement
        Dim sqlCmd As String = Nothing
        ' tableName, columnName, sourceColumnName and whereClause go into the SQL text verbatim.
        ' Only the values in parameters are bound.
        If sourceColumnName IsNot Nothing Then
            sqlCmd = StringTable.GetString(-54374046) & tableName & StringTable.GetString(-54265421) & sourceColumnName & StringTable.GetString(-54434104) & sourceColumnName & StringTable.GetString(-54268008) & columnName & StringTable.GetString(-54301312) & tableName
        Else
            sqlCmd = StringTable.GetString(-54374046) & tableName & StringTable.GetString(-54434504) & columnName & StringTable.GetString(-54301312) & tableName
        End If

        If whereClause IsNot Nothing Then
            sqlCmd &= StringTable.GetString(-54360102) & whereClause
        End If

        Try

            ExecuteBatch(sqlCmd, parameters, 0, False)

        Catch ex As Exception

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, StringTable.GetString(-54434514) & ex.ToString, 53050, 0, 0)

        End Try

    End Sub

    Protected Function ColumnExists(ByVal tableName As String, ByVal columnName As String) As Boolean

        ' The full column listing is kept in LastTable for the caller to inspect after the check.
        LastTable = ExecuteQuery(StringTable.GetString(-54434532) & tableName & StringTable.GetString(-54325462), Nothing, 0)

        ' columnName goes into a DataTable filter expression verbatim. A failed lookup returns an
        ' empty table, so the result is False.
        Return (LastTable.Select(StringTable.GetString(-54434554) & columnName & StringTable.GetString(-54301379)).Length <> 0)

    End Function

End Class
