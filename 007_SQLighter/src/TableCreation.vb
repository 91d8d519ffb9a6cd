''' <summary>
''' Creates the SQLite table for type T through a GenericCrud instance, optionally dropping any
''' existing table first. Both parameterized constructors build a TableBlueprint and immediately run
''' the create step, so constructing the object touches the database. The Friend constructor builds
''' the blueprint through an overridable hook. Every statement goes through ExecuteWithMutex with
''' the optional mutex name stored at construction.
''' </summary>
Public Class TableCreation(Of T)
    Protected ReadOnly _crud As GenericCrud
    Protected ReadOnly _mutexName As Object
    Protected _tableBlueprint As TableBlueprint(Of T)
    Friend Sub New(crud As GenericCrud, recreateIfItAlreadyExists As Boolean, Optional mutexName As String = Nothing)
        _crud = crud
        _mutexName = mutexName
        ' The blueprint must exist before createTable runs, because createTable reads the table
        ' name and the column definitions from it.
        createTableBlueprint()
        createTable(recreateIfItAlreadyExists)
    End Sub
    Public Sub New(libraryDatabaseName As String, Optional companyNumber As Integer? = Nothing, Optional recreateIfItAlreadyExists As Boolean = True, Optional mutexName As String = Nothing)
        _mutexName = mutexName
        _crud = New GenericCrud(libraryDatabaseName, companyNumber)
        ' This path builds the blueprint directly, so an override of createTableBlueprint does not
        ' run here.
        _tableBlueprint = New TableBlueprint(Of T)
        createTable(recreateIfItAlreadyExists)
    End Sub
    ''' <summary>
    ''' Leaves _crud and _tableBlueprint unset, so both must be assigned before createTable is
    ''' called.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Sub createTable(recreateIfItAlreadyExists As Boolean)
        Dim tableName As String = _tableBlueprint.GetTableName()
        ' Dropping first means any existing rows are lost. When this is False, the plain CREATE
        ' TABLE below fails in SQLite if the table already exists.
        If recreateIfItAlreadyExists = True Then
            'Not adding a check for null/nothing _tableName because all it does is drop the table if it exists.
            'Compilers generally won't let you not set a variable to something, and if SQL can handle it, it'll pick up the
            'SQL error and move on anyways.
            Dim dropSql As String = "DROP TABLE IF EXISTS " + tableName
            _crud.ExecuteWithMutex(dropSql, Nothing, Nothing, _mutexName)
        End If
        Dim creationQuery As String = "CREATE TABLE " + tableName + _tableBlueprint.GetCreateTableDefinition()
        _crud.ExecuteWithMutex(creationQuery, New List(Of Data.SQLite.SQLiteParameter), New List(Of List(Of Object)), _mutexName)
    End Sub
    Protected Overridable Sub createTableBlueprint()
        _tableBlueprint = New TableBlueprint(Of T)
    End Sub
    Private Sub CreateColumn(columnName As String, sqliteType As String)
        ' Text_131 formats the table, column and type into the statement. A SQLite failure is
        ' rethrown as a new exception naming the column, without the original exception as its
        ' inner exception.
        Dim query As String = String.Format(My.Resources.Text_131, _tableBlueprint.GetTableName(), columnName, sqliteType)
        Try
            _crud.ExecuteWithMutex(query, New List(Of Data.SQLite.SQLiteParameter), New List(Of List(Of Object)), _mutexName)
        Catch ex As Data.SQLite.SQLiteException
            Throw New Data.SQLite.SQLiteException("Unable to create column for referenced VB type due to SQL Error. The attempted column type that caused the error was """ + columnName + """, and the query string that was run is: ")
        End Try
    End Sub
    Private Sub CreateColumnForVisualBasicType(columnName As String, visualBasicTypeName As String)
        Dim sqliteType As String = Nothing
        ' An unmapped type name throws before any SQL runs, so no column creation is attempted.
        If LighterSettings.sqliteTypesByVisualBasicType.TryGetValue(visualBasicTypeName, sqliteType) = False Then
            Throw New NotImplementedException("Specific type of '" + visualBasicTypeName + "' can not be translated to a SQLite Type. ")
        End If
        CreateColumn(columnName, sqliteType)
    End Sub
End Class
