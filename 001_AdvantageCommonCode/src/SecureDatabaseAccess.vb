Imports System.Data
Imports System.Data.OleDb
Imports System.IO.Path
Imports Ionic.Zip

''' <summary>
''' Wraps one open Jet OLE DB connection that uses a workgroup file. Because the constructor is
''' private, instances come only from getConnection, and callers must call close when done. The
''' shared helpers open, use and close their own connection on each call.
''' </summary>
Public Class SecureDatabaseAccess
    Private dbConnection As System.Data.OleDb.OleDbConnection = Nothing

    Private Sub New()
    End Sub

    Public Shared Function getConnection(ByVal databaseFullPath As String, workGroupFilePath As String, ByVal userId As String,
                                         ByVal password As String) _
                            As SecureDatabaseAccess
        Dim conn As New SecureDatabaseAccess
        conn.dbConnection = Nothing

        Dim connStr As String = ""
        ' The builder quotes values that contain semicolons or quotes, so a path or password with
        ' ';' cannot split into extra keys.
        Dim dbProperties As New OleDbConnectionStringBuilder
        dbProperties("Provider") = "Microsoft.Jet.OLEDB.4.0"
        dbProperties("Data Source") = databaseFullPath
        dbProperties("Jet OLEDB:System Database") = workGroupFilePath
        dbProperties("User ID") = userId
        dbProperties("Password") = password
        connStr = dbProperties.ConnectionString

        conn.dbConnection = New System.Data.OleDb.OleDbConnection(connStr)
        ' If the file, the workgroup file or the credentials are rejected, Open throws straight to
        ' the caller and no instance is returned.
        conn.dbConnection.Open()

        getConnection = conn
    End Function

    ''' <summary>
    ''' Returns the live connection, so any command a caller builds on it shares this instance's
    ''' open state.
    ''' </summary>
    Public Function getOleDbConnection() As OleDbConnection
        Return dbConnection
    End Function

    Public Function executeReadQuery(ByVal sqlStatement As String) As DataTable
        Dim dat As DataTable = Nothing
        Dim cmd As New OleDbCommand()

        cmd.Connection = dbConnection
        cmd.CommandText = sqlStatement
        Dim da As OleDbDataAdapter = New OleDbDataAdapter(cmd)
        Dim ds As DataSet = New DataSet
        ' Fill runs the SQL and loads its first result set, which becomes Tables(0). Fill leaves
        ' an already-open connection open, so the connection stays usable afterwards.
        da.Fill(ds)
        dat = ds.Tables(0)

        Return dat
    End Function

    Public Function executeCUDQuery(ByVal sqlStatement As String) As Integer
        Dim result As Integer

        Dim cmd As New OleDbCommand()

        cmd.Connection = dbConnection
        cmd.CommandText = sqlStatement
        ' For an insert, update or delete the result is the number of rows affected; for other
        ' statements ExecuteNonQuery returns -1.
        result = cmd.ExecuteNonQuery()

        executeCUDQuery = result
    End Function

    Public Shared Function getSqlResult(ByVal databaseFullPath As String, workGroupFilePath As String, ByVal userId As String,
                                        ByVal password As String, ByVal sqlStatement As String) As DataTable

        Dim dat As DataTable = Nothing
        Dim conn As SecureDatabaseAccess = Nothing

        ' The connection is closed in Finally whether the query succeeds or throws, and the bare
        ' Throw rethrows the original exception with its stack trace.
        Try
            conn = getConnection(databaseFullPath, workGroupFilePath, userId, password)
            Dim cmd As New OleDbCommand()

            cmd.Connection = conn.dbConnection
            cmd.CommandText = sqlStatement
            Dim da As OleDbDataAdapter = New OleDbDataAdapter(cmd)
            Dim ds As DataSet = New DataSet
            da.Fill(ds)
            dat = ds.Tables(0)

        Catch
            Throw

        Finally
            ' conn is still Nothing if getConnection itself threw, so close is skipped in that
            ' case.
            If conn IsNot Nothing Then
                conn.close()
                conn = Nothing
            End If
        End Try

        getSqlResult = dat
    End Function

    Public Shared Function getTable(ByVal databaseFullPath As String, workGroupFilePath As String, ByVal userId As String,
                                    ByVal password As String, ByVal tableName As String) As DataTable
        Dim sqlStatement As String

        ' tableName is inserted as given, so a name containing spaces must arrive already
        ' bracketed, for example "[Order Lines]".
        sqlStatement = "Select * from " & tableName
        getTable = SecureDatabaseAccess.getSqlResult(databaseFullPath, workGroupFilePath, userId, password,
                                                     sqlStatement)
        ' The result is renamed "Table" whatever the source table is, so callers see one fixed
        ' name.
        getTable.TableName = "Table"
    End Function

    Public Function getTable(ByVal tableName As String) As DataTable
        Dim sqlStatement As String

        sqlStatement = "Select * from " & tableName
        getTable = Me.executeReadQuery(sqlStatement)
        ' Uses the same fixed name as the shared overload, but runs on this instance's already
        ' open connection.
        getTable.TableName = "Table"
    End Function

    Public Shared Function testConnection(ByVal databaseFullPath As String, workGroupFilePath As String, ByVal userId As String,
                                          ByVal password As String) As Boolean
        Dim result As Boolean = True
        Dim conn As SecureDatabaseAccess = Nothing

        Try
            ' Any exception from opening, such as a bad path or bad credentials, becomes False and
            ' is not rethrown. A connection that did open is closed at once.
            conn = getConnection(databaseFullPath, workGroupFilePath, userId, password)
        Catch
            result = False
        Finally
            If conn IsNot Nothing Then
                conn.close()
                conn = Nothing
            End If
        End Try

        testConnection = result
    End Function

    Public Sub close()
        ' Does nothing when no connection was set; OleDbConnection.Close can be called repeatedly
        ' without error.
        If dbConnection IsNot Nothing Then
            dbConnection.Close()
        End If
    End Sub
End Class
