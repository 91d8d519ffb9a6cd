' Wraps a SQLite connection with insert, update, delete, select and raw-statement helpers that run
' statements built by QueryBuilder. Write calls split their value rows into groups through
' ChunkIntoGroups. Each group goes to ExecuteWithMutex, which can hold a named system mutex, and
' then to ExecuteTransaction, which binds one command and commits it in a single transaction.
' Reads go through FillTableWithMutex and FillTable, which run the select once per parameter set
' into one DataTable. Both paths record CLR function failures in the shared _errors list and
' rethrow other SQLite failures with the SQL text attached. CrudError and CommandResult carry
' those failures and the result of each run.
Imports System.Data.SQLite
Imports System.Threading

Public Class Crud
  ''' <summary>
  ''' Every execution method uses this connection, and nothing in this class opens it. It must
  ''' already be open when it comes from DatabaseAccess, or BeginTransaction fails with an
  ''' InvalidOperationException.
  ''' </summary>
  Protected _connection As SQLiteConnection
  ''' <summary>
  ''' Collects errors that ExecuteTransaction and FillTable record instead of throwing. Nothing in
  ''' this class clears it, so entries build up across calls.
  ''' </summary>
  Protected _errors = New List(Of CrudError)

  ' called when the Library is connected to a database
  Public Sub New(libraryDatabaseName As String,
                 Optional companyNumber? As Integer = Nothing)
    ' Only the connection is kept from the DatabaseAccess object, and companyNumber is passed
    ' straight through to it.
    Dim dba = New DatabaseAccess(libraryDatabaseName, companyNumber)
    _connection = dba.connection
  End Sub

  Public Sub disconnectFromDatabase()
    ' A second call finds Nothing here and returns, so calling this twice does no harm.
    If _connection Is Nothing Then Return

    If _connection.State = ConnectionState.Open Then
      _connection.Close()
    End If
    ' After this, any read or write fails at BeginTransaction with a NullReferenceException, which
    ' the InvalidOperationException handlers do not catch.
    _connection = Nothing
  End Sub

  ''' <summary>
  ''' Returns the live list rather than a copy, so callers see later additions and can change it.
  ''' </summary>
  Friend Function GetErrors() As List(Of CrudError)
    Return _errors
  End Function

  ' delete one or more records
  ' =========================================================================
  Public Function deleteRecords(ByVal tableName As String,
                                ByVal whereFieldNames As List(Of String),
                                ByVal whereValues As List(Of List(Of Object)),
                                Optional mutexName As String = Nothing) As List(Of CommandResult)
    ' BuildDeleteStatement uses whereValues only to decide whether the WHERE part is emitted, and
    ' the values are bound later. With field names {id} and rows {{1},{2}}, one statement text
    ' runs twice, once per row.
    Dim sqlString = QueryBuilder.BuildDeleteStatement(tableName, whereFieldNames, whereValues)
    ' The same decoded prefix that BuildValueGroups gives BuildEqualityCondition is used here, so
    ' the parameter names line up with the placeholders in sqlString.
    Dim SQLiteParameterList = QueryBuilder.CreateNamedParameters(whereFieldNames, StringDecoder.Decode(1687649477))
    Return ExecuteBatches(sqlString, SQLiteParameterList, whereValues, mutexName)
  End Function

  ' execute a non-querical sql statement (e.g. insert, update, delete)
  ' =========================================================================
  Private Function ExecuteBatches(ByRef sqlString As String,
                                  ByRef sqliteParameterList As List(Of SQLiteParameter),
                                  ByRef sqliteParams As List(Of List(Of Object)),
                                  ByRef mutexName As String) As List(Of CommandResult)
    Dim commandResults = New List(Of CommandResult)
    ' Each group returned by ChunkIntoGroups runs in its own transaction, so if a later group
    ' fails, earlier groups are already committed.
    Dim modifiedSqliteParams = CollectionHelpers.ChunkIntoGroups(sqliteParams, LighterSettings.crudBatchSize)

    For Each modifiedSqliteParamsBatch In modifiedSqliteParams
      Dim resultSubset = ExecuteWithMutex(sqlString, sqliteParameterList, modifiedSqliteParamsBatch, mutexName)
      commandResults.AddRange(resultSubset)
    Next

    Return commandResults
  End Function

  Friend Function ExecuteWithMutex(ByVal sqlString As String,
                                   ByRef sqliteParameterList As List(Of SQLiteParameter),
                                   ByRef sqliteParams As List(Of List(Of Object)),
                                   mutexName As String) As List(Of CommandResult)
    Dim commandResults = New List(Of CommandResult)
    If mutexName IsNot Nothing Then
      ' A named mutex is visible to other processes, so all callers using the same name in any
      ' process take turns. False opens it without owning it until WaitOne returns.
      Dim namedMutex = New Mutex(False, mutexName)
      Using namedMutex
        namedMutex.WaitOne()
        Try
          commandResults = ExecuteTransaction(sqlString, sqliteParameterList, sqliteParams)
        Finally
          ' Releasing in Finally means an exception from the transaction does not leave other
          ' waiters blocked. Using then disposes the handle.
          namedMutex.ReleaseMutex()
        End Try
      End Using
    Else
      ' With no mutex name, the statement runs without any cross-process locking.
      commandResults = ExecuteTransaction(sqlString, sqliteParameterList, sqliteParams)
    End If
    Return commandResults
  End Function

  ' write sql
  ' =========================================================================
  Private Function ExecuteTransaction(ByVal sqlString As String,
                                      ByVal sqliteParameterList As List(Of SQLiteParameter),
                                      ByVal sqliteParams As List(Of List(Of Object))) As List(Of CommandResult)

    Dim commandResults = New List(Of CommandResult)

    ' execute sql
    If sqliteParams Is Nothing Then
      ' An empty list sends execution to the single unbound run below and keeps sqliteParams.Count
      ' usable in the error messages.
      sqliteParams = New List(Of List(Of Object))
    End If

    Try
      ' If Commit is not reached, disposing the transaction rolls back every row run inside it.
      Using transaction As SQLiteTransaction = _connection.BeginTransaction()
        Using cmd = New SQLiteCommand(_connection)
          cmd.CommandText = sqlString

          ' HasItems decides between running the statement once per value row and running it once
          ' with no bound values.
          If CollectionHelpers.HasItems(sqliteParams) Then
            ' declaring sqlite-parameters once (outside of loop) saves major processing time
            For Each namedParameter In sqliteParameterList
              ' The same parameter objects are reused for every row and only their values change.
              ' Each row must therefore list its values in the order of sqliteParameterList.
              cmd.Parameters.Add(namedParameter)
            Next

            For Each sqliteParam In sqliteParams
              For fieldIndex = 0 To sqliteParam.Count - 1
                ' Values are assigned by position. A row shorter than the parameter list leaves
                ' the remaining parameters holding the previous row's values, and a longer row
                ' fails on the parameter index.
                cmd.Parameters(fieldIndex).Value = sqliteParam(fieldIndex)
              Next

              Dim result = New CommandResult
              ' returns # of impacted rows
              result.numRowsAffected = cmd.ExecuteNonQuery()
              ' LastInsertRowId belongs to the connection. For an update or delete it still
              ' reports the most recent insert made on this connection.
              result.lastInsertRowId = _connection.LastInsertRowId
              commandResults.Add(result)
            Next
          Else
            ' Without rows, lastInsertRowId keeps its default of -1.
            Dim result = New CommandResult
            result.numRowsAffected = cmd.ExecuteNonQuery()
            commandResults.Add(result)
          End If
        End Using
        transaction.Commit()
      End Using
    Catch ex As SQLiteException
      ' CLR function errors are recorded rather than thrown. The transaction is left uncommitted,
      ' and the method returns whatever results were gathered before the failure.
      If ex.Message.StartsWith(StringDecoder.Decode(1687649488)) Then
        ' e.g. "SQL logic error Exception thrown by our CLR UserDefinedFunction and aggregate"
        Dim clrError = New CrudError(StringDecoder.Decode(1687649512), "Exception thrown by our CLR UserDefinedFunction and aggregate", ex)
        _errors.Add(clrError)
      ElseIf ex.Message.Contains(StringDecoder.Decode(1687649373)) Then
        ' Every other SQLite failure is rethrown with the original as the inner exception, most
        ' with the SQL text and the number of value rows appended.
        Throw New SQLiteException(ex.Message + StringDecoder.Decode(1687649400), ex)
      ElseIf ex.Message.Contains(StringDecoder.Decode(1687649767)) Then
        Throw New SQLiteException(ex.Message + " in table " + sqlString + " for " + sqliteParams.Count.ToString, ex)
      ElseIf ex.Message = StringDecoder.Decode(1687649694) Then
        Throw New SQLiteException(ex.Message + " ~ " + sqlString + " for " + sqliteParams.Count.ToString, ex)
      ElseIf ex.Message = StringDecoder.Decode(1687649576) Then
        Throw New SQLiteException(ex.Message + " in table " + sqlString + " for " + sqliteParams.Count.ToString, ex)
      Else
        Throw New SQLiteException(ex.Message + " (SQL Query: " + sqlString + " - " + sqliteParams.Count.ToString, ex)
      End If
    Catch ex As InvalidOperationException
      ' Raised, for example, when the connection is not open. It is rewrapped as a SQLiteException
      ' so callers handle a single exception type.
      Throw New SQLiteException(ex.Message + " (SQL Query: " + sqlString + " - " + sqliteParams.Count.ToString + " - you either called a method without checking if _connection is nothing or the method that uses the _connection is not allowed to call this method)", ex)
    End Try

    Return commandResults
  End Function

  ' execute read sql
  ' =========================================================================
  Friend Function FillTableWithMutex(ByVal sqlString As String,
                                     ByVal sqliteParams As List(Of List(Of SQLiteParameter)),
                                     ByVal mutexName As String) As DataTable

    Dim resultTable As DataTable = Nothing
    ' Uses the same locking pattern as ExecuteWithMutex, applied to reads.
    If mutexName IsNot Nothing Then
      Dim namedMutex = New Mutex(False, mutexName)
      Using namedMutex
        namedMutex.WaitOne()
        Try
          resultTable = FillTable(sqlString, sqliteParams)
        Finally
          namedMutex.ReleaseMutex()
        End Try
      End Using
    Else
      resultTable = FillTable(sqlString, sqliteParams)
    End If
    Return resultTable
  End Function

  Private Function FillTable(ByVal sqlString As String,
                             ByVal sqliteParams As List(Of List(Of SQLiteParameter))) As DataTable

    Dim resultTable = New DataTable
    ' Declared outside the loop and reused as the loop variable, so the handlers below can report
    ' the parameter set in use when a failure occurred. It stays empty when no sets are given.
    Dim appliedSqlitePramList As List(Of SQLiteParameter) = New List(Of SQLiteParameter)
    Try
      Using transaction As SQLiteTransaction = _connection.BeginTransaction()
        Using cmd = New SQLiteCommand(_connection)
          cmd.CommandText = sqlString

          ' bind parameters if available
          If CollectionHelpers.HasItems(sqliteParams) Then
            For Each appliedSqlitePramList In sqliteParams
              ' Cleared before each set because every set holds its own parameter objects, unlike
              ' the reused ones in ExecuteTransaction.
              cmd.Parameters.Clear()
              cmd.Parameters.AddRange(appliedSqlitePramList.ToArray)

              Using reader = cmd.ExecuteReader
                ' Every set loads into the same DataTable, so the rows returned for all sets build
                ' up in one result.
                resultTable.Load(reader)
              End Using
            Next
          Else
            Using reader = cmd.ExecuteReader
              resultTable.Load(reader)
            End Using
          End If
        End Using
        ' Reads also run inside a transaction, which is committed after all sets have been loaded.
        transaction.Commit()
      End Using

    Catch ex As SQLiteException
      ' CLR errors are handled as in ExecuteTransaction: recorded, not thrown. The partly filled
      ' table is then returned.
      If ex.Message.StartsWith(StringDecoder.Decode(1687649488)) Then
        ' e.g. "SQL logic error Exception thrown by our CLR UserDefinedFunction and aggregate"
        Dim clrError = New CrudError(StringDecoder.Decode(1687649512), "Exception thrown by our CLR UserDefinedFunction and aggregate", ex)
        _errors.Add(clrError)
      ElseIf ex.Message.Contains(StringDecoder.Decode(1687649373)) Then
        Throw New SQLiteException(ex.Message + StringDecoder.Decode(1687649400), ex)
      ElseIf ex.Message.Contains(StringDecoder.Decode(1687649767)) Then
        Throw New SQLiteException(ex.Message + " in table " + sqlString + " for " + CollectionHelpers.JoinItems(appliedSqlitePramList), ex)
      ElseIf ex.Message = StringDecoder.Decode(1687649576) Then
        Throw New SQLiteException(ex.Message + " in table " + sqlString + " for " + CollectionHelpers.JoinItems(appliedSqlitePramList), ex)
      ElseIf ex.Message.StartsWith("sql error 25: column index out of range ") And ex.Message.Contains("in SELECT") Then
        Throw New SQLiteException(ex.Message + " in table " + sqlString + " for " + CollectionHelpers.JoinItems(appliedSqlitePramList), ex)
      Else
        Throw New SQLiteException(ex.Message + " (SQL Query: " + sqlString + " - " + CollectionHelpers.JoinItems(appliedSqlitePramList), ex)
      End If
    Catch ex As InvalidOperationException
      Throw New SQLiteException(ex.Message + " (SQL Query: " + sqlString + " - " + CollectionHelpers.JoinItems(appliedSqlitePramList) + " - you either called a method without checking if _connection is nothing or the method that uses the _connection is not allowed to call this method)", ex)
    Catch ex As Exception
      ' Any remaining exception type is also converted to a SQLiteException, with its full
      ' ToString text appended.
      Throw New SQLiteException(" (SQL Query: " + sqlString + " - " + CollectionHelpers.JoinItems(appliedSqlitePramList) + StringDecoder.Decode(1687649827) + ex.ToString(), ex)
    End Try

    Return resultTable
  End Function

  ' insert records
  ' =========================================================================
  Public Function insertRecords(ByVal tableName As String,
                                ByVal insertFieldNames As List(Of String),
                                ByVal insertValues As List(Of List(Of Object)),
                                Optional mutexName As String = Nothing) As List(Of CommandResult)
    Dim commandResults = New List(Of CommandResult)
    Dim sqlString = QueryBuilder.BuildInsertStatement(tableName, insertFieldNames)
    ' Grouped as in ExecuteBatches, so each group is committed separately.
    Dim modifiedInsertValues = CollectionHelpers.ChunkIntoGroups(insertValues, LighterSettings.crudBatchSize)
    ' Uses the same decoded prefix that BuildInsertStatement applies through JoinPrefixedNames, so
    ' the parameter names match the inserted placeholders.
    Dim SQLiteParameterList = QueryBuilder.CreateNamedParameters(insertFieldNames, StringDecoder.Decode(1687650270))

    For Each insertValueSubsets In modifiedInsertValues
      Dim resultSubset = ExecuteWithMutex(sqlString, SQLiteParameterList, insertValueSubsets, mutexName)
      commandResults.AddRange(resultSubset)
    Next
    Return commandResults
  End Function

  ' select records
  ' =========================================================================
  Public Function readRecords(ByVal tableName As String,
                              ByVal selectFieldNames As List(Of String),
                              ByVal whereFieldNames As List(Of String),
                              ByVal whereValues As List(Of List(Of Object)),
                              Optional mutexName As String = Nothing) As DataTable

    Dim whereString As String = QueryBuilder.BuildValueGroups(whereFieldNames, whereValues)
    Dim sqlString = QueryBuilder.BuildSelectStatement(tableName, selectFieldNames, whereFieldNames, whereValues)
    ' Builds one complete parameter set per where row. FillTable runs the select once per set,
    ' with no grouping by crudBatchSize.
    Dim sqliteParams = QueryBuilder.CreateParameterSets(whereFieldNames, whereValues)
    Return FillTableWithMutex(sqlString, sqliteParams, mutexName)
  End Function

#Region "update record"
  ' update records
  ' =========================================================================
  Public Function updateRecord(ByVal tableName As String,
                               ByVal setFieldNames As List(Of String),
                               ByVal setValues As List(Of Object),
                               ByVal whereFieldNames As List(Of String),
                               ByVal whereValues As List(Of Object),
                               Optional mutexName As String = Nothing) As List(Of CommandResult)
    ' turn single values to lists
    Dim setValuesList = {setValues}.ToList
    ' Wrapping each list as the only element of an outer list lets one row reuse the multi-row
    ' updateRecords path.
    Dim whereValuesList = {whereValues}.ToList
    ' Set parameters use the prefix that BuildUpdateStatement passes to BuildSetList, and where
    ' parameters use the one BuildValueGroups uses, so each name matches its placeholder.
    Dim setSqliteParameterList = QueryBuilder.CreateNamedParameters(setFieldNames, StringDecoder.Decode(1687650278))
    Dim whereSqliteParameterList = QueryBuilder.CreateNamedParameters(whereFieldNames, StringDecoder.Decode(1687649477))
    Return updateRecords(tableName, setFieldNames, setSqliteParameterList, setValuesList, whereFieldNames, whereSqliteParameterList, whereValuesList, mutexName)
  End Function

  Public Function updateRecords(ByVal tableName As String,
                                ByVal setFieldNames As List(Of String),
                                ByRef setSqliteParameterList As List(Of SQLiteParameter),
                                ByVal setParams As List(Of List(Of Object)),
                                ByVal whereFieldNames As List(Of String),
                                ByRef whereSqliteParameterList As List(Of SQLiteParameter),
                                ByVal whereParams As List(Of List(Of Object)),
                                Optional mutexName As String = Nothing) As List(Of CommandResult)
    Dim commandResults = New List(Of CommandResult)
    ' The statement names only the set and where fields, and ExecuteTransaction binds the values
    ' per row.
    Dim sqlString = QueryBuilder.BuildUpdateStatement(tableName, setFieldNames, whereFieldNames)

    ' handle limitations ~ 1000
    Dim SqliteParameterList = setSqliteParameterList
    ' SqliteParameterList is the caller's set list itself, not a copy, so the where parameters are
    ' added onto that list. Set parameters come first, matching the column order AppendEach
    ' produces.
    SqliteParameterList.AddRange(whereSqliteParameterList)
    Dim modifiedSqliteParams = setParams
    CollectionHelpers.AppendEach(modifiedSqliteParams, whereParams) ' adds whereValues to the right side of insertValues - putting them into columns of their own
    Dim batchSize = LighterSettings.crudBatchSize
    ' Each group of combined set and where rows runs in its own transaction.
    Dim modifiedSqliteParamsBatches = CollectionHelpers.ChunkIntoGroups(modifiedSqliteParams, batchSize)

    For Each modifiedSqliteParamsBatch In modifiedSqliteParamsBatches
      Dim resultSubset = ExecuteWithMutex(sqlString, SqliteParameterList, modifiedSqliteParamsBatch, mutexName)
      commandResults.AddRange(resultSubset)
    Next

    Return commandResults
  End Function
#End Region

  ' write sql
  ' =========================================================================
  Public Function executeSql(ByVal sqlString As String,
                             ByRef sqliteParameterList As List(Of SQLiteParameter),
                             ByVal sqliteParams As List(Of List(Of Object)),
                             Optional ByVal mutexName As String = Nothing) As List(Of CommandResult)
    Dim commandResults = New List(Of CommandResult)

    ' execute sql
    If sqliteParameterList Is Nothing Then
      ' sqliteParameterList is ByRef, so a caller who passes a Nothing variable gets it replaced
      ' with this empty list.
      sqliteParameterList = New List(Of SQLiteParameter)
    End If
    If sqliteParams Is Nothing Then
      sqliteParams = New List(Of List(Of Object))
    End If

    If sqliteParams Is Nothing OrElse sqliteParams.Count = 0 Then
      ' if there are no parameters then there is only one batch
      Dim modifiedSqliteParamsBatchs = ExecuteWithMutex(sqlString, sqliteParameterList, sqliteParams, mutexName)
      commandResults.AddRange(modifiedSqliteParamsBatchs)
    Else
      ' handle limitations ~ 1000
      Dim modifiedSqliteParams = CollectionHelpers.ChunkIntoGroups(sqliteParams, LighterSettings.crudBatchSize)
      ' Each group runs in its own transaction, so earlier groups stay committed if a later one
      ' fails.
      For Each modifiedSqliteParamsBatch In modifiedSqliteParams
        Dim modifiedSqliteParamsBatchs = ExecuteWithMutex(sqlString, sqliteParameterList, modifiedSqliteParamsBatch, mutexName)
        commandResults.AddRange(modifiedSqliteParamsBatchs)
      Next
    End If

    Return commandResults
  End Function

End Class

''' <summary>
''' Holds a classified error: a type label, a message and the underlying exception, with the label
''' and message exposed as text through CollectionHelpers.ToText.
''' </summary>
Public Class CrudError
  Private ReadOnly _type As String
  Private ReadOnly _message As String
  Private ReadOnly _error As Exception

  Public ReadOnly Property concatenatedError As String
    Get
      ' Reads _error.Message directly, so it needs a non-null exception from either constructor.
      Return $"{errorType} - {errorMessage} - {_error.Message}"
    End Get
  End Property
  Public ReadOnly Property errorType As String
    Get
      Return CollectionHelpers.ToText(_type)
    End Get
  End Property
  Public ReadOnly Property errorMessage As String
    Get
      Return CollectionHelpers.ToText(_message)
    End Get
  End Property
  Public ReadOnly Property sqliteError As SQLiteException
    Get
      ' CType throws InvalidCastException when the stored exception is not a SQLiteException,
      ' which the general constructor allows.
      Return CType(_error, SQLiteException)
    End Get
  End Property

  Sub New(ByVal errorType As String, ByVal errorMessage As String, ByVal sqliteError As SQLiteException)
    _type = errorType
    _message = errorMessage
    _error = sqliteError
  End Sub
  ''' <summary>
  ''' Classifies the error by its message text. If neither pattern matches, _type and _message stay
  ''' Nothing and only the exception is kept.
  ''' </summary>
  Sub New(ByVal anyException As Exception)
    _error = anyException

    ' Paramterized Query Error: The SQL-Command has x parameters, but at least x+1 parameters were supplied
    ' Note: Typically n+1 may be correct, e.g. ID=@id on WHERE-clause for a INSERT-statement. The 1 is excess.
    '       This exception serves as a reminder to check if the counts are correct.

    If anyException.Message.StartsWith(StringDecoder.Decode(1687649488)) Then
      _type = StringDecoder.Decode(1687649512)
      _message = "Exception thrown by our CLR UserDefinedFunction and aggregate"
    ElseIf anyException.Message Like "The SQL-Command has*parameters, but at least*parameters were supplied" Then
      ' Like treats * as a wildcard, so a message such as "The SQL-Command has 2 parameters, but
      ' at least 3 parameters were supplied" takes this branch and sets no message.
      _type = StringDecoder.Decode(1687650191)
    End If

  End Sub

End Class

''' <summary>
''' The outcome of one statement run: there is one instance per bound row, or one for an unbound
''' run.
''' </summary>
Public Class CommandResult
  ' Numbers of rows affected by SQL command
  Public Property numRowsAffected As Integer = 0
  ' http://www.sqlite.org/lang_corefunc.html#last_insert_rowid
  ' The SQLite function last_insert_rowid() returns the ROWID of the last row insert from the database connection which invoked the function. The last_insert_rowid() SQL function is a wrapper around the sqlite3_last_insert_rowid() C/C++ interface function.
  ' The sqlite_last_insert_rowid() SQL function returns the ROWID of the last row insert from the connection in which the function was invoked, not from the last insert in the database. If a trigger is fired from the execution of an insert statement the programmer should take extra precautions. If after the insert, a trigger does another insert, calling last_insert_rowid() after the first insert will give the programmer the ID of the last insert done ON the trigger.
  ' http://www.sqlite.org/capi3ref.html#sqlite3_last_insert_rowid
  Public Property lastInsertRowId As Integer = -1
End Class
