Imports SQLighter

''' <summary>
''' Searches all tables in a database for a value. Found values are loaded into Cell Location 
''' structures which indicate where the value is found in the database.
''' </summary>
''' <remarks></remarks>
Public MustInherit Class DatabaseSearch

#Region "Variables"

    ''' <summary>
    ''' The whole search runs in the constructor, so results are ready once New returns. Subclasses
    ''' only choose the search type.
    ''' </summary>
    Protected ReadOnly _database As AccessDatabase
    Protected ReadOnly _errors As List(Of Exception)
    Protected ReadOnly _tableNameToSearch As String
    Protected ReadOnly _method As Func(Of Object, List(Of CellLocation))

    Protected ReadOnly _matchedLocations As List(Of CellLocation)
    ''' <summary>
    ''' Shared locks serialize adds across every search instance at once.
    ''' </summary>
    Protected Shared ReadOnly _changesLock As Object = New Object()
    Protected Shared ReadOnly _errorsLock As Object = New Object()

#End Region

#Region "Properties"

    ''' <summary>
    ''' All cell locations where the value is found in a table or column are returned.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property matchedLocations As List(Of CellLocation)
        Get
            Return Me._matchedLocations
        End Get
    End Property

#End Region

#Region "Constructors"


    ''' <summary>
    ''' Searches a table for a value which can be a class instance. The object's ToString method is used to compare
    ''' the all tables in the database.
    ''' </summary>
    ''' <param name="searchType"></param>
    ''' <param name="searchValue"></param>
    ''' <param name="tableNameToSearch"></param>
    ''' <param name="columnNameToSearch"></param>
    ''' <remarks></remarks>
    Public Sub New(connection As SecureDatabaseAccess, searchType As SearchType, searchValue As Object, Optional tableNameToSearch As String = "", Optional columnNameToSearch As String = "")
        _database = New AccessDatabase(connection)

        _tableNameToSearch = tableNameToSearch
        _errors = New List(Of Exception)

        ' Tables are searched in parallel. When a table name is given, every table is still
        ' visited, but only the one with that exact name is searched.
        _matchedLocations = New List(Of CellLocation)()

        ' Do for every table in the first database
        Parallel.ForEach(_database.tablesByName, Sub(tableKeyValuePair)

                                                     Try

                                                         ' If the table name is blank, then we search every table.
                                                         ' if the table name is not blank...then only search in the specified table
                                                         If _tableNameToSearch = String.Empty Or _tableNameToSearch = tableKeyValuePair.Key Then
                                                             ' Contains the list of differences detectedtableChanges at the table level
                                                             ' Compare tables
                                                             Dim matchedLocations As List(Of CellLocation) = tableKeyValuePair.Value.searchTable(searchType, searchValue, columnNameToSearch)

                                                             ' Add the changes at the table level
                                                             SyncLock _changesLock
                                                                 ' Matches are added in task completion order, not
                                                                 ' table order.
                                                                 _matchedLocations.AddRange(matchedLocations)
                                                             End SyncLock
                                                         End If
                                                     Catch ex As Exception
                                                         ' A failure in one table is recorded and the other
                                                         ' tables carry on. matchedLocations then holds only
                                                         ' the matches from tables that succeeded.
                                                         SyncLock _errorsLock
                                                             _errors.Add(ex)
                                                         End SyncLock
                                                     End Try

                                                 End Sub)
        ' Errors are only written to the console. They are not returned or thrown to the caller.
        For Each _error In _errors
            Console.WriteLine(_error.ToString)
        Next
    End Sub


#End Region

End Class
