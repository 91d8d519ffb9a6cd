''' <summary>
''' Reads the table catalogue of an OLE DB database through the supplied SecureDatabaseAccess and
''' caches it in three lazily filled fields. The schema rowset is fetched with "TABLE" in the
''' table-type restriction, so only ordinary tables are listed. tableNames takes the TABLE_NAME
''' column of that rowset, and tablesByName wraps each name in an AccessTable, whose constructor
''' queries that table's column schema. Each cache is filled on first read and kept for the object's
''' lifetime, so tables added later are not seen. tableNames runs its own schema query instead of
''' reusing tableSchemas.
''' </summary>
Public Class AccessDatabase
    Private ReadOnly _connection As SecureDatabaseAccess
    Private _tableSchemas As DataTable
    Private _tableNames As List(Of String)
    Private _tablesByName As Dictionary(Of String, AccessTable)

    Public Sub New(ByVal connection As SecureDatabaseAccess)
        _connection = connection
    End Sub

    Public ReadOnly Property connection As SecureDatabaseAccess
        Get
            Return _connection
        End Get
    End Property

    Public ReadOnly Property tablesByName As Dictionary(Of String, AccessTable)
        Get
            If _tablesByName Is Nothing Then
                _tablesByName = getTables()
            End If
            Return _tablesByName
        End Get
    End Property

    Public ReadOnly Property tableSchemas As DataTable
        Get
            If _tableSchemas Is Nothing Then
                _tableSchemas = getTableSchemas()
            End If
            Return _tableSchemas
        End Get
    End Property

    Public ReadOnly Property tableNames As List(Of String)
        Get
            If _tableNames Is Nothing Then
                _tableNames = getTableNames()
            End If
            Return _tableNames
        End Get
    End Property

    Private Function getTables() As Dictionary(Of String, AccessTable)
        Dim theMap As New Dictionary(Of String, AccessTable)

        For Each tableName In tableNames
            Dim aTable As New AccessTable(Me, tableName)
            theMap.Add(tableName, aTable)
        Next

        Return theMap
    End Function

    Private Function getTableSchemas() As DataTable
        Return connection.getOleDbConnection.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
    End Function

    Private Function getTableNames() As List(Of String)
        Return (From row In getTableSchemas Select tableName = row.Item("TABLE_NAME").ToString).ToList
    End Function
End Class
