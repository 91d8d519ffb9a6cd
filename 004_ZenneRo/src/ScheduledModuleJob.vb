''' <summary>
''' The daily job of module 128 (the products bin location row that CacheUpdateWorker keeps in the
''' processes table). Its work is in no file of this repository, so a run only records that it ran.
''' </summary>
Friend Module ScheduledModuleJob

    Friend Sub Run()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Scheduled module job ran for company " & Globals.CurrentCompany.GetId(), 64054, 0, 0)
    End Sub

End Module
