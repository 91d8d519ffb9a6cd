Imports SQLighter
Imports System.Threading.Tasks

''' <summary>
''' Creates a list of changes made to tables in an Advantage Access database.
''' </summary>
''' <remarks></remarks>
Public Class DatabaseCompare

    ''' <summary>
    ''' The locks are Shared, so adds from all DatabaseCompare instances are serialized, even though
    ''' each instance has its own list.
    ''' </summary>
    Private Shared ReadOnly _changesLock As Object = New Object()
    Private Shared ReadOnly _errorsLock As Object = New Object()

    Private _changes As List(Of DatabaseChange) = New List(Of DatabaseChange)

    Private ReadOnly _database1 As AccessDatabase, _database2 As AccessDatabase
    ''' <summary>
    ''' Constructor of the compare that sets the connection strings to the database
    ''' to compare.
    ''' </summary>
    ''' <param name="applesConnection"></param>
    ''' <param name="orangesConnection"></param>
    ''' <remarks></remarks>
    Public Sub New(applesConnection As SecureDatabaseAccess, orangesConnection As SecureDatabaseAccess)

        ' database1 is the older side. Tables found only there are reported as TableDeleted, and
        ' tables found only in database2 as TableAdded.
        _database1 = New AccessDatabase(applesConnection)
        _database2 = New AccessDatabase(orangesConnection)

        ' Compare the list of table names in the first database to the list of table names in the second database
        Dim changes = compareTablesInDatabasesForAddsAndDeletes()

        ' Add the changes at the database / table level
        _changes.AddRange(changes)

        ' Each table's exception is collected here so that one failing table does not stop the
        ' others. Only tables of database1 are walked. Parallel.ForEach returns after every table
        ' is done, so _changes is complete when New returns. Table-level changes come first, but
        ' the order of field-level changes depends on which tables finish first.
        Dim errors As List(Of Exception) = New List(Of Exception)

        ' Do for every table in the first database
        Parallel.ForEach(_database1.tablesByName.Keys, Sub(tableName)
                                                           Dim databaseConversionTable1 As AccessTable = Nothing

                                                           Try
                                                               ' Access table objects
                                                               databaseConversionTable1 = New AccessTable(_database1, tableName, True)
                                                               Dim databaseConversionTable2 As AccessTable = New AccessTable(_database2, tableName, True)

                                                               ' Contains the list of differences detectedtableChanges at the table level
                                                               ' Compare rows and columns present in the table from both databases
                                                               Dim tableCompare As TableCompare = New TableCompare(databaseConversionTable1, databaseConversionTable2)

                                                               ' Add the changes at the field level
                                                               SyncLock _changesLock
                                                                   ' List(Of T) is not thread-safe, so adds from
                                                                   ' parallel tasks must be serialized.
                                                                   _changes.AddRange(tableCompare.tableChanges)
                                                               End SyncLock
                                                           Catch ex As Exception
                                                               SyncLock _errorsLock
                                                                   ' databaseConversionTable1 is still Nothing only
                                                                   ' when its own construction threw.
                                                                   If databaseConversionTable1 Is Nothing Then
                                                                       Console.WriteLine("Table not found in database two")
                                                                   Else
                                                                       Console.WriteLine("Error comparing table: " + databaseConversionTable1.name)
                                                                   End If
                                                                   ' A table missing from database2 is already reported as TableDeleted.
                                                                   If _database2.tableNames.Any(Function(item As String) item = tableName) Then
                                                                       errors.Add(ex)
                                                                   End If
                                                               End SyncLock
                                                           End Try

                                                       End Sub)

        If errors.Count > 0 Then
            Throw New AggregateException(errors)
        End If
    End Sub

    ''' <summary>
    ''' Returns the list of changes made to tables in the database
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property databaseChanges As List(Of DatabaseChange)
        Get
            ' Returns the live list, so changes a caller makes to it alter this instance's
            ' results.
            Return _changes
        End Get
    End Property

    ''' <summary>
    ''' Compares the tables in the databases for added and deleted tables.
    ''' For each added or deleted table, adds an entry to the table changes.
    ''' </summary>
    ''' <remarks></remarks>
    Private Function compareTablesInDatabasesForAddsAndDeletes() As List(Of DatabaseChange)
        Dim changes As New List(Of DatabaseChange)

        ' identify tables which are in database 1 and not database 2
        Dim deletedTables As List(Of String) = (From tableName In _database1.tableNames Where Not _database2.tableNames.Any(Function(item As String)
                                                                                                                                 Return item = tableName
                                                                                                                             End Function)).ToList

        ' identify tables which are in database 2 and not database 1
        Dim addedTables As List(Of String) = (From tableName In _database2.tableNames Where Not _database1.tableNames.Any(Function(item As String)
                                                                                                                               Return item = tableName
                                                                                                                           End Function)).ToList

        ' For each deleted table
        For Each deletedTable In deletedTables
            ' Create a new change to reflect only a change to the table ALone. The change 'group' (field, record)
            ' is irrelevant at this level.
            Dim tableChange As New DatabaseChange(DatabaseChange.DatabaseChangeType.TableDeleted, deletedTable)
            changes.Add(tableChange)
        Next
        ' For each added table
        For Each addedTable In addedTables
            ' Create a new change to reflect only a change to the table ALone. The change 'group' (field, record)
            ' is irrelevant at this level.
            Dim tableChange As New DatabaseChange(DatabaseChange.DatabaseChangeType.TableAdded, addedTable)
            changes.Add(tableChange)
        Next

        Return changes
    End Function

End Class
