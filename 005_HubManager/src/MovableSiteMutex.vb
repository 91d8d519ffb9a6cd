' Creates a named system mutex that serializes movable site actions across processes, and returns
' it to the caller already owned. The mutex name comes from resource strings that are cached in
' shared fields on first use. The inverse flag picks between the two cached names, and the
' workstation and site IDs are used only in trace logging. The caller gets back an owned mutex
' that it must release, or an exception if creation fails or the wait times out.
Imports AdvantageCommonCode

Friend NotInheritable Class MutexFactory
    Private Shared MovableSitePrefix As String = Nothing
    Private Shared MovableSitePrefixInversed As String = Nothing

    ''' <summary>
    ''' The prefixes are filled only on the first call, while MovableSitePrefix is still Nothing.
    ''' Later calls return the cached strings and skip the trace logging.
    ''' </summary>
    Friend Shared Function GetMutexName(workstationID As Integer, siteID As Integer, inverse As Boolean) As String
        If MovableSitePrefix Is Nothing Then
            MovableSitePrefix = ResourceStrings.GetString(-96070953)
            MovableSitePrefixInversed = MovableSitePrefix & ResourceStrings.GetString(-96071006)

            ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Trace, ResourceStrings.GetString(-96070998) & MovableSitePrefix, 3, CShort(workstationID), siteID)
            ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Trace, ResourceStrings.GetString(-96071035) & MovableSitePrefixInversed, 3, CShort(workstationID), siteID)
        End If

        If inverse Then
            Return MovableSitePrefixInversed
        Else
            Return MovableSitePrefix
        End If
    End Function

    Friend Shared Function AcquireMutex(workstationID As Short, siteID As Integer, inverse As Boolean) As System.Threading.Mutex
        ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Trace, "Creating movable site action mutex", 3, workstationID, siteID)

        Dim mutexName As String = GetMutexName(workstationID, siteID, inverse)
        If mutexName = String.Empty Then
            Throw New FatalException("Mutex name not returned by GetMutexName")
        End If

        Dim fullName As String = ResourceStrings.GetString(-96064012) & mutexName

        ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Trace, "Creating mutex '" & fullName, 17011, workstationID, siteID)

        Dim myMutex As System.Threading.Mutex
        myMutex = Nothing

        Try
            ' Passing False means the new mutex is not owned yet; ownership comes only from the
            ' WaitOne below. An IOException here is rethrown as a FatalException.
            myMutex = New System.Threading.Mutex(False, fullName)
        Catch excIO As System.IO.IOException
            ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Error, "Creating movable site action mutex: " & excIO.ToString, 17014, workstationID, siteID)
            Throw New FatalException("Unable to create movable site action mutex, destroying action.")
        End Try

        ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Trace, "Waiting for mutex to be obtained", 17012, workstationID, siteID)
        Try
            ' The wait lasts at most 30000 ms. On timeout the handle is closed before the
            ' exception is thrown, so no open mutex reaches the caller.
            If Not myMutex.WaitOne(30000, False) Then
                myMutex.Close()
                Throw New MutexNotObtainedException("Operation timed out after " & 30 & " seconds")
            End If
        Catch excAbandoned As System.Threading.AbandonedMutexException
            ' An abandoned mutex still passes ownership to this thread, so after logging, the
            ' method carries on and returns it as obtained.
            ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Error, "Exception: " & excAbandoned.Message _
                 & excAbandoned.StackTrace, 0, 0, 0)
        End Try
        ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Trace, "Mutex obtained", 17013, workstationID, siteID)

        GC.Collect()
        Return myMutex
    End Function

End Class

''' <summary>
''' Exception type that carries only a caller-supplied message.
''' </summary>
Public NotInheritable Class MutexLockException
    Inherits Exception
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
