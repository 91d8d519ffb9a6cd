''' <summary>
''' With StartupLogged reset, a write first logs entries 1 and 2. A 40000-character warning then
''' becomes three entries with id 77, the last ending with 8000 characters, and a Verbose message
''' writes nothing.
''' </summary>
Public Class EventLogWriterTests

    <Fact>
    Public Sub LongMessageIsSplitIntoEntriesAfterTheStartupEntries()
        AppPaths.StartupLogged = False
        Dim entries = TestLog.EntriesOf(Sub() EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, New String("x"c, 40000), 77, 0, 0))
        Assert.Equal({1L, 2L, 77L, 77L, 77L}, entries.Select(Function(e) e.InstanceId).ToArray())
        Assert.Equal(EventLogEntryType.Warning, entries(4).EntryType)
        Assert.EndsWith(New String("x"c, 8000), entries(4).Message)
        Assert.Empty(TestLog.EntriesOf(Sub() EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "below the minimum level", 78, 0, 0)))
    End Sub

End Class
