Friend Module RefreshHelper

    ''' <summary>
    ''' Drops the payroll data this program holds. True tells the caller to restart the service,
    ''' which reloads its own data.
    ''' </summary>
    Friend Function RefreshData() As Boolean
        SagePayrollCache.ClearCache()
        Return True
    End Function

End Module
