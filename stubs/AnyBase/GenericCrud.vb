Imports System.Data.SqlClient
Imports System.Reflection

''' <summary>
''' Stand-in for the AnyBase SQL Server library (not served): the members 004's StartupCoordinator
''' and DataCacheWriter call. A record type is a table of its name whose columns are its public
''' properties of simple types; the first of them is the key. Failures of the record calls are
''' collected in errors, not thrown.
''' </summary>
Public Class SqlServerConnectionDetail
    Public ReadOnly Property ConnectionString As String
    Public ReadOnly Property DatabaseName As String

    Public Sub New(server As String, port As Integer, database As String, user As String, password As String, options As Object)
        DatabaseName = database
        ConnectionString = New SqlConnectionStringBuilder With {.DataSource = server & "," & port, .InitialCatalog = database, .UserID = user, .Password = password}.ConnectionString
    End Sub
End Class

Public Class CrudError
    Public Property concatenatedError As String
End Class

Public Class SqlServerDatabase
    Private ReadOnly detail As SqlServerConnectionDetail

    Friend Sub New(detail As SqlServerConnectionDetail)
        Me.detail = detail
    End Sub

    Private Function Server() As SqlConnection
        Dim builder As New SqlConnectionStringBuilder(detail.ConnectionString) With {.InitialCatalog = "master"}
        Dim conn As New SqlConnection(builder.ConnectionString)
        conn.Open()
        Return conn
    End Function

    Public Function databaseExists() As Boolean
        Using conn = Server(), cmd As New SqlCommand("SELECT COUNT(*) FROM sys.databases WHERE name = @name", conn)
            cmd.Parameters.AddWithValue("@name", detail.DatabaseName)
            Return CInt(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    Public Sub createDatabase()
        Using conn = Server(), cmd As New SqlCommand("CREATE DATABASE [" & detail.DatabaseName.Replace("]", "]]") & "]", conn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Creates the table of T unless it is there; with dropFirst an existing one is replaced.
    ''' </summary>
    Public Sub createTable(Of T)(dropFirst As Boolean)
        Dim name As String = GetType(T).Name
        Dim columns As New List(Of String)
        For Each p In GenericCrud.Columns(GetType(T))
            columns.Add("[" & p.Name & "] " & SqlType(p.PropertyType))
        Next
        Dim sql As String = If(dropFirst, "IF OBJECT_ID(N'" & name & "') IS NOT NULL DROP TABLE [" & name & "]; ", "") &
            "IF OBJECT_ID(N'" & name & "') IS NULL CREATE TABLE [" & name & "] (" & String.Join(", ", columns) & ")"
        GenericCrud.Execute(detail, sql, Nothing)
    End Sub

    Private Shared Function SqlType(t As Type) As String
        Select Case Type.GetTypeCode(If(Nullable.GetUnderlyingType(t), t))
            Case TypeCode.Boolean : Return "BIT"
            Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.UInt16, TypeCode.UInt32 : Return "BIGINT"
            Case TypeCode.Single, TypeCode.Double : Return "FLOAT"
            Case TypeCode.Decimal : Return "DECIMAL(19,4)"
            Case TypeCode.DateTime : Return "DATETIME2"
            Case Else : Return "NVARCHAR(MAX)"
        End Select
    End Function
End Class

Public Class GenericCrud
    Private ReadOnly detail As SqlServerConnectionDetail
    Public ReadOnly Property database As SqlServerDatabase
    Public Property errors As New List(Of CrudError)

    Public Sub New(detail As SqlServerConnectionDetail)
        Me.detail = detail
        database = New SqlServerDatabase(detail)
    End Sub

    Friend Shared Function Columns(t As Type) As List(Of PropertyInfo)
        Return t.GetProperties(BindingFlags.Public Or BindingFlags.Instance).Where(
            Function(p) p.CanRead AndAlso p.GetIndexParameters().Length = 0 AndAlso
                        (p.PropertyType.IsPrimitive OrElse p.PropertyType Is GetType(String) OrElse p.PropertyType Is GetType(Decimal) OrElse p.PropertyType Is GetType(Date))).ToList()
    End Function

    Friend Shared Sub Execute(detail As SqlServerConnectionDetail, sql As String, values As List(Of Object))
        Using conn As New SqlConnection(detail.ConnectionString), cmd As New SqlCommand(sql, conn)
            If values IsNot Nothing Then
                For i As Integer = 0 To values.Count - 1
                    cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
                Next
            End If
            conn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Each record replaces the row with its key, or is added.
    ''' </summary>
    Public Sub replaceGenericRecordsHeldAsBaseType(records As IEnumerable)
        For Each record In records
            Dim cols = Columns(record.GetType())
            Dim values As List(Of Object) = cols.Select(Function(p) p.GetValue(record)).ToList()
            Dim table As String = "[" & record.GetType().Name & "]"
            Run("DELETE FROM " & table & " WHERE [" & cols(0).Name & "] = @p0; INSERT INTO " & table & " (" &
                String.Join(", ", cols.Select(Function(p) "[" & p.Name & "]")) & ") VALUES (" &
                String.Join(", ", Enumerable.Range(0, cols.Count).Select(Function(i) "@p" & i)) & ")", values)
        Next
    End Sub

    Public Sub updateGenericRecordsHeldAsBaseType(records As IEnumerable)
        For Each record In records
            Dim cols = Columns(record.GetType())
            Dim values As List(Of Object) = cols.Select(Function(p) p.GetValue(record)).ToList()
            Run("UPDATE [" & record.GetType().Name & "] SET " &
                String.Join(", ", Enumerable.Range(1, cols.Count - 1).Select(Function(i) "[" & cols(i).Name & "] = @p" & i)) &
                " WHERE [" & cols(0).Name & "] = @p0", values)
        Next
    End Sub

    ''' <summary>
    ''' Deletes from the table the rows whose key, the first column of firstRecord's type, is one of
    ''' the codes.
    ''' </summary>
    Public Sub deleteRecordsInCacheFormat(firstRecord As Object, codes As IDictionary, table As String)
        Dim key As String = Columns(firstRecord.GetType())(0).Name
        For Each code In codes.Keys
            Run("DELETE FROM [" & table & "] WHERE [" & key & "] = @p0", New List(Of Object) From {code})
        Next
    End Sub

    Private Sub Run(sql As String, values As List(Of Object))
        Try
            Execute(detail, sql, values)
        Catch ex As Exception
            errors.Add(New CrudError With {.concatenatedError = ex.Message})
        End Try
    End Sub
End Class
