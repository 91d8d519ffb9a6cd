''' <summary>
''' Runs 006 against the MariaDB that before-tests.sh starts; its address comes from
''' bin/Debug/mariadb.server ("host port database").
''' </summary>
Public Class PiCrudTests

    ''' <summary>
    ''' Nominal inherits Ledger, so a List(Of Ledger) can hold records whose runtime type adds NAME,
    ''' as the replace, update and delete test does.
    ''' </summary>
    Public Class Ledger
        Public Property CODE As String
        Public Property AMOUNT As Decimal
    End Class

    Public Class Nominal
        Inherits Ledger
        Public Property NAME As String
    End Class

    ''' <summary>
    ''' Reads mariadb.server from the test output folder and splits it on single spaces. Callers
    ''' take index 0 as host, 1 as port and 2 as database, so extra spaces would shift the fields.
    ''' </summary>
    Private Shared Function server() As String()
        Return IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mariadb.server")).Trim().Split(" "c)
    End Function

    ''' <summary>
    ''' Opened as the service opens it.
    ''' </summary>
    Private Shared Function newPi() As PiCrud
        Dim s As String() = server()
        ' CInt throws if the second field is not a number.
        Return New PiCrud(s(0), CInt(s(1)), s(2))
    End Function

    Private Shared Function param(name As String) As MySqlParameter
        ' Only the name is set; the values come from each value row passed to executeCudQueries.
        Return New MySqlParameter With {.ParameterName = name}
    End Function

    Private Shared Function scalarOf(pi As PiCrud, sql As String) As Object
        ' Uses the PiCrud's own connection, so it sees the tables and rows the tests wrote through
        ' that PiCrud.
        Using command As New MySqlCommand(sql, pi.database.connection)
            Return command.ExecuteScalar()
        End Using
    End Function

    <Fact>
    Public Sub ExecuteCudQueriesRunsOneStatementPerValueRowInATransaction()
        Dim pi As PiCrud = newPi()
        ' With Nothing for parameters and rows the statement still runs once, and CREATE OR
        ' REPLACE gives each run an empty table.
        pi.executeCudQueries("CREATE OR REPLACE TABLE cud (code VARCHAR(8) PRIMARY KEY, amount DECIMAL(10,2))", Nothing, Nothing, Nothing)
        Dim parameters As New List(Of MySqlParameter) From {param("@code"), param("@amount")}
        Dim rows As New List(Of List(Of Object)) From {New List(Of Object) From {"A1", 1.5D}, New List(Of Object) From {"B2", 2D}}

        ' Two value rows give two executions and a return of 2, and 1.5 + 2 gives the 3.5 sum
        ' checked below.
        Assert.Equal(2, pi.executeCudQueries("INSERT INTO cud VALUES (@code, @amount)", parameters, rows, Nothing))
        Assert.Empty(pi.errors)
        Assert.Equal(3.5D, CDec(scalarOf(pi, "SELECT SUM(amount) FROM cud")))
    End Sub

    <Fact>
    Public Sub AFailingRowIsRecordedInErrorsAndTheRestRunWithoutATransaction()
        Dim pi As PiCrud = newPi()
        pi.executeCudQueries("CREATE OR REPLACE TABLE dup (code VARCHAR(8) PRIMARY KEY)", Nothing, Nothing, Nothing)
        Dim parameters As New List(Of MySqlParameter) From {param("@code")}
        ' The second row repeats the primary key A1, so its insert fails.
        Dim rows As New List(Of List(Of Object)) From {New List(Of Object) From {"A1"}, New List(Of Object) From {"A1"}}

        ' The failure is kept in errors instead of thrown, and only one row is counted. The table
        ' keeps one row, so the first insert is not undone.
        Assert.Equal(1, pi.executeCudQueries("INSERT INTO dup VALUES (@code)", parameters, rows, Nothing))
        Assert.Contains(pi.errors, Function(e) e.concatenatedError.Contains("Duplicate entry 'A1'"))
        Assert.Equal(1L, CLng(scalarOf(pi, "SELECT COUNT(*) FROM dup")))
    End Sub

    <Fact>
    Public Sub DatabaseExistsLooksTheNameUpOnTheServer()
        Dim pi As PiCrud = newPi()
        ' The configured database is found by name, and an invented name is not.
        Assert.True(Crud.databaseExists(pi.database.connection, server()(2)))
        Assert.False(Crud.databaseExists(pi.database.connection, "no_such_database"))
    End Sub

    <Fact>
    Public Sub TableExistsFindsATableOfTheDatabase()
        Dim pi As PiCrud = newPi()
        pi.executeCudQueries("CREATE OR REPLACE TABLE present (code VARCHAR(8))", Nothing, Nothing, Nothing)
        Assert.True(pi.tableExists("present"))
        Assert.False(pi.tableExists("absent"))
    End Sub

    ' The jobs below stop on the hidden SQL templates (ResourceStrings returns each id as text):
    ' the statement sent is the bare id, the server refuses it, and the refusal lands in errors,
    ' which is where the service reads it (reportPiError).

    <Fact>
    Public Sub ReplaceUpdateAndDeleteOfRecordsHeldAsTheirBaseTypeStopOnTheHiddenTemplates()
        Dim pi As PiCrud = newPi()
        Dim records As New List(Of Ledger) From {New Nominal With {.CODE = "4000", .AMOUNT = 1D, .NAME = "Sales"}}

        pi.replaceBaseRecordsInPi(records, 1)
        Assert.Contains(pi.errors, Function(e) e.concatenatedError.EndsWith("Sql text is: 1875469828"))
        pi.updateBaseRecordsInPi(records, 1)
        Assert.Contains(pi.errors, Function(e) e.concatenatedError.EndsWith("Sql text is: 1875470253"))
        pi.deleteRecordsFromPIInCacheFormat(records(0), New Dictionary(Of String, UInt32) From {{"4000", 7UI}}, 1)
        Assert.Contains(pi.errors, Function(e) e.concatenatedError.EndsWith("Sql text is: 1875469935"))
    End Sub

    <Fact>
    Public Sub SelectsWithAndWithoutConditionsAndTheSchemaReadStopOnTheHiddenSelectTemplate()
        Dim pi As PiCrud = newPi()
        Dim refused As Predicate(Of CrudError) = Function(e) e.concatenatedError.Contains("near '1875470280'")

        ' readRecords returns an empty table rather than throwing, both with no condition columns
        ' and with one column matched against one value row.
        Assert.Equal(0, pi.readRecords("cud", New List(Of String), New List(Of String), New List(Of List(Of Object))).Rows.Count)
        Assert.Contains(pi.errors, refused)
        Assert.Equal(0, pi.readRecords("cud", {"amount"}.ToList(), {"code"}.ToList(), {New List(Of Object) From {"A1"}}.ToList()).Rows.Count)
        Assert.Contains(pi.errors, refused)
        ' The SqlTable constructor reads the schema with the same select, so it ends with no
        ' columns.
        Assert.Empty(New SqlTable("cud", pi).columns)
        Assert.Contains(pi.errors, refused)
    End Sub

    <Fact>
    Public Sub CreatingATableFromAClassStopsOnTheHiddenColumnTypeMap()
        ' Its one working constructor is Friend (no public way in), so it is called as PiCrud would.
        Dim failure = Assert.Throws(Of Reflection.TargetInvocationException)(
            Function() Activator.CreateInstance(GetType(TableCreation(Of Nominal)), Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance,
                                                Nothing, New Object() {newPi(), True, Nothing}, Nothing))
        ' Reflection wraps the constructor's exception in TargetInvocationException, so the
        ' NotImplementedException is its InnerException.
        Assert.IsType(Of NotImplementedException)(failure.InnerException)
        Assert.Equal("1875474899Int321875474869", failure.InnerException.Message)
    End Sub
End Class
