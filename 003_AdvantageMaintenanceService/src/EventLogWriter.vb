''' <summary>
''' Writes leveled messages to the event log held by AppPaths. It filters by a minimum level, splits
''' long text into several entries and records Error-level messages as licence usage. Lookup
''' functions turn a level into a text prefix, a tag and an entry type, and WriteLog applies the
''' prefix and entry type to every entry. AppPaths also supplies the threshold, the version and a
''' shared flag that makes the first accepted call write two startup entries.
''' </summary>
Friend Module EventLogWriter

    Friend Enum LogLevel
        Verbose = 0
        Information = 1
        Warning = 2
        [Error] = 3
        Critical = 4
        None = 5
    End Enum

    ''' <summary>
    ''' Out-of-range values get their own resolved string, while None gets no prefix.
    ''' </summary>
    Private Function GetPrefix(level As LogLevel) As Object
        Dim prefix As Object
        Select Case level
            Case LogLevel.Verbose
                prefix = StringResolver.ResolveString(-722009797)
            Case LogLevel.Information
                prefix = StringResolver.ResolveString(-722009813)
            Case LogLevel.Warning
                prefix = StringResolver.ResolveString(-722009829)
            Case LogLevel.Error
                prefix = StringResolver.ResolveString(-722009845)
            Case LogLevel.Critical
                prefix = StringResolver.ResolveString(-722008325)
            Case LogLevel.None
                prefix = String.Empty
            Case Else
                prefix = StringResolver.ResolveString(-722008341)
        End Select
        Return prefix
    End Function

    ''' <summary>
    ''' Unlike the prefix, both None and out-of-range values give an empty tag.
    ''' </summary>
    Friend Function GetLevelTag(level As LogLevel) As Object
        Dim tag As Object
        Select Case level
            Case LogLevel.Verbose
                tag = StringResolver.ResolveString(-722008357)
            Case LogLevel.Information
                tag = StringResolver.ResolveString(-722008361)
            Case LogLevel.Warning
                tag = StringResolver.ResolveString(-722008372)
            Case LogLevel.Error
                tag = StringResolver.ResolveString(-722008386)
            Case LogLevel.Critical
                tag = StringResolver.ResolveString(-722008406)
            Case LogLevel.None
                tag = String.Empty
            Case Else
                tag = String.Empty
        End Select
        Return tag
    End Function

    ''' <summary>
    ''' Verbose, Information, None and any other value map to Information. Error and Critical both
    ''' map to Error, so the log shows only three types.
    ''' </summary>
    Private Function GetEntryType(level As LogLevel) As EventLogEntryType
        Dim entryType As EventLogEntryType
        Select Case level
            Case LogLevel.Verbose
                entryType = EventLogEntryType.Information
            Case LogLevel.Information
                entryType = EventLogEntryType.Information
            Case LogLevel.Warning
                entryType = EventLogEntryType.Warning
            Case LogLevel.Error
                entryType = EventLogEntryType.Error
            Case LogLevel.Critical
                entryType = EventLogEntryType.Error
            Case LogLevel.None
                entryType = EventLogEntryType.Information
            Case Else
                entryType = EventLogEntryType.Information
        End Select
        Return entryType
    End Function

    Friend Sub WriteLog(level As LogLevel, message As String, eventId As UShort, subCategory As Short, category As Integer)
        ' Levels compare by numeric order, so a threshold of Warning lets Warning, Error, Critical
        ' and None through.
        If level >= AppPaths.MinimumLevel Then
            If Not AppPaths.StartupLogged Then
                ' Guarded by the shared flag, so this happens once: entry 1 carries the current
                ' time and entry 2 carries AppVersion's Major, Minor and Build parts.
                AppPaths.GetEventLog().WriteEntry(StringResolver.ResolveString(-722008411) & Now.ToString(StringResolver.ResolveString(-722258604)), EventLogEntryType.Information, 1)
                AppPaths.GetEventLog().WriteEntry(StringResolver.ResolveString(-722008480) & AppPaths.AppVersion.Major & StringResolver.ResolveString(-722259902) & AppPaths.AppVersion.Minor & StringResolver.ResolveString(-722259902) & AppPaths.AppVersion.Build, EventLogEntryType.Information, 2)
                AppPaths.StartupLogged = True
            End If

            Dim maxLength As Integer = 16000

            If message.Length > maxLength Then
                ' Reported through this same method at Verbose with event id 10, so it is filtered
                ' like any Verbose message and is written before the pieces.
                WriteLog(LogLevel.Verbose, StringResolver.ResolveString(-722008501) & message.Length & StringResolver.ResolveString(-722008518), 10US, subCategory, category)
            End If

            ' A 40000-character message gives two 16000-character entries, each with a resolved
            ' suffix, and then a final 8000-character entry. A message of exactly 16000 characters
            ' stays whole.
            Do While message.Length > maxLength
                Dim chunk As String = message.Substring(0, maxLength) & StringResolver.ResolveString(-722433822)
                ' Category is converted to Short, and zero stays zero. A value outside the Short
                ' range makes CShort throw.
                AppPaths.GetEventLog().WriteEntry(CStr(GetPrefix(level) & chunk), GetEntryType(level), eventId, CShort(IIf(category <> 0, category, Nothing)))
                message = message.Substring(maxLength)
            Loop

            AppPaths.GetEventLog().WriteEntry(CStr(GetPrefix(level) & message), GetEntryType(level), eventId, CShort(IIf(category <> 0, category, Nothing)))

            If level = LogLevel.Error Then
                ' If the text was split, message now holds only its last piece, so only that part
                ' is recorded.
                LicenceUsageLog.RecordLicenceUsage(StringResolver.ResolveString(-722008567), category, eventId, message)
            End If
        End If
    End Sub

End Module
