''' <summary>
''' Builds a database file's schema through DatabaseBase. CreateSchema logs, runs one batch, logs
''' again, then runs a second batch carrying 91, and finally calls PrepareSchema and OnSchemaLoaded.
''' Both of those are empty here, so the work done is the two batches, the logging and the
''' SchemaVersion writes.
''' </summary>
Friend NotInheritable Class ExportTask
    Inherits DatabaseBase

    Friend Sub New(ByVal filename As String)
        MyBase.New(filename, False)
    End Sub

    Protected Overrides Sub CreateSchema()

        EventLogWriter.WriteLog(LogLevel.VERBOSE, StringTable.GetString(-54325467), 62723, 0, 0)

        MyBase.ExecuteBatch(StringTable.GetString(-54325384), Nothing, 0, False)

        EventLogWriter.WriteLog(LogLevel.VERBOSE, StringTable.GetString(-54325316), 62724, 0, 0)

        ' Concatenation turns the Integer 91 into its decimal text inside the command.
        Dim commandString As String = StringTable.GetString(-54325357) & 91 & StringTable.GetString(-54325462)

        MyBase.ExecuteBatch(commandString, Nothing, 0, False)

        PrepareSchema()

        ' SchemaVersion reads 14 while OnSchemaLoaded runs and 91 afterwards. The second batch
        ' command above is built with the same 91.
        SchemaVersion = CStr(14)

        OnSchemaLoaded()

        SchemaVersion = CStr(91)

    End Sub

    Protected Overrides Sub OnSchemaLoaded()
    End Sub

    Private Sub PrepareSchema()
    End Sub

End Class
