Imports MySql.Data.MySqlClient

''' <summary>
''' Opens the connection to one database on a MySQL server when it is built; Crud runs every
''' statement on it.
''' </summary>
Public Class DatabaseAccess
    Private ReadOnly _connection As MySqlConnection

    Public ReadOnly Property connection As MySqlConnection
        Get
            Return _connection
        End Get
    End Property

    Public Sub New(serverAddress As String, portNumber As Integer, databaseName As String, userName As String, password As String)
        Dim connectionString As New MySqlConnectionStringBuilder With {
            .Server = serverAddress,
            .Port = CUInt(portNumber),
            .Database = databaseName,
            .UserID = userName,
            .Password = password
        }
        _connection = New MySqlConnection(connectionString.ConnectionString)
        _connection.Open()
    End Sub

    ''' <summary>
    ''' A library database of a company carries the two-digit company number after its name. The
    ''' user is the library's connection name.
    ''' </summary>
    Public Sub New(serverAddress As String, portNumber As Integer, password As String, libraryDatabaseName As String, companyNumber As Integer?)
        Me.New(serverAddress,
               portNumber,
               libraryDatabaseName & If(companyNumber.HasValue, QueryMetadata.FormatTwoDigits(companyNumber.Value), String.Empty),
               QueryMetadata.GetConnectionName(),
               password)
    End Sub

    ''' <summary>
    ''' The name of the database (schema) the connection is on.
    ''' </summary>
    Public Function getDatabaseName() As String
        Return _connection.Database
    End Function
End Class
