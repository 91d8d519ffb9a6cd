' Stand-in for the ADODB COM library (Windows only, not served by any package registry). A
' Connection opens the connection string through the framework's ODBC provider, and Execute reads
' the whole result into a forward-only Recordset.
Imports System.Data.Odbc

Public Class Connection
    Private odbc As OdbcConnection

    Public Sub Open(connectionString As String, Optional userId As String = Nothing, Optional password As String = Nothing)
        Dim builder As New OdbcConnectionStringBuilder(connectionString)
        If Not String.IsNullOrEmpty(userId) Then builder("UID") = userId
        If Not String.IsNullOrEmpty(password) Then builder("PWD") = password
        odbc = New OdbcConnection(builder.ConnectionString)
        odbc.Open()
    End Sub

    Public Function Execute(commandText As String) As Recordset
        Dim table As New DataTable
        Using adapter As New OdbcDataAdapter(commandText, odbc)
            adapter.Fill(table)
        End Using
        Return New Recordset(table)
    End Function

    Public Sub Close()
        odbc.Close()
    End Sub
End Class

Public Class Recordset
    Private ReadOnly table As DataTable
    Private position As Integer

    Friend Sub New(table As DataTable)
        Me.table = table
    End Sub

    Public ReadOnly Property EOF As Boolean
        Get
            Return position >= table.Rows.Count
        End Get
    End Property

    Public ReadOnly Property Fields As Fields
        Get
            Return New Fields(table.Rows(position))
        End Get
    End Property

    Public Sub MoveNext()
        position += 1
    End Sub

    ''' <summary>
    ''' Only empties the rows, so EOF then reads True; ADO's Close shuts the recordset, and reading
    ''' EOF or Fields after it raises an error.
    ''' </summary>
    Public Sub Close()
        table.Clear()
    End Sub
End Class

Public Class Fields
    Private ReadOnly row As DataRow

    Friend Sub New(row As DataRow)
        Me.row = row
    End Sub

    Default Public ReadOnly Property Item(name As String) As Field
        Get
            Return New Field(row(name))
        End Get
    End Property
End Class

Public Class Field
    Public ReadOnly Property Value As Object

    Friend Sub New(value As Object)
        Me.Value = value
    End Sub
End Class
