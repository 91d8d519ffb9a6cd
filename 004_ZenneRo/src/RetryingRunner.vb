' Runs a work delegate while holding a mutex and an open session, and can hand the work to a
' background thread that retries. ExecuteGuarded tries inline under the session mutex and
' ConnectSession, falling back through ExecuteOnce and StartThread to RunLoop. ExecuteWithLock
' does the same under the single-instance lock and a COM session, falling back through
' TryRunLocked and StartLockedThread to RunLockedLoop. Each attempt takes the mutex, opens the
' session, invokes the work, ends the session and releases the mutex, in that order. Instances
' only carry parameters to a worker thread, and a loop that exhausts its attempts logs the failure
' and raises a support ticket.
Imports System.Threading
Imports AdvantageCommonCode

Friend NotInheritable Class RetryingRunner

#Region "Private Declarations"

    ''' <summary>
    ''' These fields are set only by the object initialisers in ExecuteOnce and TryRunLocked and are
    ''' then read by the worker thread, so the initial values here are always overwritten.
    ''' </summary>
    Private mWorkItem As WorkItem = Nothing
    Private mModuleKind As ModuleNameHelper.ModuleKind = ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING
    Private mName As String = Nothing
    Private mSuccessMessage As String = Nothing
    Private mFailureMessage As String = Nothing
    Private mCompanyId As Integer = -1
    Private mContext As IndexHolder

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Private, so instances come only from ExecuteOnce and TryRunLocked, one for each worker
    ''' thread.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region

#Region "Session Runner"

    ''' <summary>
    ''' Returns a ServiceState for the inline attempt. When the work goes to a background thread,
    ''' the result tells only whether that thread could be started, not whether the work later
    ''' succeeded. With runInline False, no inline attempt is made.
    ''' </summary>
    Friend Shared Function ExecuteGuarded(ByVal work As WorkItem,
                                          ByVal moduleKind As ModuleNameHelper.ModuleKind,
                                          ByVal taskName As String,
                                          ByVal successMessage As String,
                                          ByVal failureMessage As String,
                                          ByVal companyId As Integer,
                                          ByVal context As IndexHolder,
                                          ByVal runInline As Boolean) As ServiceState

        Dim Result As New ServiceState

        If Not runInline Then
            If Not ExecuteOnce(work, moduleKind, taskName, successMessage, failureMessage, companyId, context) Then
                ' ExecuteOnce returns False only when the thread could not be created or started.
                ' The extra text is appended to whatever status the result already holds.
                Result.SetStatusText(Result.GetStatusText() & StringTable.GetString(-54440581))
            End If
            Return Result
        Else
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54307629) & taskName & StringTable.GetString(-54440622), 30018, 30, companyId)
            Try
                ' The session is opened only while this mutex is held. The Finally below releases
                ' it on every exit from the inner Try, including the Return statements in the
                ' catch blocks.
                Using SessionMutex As Mutex = MutexFactory.AcquireMutex(2, companyId, False)
                    Try
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54308078) & taskName & StringTable.GetString(-54440622), 30000, 30, companyId)
                        SageAccountsSession.ConnectSession(ZenneRo.Constants.ConnectionMode.Automated, True, 2, companyId, False, False)
                        ' If this throws, the session is released and the catch blocks below hand
                        ' the work to a background retry. A partly completed work item can therefore
                        ' start again from the beginning.
                        Try
                            work.Invoke()
                        Catch ex As Exception
                            SageAccountsSession.ReleaseSession(False, True, False)
                            Throw
                        End Try
                        Try
                            SageAccountsSession.ReleaseSession(False, True, False)
                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54440625), 30004, 30, companyId)
                        Catch ex As Exception
                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54317230) & ex.Message, 30005, 30, companyId)
                            ' Invoke has already returned, so, as in RunLoop, a failed release is
                            ' not retried: it is logged and its message kept as the status text.
                            Result.SetStatusText(StringTable.GetString(-54440538))
                        End Try
                        ' The result is enabled once the work completed inline, whether or not
                        ' the session release did.
                        Result.SetEnabled(True)
                    Catch ex As SageAccountsExclusiveModeException
                        ' Each handler from here on records a status message, logs it and passes
                        ' the same work item to a background retry through ExecuteOnce. The
                        ' handlers differ only in message, log level and event id.
                        Result.SetStatusText(StringTable.GetString(-54440457))
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, Result.GetStatusText(), 30001, 30, companyId)
                        If Not ExecuteOnce(work, moduleKind, taskName, successMessage, failureMessage, companyId, context) Then
                            Result.SetStatusText(Result.GetStatusText() & StringTable.GetString(-54440581))
                        End If
                        Return Result
                    Catch ex As SageAccountsAlreadyLoggedInException
                        Result.SetStatusText(StringTable.GetString(-54440947))
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, Result.GetStatusText(), 30002, 30, companyId)
                        If Not ExecuteOnce(work, moduleKind, taskName, successMessage, failureMessage, companyId, context) Then
                            Result.SetStatusText(Result.GetStatusText() & StringTable.GetString(-54440581))
                        End If
                        Return Result
                    Catch ex As RecoverableException
                        Result.SetStatusText(StringTable.GetString(-54440786))
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, Result.GetStatusText(), 30011, 30, companyId)
                        If Not ExecuteOnce(work, moduleKind, taskName, successMessage, failureMessage, companyId, context) Then
                            Result.SetStatusText(Result.GetStatusText() & StringTable.GetString(-54440581))
                        End If
                        Return Result
                    Catch ex As Exception
                        ' The general handler puts the full exception text, stack trace included,
                        ' into the status and logs it as an error.
                        Result.SetStatusText(StringTable.GetString(-54308768) & ex.ToString() & StringTable.GetString(-54440765))
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, Result.GetStatusText(), 30003, 30, companyId)
                        If Not ExecuteOnce(work, moduleKind, taskName, successMessage, failureMessage, companyId, context) Then
                            Result.SetStatusText(Result.GetStatusText() & StringTable.GetString(-54440581))
                        End If
                        Return Result
                    Finally
                        SessionMutex.ReleaseMutex()
                    End Try
                End Using
            Catch ex As MutexNotObtainedException
                ' Only exceptions from acquiring the mutex, from the Finally or from disposal
                ' reach this handler, because the inner Catch ex As Exception takes everything
                ' thrown inside the inner Try.
                Result.SetStatusText(StringTable.GetString(-54441209))
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, Result.GetStatusText(), 30002, 30, companyId)
                If Not ExecuteOnce(work, moduleKind, taskName, successMessage, failureMessage, companyId, context) Then
                    Result.SetStatusText(Result.GetStatusText() & StringTable.GetString(-54440581))
                End If
                Return Result
            End Try
            Return Result
        End If

    End Function

    ''' <summary>
    ''' Packs the parameters into a new instance, because a ThreadStart takes no arguments, then
    ''' starts the retry thread. True means the thread started, not that the work succeeded.
    ''' </summary>
    Friend Shared Function ExecuteOnce(ByVal work As WorkItem,
                                       ByVal moduleKind As ModuleNameHelper.ModuleKind,
                                       ByVal taskName As String,
                                       ByVal successMessage As String,
                                       ByVal failureMessage As String,
                                       ByVal companyId As Integer,
                                       ByVal context As IndexHolder) As Boolean

        Return (New RetryingRunner With {.mWorkItem = work, .mModuleKind = moduleKind, .mName = taskName, .mSuccessMessage = successMessage, .mFailureMessage = failureMessage, .mCompanyId = companyId, .mContext = context}).StartThread()

    End Function

    Private Function StartThread() As Boolean

        Try
            ' RunLoop is a Function, but ThreadStart expects a Sub. Visual Basic's relaxed
            ' delegate conversion accepts it and discards the Boolean result. The new thread is a
            ' foreground thread, so it keeps the process alive until its loop ends.
            Dim Worker As New Thread(New ThreadStart(AddressOf RunLoop)) With {.Name = mName}
            Worker.Start()
        Catch ex As ThreadStateException
            ' Each failure to create or start the thread is logged under its own event id and
            ' returns False, and this runner then never runs the work item.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54307718) & ex.Message, 30015, 30, mCompanyId)
            Return False
        Catch ex As OutOfMemoryException
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54307653) & ex.Message, 30016, 30, mCompanyId)
            Return False
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54307592) & ex.ToString(), 30017, 30, mCompanyId)
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Runs on the worker thread. Each pass takes the session mutex, connects, invokes the work and
    ''' releases the session, and it exits on success. Only recoverable and general errors count as
    ''' attempts, so the loop stops after ShortTimeoutSeconds counted failures. Exclusive-mode
    ''' errors wait LongTimeoutSeconds without counting, so they can repeat for as long as they keep
    ''' occurring.
    ''' </summary>
    Friend Function RunLoop() As Boolean

        ' Hands the context passed by the caller to StartupCoordinator for this thread before any
        ' logging or session work.
        StartupCoordinator.SetThreadContext(mContext)
        Dim Succeeded As Boolean = False
        Dim Attempts As Integer = 0
        Dim WaitSeconds As Integer = 0

        Do While Attempts < SageAccountsSession.ShortTimeoutSeconds
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54307629) & mName & StringTable.GetString(-54441085), 30006, 30, mCompanyId)
            Try
                Using SessionMutex As Mutex = MutexFactory.AcquireMutex(2, mCompanyId, False)
                    Try
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54308078) & mName & StringTable.GetString(-54441085), 30007, 30, mCompanyId)
                        SageAccountsSession.ConnectSession(ZenneRo.Constants.ConnectionMode.Automated, True, 2, mCompanyId, False, False)
                        ' If this throws, the session is released before the next attempt connects.
                        Try
                            mWorkItem.Invoke()
                        Catch ex As Exception
                            SageAccountsSession.ReleaseSession(False, True, False)
                            Throw
                        End Try
                        ' Success is recorded before the session is released. A later release
                        ' failure is therefore only logged, and the run still counts as
                        ' successful.
                        Succeeded = True
                        Globals.Gateway.LogMessage(EventLogWriter.LogLevel.Information, mModuleKind, mSuccessMessage, mCompanyId)
                        Try
                            SageAccountsSession.ReleaseSession(False, True, False)
                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54440625), 30008, 30, mCompanyId)
                        Catch ex As Exception
                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54317230) & ex.Message, 30009, 30, mCompanyId)
                        End Try
                        ' Exit Do inside the Using still runs the Finally and disposes the mutex,
                        ' and it skips the sleep at the bottom of the loop.
                        Exit Do
                    Catch ex As SageAccountsExclusiveModeException
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54440981) & CStr(SageAccountsSession.LongTimeoutSeconds) & StringTable.GetString(-54441412), 30014, 30, mCompanyId)
                        WaitSeconds = SageAccountsSession.LongTimeoutSeconds
                    Catch ex As RecoverableException
                        ' Recoverable errors are not logged here. They, like general errors, wait
                        ' MediumTimeoutSeconds and count one attempt.
                        WaitSeconds = SageAccountsSession.MediumTimeoutSeconds
                        Attempts += 1
                    Catch ex As Exception
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54308768) & ex.ToString(), 30013, 30, mCompanyId)
                        WaitSeconds = SageAccountsSession.MediumTimeoutSeconds
                        Attempts += 1
                    Finally
                        SessionMutex.ReleaseMutex()
                    End Try
                End Using
            Catch ex As MutexNotObtainedException
                ' A mutex that cannot be obtained ends the loop at once without counting an
                ' attempt. Attempts stays below the limit, the failure report below is skipped and
                ' RunLoop returns False.
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54317075), 30040, 0, 0)
                Exit Do
            End Try
            ' WaitSeconds holds the value set by the handler that ran in this pass, and the sleep
            ' also follows the final counted failure. With a limit of 3, three general errors give
            ' three waits of MediumTimeoutSeconds, after which Attempts equals 3 and the loop
            ' ends.
            Thread.Sleep(WaitSeconds * 1000)
        Loop

        ' Attempts equals the limit only when counted failures ended the loop; a success or a
        ' missing mutex leaves it smaller. The failure is written to the event log and the gateway
        ' log, and a support ticket is raised.
        If Attempts = SageAccountsSession.ShortTimeoutSeconds Then
            Succeeded = False
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54441456) & mFailureMessage, 30010, 30, mCompanyId)
            Globals.Gateway.LogMessage(EventLogWriter.LogLevel.Error, mModuleKind, mFailureMessage & StringTable.GetString(-54441356), mCompanyId)
            ZenneRo.Notifications.RaiseSupportTicket(StringTable.GetString(-54441312), mCompanyId, 0, StringTable.GetString(-54441344))
        End If

        Return Succeeded

    End Function

#End Region

#Region "Locked Runner"

    ''' <summary>
    ''' Runs the work once inline under the single-instance lock, with a COM session opened from
    ''' per-company settings. A RecoverableException reaches the caller after the session is ended
    ''' and the lock released, and a ThreadAbortException is reported in the status text. Any other
    ''' exception hands the work to TryRunLocked for background retries.
    ''' </summary>
    Friend Shared Function ExecuteWithLock(ByVal work As WorkItem,
                                           ByVal moduleKind As ModuleNameHelper.ModuleKind,
                                           ByVal taskName As String,
                                           ByVal successMessage As String,
                                           ByVal failureMessage As String,
                                           ByVal companyId As Integer,
                                           ByVal context As IndexHolder) As ServiceState

        Dim Result As New ServiceState
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54307629) & taskName & StringTable.GetString(-54440622), 30019, 30, companyId)
        Dim MutexObtained As Boolean = False

        ' MutexObtained is set as soon as openMutex returns, so the Finally below, which is inside
        ' this Using, releases the lock on every path through it.
        Using LockMutex As Mutex = SingleInstanceLock.openMutex(0)
            MutexObtained = True
            ' The setting keys are built from the id of Globals.CurrentCompany. companyId is used
            ' only for logging and for the fallback runner.
            Dim DataPath As String = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54441276) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
            Dim UserName As String = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54441700) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
            Dim Password As String = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54441602) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
            Try
                ' StartComSession sits inside the Try, so EndComSession in the Finally runs even
                ' when the session failed to start.
                PayrollDataGateway.StartComSession(DataPath, UserName, Password)
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54441648), 30036, 30, companyId)
                work.Invoke()
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54441552), 30037, 30, companyId)
                Result.SetEnabled(True)
            Catch ex As RecoverableException
                Throw
            Catch ex As ThreadAbortException
                Result.SetStatusText(StringTable.GetString(-54441584))
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, Result.GetStatusText(), 30023, 30, companyId)
                Return Result
            Catch ex As Exception
                Result.SetStatusText(StringTable.GetString(-54441923))
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, Result.GetStatusText(), 30024, 30, companyId)
                ' As in ExecuteGuarded, the fallback is started from inside the handler, and the
                ' result reports only whether its thread started.
                If Not TryRunLocked(work, moduleKind, taskName, successMessage, failureMessage, companyId, context) Then
                    Result.SetStatusText(Result.GetStatusText() & StringTable.GetString(-54440581))
                End If
                Return Result
            Finally
                PayrollDataGateway.EndComSession()
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54441914) & Now.ToString(StringTable.GetString(-54302570)), 30022, 30, 0)
                If MutexObtained Then
                    LockMutex.ReleaseMutex()
                End If
            End Try
        End Using

        Return Result

    End Function

    ''' <summary>
    ''' Packs the parameters the same way as ExecuteOnce, but the worker runs RunLockedLoop. True
    ''' means only that the thread started.
    ''' </summary>
    Friend Shared Function TryRunLocked(ByVal work As WorkItem,
                                        ByVal moduleKind As ModuleNameHelper.ModuleKind,
                                        ByVal taskName As String,
                                        ByVal successMessage As String,
                                        ByVal failureMessage As String,
                                        ByVal companyId As Integer,
                                        ByVal context As IndexHolder) As Boolean

        Return (New RetryingRunner With {.mWorkItem = work, .mModuleKind = moduleKind, .mName = taskName, .mSuccessMessage = successMessage, .mFailureMessage = failureMessage, .mCompanyId = companyId, .mContext = context}).StartLockedThread()

    End Function

    Private Function StartLockedThread() As Boolean

        Try
            Dim Worker As New Thread(New ThreadStart(AddressOf RunLockedLoop)) With {.Name = mName}
            Worker.Start()
        Catch ex As ThreadStateException
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54307718) & ex.Message, 30025, 30, mCompanyId)
            Return False
        Catch ex As OutOfMemoryException
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54307653) & ex.Message, 30026, 30, mCompanyId)
            Return False
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54307592) & ex.ToString(), 30027, 30, mCompanyId)
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Retries the work on the worker thread until it succeeds, until
    ''' PayrollDataGateway.MaxAttempts counted failures occur, or until a FatalException escapes.
    ''' Unlike RunLoop, every error from the session or the work counts as an attempt and waits
    ''' TimeoutSeconds. The settings are read again on each pass, so a change made between attempts
    ''' is used by the next one.
    ''' </summary>
    Friend Function RunLockedLoop() As Boolean

        StartupCoordinator.SetThreadContext(mContext)
        Dim Attempts As Integer
        Dim Succeeded As Boolean = False
        Attempts = 0
        Dim WaitSeconds As Integer = 0

        Do While Attempts < PayrollDataGateway.MaxAttempts
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54307629) & mName & StringTable.GetString(-54441085), 30028, 30, mCompanyId)
            Try
                Dim MutexObtained As Boolean = False
                ' Each pass opens the lock afresh, and the inner Finally ends the COM session and
                ' releases the lock before the sleep, so the lock is not held during the wait.
                Using LockMutex As Mutex = SingleInstanceLock.openMutex(0)
                    MutexObtained = True
                    Dim DataPath As String = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54441276) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
                    Dim UserName As String = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54441700) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
                    Dim Password As String = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54441602) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
                    Try
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54441825) & mName & StringTable.GetString(-54441085), 30029, 30, mCompanyId)
                        PayrollDataGateway.StartComSession(DataPath, UserName, Password)
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54441648), 30038, 30, mCompanyId)
                        mWorkItem.Invoke()
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54441648), 30039, 30, mCompanyId)
                        Succeeded = True
                        Globals.Gateway.LogMessage(EventLogWriter.LogLevel.Information, mModuleKind, mSuccessMessage, mCompanyId)
                        ' Exit Do runs the inner Finally first, so the COM session is ended and
                        ' the lock released before the method returns True.
                        Exit Do
                    Catch ex As RecoverableException
                        WaitSeconds = PayrollDataGateway.TimeoutSeconds
                        Attempts += 1
                    Catch ex As Exception
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54441740) & ex.Message, 30032, 30, mCompanyId)
                        WaitSeconds = PayrollDataGateway.TimeoutSeconds
                        Attempts += 1
                    Finally
                        PayrollDataGateway.EndComSession()
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54441914) & Now.ToString(StringTable.GetString(-54302570)), 30034, 30, 0)
                        If MutexObtained Then
                            LockMutex.ReleaseMutex()
                        End If
                    End Try
                End Using
            Catch ex As FatalException
                ' The inner Catch ex As Exception takes anything thrown by the session start or
                ' the work. This handler therefore sees only exceptions from opening the lock,
                ' reading settings or the inner Finally. It ends the loop without counting an
                ' attempt, so no failure report follows.
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54442187), 30035, 30, mCompanyId)
                Exit Do
            End Try
            ' With MaxAttempts at 3, three failed passes each sleep TimeoutSeconds. The third
            ' leaves Attempts at 3, which ends the loop and triggers the report below.
            Thread.Sleep(WaitSeconds * 1000)
        Loop

        If Attempts = PayrollDataGateway.MaxAttempts Then
            Succeeded = False
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54441456) & mFailureMessage, 30033, 30, mCompanyId)
            Globals.Gateway.LogMessage(EventLogWriter.LogLevel.Error, mModuleKind, mFailureMessage & StringTable.GetString(-54441356), mCompanyId)
            ZenneRo.Notifications.RaiseSupportTicket(StringTable.GetString(-54442070), mCompanyId, 0, StringTable.GetString(-54442101))
        End If

        Return Succeeded

    End Function

#End Region

#Region "Supporting Types"

    ''' <summary>
    ''' The parameterless work item run by every runner. Any input or result has to be captured by
    ''' the delegate's target, because it takes no arguments and returns nothing.
    ''' </summary>
    Friend Delegate Sub WorkItem()

#End Region

End Class
