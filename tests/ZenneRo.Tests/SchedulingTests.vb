Imports System.IO
Imports System.Threading

''' <summary>
''' The scheduled-job loop. The processes table's schema is hidden, so the test makes the table
''' with the columns ScheduledTask and CacheUpdateWorker name, and the settings the loop reads.
''' </summary>
<Collection("ZenneRo settings")>
Public Class SchedulingTests

    ' Job: rows queued by ScheduledTask.Dispatch are polled by the worker's own thread entry; a daily
    ' row whose time has come runs and gets today as its last run, one whose time is still ahead stays.
    <Fact>
    Public Sub TheLoopRunsADueRowAndLeavesOneNotYetDue()
        Dim db = Path.Combine(Path.GetTempPath(), "areaA-jobs-" & Guid.NewGuid().ToString("N") & ".db")
        Using conn As New System.Data.SQLite.SQLiteConnection("Data Source=" & db)
            conn.Open()
            Using cmd As New System.Data.SQLite.SQLiteCommand("create table processes (id integer primary key, processData integer, nextActive datetime, daily boolean, dailyDate datetime, code text, description text, suspended boolean)", conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        TestSettings.NewSettings(Path.GetTempPath(), New Dictionary(Of String, String) From {
            {"LoopTime", "1"}, {"BroadcastWebMessageCount", "False"}, {"MessageCountTriggerLevel", "0"}})
        Globals.Gateway = TestSettings.OpenStore(Of SchemaUpgradeScript)(db)

        Dim kind = ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING
        Call New ScheduledTask("NoOperation", "", kind, True, Now.AddSeconds(2)).Dispatch(False, 0)
        Call New ScheduledTask("NoOperationPlaceholder", "", kind, True, Today.Add(New TimeSpan(23, 59, 59))).Dispatch(False, 0)
        Assert.Equal({Today.AddDays(-1), Today.AddDays(-1)}, CacheUpdateWorker.LoadJobRows().Select(Function(r) r.LastRun).ToArray())

        Dim worker As New CacheUpdateWorker(New BackgroundServiceManagement.BackgroundService(), StartupCoordinator.GetThreadContext())
        Dim loopThread As New Thread(AddressOf worker.RunLoop) With {.IsBackground = True}
        loopThread.Start()
        Try
            Dim deadline = Now.AddSeconds(20)
            Do Until CacheUpdateWorker.LoadJobRows()(0).LastRun = Today OrElse Now > deadline
                Thread.Sleep(200)
            Loop
        Finally
            loopThread.Abort()
            loopThread.Join(5000)
        End Try

        Dim rows = CacheUpdateWorker.LoadJobRows()
        Assert.Equal({"NoOperation", "NoOperationPlaceholder"}, rows.Select(Function(r) r.Source).ToArray())
        Assert.Equal(Today, rows(0).LastRun)
        Assert.Equal(Today.AddDays(-1), rows(1).LastRun)
    End Sub

    ' Job: the CRM-to-platform worker books a CRM job for the platform employee matched to its
    ' assigned user, owned by the one matched to its owner; the columns are named by the worker's own
    ' expressions.
    <Fact>
    Public Sub ABookedJobsOwnerIsTheEmployeeMatchedToItsOwner()
        TestSettings.UseEventLog()
        GetType(CrmToGeopalService).GetField("employeeMatchingDict", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, New Dictionary(Of Integer, Integer) From {{5, 50}, {7, 70}})
        Dim job As New CrmToGeopalService.CrmJobRecord
        For Each column In {(-54390552, StringTable.GetString(-54389864)), (-54334511, "2026-01-10"), (-54334524, "2026-01-11"), (-54334935, "J1"),
                            (-54334946, "1"), (-54334976, "Fit"), (-54334864, "5"), (-54335116, "7")}
            job.dict.Add(StringTable.GetString(column.Item1), column.Item2)
        Next

        Dim scheduler As New CrmToGeopalService.JobScheduler(job)

        Assert.Equal(70, CInt(GetType(CrmToGeopalService.JobScheduler).GetProperty("GeopalOwnerId", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(scheduler)))
    End Sub

End Class
