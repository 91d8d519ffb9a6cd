Imports AdvantageCommonCode

NotInheritable Friend Class MutexFactory

    ''' <summary>The mutex name prefix, built on first use.</summary>
    Private Shared _cprefix As String = Nothing
    ''' <summary>The alternate mutex name prefix, built on first use.</summary>
    Private Shared _cprefixSingle As String = Nothing
    ''' <summary>Guards the one-time build of both prefixes.</summary>
    Private Shared ReadOnly _prefixLock As New Object()

#Region "Methods"

    ''' <summary>
    ''' Returns the Mutex prefix name, building and logging it on first use.
    ''' </summary>
    ''' <param name="nsid">The SID written to the log.</param>
    ''' <param name="nvm">The VersionMinor written to the log.</param>
    ''' <param name="ifrc">True for the alternate prefix, False for the plain one.</param>
    ''' <returns>String, representing the mutex name prefix.</returns>
    Friend Shared Function BuildName(ByVal sid As Integer, ByVal versionMinor As Integer, ByVal useAlternatePrefix As Boolean) As String
        ' Both prefixes are built once per process and kept in Shared fields. They do not depend
        ' on sid or versionMinor, which are only logged, and only on the first call.
        SyncLock _prefixLock
            If _cprefix Is Nothing Then
                _cprefix = StringTable.GetString(-54038511)
                _cprefixSingle = _cprefix + StringTable.GetString(-54424694)
                ' CShort fails for sid outside the Short range. From AcquireMutex the value started
                ' as a Short, so it always fits.
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54038422) + _cprefix, 3US, CShort(sid), versionMinor)
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54038441) + _cprefixSingle, 3US, CShort(sid), versionMinor)
            End If
        End SyncLock

        Dim prefix As String
        If useAlternatePrefix Then
            prefix = _cprefixSingle
        Else
            prefix = _cprefix
        End If
        Return prefix
    End Function

    ''' <summary>
    ''' Retrieves and returns the appropriate Named Mutex for use in code.
    ''' </summary>
    ''' <param name="bsid">The SID for which to obtain the named Mutex.</param>
    ''' <param name="nvm">The VersionMinor for which to obtain the named Mutex.</param>
    ''' <param name="ifrc">True for the alternate mutex name, False for the plain one.</param>
    ''' <returns>Mutex, representing the Named Mutex, once obtained.</returns>
    Friend Shared Function AcquireMutex(ByVal sid As Short, ByVal versionMinor As Integer, ByVal useAlternatePrefix As Boolean) As Threading.Mutex
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54038348), 3US, sid, versionMinor)
        Dim mtx As Threading.Mutex
        Dim namePrefix As String = BuildName(CInt(sid), versionMinor, useAlternatePrefix)
        If namePrefix = String.Empty Then
            Throw New FatalException(StringTable.GetString(-54038395))
        End If
        Dim mutexName As String = StringTable.GetString(-54038332) + namePrefix
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54046926) + mutexName, 17011US, sid, versionMinor)

        mtx = Nothing
        Try
            ' Passing False means creating or opening the mutex takes no ownership; ownership
            ' comes only from WaitOne below. Only IOException is turned into a FatalException
            ' here, and other exceptions pass up unchanged.
            mtx = New Threading.Mutex(False, mutexName)
        Catch ex As System.IO.IOException
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54046959) + ex.ToString(), 17014US, sid, versionMinor)
            Throw New FatalException(StringTable.GetString(-54046864))
        End Try
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54046790), 17012US, sid, versionMinor)
        ' A 30-second wait: 30 * 1000 = 30000 ms.
        Const waitSeconds As Integer = 30
        Try
            If Not mtx.WaitOne(waitSeconds * 1000, False) Then
                mtx.Close()
                Throw New MutexNotObtainedException(StringTable.GetString(-54046802) + CStr(waitSeconds) + StringTable.GetString(-54521802))
            End If

        Catch ex As Threading.AbandonedMutexException
            ' An abandoned mutex was left unreleased by its previous owner, yet the wait still
            ' grants ownership to this thread, so it is logged and returned as acquired.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54046751) + ex.Message + ex.StackTrace, 0US, 0S, 0)
        End Try
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54046783), 17013US, sid, versionMinor)

        GC.Collect()

        ' The caller owns the mutex and must call ReleaseMutex on the same thread that acquired
        ' it.
        Return mtx
    End Function

#End Region

End Class
