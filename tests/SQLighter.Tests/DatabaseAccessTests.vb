Imports System.IO

Public Class DatabaseAccessTests

    <Fact>
    Public Sub OpensADatabaseFileInAFolderAndRunsSql()
        ' A folder named by a new GUID keeps test runs apart, and Finally deletes it with its
        ' contents even when an assertion fails.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Try
            Dim access As New SQLighter.DatabaseAccess(folder, "cache.s3db")
            Using command = access.connection.CreateCommand()
                command.CommandText = "CREATE TABLE t (id INTEGER); INSERT INTO t VALUES (7); SELECT id FROM t"
                ' ExecuteScalar returns the first column of the last SELECT, which the engine
                ' gives back as a 64-bit integer, hence 7L.
                Assert.Equal(7L, command.ExecuteScalar())
            End Using
            access.disconnectFromDatabase()
            ' Disconnecting sets connection to Nothing, but the database file stays in the folder.
            Assert.Null(access.connection)
            Assert.True(File.Exists(Path.Combine(folder, "cache.s3db")))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub RefusesAFolderThatDoesNotExist()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Assert.Throws(Of DirectoryNotFoundException)(Function() New SQLighter.DatabaseAccess(folder, "cache.s3db"))
    End Sub
End Class
