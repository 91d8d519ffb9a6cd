Friend Module BackgroundServiceHolders

    ''' <summary>
    ''' Keeps only the IndexHolder passed to the constructor.
    ''' </summary>
    Friend NotInheritable Class BackgroundServiceHandle
        Private _index As IndexHolder

        Friend Sub New(ByVal service As BackgroundServiceManagement.BackgroundService, ByVal index As IndexHolder)
            _index = index
        End Sub

        Friend Sub Run()
            HoldThread(_index)
        End Sub
    End Class

    ''' <summary>
    ''' The thread of a service whose work arrives as scheduled jobs and requests: it takes the
    ''' company context and stays alive, so the service counts as running, until StopServices aborts it.
    ''' </summary>
    Friend Sub HoldThread(ByVal context As IndexHolder)
        StartupCoordinator.SetThreadContext(context)
        Try
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        Catch ex As Threading.ThreadAbortException
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, Threading.Thread.CurrentThread.Name & " stopped", 16064, 9, 0)
        End Try
    End Sub

End Module
