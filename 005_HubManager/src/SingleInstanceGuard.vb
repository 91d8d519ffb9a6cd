Imports System.IO
Imports System.Threading
Imports AdvantageCommonCode

' SingleInstanceGuard - single instance functionality required by Windows service or application
Friend NotInheritable Class SingleInstanceGuard
    ' Single instance mutex key member variable
    Private Shared _appInstanceMutex As String = Nothing

    ' Build the single instance mutex key
    Friend Shared Function GetInstanceId(
     ByVal logId As Integer) As String
        ' This string should be unique for all applications on this machine (service or not)
        If _appInstanceMutex Is Nothing Then
            _appInstanceMutex =
             DirectCast(System.Reflection.Assembly.GetExecutingAssembly(). _
              GetCustomAttributes(GetType(System.Runtime.InteropServices.GuidAttribute), True)(0), _
              System.Runtime.InteropServices.GuidAttribute).Value()
            ' Concatenate the unique GUID with the settings suffix of the current company
            _appInstanceMutex += CompanySettings.BuildSettingsSuffix(AppState.Instance.GetCompanyId())
            ' Tell the invoker what string was generated
            ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Debug, _
             ResourceStrings.GetString(-96066562) & _appInstanceMutex, 56000US, 56S, logId)
        End If

        ' Return the mutex key requested
        Return _appInstanceMutex
    End Function

    ' Obtain the mutex - throws exception if we can't obtain it
    Friend Shared Function AcquireMutex(ByVal logId As Integer) _
     As System.Threading.Mutex
        Const timeoutSecs As Integer = 5
        ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Debug, _
         ResourceStrings.GetString(-96066620), 56001US, 56S, logId)
        Dim mutexKey As String = GetInstanceId(logId)

        ' Check that a mutex key was computed
        If mutexKey = String.Empty Then
            Throw New FatalException(ResourceStrings.GetString(-96064205))
        End If

        ' Construct the mutex name string
        Dim mutexName As String = ResourceStrings.GetString(-96064012) & mutexKey
        ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Debug, _
         ResourceStrings.GetString(-96064030) & mutexName, 56002US, 56S, logId)
        Dim appInstanceMutex As Mutex
        ' Try to obtain a mutex for this machine with that name
        appInstanceMutex = Nothing
        Try
            appInstanceMutex = New Mutex(False, mutexName)
        Catch e As IOException
            ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Error, _
             ResourceStrings.GetString(-96064033) & e.ToString, 56003US, 56S, logId)
            Throw New FatalException(ResourceStrings.GetString(-96064096))
        End Try
        ' Wait for a given time for a current execution to end
        ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Debug, _
         ResourceStrings.GetString(-96064390), 56004US, 56S, logId)
        Try

            If (appInstanceMutex.WaitOne(timeoutSecs * 1000, False) = False) Then
                appInstanceMutex.Close()
                Throw New FatalException(ResourceStrings.GetString(-96066670) & _
                 timeoutSecs & ResourceStrings.GetString(-96064465))
            End If

        Catch e As System.Threading.AbandonedMutexException
            ' This can happen if we hot-start the service or application because
            ' other threads may hold the mutex for a while
            ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Error, _
             ResourceStrings.GetString(-96064482) & e.Message & e.StackTrace, 0US, 0S, 0)
        End Try
        ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Debug, _
         ResourceStrings.GetString(-96064258), 56005US, 56S, logId)
        GC.Collect()

        Return appInstanceMutex
    End Function
End Class
