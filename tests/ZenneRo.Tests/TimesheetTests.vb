Imports System.IO

''' <summary>
''' Tests the timesheet costing: reading queued timesheet messages, splitting hours between
''' standard, day and overtime rates, and choosing a process date.
''' </summary>
Public Class TimesheetTests

    ''' <summary>
    ''' Builds a rate of 20 standard, with a 150 day rate past an 8-hour threshold and a 30 overtime
    ''' rate, whose references are derived from the base reference, so "D" gives "D-DAY" and "D-OT".
    ''' </summary>
    Private Shared Function Rate(reference As String, Optional useDay As Boolean = True, Optional useOvertime As Boolean = True) As CreateTimesheetRate
        Return New CreateTimesheetRate With {.rate = 20D, .reference = reference, .useDayRate = useDay, .dayRateThreshold = 8D, .dayRate = 150D, .dayRateReference = reference & "-DAY",
            .useOvertimeRate = useOvertime, .overtimeRate = 30D, .overtimeRateReference = reference & "-OT"}
    End Function

    ''' <summary>
    ''' Maps each rate line's reference to its hours; ToDictionary throws if two lines share a
    ''' reference.
    ''' </summary>
    Private Shared Function Totals(t As TimesheetSummary) As Dictionary(Of String, Decimal)
        Return t.GetRateLines().ToDictionary(Function(m) m.getRateRef(), Function(m) m.getHours())
    End Function

    ' Job: timesheet messages from the queue are costed per process date and resource, with the
    ' day/overtime split (the rate table must be filled through SetRateTable).
    <Fact>
    Public Sub BuildCostingData_ReadsQueueAndSplitsRates()
        ' A fresh temp file per run keeps each run's queue separate.
        Dim db = Path.Combine(Path.GetTempPath(), "areaC-ts-" & Guid.NewGuid().ToString("N") & ".db")
        Using conn As New System.Data.SQLite.SQLiteConnection("Data Source=" & db)
            conn.Open()
            Using cmd As New System.Data.SQLite.SQLiteCommand("create table ServiceQueue (QueueItemID integer, MessageTypeID integer, Message text)", conn)
                cmd.ExecuteNonQuery()
            End Using
            ' Both messages share rateId 5 and payroll reference 101, but the second carries a
            ' different rate (STD2, 99), which the assertions expect to be ignored.
            Dim msgs = {
                "{""id"":11,""rateId"":5,""startDate"":""2024-01-01"",""processDateSetting"":""Sunday"",""units1"":10,""units2"":8,""units3"":5,""resource"":{""payrollReference"":101},""rate"":{""rate"":20,""reference"":""STD"",""useDayRate"":true,""dayRateThreshold"":8,""dayRate"":150,""dayRateReference"":""DAY"",""useOvertimeRate"":true,""overtimeRate"":30,""overtimeRateReference"":""OT""}}",
                "{""id"":12,""rateId"":5,""startDate"":""2024-01-01"",""processDateSetting"":""Sunday"",""units4"":3,""resource"":{""payrollReference"":101},""rate"":{""rate"":99,""reference"":""STD2""}}"}
            For i = 0 To msgs.Length - 1
                ' Each row is message type 4, with QueueItemID 1 and 2.
                Using cmd As New System.Data.SQLite.SQLiteCommand("insert into ServiceQueue values (?, 4, ?)", conn)
                    cmd.Parameters.Add(New System.Data.SQLite.SQLiteParameter With {.Value = i + 1})
                    cmd.Parameters.Add(New System.Data.SQLite.SQLiteParameter With {.Value = msgs(i)})
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
        ' BuildCostingData reads the queue through Globals.Gateway, so the store must point at
        ' this file first.
        Globals.Gateway = TestSettings.OpenStore(Of SchemaUpgradeScript)(db)

        Dim batches = TimesheetCosting.BuildCostingData()

        ' A start of 2024-01-01 with processDateSetting "Sunday" is expected to cost on 9 January,
        ' 8 days later.
        Dim processDate = New Date(2024, 1, 9)
        Assert.Equal({processDate}, batches.Batches().Keys.ToArray())
        ' Batches are keyed first by process date, then by payroll reference as a string.
        Dim sheet = batches.Batches()(processDate)("101")
        Assert.Equal({11, 12}, sheet.GetLineIds().ToArray())
        ' 10/8/5/3 hours, threshold 8: two day-rate days, 2 overtime hours, 5+3 standard hours;
        ' the first rate seen for rateId 5 is kept.
        Dim t = Totals(sheet)
        Assert.Equal(8D, t("STD"))
        Assert.Equal(2D, t("DAY"))
        Assert.Equal(2D, t("OT"))
        ' Exactly three references, so no STD2 line is produced.
        Assert.Equal(3, t.Count)
    End Sub

    <Fact>
    Public Sub CalculateRateTotals_DayOnlyAndOvertimeOnly()
        ' The rate table is set on the type rather than on an instance, so it must be filled
        ' before CalculateRateTotals runs; rate 1 has only the day rate on and rate 2 only
        ' overtime.
        TimesheetSummary.SetRateTable(New Dictionary(Of Integer, CreateTimesheetRate) From {{1, Rate("D", True, False)}, {2, Rate("O", False, True)}})
        Dim t As New TimesheetSummary
        ' Keys are rate ids, and each ArrayList holds seven daily hour values as Decimal.
        t.SetHourEntries(New Dictionary(Of Integer, ArrayList) From {
            {1, New ArrayList From {10D, 8D, 0D, 0D, 0D, 0D, 0D}},
            {2, New ArrayList From {10D, 7D, 0D, 0D, 0D, 0D, 0D}}})
        t.CalculateRateTotals()
        Dim r = Totals(t)
        ' Day rate only: 10h = 1 day + 2 standard, 8h = 1 day. Overtime only: 8+7 standard, 2 overtime.
        Assert.Equal(2D, r("D-DAY"))
        Assert.Equal(2D, r("D"))
        Assert.Equal(15D, r("O"))
        Assert.Equal(2D, r("O-OT"))
        ' A rate with its day rate off produces no day line at all.
        Assert.False(r.ContainsKey("O-DAY"))
    End Sub

    <Theory>
    <InlineData("Saturday", 7)>
    <InlineData("Friday", 13)>
    <InlineData(Nothing, 7)>
    Public Sub GetProcessDate_OffsetsByWeekday(setting As String, days As Integer)
        ' 2024-03-04 is a Monday: "Saturday" expects 11 March (+7), "Friday" expects 17 March
        ' (+13), and no setting expects the same date as "Saturday".
        Dim start = New Date(2024, 3, 4)
        Assert.Equal(start.AddDays(days), TimesheetCosting.GetProcessDate(start, setting))
    End Sub
End Class
