' Writes messages to the event log returned by JsonSettings.GetEventLog and skips levels below
' JsonSettings.ApplicationLogThreshold. WriteLog is the entry point: it adds the startup entries
' once, cuts long text into sections, and uses GetLogPrefix and GetEntryType to prefix and
' classify each entry. Calls at Error also raise a support ticket. GetLevelTag is not used by
' WriteLog.
Partial Friend Module EventLogWriter

    ''' <summary>
    ''' One scale for every caller, the same as 003's; WriteLog writes a level at or above
    ''' JsonSettings.ApplicationLogThreshold.
    ''' </summary>
    Friend Enum LogLevel
        ''' <summary>
        ''' Values rise with severity so WriteLog can compare them as numbers: Warning (2) passes an
        ''' Information (1) threshold, but Verbose (0) does not.
        ''' </summary>
        Verbose = 0
        Information = 1
        Warning = 2
        [Error] = 3
        Critical = 4
        None = 5
    End Enum

    ''' <summary>
    ''' None and any value outside the enum fall to Case Else and get their own prefix.
    ''' </summary>
    Private Function GetLogPrefix(ByVal level As LogLevel) As Object

        Select Case level

            Case LogLevel.VERBOSE
                Return StringTable.GetString(-54051582)

            Case LogLevel.Information
                Return StringTable.GetString(-54051470)

            Case LogLevel.WARNING
                Return StringTable.GetString(-54051486)

            Case LogLevel.[Error]
                Return StringTable.GetString(-54051502)

            Case LogLevel.Critical
                Return StringTable.GetString(-54051518)

            Case LogLevel.Verbose
                Return String.Empty

            Case Else
                Return StringTable.GetString(-54051406)

        End Select

    End Function


    ''' <summary>
    ''' Returns an empty string for None and for any value outside the enum.
    ''' </summary>
    Friend Function GetLevelTag(ByVal level As LogLevel) As Object

        Select Case level
            Case LogLevel.VERBOSE
                Return StringTable.GetString(-54051422)
            Case LogLevel.Information
                Return StringTable.GetString(-54051426)
            Case LogLevel.WARNING
                Return StringTable.GetString(-54051445)
            Case LogLevel.[Error]
                Return StringTable.GetString(-54051335)
            Case LogLevel.Critical
                Return StringTable.GetString(-54051339)
            Case LogLevel.Verbose
                Return String.Empty
            Case Else
                Return String.Empty

        End Select

    End Function


    ''' <summary>
    ''' Verbose and Information become Information, Critical shares Error, and None or any unknown
    ''' value falls back to Information.
    ''' </summary>
    Private Function GetEntryType(ByVal level As LogLevel) As System.Diagnostics.EventLogEntryType

        Select Case level
            Case LogLevel.VERBOSE
                Return System.Diagnostics.EventLogEntryType.Information
            Case LogLevel.Information
                Return System.Diagnostics.EventLogEntryType.Information
            Case LogLevel.WARNING
                Return System.Diagnostics.EventLogEntryType.Warning
            Case LogLevel.[Error]
                Return System.Diagnostics.EventLogEntryType.Error
            Case LogLevel.Critical
                Return System.Diagnostics.EventLogEntryType.Error
            Case LogLevel.Verbose
                Return System.Diagnostics.EventLogEntryType.Information
            Case Else
                Return System.Diagnostics.EventLogEntryType.Information

        End Select
    End Function


    Friend Sub WriteLog(ByVal level As LogLevel, ByVal message As String, ByVal eventId As UInt16, ByVal taskId As Short, ByVal transactionID As Int32)
        'Only levels at or above the configured threshold are written.
        'Messages longer than the maximum length are written in several event log entries.

        If level >= JsonSettings.ApplicationLogThreshold Then

            ' The flag sits in JsonSettings, so the startup entries (ids 40000 and 40001, with the
            ' current time and the Major.Minor.Build version) are written only by the first call
            ' that passes the threshold.
            If Not JsonSettings.AlreadyLoggedStartupMessage Then

                JsonSettings.GetEventLog().WriteEntry(StringTable.GetString(-54051360) & Now.ToString(StringTable.GetString(-54302570)), EventLogEntryType.Information, 40000)

                JsonSettings.GetEventLog().WriteEntry(StringTable.GetString(-54051781) & JsonSettings.AssemblyVersion.Major & StringTable.GetString(-54301312) & JsonSettings.AssemblyVersion.Minor & StringTable.GetString(-54301312) & JsonSettings.AssemblyVersion.Build, EventLogEntryType.Information, 40001)
                JsonSettings.AlreadyLoggedStartupMessage = True
            End If

            Dim MaxMessageLength As Int32 = 16000

            If message.Length > MaxMessageLength Then

                ' The recursive call finds the flag already set and logs the original length as
                ' event 10, but only if Verbose passes the threshold.
                WriteLog(LogLevel.VERBOSE, StringTable.GetString(-54051794) & message.Length & StringTable.GetString(-54051823), 10, taskId, transactionID)

            End If

            ' A 40000-character message gives two 16000-character sections, each with a marker
            ' appended, and leaves 8000 characters for the final write.
            Do While message.Length > MaxMessageLength

                Dim messageSection As String = message.Substring(0, MaxMessageLength) & StringTable.GetString(-54478321)

                JsonSettings.GetEventLog().WriteEntry(GetLogPrefix(level) & messageSection, GetEntryType(level), eventId, IIf(transactionID <> 0, transactionID, Nothing))

                message = message.Substring(MaxMessageLength)

            Loop

            JsonSettings.GetEventLog().WriteEntry(GetLogPrefix(level) & message, GetEntryType(level), eventId, IIf(transactionID <> 0, transactionID, Nothing))

            ' Critical raises no ticket, and message now holds only the last section, so a split
            ' message's ticket carries only its tail.
            If level = LogLevel.[Error] Then
                Notifications.RaiseSupportTicket(StringTable.GetString(-54427089), transactionID, eventId, message)
            End If

        End If

    End Sub

End Module
