Public Class BackupSchedulerTests

    ''' <summary>
    ''' The share path is a hidden string, so the run gives up after its connection attempts and
    ''' logs that the backup did not run.
    ''' </summary>
    <Fact>
    Public Sub ScheduledRunStopsWhenTheBackupShareCannotBeReached()
        Dim entries = TestLog.EntriesOf(Sub()
                                            BackupScheduler.StartScheduler()
                                            BackupScheduler.OnTimerTick(Nothing)
                                            BackupScheduler.StopScheduler()
                                        End Sub)
        Dim ids = entries.Select(Function(e) e.InstanceId).ToList()
        Assert.Equal(11, ids.Where(Function(id) id = 110).Count())
        Assert.Contains(10L, ids)
        Assert.DoesNotContain(100L, ids)
        Assert.Equal(4L, ids.Last())
    End Sub

End Class
