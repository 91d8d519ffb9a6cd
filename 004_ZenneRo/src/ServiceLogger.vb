''' <summary>
''' Globals.Logger, held by company 0 when PI integration (operation 96) is licensed: the register
''' of companies that have reached the portal, which later companies wait on in blocks of five.
''' </summary>
Friend NotInheritable Class ServiceLogger

    Private ReadOnly _name As String
    Private ReadOnly _companies As New HashSet(Of Integer)

    Friend Sub New(name As String)
        _name = name
    End Sub

    Friend Sub PortalLogin(companyId As Integer)
        SyncLock _companies
            _companies.Add(companyId)
        End SyncLock
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, _name & " : " & companyId, 19990, 0, companyId)
    End Sub

    Friend Sub PortalStart()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, _name & " started", 19992, 0, 0)
    End Sub

    Friend Sub PortalLoad()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, _name & " : " & _companies.Count, 19991, 0, 0)
    End Sub

    Friend Function IsCompanyRunning(companyId As Integer) As Boolean
        SyncLock _companies
            Return _companies.Contains(companyId)
        End SyncLock
    End Function

End Class
