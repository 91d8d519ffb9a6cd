' Opens a SQLite connection to a database file when constructed and holds it until
' disconnectFromDatabase, exposing it through connection. The path comes either from an explicit
' directory and file name or from a library name parsed by StorageLocation.DatabaseProfile
' together with a company number.
Imports System.Data.SQLite
Imports System.IO

Public Class DatabaseAccess
    Public ReadOnly Property connection As SQLiteConnection
        Get
            Return _SQLConnection
        End Get
    End Property
    Private _SQLConnection As SQLiteConnection
    Private ReadOnly _directory As String
    Private ReadOnly _databaseName As String
    Private ReadOnly _databaseNameForExceptions As String

    Public Sub New(directory As String, databaseName As String)
        _directory = directory
        _databaseName = databaseName
        connectToDatabase()
    End Sub

    ''' <summary>
    ''' Only this constructor sets _databaseNameForExceptions; after the other one it stays Nothing.
    ''' </summary>
    Public Sub New(libraryDatabaseName As String, companyNumber As Integer?)
        Dim parsedInfo = StorageLocation.DatabaseProfile.fromLibraryDatabaseName(libraryDatabaseName)
        _directory = parsedInfo.getParsedDirectory()
        _databaseName = parsedInfo.getParsedDatabaseName(companyNumber)
        _databaseNameForExceptions = IIf(parsedInfo.getDatabaseName() = String.Empty, "Opening Default Database", parsedInfo.getDatabaseName())
        connectToDatabase()
    End Sub
    Private Function _connectionString() As String
        Return "Data Source=" & _getDatabasePath() & ";Version=3;Foreign Keys=True"
    End Function
    ''' <summary>
    ''' Runs each time the connection string is built, so a missing folder throws before any open,
    ''' in the retry as well.
    ''' </summary>
    Private Function _getDatabasePath() As String
        If Not Directory.Exists(_directory) Then
            Throw New DirectoryNotFoundException("The directory " & _directory)
        End If
        Return Path.Combine(_directory, _databaseName)
    End Function
    ''' <summary>
    ''' If the first open throws SQLiteException, that connection is disposed and one more attempt
    ''' adds a Password entry to the same string; a failure there propagates to the constructor's
    ''' caller.
    ''' </summary>
    Private Sub ConnectToDatabase()
        Try
            _SQLConnection = New SQLiteConnection(_connectionString)
            _SQLConnection.Open()
        Catch sqlException As SQLiteException
            _SQLConnection.Dispose()
            _SQLConnection = New SQLiteConnection(_connectionString() & ";Version=3;Password=" & _databaseNameForExceptions & ";")
            _SQLConnection.Open()
        End Try
    End Sub
    ''' <summary>
    ''' After this, connection returns Nothing; a second call finds Nothing and only sets Nothing
    ''' again.
    ''' </summary>
    Public Sub disconnectFromDatabase()
        If _SQLConnection IsNot Nothing Then
            If _SQLConnection.State = ConnectionState.Open Then
                _SQLConnection.Close()
            End If
        End If
        _SQLConnection = Nothing
    End Sub
End Class
