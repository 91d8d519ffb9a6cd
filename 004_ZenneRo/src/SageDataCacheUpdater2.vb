' Writes one section of cached data while holding a mutex. It either opens a live-database session
' or validates queue records. saveDataSection sets _copyFromSageLiveDatabaseDone from a setting or
' a per-table check, and that flag decides both how the session is opened and whether it is
' released. getSageData passes the same flag on, so it reflects the mode chosen by the most recent
' saveDataSection call.
Imports AdvantageCommonCode
Imports ZenneRo.DataCacheClasses

Friend NotInheritable Class SageDataCacheUpdater2
    Inherits DataCacheUpdaterBase

    ''' <summary>
    ''' Instance state shared by saveDataSection, which sets it, and getSageData, which reads it.
    ''' </summary>
    Private _copyFromSageLiveDatabaseDone As Boolean = False

    Friend Overrides Sub saveDataSection(ByVal dataFile As SageDataCacheFileData, ByVal newModifiedTimestamp As DateTime, ByVal cacheUpdate As DataCacheUpdateType)

        ' When this setting is true, live mode is used for every table; otherwise the choice is
        ' made per table.
        If AdvantageCommonCode.Settings.getBooleanValue(StringTable.GetString(-54304161)) Then
            Me._copyFromSageLiveDatabaseDone = True
        Else
            Me._copyFromSageLiveDatabaseDone = SageDataObject.IsFieldAllowed(SageAccountsSession.GetProductCode(), dataFile.table)
        End If

        Dim wasMutexReleased As Boolean = False

        Using dbMutex As Threading.Mutex = MutexFactory.AcquireMutex(10, 0, True)

            ' Set to True only after AcquireMutex has returned, so the Finally block releases the
            ' mutex only when it is held.
            wasMutexReleased = True

            Try
                Me.connectSessionOrValidateQueue(Me._copyFromSageLiveDatabaseDone)

                UpdateCache(dataFile, newModifiedTimestamp, cacheUpdate)
            Catch ex As SageAccountsExclusiveModeException
                Throw
            Catch ex As RecoverableException
                Throw
            Catch ex As Threading.ThreadAbortException
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54037878) & dataFile.table & StringTable.GetString(-54037785), 16427, 10, 0)
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54038238) & dataFile.table & StringTable.GetString(-54378644) & ex.ToString, 16425, 10, 0)
                Throw
            Finally
                ' Releases the session only in live mode, where connectSessionOrValidateQueue
                ' opened one. This runs on success and on failure alike.
                If Me._copyFromSageLiveDatabaseDone Then SageAccountsSession.ReleaseSession(True, True, False)
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54038158) & dataFile.table & StringTable.GetString(-54356902) & Now.ToString(StringTable.GetString(-54302570)), 1105, 10, 0)
                If wasMutexReleased Then dbMutex.ReleaseMutex()
            End Try
        End Using

    End Sub

    Private Sub connectSessionOrValidateQueue(ByVal copyFromSageLiveDatabaseDone As Boolean)
        Try
            If copyFromSageLiveDatabaseDone Then
                SageAccountsSession.ConnectSession(ZenneRo.Constants.ConnectionMode.LiveDatabase, True, 10, 0, True, False)
            Else
                SageAccountsSession.ValidateQueueRecords(AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54343222) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId())), 10)
            End If
        Catch ex As RecoverableException
            ' Only one particular message gets the extra verbose log; every RecoverableException
            ' is still rethrown.
            If ex.Message = StringTable.GetString(-54357208) Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54038195), 259, 10, 0)
            End If
            Throw
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54038069) & ex.Message, 260, 10, 0)
            Throw
        End Try

    End Sub

    Friend Overrides Function getSageData(ByVal key As String, ByVal serviceId As Integer) As SageDataBatch
        Return SageBatchFactory.getSageDataBatch(key, serviceId, Me._copyFromSageLiveDatabaseDone)
    End Function
End Class
