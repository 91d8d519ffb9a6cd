' Startup helpers. CheckLicense waits two seconds, then tries to start a system service named from
' the session's version suffix and logs the outcome. The other members prefix a message, report a
' fixed False, or raise a support ticket for a company.
Imports System.Threading

Friend Module StartupChecks

    Friend Function CheckLicense() As Boolean

        Dim Started As Boolean = False
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54052480), 19750, 0, 0)
        Thread.Sleep(2000)
        ' Every exception is swallowed, so the method returns whatever Started held when the
        ' exception was raised. That value is False if the start attempt itself threw.
        Try
            Dim ServiceName As String = SageAccountsSession.GetVersionSuffix()
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54052393) & ServiceName & StringTable.GetString(-54052808), 19751, 0, 0)
            Started = SystemHelpers.TryStartService(ServiceName)
            If Started Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54052824) & ServiceName & StringTable.GetString(-54052808), 19752, 0, 0)
            Else
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54052855) & ServiceName & StringTable.GetString(-54052808), 19753, 0, 0)
            End If
        Catch ex As InvalidOperationException
        Catch ex As Exception
        End Try
        Return Started

    End Function

    Friend Function PrefixMessage(ByVal message As String) As String
        Return StringTable.GetString(-54052749) & message
    End Function

    Friend Function IsEnabled() As Boolean
        Return False
    End Function

    Friend Sub Notify(ByVal companyId As Integer, ByVal ticketType As Integer, ByVal message As String)
        ZenneRo.Notifications.RaiseSupportTicket(StringTable.GetString(-54426682), companyId, ticketType, message)
    End Sub

End Module
