Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Mono writes event log entries as files when MONO_EVENTLOG_TYPE names a local folder; it is set
''' before the part opens its log.
''' </summary>
Friend Module TestLog
    Private ReadOnly log As EventLog = OpenLog()

    Private Function OpenLog() As EventLog
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()))
        Return New EventLog("Application", ".")
    End Function

    ''' <summary>
    ''' The entries written while the action runs.
    ''' </summary>
    Friend Function EntriesOf(action As Action) As List(Of EventLogEntry)
        Dim before As Integer = If(EventLog.Exists(log.Log), log.Entries.Count, 0)
        action()
        Return log.Entries.Cast(Of EventLogEntry)().Skip(before).ToList()
    End Function
End Module
