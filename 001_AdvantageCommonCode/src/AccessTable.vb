''' <summary>
''' Describes one table of an AccessDatabase: its name, its column schema and, on request, its rows.
''' The constructor queries the OLE DB column schema restricted to this table name, then reads
''' COLUMN_NAME from that result, so the schema field must be set before getColumnNames runs; both
''' stay fixed afterwards. Rows are fetched through the connection's getTable only when loadData is
''' True. Otherwise data stays Nothing, as it does for every table that AccessDatabase.tablesByName
''' builds. searchTable hands this table, the search type, the value and the optional column name to
''' a new TableSearch and returns its matches.
''' </summary>
Public Class AccessTable
    Private ReadOnly _accessDatabase As AccessDatabase
    Private ReadOnly _tableName As String
    Private ReadOnly _columnsSchema As DataTable
    Private ReadOnly _columnNames As List(Of String)
    Private ReadOnly _data As DataTable

    Public Sub New(ByVal accessDatabase As AccessDatabase, ByVal tableName As String, Optional ByVal loadData As Boolean = False)
        _accessDatabase = accessDatabase
        _tableName = tableName
        _columnsSchema = getColumnsSchema()
        _columnNames = getColumnNames()
        If loadData Then
            _data = accessDatabase.connection.getTable(_tableName)
        End If
    End Sub

    Public ReadOnly Property connection As SecureDatabaseAccess
        Get
            Return _accessDatabase.connection
        End Get
    End Property

    Public ReadOnly Property columnsSchema As DataTable
        Get
            Return _columnsSchema
        End Get
    End Property

    Public ReadOnly Property columnNames As List(Of String)
        Get
            Return _columnNames
        End Get
    End Property

    Public ReadOnly Property data As DataTable
        Get
            Return _data
        End Get
    End Property

    Public ReadOnly Property name As String
        Get
            Return _tableName
        End Get
    End Property

    ''' <summary>
    ''' Positions of the columns of the OLE DB COLUMNS schema rowset that the searches and
    ''' comparisons read.
    ''' </summary>
    Public Enum schemaFields
        ColumnName = 3
        ColDataType = 11
    End Enum

    Public Function getColumnsSchema() As DataTable
        Return connection.getOleDbConnection.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, _tableName, Nothing})
    End Function

    Public Function getColumnNames() As List(Of String)
        Return (From row In columnsSchema Select columnName = row.Item("COLUMN_NAME").ToString).ToList
    End Function

    Public Function searchTable(ByVal searchType As SearchType, ByVal searchValue As Object, Optional ByVal columnNameToSearch As String = "") As List(Of CellLocation)
        Return (New TableSearch(Me, searchType, searchValue, columnNameToSearch)).matches
    End Function
End Class
