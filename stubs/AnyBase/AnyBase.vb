' Stand-in for the AnyBase SQL Server CRUD library, which is not served by any package registry.
' It keeps each database in memory, per server, port and database name, for the life of the
' process: tables are made from a record type's public fields and properties, and records are
' keyed by the code the record gives through its toCode function (the cache format).
Imports System.Reflection

Public Class SqlServerConnectionDetail
    Public ReadOnly server As String
    Public ReadOnly port As Integer
    Public ReadOnly databaseName As String
    Public ReadOnly user As String
    Public ReadOnly password As String

    Public Sub New(server As String, port As Integer, databaseName As String, user As String, password As String, options As Object)
        Me.server = server
        Me.port = port
        Me.databaseName = databaseName
        Me.user = user
        Me.password = password
    End Sub

    Friend ReadOnly Property Key As String
        Get
            Return (server & ":" & port & "/" & databaseName).ToLowerInvariant()
        End Get
    End Property
End Class

Public Class CrudError
    Public ReadOnly table As String
    Public ReadOnly code As String
    Public ReadOnly message As String

    Public Sub New(table As String, code As String, message As String)
        Me.table = table
        Me.code = code
        Me.message = message
    End Sub

    Public ReadOnly Property concatenatedError As String
        Get
            Return table & " " & code & ": " & message
        End Get
    End Property
End Class

''' <summary>
''' One database: its tables, each a map from record code to column values.
''' </summary>
Public Class DatabaseStore
    Private Shared ReadOnly servers As New Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, Object))))
    Private ReadOnly detail As SqlServerConnectionDetail

    Friend Sub New(detail As SqlServerConnectionDetail)
        Me.detail = detail
    End Sub

    Public Function databaseExists() As Boolean
        SyncLock servers
            Return servers.ContainsKey(detail.Key)
        End SyncLock
    End Function

    Public Sub createDatabase()
        SyncLock servers
            If Not servers.ContainsKey(detail.Key) Then servers(detail.Key) = New Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, Object)))(StringComparer.OrdinalIgnoreCase)
        End SyncLock
    End Sub

    ''' <summary>
    ''' An existing table is kept with its rows unless dropExisting is set.
    ''' </summary>
    Public Sub createTable(Of T)(dropExisting As Boolean)
        Dim db = Tables()
        SyncLock db
            If dropExisting OrElse Not db.ContainsKey(GetType(T).Name) Then db(GetType(T).Name) = New Dictionary(Of String, Dictionary(Of String, Object))
        End SyncLock
    End Sub

    ''' <summary>
    ''' The rows of a table, or Nothing when it does not exist.
    ''' </summary>
    Public Function getTable(tableName As String) As Dictionary(Of String, Dictionary(Of String, Object))
        Dim db = Tables()
        SyncLock db
            Return If(db.ContainsKey(tableName), db(tableName), Nothing)
        End SyncLock
    End Function

    Friend Function Tables() As Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, Object)))
        SyncLock servers
            If Not servers.ContainsKey(detail.Key) Then Throw New InvalidOperationException("Cannot open database " & detail.databaseName & " on " & detail.server)
            Return servers(detail.Key)
        End SyncLock
    End Function
End Class

Public Class GenericCrud
    Public ReadOnly database As DatabaseStore
    Public errors As New List(Of CrudError)

    Public Sub New(detail As SqlServerConnectionDetail)
        database = New DatabaseStore(detail)
    End Sub

    ''' <summary>
    ''' Each record replaces the row with the same code in the table named after its own type.
    ''' </summary>
    Public Sub replaceGenericRecordsHeldAsBaseType(records As IEnumerable)
        errors = New List(Of CrudError)
        For Each record As Object In records
            Dim rows = RowsFor(record.GetType().Name, CodeOf(record))
            If rows IsNot Nothing Then rows(CodeOf(record)) = ColumnsOf(record)
        Next
    End Sub

    ''' <summary>
    ''' Like replace, but a record whose code has no row is reported as an error.
    ''' </summary>
    Public Sub updateGenericRecordsHeldAsBaseType(records As IEnumerable)
        errors = New List(Of CrudError)
        For Each record As Object In records
            Dim code As String = CodeOf(record)
            Dim rows = RowsFor(record.GetType().Name, code)
            If rows Is Nothing Then Continue For
            If rows.ContainsKey(code) Then
                rows(code) = ColumnsOf(record)
            Else
                errors.Add(New CrudError(record.GetType().Name, code, "no row to update"))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Deletes the rows whose codes are the keys of codes, from the table of firstRecord's type.
    ''' </summary>
    Public Sub deleteRecordsInCacheFormat(Of TValue)(firstRecord As Object, codes As IDictionary(Of String, TValue), cacheTable As String)
        errors = New List(Of CrudError)
        If firstRecord Is Nothing Then
            errors.Add(New CrudError(cacheTable, String.Empty, "no record to name the table"))
            Return
        End If
        For Each code As String In codes.Keys
            Dim rows = RowsFor(firstRecord.GetType().Name, code)
            If rows IsNot Nothing Then rows.Remove(code)
        Next
    End Sub

    Private Function RowsFor(tableName As String, code As String) As Dictionary(Of String, Dictionary(Of String, Object))
        Dim rows As Dictionary(Of String, Dictionary(Of String, Object)) = Nothing
        Try
            rows = database.getTable(tableName)
        Catch ex As InvalidOperationException
            errors.Add(New CrudError(tableName, code, ex.Message))
            Return Nothing
        End Try
        If rows Is Nothing Then errors.Add(New CrudError(tableName, code, "table does not exist"))
        Return rows
    End Function

    Private Shared Function CodeOf(record As Object) As String
        Return CStr(record.GetType().InvokeMember("toCode", BindingFlags.InvokeMethod Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, record, Nothing))
    End Function

    Private Shared Function ColumnsOf(record As Object) As Dictionary(Of String, Object)
        Dim columns As New Dictionary(Of String, Object)
        For Each f As FieldInfo In record.GetType().GetFields(BindingFlags.Public Or BindingFlags.Instance)
            columns(f.Name) = f.GetValue(record)
        Next
        For Each p As PropertyInfo In record.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance)
            If p.CanRead AndAlso p.GetIndexParameters().Length = 0 Then columns(p.Name) = p.GetValue(record)
        Next
        Return columns
    End Function
End Class
