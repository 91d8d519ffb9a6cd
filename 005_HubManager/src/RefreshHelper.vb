Imports AdvantageCommonCode

Friend Module RefreshHelper

    ''' <summary>
    ''' Drops the payroll data this program holds and marks the settings for a refresh. True tells
    ''' the caller to restart the service, which reloads its own data.
    ''' </summary>
    Friend Function RefreshData() As Boolean
        SagePayrollCache.ClearCache()
        Settings.refreshRequired()
        Return True
    End Function

End Module
