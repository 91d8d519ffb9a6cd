Imports Newtonsoft.Json

''' <summary>
''' Paths, version and logging state of this part, read by the event log writer, the backup
''' scheduler and the licence messages.
''' </summary>
Friend Module AppPaths

    ''' <summary>
    ''' Messages below this level are not written.
    ''' </summary>
    Friend MinimumLevel As EventLogWriter.LogLevel = EventLogWriter.LogLevel.Information
    Friend StartupLogged As Boolean = False
    Friend AppVersion As Version = Reflection.Assembly.GetExecutingAssembly().GetName().Version
    Friend ProductShortName As String = Reflection.Assembly.GetExecutingAssembly().GetName().Name
    Friend JSON_SERIALIZE_SETTINGS As New JsonSerializerSettings With {.DateTimeZoneHandling = DateTimeZoneHandling.Local, .NullValueHandling = NullValueHandling.Ignore}

    ''' <summary>
    ''' The program data folder, whose files the backup copies first.
    ''' </summary>
    Friend ProgramDataPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), ProductShortName)

    Private eventLog As EventLog = Nothing

    ''' <summary>
    ''' The Application log, with this part's name as the source.
    ''' </summary>
    Friend Function GetEventLog() As EventLog
        If eventLog Is Nothing Then
            eventLog = New EventLog("Application", ".", ProductShortName)
        End If
        Return eventLog
    End Function

End Module
