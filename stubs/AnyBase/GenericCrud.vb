' Stand-in for the AnyBase library's SQL Server record store (not served by any package
' registry). Without a SQL Server to write to, each call opens a connection to the server it was
' given and records why it could not store the records in errors, as the library reports failures.
Public Class SqlServerConnectionDetail
    Friend ReadOnly ConnectionString As String

    Public Sub New(server As String, port As Integer, database As String, user As String, password As String, options As Object)
        ConnectionString = "Server=" & server & "," & port & ";Database=" & database & ";User Id=" & user & ";Password=" & password & ";Connect Timeout=5"
    End Sub
End Class

Public Class CrudError
    Private ReadOnly _error As Exception

    Public Sub New(anyException As Exception)
        _error = anyException
    End Sub

    Public ReadOnly Property concatenatedError As String
        Get
            Return _error.GetType().Name & " - " & _error.Message
        End Get
    End Property
End Class

Public Class GenericCrud
    Public errors As New List(Of CrudError)
    Private ReadOnly _detail As SqlServerConnectionDetail

    Public Sub New(detail As SqlServerConnectionDetail)
        _detail = detail
    End Sub

    Public Sub replaceGenericRecordsHeldAsBaseType(records As IEnumerable)
        store()
    End Sub

    Public Sub updateGenericRecordsHeldAsBaseType(records As IEnumerable)
        store()
    End Sub

    Public Sub deleteRecordsInCacheFormat(firstRecord As Object, codes As Object, table As String)
        store()
    End Sub

    Private Sub store()
        Try
            Using connection As New Data.SqlClient.SqlConnection(_detail.ConnectionString)
                connection.Open()
            End Using
            Throw New NotSupportedException("This stand-in holds no SQL Server record mapping.")
        Catch ex As Exception
            errors.Add(New CrudError(ex))
        End Try
    End Sub
End Class
