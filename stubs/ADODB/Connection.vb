' Stand-in for ADODB's Connection and Recordset (a COM library, not served by any package
' registry), with the members RecordsetReader calls. The work goes to System.Data.Odbc, the
' framework's ODBC client, which reads the same kind of ODBC connection string.
Public Class Connection
    Private _connection As Data.Odbc.OdbcConnection

    Public Sub Open(connectionString As String, userId As String, password As String)
        Dim builder As New Data.Odbc.OdbcConnectionStringBuilder(connectionString)
        If Not String.IsNullOrEmpty(userId) Then builder("UID") = userId
        If Not String.IsNullOrEmpty(password) Then builder("PWD") = password
        _connection = New Data.Odbc.OdbcConnection(builder.ConnectionString)
        _connection.Open()
    End Sub

    Public Function Execute(commandText As String) As Recordset
        Dim table As New Data.DataTable()
        Using command As New Data.Odbc.OdbcCommand(commandText, _connection)
            Using reader As Data.Odbc.OdbcDataReader = command.ExecuteReader()
                table.Load(reader)
            End Using
        End Using
        Return New Recordset(table)
    End Function

    Public Sub Close()
        If _connection IsNot Nothing Then _connection.Close()
    End Sub
End Class

Public Class Recordset
    Private ReadOnly _table As Data.DataTable
    Private _position As Integer = 0

    Friend Sub New(table As Data.DataTable)
        _table = table
    End Sub

    Public ReadOnly Property EOF As Boolean
        Get
            Return _position >= _table.Rows.Count
        End Get
    End Property

    Public ReadOnly Property Fields(name As String) As Field
        Get
            Return New Field(_table.Rows(_position)(name))
        End Get
    End Property

    Public Sub MoveNext()
        _position += 1
    End Sub

    Public Sub Close()
        _position = _table.Rows.Count
    End Sub
End Class

Public Class Field
    Public ReadOnly Property Value As Object

    Friend Sub New(value As Object)
        Me.Value = value
    End Sub
End Class
