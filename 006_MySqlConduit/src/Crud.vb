' Provides insert, replace, update, delete, select and scalar operations against a MySQL database
' reached through a DatabaseAccess connection, with statement text and parameter objects produced
' by SqlClauseBuilder. Write operations split their value rows into batches and may serialize each
' batch under a named system mutex. Each batch runs in its own transaction, which is retried after
' a randomized sleep when the failure looks like a deadlock; if no transactional attempt succeeds,
' the batch runs once more without a transaction. Failures are not thrown to callers but collected
' in the errors list. That list is replaced at the start of each transaction attempt, select and
' scalar query, so it must be read right after the call of interest.
Imports System.Threading
Imports MySql.Data.MySqlClient

Public Class Crud

    ''' <summary>
    ''' The loops below treat this as the total number of attempts: retry runs from 0 to 4, so with
    ''' 5 there are at most five executions and four sleeps between them.
    ''' </summary>
    Private _maxReTries As Integer = 5 'the number of times to retry a query if a retryable error is encountered

    ''' <summary>
    ''' Every command and transaction in this class runs on this object's single connection, so that
    ''' connection's state is shared by all calls.
    ''' </summary>
    Protected _database As DatabaseAccess

    Public ReadOnly Property database() As DatabaseAccess
        Get
            Return Me._database
        End Get
    End Property

    Public Sub New(serverAddress As String,
                   portNumber As Integer,
                   databaseName As String,
                   userName As String,
                   password As String)
        Me._database = New DatabaseAccess(serverAddress,
                                          portNumber,
                                          databaseName,
                                          userName,
                                          password)
    End Sub

    ''' <summary>
    ''' The parameter order differs from the first constructor: the password comes before the
    ''' database name, and the optional nullable company number is forwarded as given.
    ''' </summary>
    Public Sub New(serverAddress As String,
                   portNumber As Integer,
                   password As String,
                   libraryDatabaseName As String,
                   Optional companyNumber As Integer? = Nothing)
        Me._database = New DatabaseAccess(serverAddress,
                                          portNumber,
                                          password,
                                          libraryDatabaseName,
                                          companyNumber)
    End Sub

    ''' <summary>
    ''' Declared without a type, so the field holds the list as Object. Methods below replace it
    ''' with a new list rather than clearing it, so a list obtained earlier through errors stops
    ''' receiving new entries.
    ''' </summary>
    Protected _errors = New List(Of CrudError)
    Public ReadOnly Property errors As List(Of CrudError)
        Get
            Return Me._errors
        End Get
    End Property

    ''' <summary>
    ''' Shared and independent of any instance connection: the caller supplies a connection that
    ''' must already be open. Because the match uses LIKE, underscore and percent in the name act as
    ''' wildcards, so 'a_b' would also count a schema named 'axb'.
    ''' </summary>
    Public Shared Function databaseExists(serverConnection As MySqlConnection,
                                          databaseName As String) As Boolean
        Dim rvDatabaseExists As Boolean = False
        Dim sql As String = "SELECT COUNT(SCHEMA_NAME) FROM `INFORMATION_SCHEMA`.`SCHEMATA`
                             WHERE SCHEMA_NAME LIKE @databaseName"

        Using getDatabaseCommand As New MySqlCommand
            With getDatabaseCommand
                .Connection = serverConnection
                .CommandText = sql
                .Parameters.AddWithValue("@databaseName", databaseName)
                ' COUNT returns a 64-bit number that CInt narrows; any count above zero means at
                ' least one matching schema.
                rvDatabaseExists = (CInt(.ExecuteScalar) > 0)
            End With
        End Using

        Return rvDatabaseExists
    End Function

    ''' <summary>
    ''' Each inner list of whereValues is one row of values for the where parameters, in the order
    ''' of whereFieldNames. The statement runs once per row, and the affected counts are summed
    ''' across all batches.
    ''' </summary>
    Public Function deleteRecords(tableName As String,
                                  whereFieldNames As List(Of String),
                                  whereValues As List(Of List(Of Object)),
                                  Optional mutexName As String = Nothing) As Integer

        Dim sql As String = SqlClauseBuilder.BuildDeleteStatement(tableName, whereFieldNames, whereValues)
        ' The parameter objects are created once and reused for every row; only their values
        ' change per execution.
        Dim whereParameters As List(Of MySqlParameter) = SqlClauseBuilder.CreateParameters(whereFieldNames, "@where")

        Dim rvRecordsAffected As Integer = Me.executeCudQueriesInBatches(sql, whereParameters, whereValues, mutexName)

        Return rvRecordsAffected
    End Function

    ''' <summary>
    ''' Splits the rows into batches of QueryMetadata.GetBatchSize() and runs each through its own
    ''' executeCudQueries call. Each batch therefore gets its own transaction and mutex hold, and a
    ''' failure in a later batch does not undo batches already committed.
    ''' </summary>
    Private Function executeCudQueriesInBatches(ByRef sqlText As String,
                                                ByRef sqliteParameterList As List(Of MySqlParameter),
                                                ByRef sqliteParameterSets As List(Of List(Of Object)),
                                                ByRef mutexName As String) As Integer

        Dim rvNumberOfRecordsAffectedTotal As Integer = 0

        Dim parameterSetList As List(Of List(Of List(Of Object))) = CollectionHelpers.splitSqliteParameterList(sqliteParameterSets, QueryMetadata.GetBatchSize())
        For Each parameterSet As List(Of List(Of Object)) In parameterSetList
            rvNumberOfRecordsAffectedTotal += Me.executeCudQueries(sqlText, sqliteParameterList, parameterSet, mutexName)
        Next

        Return rvNumberOfRecordsAffectedTotal
    End Function

    ''' <summary>
    ''' Runs all the rows it is given as one unit, without further batching. When a mutex name is
    ''' given, the work is serialized with every thread or process that uses the same system-wide
    ''' mutex name.
    ''' </summary>
    Public Function executeCudQueries(sqlText As String,
                                      ByRef sqliteParameterList As List(Of MySqlParameter),
                                      ByRef sqliteParameterSets As List(Of List(Of Object)),
                                      Optional mutexName As String = Nothing) As Integer

        Dim rvNumberOfRecordsAffectedTotal As Integer = 0

        If mutexName Is Nothing Then
            rvNumberOfRecordsAffectedTotal = Me.executeCudQueriesInner(sqlText, sqliteParameterList, sqliteParameterSets)
        Else
            ' The mutex is created without initial ownership, so WaitOne blocks until it is
            ' acquired. The Finally releases it even when the inner call throws, and Using then
            ' disposes the handle.
            Using sqliteAccessMutex As Mutex = New Mutex(False, mutexName)
                sqliteAccessMutex.WaitOne()
                Try
                    rvNumberOfRecordsAffectedTotal = executeCudQueriesInner(sqlText, sqliteParameterList, sqliteParameterSets)
                Finally
                    sqliteAccessMutex.ReleaseMutex()
                End Try
            End Using
        End If

        Return rvNumberOfRecordsAffectedTotal
    End Function

    ''' <summary>
    ''' Retries the transactional execution. If no attempt succeeds, it falls back to running the
    ''' rows once more outside any transaction and returns that fallback's count.
    ''' </summary>
    Private Function executeCudQueriesInner(sqlText As String,
                                            ByRef sqliteParameterList As List(Of MySqlParameter),
                                            ByRef sqliteParameterSets As List(Of List(Of Object))) As Integer
        ' Because these parameters are ByRef, a Nothing passed in is replaced with an empty list
        ' in the caller's variable as well. With no rows, the statement later runs once without
        ' parameters.
        If sqliteParameterList Is Nothing Then
            sqliteParameterList = New List(Of MySqlParameter)
        End If

        If sqliteParameterSets Is Nothing Then
            sqliteParameterSets = New List(Of List(Of Object))
        End If

        'retry the query until the maximum number of retries is reached if a retryable errors is encountered
        Dim numberOfRecordsAffectedTotal As Integer = 0
        Dim querySucceeded As Boolean = False
        Dim retry As Integer
        For retry = 0 To _maxReTries - 1
            Try
                ' An exception here means the whole transaction was rolled back, so a retry
                ' re-executes every row of the batch.
                numberOfRecordsAffectedTotal = Me.executeCudQueriesInTransaction(sqlText, sqliteParameterList, sqliteParameterSets)
                querySucceeded = True
                Exit For
            Catch ex As MySqlException
                If isRetryableException(ex) Then
                    ' On the final attempt (retry 4 when there are five attempts) no sleep is
                    ' done. The error is recorded and the loop ends on its own, leaving
                    ' querySucceeded False.
                    If ( retry + 1 >= _maxReTries ) Then
                        Dim rssError As New CrudError(New ApplicationException("Deadlock encountered. Exceeding max retries.  Sql text is: " & sqlText))
                        _errors.Add(rssError)
                    Else
                        doSleep()
                    End If
                Else
                    ' A non-retryable database error ends the retry loop at once and goes straight
                    ' to the non-transactional fallback below.
                    Dim rssError As New CrudError(New ApplicationException("Error Code: " & ex.ErrorCode & ". SQL Exception encountered. Sql text is: " & sqlText))
                    _errors.Add(rssError)
                    Dim rssError2 As New CrudError(ex)
                    _errors.Add(rssError2)
                    Exit For
                End If
            Catch ex As Exception
                Dim rssError As New CrudError(New ApplicationException("Exception encountered. Sql text is: " & sqlText))
                _errors.Add(rssError)
                Dim rssError2 As New CrudError(ex)
                _errors.Add(rssError2)
                Exit For
            End Try
        Next retry

        'the query did not succeed in a transaction
        If Not querySucceeded Then
            ' This branch is reached both after the retries are exhausted and after any
            ' non-retryable failure. Errors added after the last transaction attempt remain,
            ' because the fallback below does not reset the list, and its own per-row errors are
            ' appended to them.
            Dim rssError As New CrudError(New ApplicationException("Deadlock encountered. Exceeding max retries.  Sql text is: " & sqlText))
            _errors.Add(rssError)
            'run the queries once more without a transaction, collecting any errors
            numberOfRecordsAffectedTotal = Me.executeCudQueriesNotInTransaction(sqlText, sqliteParameterList, sqliteParameterSets, Nothing, True)
        End If

        Return numberOfRecordsAffectedTotal
    End Function

    ''' <summary>
    ''' And binds tighter than Or in Visual Basic, so error number 1213 qualifies on its own, while
    ''' the error code qualifies only together with one of the two message prefixes. Both Or and And
    ''' evaluate both of their sides.
    ''' </summary>
    Private Function isRetryableException(ByRef ex As MySqlException) As Boolean
        Dim rv As Boolean = False
        'if the error code is 1213, which indicates a deadlock, or the error code is -2147467259 and the message indicates a lock conflict
        'then these are retryable errors
        If ( ex.Number = 1213 ) Or
            ( ex.ErrorCode = -2147467259 ) _
           And ( ( ex.Message.StartsWith("Cannot commit a transaction") ) Or
                    ( ex.Message.StartsWith("MySql.Data.MySqlClient.MySqlException (0x80004005): Deadlock found when trying to get lock") ) _
           ) Then
            rv = True
        End If

        Return rv
    End Function

    Private Sub doSleep()
        ' Rnd returns a value in [0, 1), so the pause ranges from 9000 to just under 11000
        ' milliseconds; for example, Rnd = 0.25 gives 10000 + 500 - 1000 = 9500 ms. The random
        ' spread staggers the retries of callers that hit the same lock.
        Thread.Sleep(CInt(10000 + Rnd() * 2000 - 1000))
    End Sub

    ''' <summary>
    ''' Resets the error list for each attempt, then runs every row on the shared connection inside
    ''' one transaction. Row errors are rethrown rather than collected, so any failure rolls back
    ''' all the rows.
    ''' </summary>
    Private Function executeCudQueriesInTransaction(sqlText As String,
                                                    ByRef sqliteParameterList As List(Of MySqlParameter),
                                                    ByRef sqliteParameterSets As List(Of List(Of Object))) As Integer
        Dim rvRecordsAffected As Integer = 0
        Dim goodCom As Boolean = False

        _errors = New List(Of CrudError)
        Using ts As MySqlTransaction = Me._database.connection.BeginTransaction
            Try
                rvRecordsAffected = Me.executeCudQueriesNotInTransaction(sqlText, sqliteParameterList, sqliteParameterSets, ts, False)
                goodCom = True
            Finally
                ' goodCom is set only after all rows have run, so an exception leaves it False.
                ' The rollback runs in Finally, and because there is no Catch the exception still
                ' propagates to the retry loop.
                If goodCom Then
                    ts.Commit()
                Else
                    ts.Rollback()
                End If
            End Try
        End Using

        Return rvRecordsAffected
    End Function

    ''' <summary>
    ''' Executes the statement once per value row on the shared connection, attaching the
    ''' transaction when one is given. With reThrow True, row failures are recorded in the error
    ''' list and skipped; with reThrow False, they propagate.
    ''' </summary>
    Private Function executeCudQueriesNotInTransaction(sqlText As String,
                                                       ByRef sqliteParameterList As List(Of MySqlParameter),
                                                       ByRef sqliteParameterSets As List(Of List(Of Object)),
                                                       ByRef sqliteTransaction As MySqlTransaction,
                                                       reThrow As Boolean) As Integer

        Dim rvNumberOfRecordsAffectedTotal As Integer = 0

        Using sqliteCommand As New MySqlCommand

            With sqliteCommand
                .Connection = Me._database.connection
                If sqliteTransaction IsNot Nothing Then
                    .Transaction = sqliteTransaction
                End If
                .CommandText = sqlText
                ' The timeout is 3600 seconds, so a single statement may run for up to one hour.
                .CommandTimeout = 3600
                If CollectionHelpers.isNotNullOrEmpty(sqliteParameterSets) Then
                    'add the parameters
                    For Each parameter As MySqlParameter In sqliteParameterList
                        .Parameters.Add(parameter)
                    Next
                    For Each parameterSet As List(Of Object) In sqliteParameterSets
                        'add the parameter values
                        For i As Integer = 0 To parameterSet.Count - 1
                            .Parameters(i).Value = parameterSet(i)
                        Next
                        ' Counts accumulate per row; for example, three rows affecting 1, 0 and 2
                        ' records give a total of 3.
                        rvNumberOfRecordsAffectedTotal += Me.executeCudNonQuery(sqliteCommand, reThrow)
                    Next
                Else
                    ' With no value rows, the statement is executed once as it stands, with no
                    ' parameters attached.
                    rvNumberOfRecordsAffectedTotal += Me.executeCudNonQuery(sqliteCommand, reThrow)
                End If
            End With

        End Using

        Return rvNumberOfRecordsAffectedTotal
    End Function

    ''' <summary>
    ''' Executes one command with its own retry loop. With reThrow False, every exception is
    ''' rethrown at once so the enclosing transaction can roll back. With reThrow True, a retryable
    ''' error sleeps and re-executes the same row up to _maxReTries times; any other failure is
    ''' recorded and contributes 0 for that row.
    ''' </summary>
    Private Function executeCudNonQuery(ByRef command As MySqlCommand,
                                        reThrow As Boolean) As Integer
        Dim rvAffectedRecordsCount As Integer = 0

        'retry the query until the maximum number of retries is reached if a retryable error is encountered
        Dim retry As Integer
        For retry = 0 To _maxReTries - 1
            Try
                ' Only a successful execution adds to the count, so a row that never succeeds
                ' contributes 0.
                rvAffectedRecordsCount += command.ExecuteNonQuery
                Exit For
            Catch ex As MySqlException
                If reThrow Then
                    If isRetryableException(ex) Then
                        If ( retry + 1 >= _maxReTries ) Then
                            Dim rssError As New CrudError(New ApplicationException("Deadlock encountered. Exceeding max retries.  Sql text is: " & command.CommandText))
                            _errors.Add(rssError)
                            Dim rssError2 As New CrudError(ex)
                            _errors.Add(rssError2)
                            Exit For
                        Else
                            doSleep()
                        End If
                    Else
                        Dim rssError As New CrudError(New ApplicationException("Error Code: " & ex.ErrorCode & ". SQL Exception encountered. Sql text is: " & command.CommandText))
                        _errors.Add(rssError)
                        Dim rssError2 As New CrudError(ex)
                        _errors.Add(rssError2)
                        Exit For
                    End If
                Else
                    ' Throw without an argument keeps the original stack trace for the caller.
                    Throw
                End If
            Catch ex As Exception
                If reThrow Then
                    Dim rssError As New CrudError(New ApplicationException("Exception encountered. Sql text is: " & command.CommandText))
                    _errors.Add(rssError)
                    Dim rssError2 As New CrudError(ex)
                    _errors.Add(rssError2)
                    Exit For
                Else
                    Throw
                End If
            End Try
        Next retry

        Return rvAffectedRecordsCount
    End Function

    ''' <summary>
    ''' Despite its name, this overload returns a DataTable. It runs a select, under the named
    ''' system mutex when one is given, and any failure shows only in the error list alongside a
    ''' partly or wholly empty table.
    ''' </summary>
    Friend Function ExecuteScalarLocked(sqlText As String,
                                        sqliteParameterSets As List(Of List(Of MySqlParameter)),
                                        mutexName As String) As DataTable
        Dim rvDt As DataTable = Nothing

        If mutexName Is Nothing Then
            rvDt = Me.executeSelectQueryNotInTransaction(sqlText, sqliteParameterSets)
        Else
            Using sqliteAccessMutex As Mutex = New Mutex(False, mutexName)
                sqliteAccessMutex.WaitOne()
                Try
                    rvDt = Me.executeSelectQueryNotInTransaction(sqlText, sqliteParameterSets)
                Finally
                    sqliteAccessMutex.ReleaseMutex()
                End Try
            End Using
        End If

        Return rvDt
    End Function

    ''' <summary>
    ''' Resets the error list, opens a transaction on the shared connection, and loads the results
    ''' of every parameter row into one DataTable. Errors are caught inside, so the commit below
    ''' always runs and the table holds whatever loaded before the failure.
    ''' </summary>
    Private Function executeSelectQueryNotInTransaction(sqlText As String,
                                                        sqliteParameterSets As List(Of List(Of MySqlParameter))) As DataTable
        Dim rvDt As New DataTable

        _errors = New List(Of CrudError)
        Using ts As MySqlTransaction = Me._database.connection.BeginTransaction

            Using sqliteCommand As New MySqlCommand
                With sqliteCommand
                    .Connection = Me._database.connection
                    .Transaction = ts
                    .CommandText = sqlText

                    Try
                        If CollectionHelpers.isNotNullOrEmpty(sqliteParameterSets) Then
                            For Each parameterSet As List(Of MySqlParameter) In sqliteParameterSets
                                ' Each row brings its own parameter objects, so the collection is
                                ' cleared before adding them; otherwise the previous row's
                                ' parameters would remain alongside the new ones.
                                .Parameters.Clear()
                                .Parameters.AddRange(parameterSet.ToArray)
                                Using sdr As MySqlDataReader = .ExecuteReader
                                    ' Loading into the same table adds each row's results to those
                                    ' already loaded rather than replacing them, so the results of
                                    ' all the where rows end up in one table.
                                    rvDt.Load(sdr)
                                End Using
                            Next
                        Else
                            Using sdr As MySqlDataReader = .ExecuteReader
                                rvDt.Load(sdr)
                            End Using
                        End If
                    Catch ex As Exception
                        Dim rssError As New CrudError(ex)
                        _errors.Add(rssError)
                    End Try
                End With
            End Using

            ts.Commit()

        End Using

        Return rvDt
    End Function

    ''' <summary>
    ''' This Object overload runs one parameter list through ExecuteScalar, under the named mutex
    ''' when a name is given.
    ''' </summary>
    Friend Function ExecuteScalarLocked(sqlText As String,
                                        sqliteParameterList As List(Of MySqlParameter),
                                        mutexName As String) As Object
        ' Starts as a plain new Object, not Nothing. If the query fails, that placeholder is
        ' returned, so callers learn of the failure only through the error list.
        Dim rvResult As New Object

        If mutexName Is Nothing Then
            rvResult = Me.executeScalarQuery(sqlText, sqliteParameterList)
        Else
            Using sqliteAccessMutex As Mutex = New Mutex(False, mutexName)
                sqliteAccessMutex.WaitOne()
                Try
                    rvResult = Me.executeScalarQuery(sqlText, sqliteParameterList)
                Finally
                    sqliteAccessMutex.ReleaseMutex()
                End Try
            End Using
        End If

        Return rvResult
    End Function

    ''' <summary>
    ''' Resets the error list first and runs without an explicit transaction; ExecuteScalar yields
    ''' the first column of the first result row.
    ''' </summary>
    Private Function executeScalarQuery(sqlText As String,
                                        sqliteParameterList As List(Of MySqlParameter)) As Object
        Dim rvResult As New Object

        _errors = New List(Of CrudError)
        Using sqliteCommand As New MySqlCommand

            With sqliteCommand
                .Connection = Me._database.connection
                .CommandText = sqlText
                Try
                    If CollectionHelpers.isNotNullOrEmpty(sqliteParameterList) Then
                        .Parameters.AddRange(sqliteParameterList.ToArray)
                    End If
                    rvResult = .ExecuteScalar
                Catch ex As Exception
                    Dim rssError As New CrudError(ex)
                    _errors.Add(rssError)
                End Try
            End With

        End Using

        Return rvResult
    End Function

    Public Function insertRecords(tableName As String,
                                  insertFieldNames As List(Of String),
                                  insertValues As List(Of List(Of Object)),
                                  Optional mutexName As String = Nothing) As Integer

        Dim rvNumberOfRecordsInserted As Integer = 0

        Dim sql As String = SqlClauseBuilder.BuildInsertStatement(tableName, insertFieldNames)
        Dim parameterSetList As List(Of List(Of List(Of Object))) = CollectionHelpers.splitSqliteParameterList(insertValues, QueryMetadata.GetBatchSize())
        Dim rowsInsertedForParameterSet As Integer
        Dim parameterList As List(Of MySqlParameter) = SqlClauseBuilder.CreateParameters(insertFieldNames, "@fieldData")
        For Each parameterSet As List(Of List(Of Object)) In parameterSetList
            ' Each batch is its own transaction, so earlier batches stay committed if a later one
            ' fails.
            rowsInsertedForParameterSet = Me.executeCudQueries(sql, parameterList, parameterSet, mutexName)
            rvNumberOfRecordsInserted += rowsInsertedForParameterSet
        Next

        Return rvNumberOfRecordsInserted
    End Function

    ''' <summary>
    ''' Follows the same flow as insertRecords, but uses the statement from BuildReplaceStatement;
    ''' the result is the sum of the counts the server reports for each executed row.
    ''' </summary>
    Public Function replaceRecords(tableName As String,
                                   replaceFieldNames As List(Of String),
                                   replaceValues As List(Of List(Of Object)),
                                   Optional mutexName As String = Nothing) As Integer

        Dim rvNumberOfRecordsReplaced As Integer = 0

        Dim sql As String = SqlClauseBuilder.BuildReplaceStatement(tableName, replaceFieldNames)
        Dim parameterList As List(Of MySqlParameter) = SqlClauseBuilder.CreateParameters(replaceFieldNames, "@fieldData")
        Dim parameterSetList As List(Of List(Of List(Of Object))) = CollectionHelpers.splitSqliteParameterList(replaceValues, QueryMetadata.GetBatchSize())
        Dim rowsReplacedForParameterSet As Integer
        For Each parameterSet As List(Of List(Of Object)) In parameterSetList
            rowsReplacedForParameterSet = Me.executeCudQueries(sql, parameterList, parameterSet, mutexName)
            rvNumberOfRecordsReplaced += rowsReplacedForParameterSet
        Next

        Return rvNumberOfRecordsReplaced
    End Function

    ''' <summary>
    ''' Each inner list of whereValues yields its own parameter set, and the results of all of them
    ''' are combined into the returned table. When a mutex is named, it is held for the whole read.
    ''' </summary>
    Public Function readRecords(tableName As String,
                                selectFieldNames As List(Of String),
                                whereFieldNames As List(Of String),
                                whereValues As List(Of List(Of Object)),
                                Optional mutexName As String = Nothing) As DataTable
        SqlClauseBuilder.BuildRowValues(whereFieldNames, whereValues)
        Dim sql As String = SqlClauseBuilder.BuildSelectStatement(tableName, selectFieldNames, whereFieldNames, whereValues)
        Dim whereParameterSetList As List(Of List(Of MySqlParameter)) = SqlClauseBuilder.CreateParameterRows(whereFieldNames, whereValues)

        Return Me.ExecuteScalarLocked(sql, whereParameterSetList, mutexName)
    End Function

    ''' <summary>
    ''' Wraps the single where row into a one-element list so the row-based builders can be reused.
    ''' vbNullString equals Nothing, so by default the mutex is skipped.
    ''' </summary>
    Public Function scalar(tableName As String,
                           selectField As String,
                           whereFieldNames As List(Of String),
                           whereValues As List(Of Object),
                           Optional mutexName As String = vbNullString) As Object
        SqlClauseBuilder.BuildRowValues(whereFieldNames, {whereValues}.ToList)
        Dim sql As String = SqlClauseBuilder.BuildSelectStatement(tableName,
                                                               {selectField}.ToList,
                                                               whereFieldNames,
                                                               {whereValues}.ToList)
        Dim whereParameterSetList As List(Of List(Of MySqlParameter)) = SqlClauseBuilder.CreateParameterRows(whereFieldNames, {whereValues}.ToList)

        ' First takes the parameter set of the one wrapped row and passes it to the Object
        ' overload of ExecuteScalarLocked.
        Return Me.ExecuteScalarLocked(sql, whereParameterSetList.First, mutexName)
    End Function

    ''' <summary>
    ''' Looks up the table in the schema the connection currently uses, without a mutex. A failed
    ''' query leaves the table empty and so reports False.
    ''' </summary>
    Public Function tableExists(tableName As String) As Boolean
        Dim sql As String = "SELECT table_name As name
                             FROM information_schema.tables
                             WHERE table_schema = @databaseName
                             AND table_name = @tableName"

        Dim rvDt As DataTable

        rvDt = Me.ExecuteScalarLocked(sql,
                                      {New List(Of MySqlParameter) From {New MySqlParameter("@databaseName", Me._database.connection.Database),
                                                                         New MySqlParameter("@tableName", tableName)}}.ToList,
                                      Nothing)

        ' One matching row is enough; the name comparison is exact, unlike the LIKE in
        ' databaseExists.
        Return ( rvDt.Rows.Count > 0 )
    End Function

    Public Function updateRecord(tableName As String,
                                 setFieldNames As List(Of String),
                                 setValues As List(Of Object),
                                 whereFieldNames As List(Of String),
                                 whereValues As List(Of Object),
                                 Optional mutexName As String = Nothing) As Integer

        Dim setValuesList As List(Of List(Of Object)) = {setValues}.ToList
        Dim whereValuesList As List(Of List(Of Object)) = {whereValues}.ToList

        Dim setParameterList As List(Of MySqlParameter) = SqlClauseBuilder.CreateParameters(setFieldNames, "@setFieldData")
        Dim whereParameterList As List(Of MySqlParameter) = SqlClauseBuilder.CreateParameters(whereFieldNames, "@where")

        Dim rvNumberOfRecordsUpdated As Integer = updateRecords(tableName,
                                                                setFieldNames,
                                                                setParameterList,
                                                                setValuesList,
                                                                whereFieldNames,
                                                                whereParameterList,
                                                                whereValuesList,
                                                                mutexName)

        Return rvNumberOfRecordsUpdated
    End Function

    ''' <summary>
    ''' Set and where parameters form one positional list, set parameters first, and the statement
    ''' runs once per value row, batch by batch.
    ''' </summary>
    Public Function updateRecords(tableName As String,
                                  setFieldNames As List(Of String),
                                  ByRef setSqliteParameterList As List(Of MySqlParameter),
                                  setParams As List(Of List(Of Object)),
                                  whereFieldNames As List(Of String),
                                  ByRef whereSqliteParameterList As List(Of MySqlParameter),
                                  whereParams As List(Of List(Of Object)),
                                  Optional mutexName As String = Nothing) As Integer
        Dim rvNumberOfRecordsUpdated As Integer = 0

        Dim sql As String = SqlClauseBuilder.BuildUpdateStatement(tableName, setFieldNames, whereFieldNames)

        ' This is the caller's list object, not a copy, so AddRange extends setSqliteParameterList
        ' in place by appending the where parameters after the set parameters.
        Dim parameterLength As List(Of MySqlParameter) = setSqliteParameterList
        parameterLength.AddRange(whereSqliteParameterList)

        ' parameters refers to the same list as setParams rather than a copy. Each row handed to
        ' executeCudQueries must hold its values in the combined parameter order, because binding
        ' is by position.
        Dim parameters As List(Of List(Of Object)) = setParams
        CollectionHelpers.append(parameters, whereParams)

        Dim updateSetParameterSetList As List(Of List(Of List(Of Object))) = CollectionHelpers.splitSqliteParameterList(parameters, QueryMetadata.GetBatchSize())
        Dim recordsUpdatedForParameterSet As Integer
        For Each parameterSet As List(Of List(Of Object)) In updateSetParameterSetList
            ' Each batch runs in its own transaction, and the per-batch counts are summed into the
            ' result.
            recordsUpdatedForParameterSet = Me.executeCudQueries(sql, parameterLength, parameterSet, mutexName)
            rvNumberOfRecordsUpdated += recordsUpdatedForParameterSet
        Next

        Return rvNumberOfRecordsUpdated
    End Function

End Class
