' Appends timestamped entries to a text log file whose path is built from a setting and the
' current time. Log rebuilds that path on every call, keeps it in _logFilePath and passes it to
' WriteLogEntry with registration turned on. WriteLogEntry drops entries below _minimumLevel and
' writes a header block when the file does not yet exist. It then writes one line per entry and,
' when asked, registers the path with the logging UI.
Imports System.IO

Friend Module AppLogger
    ''' <summary>
    ''' A path of Nothing makes WriteLogEntry write nothing, while an empty string makes it build a
    ''' path itself.
    ''' </summary>
    Friend _logFilePath As String = String.Empty
    Friend _minimumLevel As LogLevel = LogLevel.TRACE

    Private Function GetLevelText(ByVal level As LogLevel) As Object
        Dim levelText As Object
        Select Case level
            Case LogLevel.TRACE
                levelText = ""
            Case LogLevel.INFO
                levelText = ""
            Case LogLevel.WARNING
                levelText = ""
            Case LogLevel.ERROR
                levelText = ""
            Case LogLevel.SEVERE
                levelText = ""
            Case LogLevel.NONE
                levelText = String.Empty
            Case Else
                levelText = ""
        End Select
        Return levelText
    End Function

    Friend Sub Log(ByVal level As LogLevel, ByVal message As String, ByVal code As UShort, ByVal arg1 As Integer, ByVal arg2 As Integer)
        _logFilePath = BuildLogFilePath()
        WriteLogEntry(_logFilePath, level, message, True)
    End Sub

    Friend Function BuildLogFilePath() As String
        Return AdvantageCommonCode.Settings.getValue("") & "" & Now.ToString("") & ""
    End Function

    Friend Sub WriteLogEntry(ByVal logFilePath As String, ByVal level As LogLevel, ByVal message As String, ByVal registerFile As Boolean)
        If logFilePath IsNot Nothing Then
            If logFilePath = String.Empty Then
                logFilePath = AdvantageCommonCode.Settings.getValue("") & "" & Now.ToString("") & ""
            End If
            ' Levels compare by their integer values, so with the default TRACE minimum every
            ' level is written.
            If level >= _minimumLevel Then
                Dim writer As StreamWriter = Nothing
                Try
                    Dim entryPrefix As String
                    ' A new file starts with a header giving the creation time and product
                    ' version, plus the licence company and the user name with email when those
                    ' exist.
                    If Not File.Exists(logFilePath) Then
                        writer = New StreamWriter(File.Create(logFilePath))
                        writer.WriteLine("" & Now.ToString(""))
                        writer.WriteLine("")
                        writer.WriteLine("" & Application.ProductVersion)
                        If AdvantageCommonCode.Licencing.Licence.getLicence() IsNot Nothing Then
                            writer.WriteLine("" & AdvantageCommonCode.Licencing.Licence.getLicence().company)
                        End If
                        If AdvantageCommonCode.Licencing.Licence.getUser() IsNot Nothing Then
                            Dim userDescription As String = AdvantageCommonCode.Licencing.Licence.getUser().name
                            If AdvantageCommonCode.Licencing.Licence.getUser().emailAddress <> String.Empty Then
                                userDescription = userDescription & "" & AdvantageCommonCode.Licencing.Licence.getUser().emailAddress & ""
                            End If
                            writer.WriteLine("" & userDescription)
                        End If
                        writer.WriteLine("" & Now.ToString(""))
                        writer.WriteLine("")
                        writer.WriteLine()
                    Else
                        ' An existing file is opened for appending, so earlier entries are kept.
                        writer = File.AppendText(logFilePath)
                    End If
                    If registerFile Then
                        AdvantageCommonCode.CommonCodeLoggingUI.registerLogFile(logFilePath)
                    End If
                    entryPrefix = "" & Now.ToString("") & ""
                    writer.WriteLine(entryPrefix & GetLevelText(level) & message)
                    writer.Flush()
                Catch ex As IOException
                Catch ex As UnauthorizedAccessException
                    ' An IOException leaves the entry unwritten with no notice, but a refused
                    ' access is reported to the user here.
                    MessageBox.Show("" & ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Finally
                    ' Runs on success and on failure, so the file handle is released even when
                    ' writing throws.
                    If writer IsNot Nothing Then
                        writer.Close()
                        writer = Nothing
                    End If
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Order matters: WriteLogEntry filters with &gt;=, so setting NONE as the minimum suppresses
    ''' every other level.
    ''' </summary>
    Friend Enum LogLevel As Integer
        TRACE = 0
        INFO = 1
        WARNING = 2
        [ERROR] = 3
        SEVERE = 4
        NONE = 5
    End Enum
End Module
