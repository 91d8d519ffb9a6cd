' Reads queued timesheet messages (MessageTypeID 4) as JSON and groups them by bucket date, then
' by payroll reference, then by rate ID, summing seven unit columns for each rate.
' RunProjectCosting gets that structure from BuildCostingData. It passes the index's
' ProcessDueBatches to a locked retrying runner only when at least one date bucket exists.
' GetProcessDate picks each message's bucket date. A rate table held on the TimesheetSummary type
' is shared by every summary and cleared at the start of each build. ExecuteWithLog removes one
' queue row by its ID.
Imports Newtonsoft.Json

Module TimesheetCosting

    ' The queue of web-app messages; timesheet messages have MessageTypeID 4.
    Private Const TABLE_SERVICE_QUEUE As String = "ServiceQueue"
    ''' <summary>
    ''' The single ? placeholder is filled by position from the one-element parameter list passed in
    ''' ExecuteWithLog.
    ''' </summary>
    Private Const DELETE_QUEUE_ITEM As String = "delete from " & TABLE_SERVICE_QUEUE & " where QueueItemID = ?"

    Friend Sub RunProjectCosting()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Converting timesheets...", 65500, 0, 0)

        Dim tsList As BatchIndex = BuildCostingData()

        If tsList.Batches().Count > 0 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Found Timesheets for " & tsList.Batches().Count & " dates.", 65501, 0, 0)
            ' Both completion texts are built from tsList.ToString when this call is made, which
            ' is before ProcessDueBatches runs.
            RetryingRunner.ExecuteWithLock(New RetryingRunner.WorkItem(AddressOf tsList.ProcessDueBatches), ModuleNameHelper.ModuleKind.PROJECT_COSTING, "Created a timesheet in Advantage.", "Timesheets complete: " & tsList.ToString, "Timesheets complete: " & tsList.ToString, 0, StartupCoordinator.GetThreadContext())

        Else
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Found no timesheets to create.", 65506, 0, 0)
        End If

    End Sub

    Friend Function BuildCostingData() As BatchIndex
        Dim tsList As New BatchIndex()
        tsList.Batches(New Dictionary(Of Date, Dictionary(Of String, TimesheetSummary)))
        ' Clearing the shared rate table keeps rates from an earlier build out of this one. It is
        ' created again lazily once the first new rate ID appears.
        TimesheetSummary.SetRateTable(Nothing)

        For Each m In LoadTimesheetMessages()

            ' For example, a startDate of the 1st with setting "Sunday" lands in the bucket for
            ' the 9th.
            Dim currentDate As Date = GetProcessDate(m.startDate, m.processDateSetting)

            If Not tsList.Batches().Keys.Contains(currentDate) Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Adding Date: " & currentDate, 65502, 0, 0)
                tsList.Batches().Add(currentDate, New Dictionary(Of String, TimesheetSummary))
            End If

            Dim currentTimesheetList As Dictionary(Of String, TimesheetSummary) = tsList.Batches()(currentDate)

            ' There is one summary per payroll reference per bucket date, so messages for the same
            ' person and date merge into it.
            If Not currentTimesheetList.Keys.Contains(m.resource.payrollReference) Then
                Dim t As New TimesheetSummary
                t.SetReportDate(currentDate)
                t.SetSheetName(m.resource.payrollReference)
                t.SetHourEntries(New Dictionary(Of Integer, ArrayList))
                t.SetLineIds(New List(Of Integer))
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Adding Resource: " & m.resource.payrollReference, 65503, 0, 0)
                currentTimesheetList.Add(m.resource.payrollReference, t)
            End If

            Dim currentTimesheet As TimesheetSummary = currentTimesheetList(m.resource.payrollReference)

            ' Each new rate ID starts with seven decimal zeros. Indices 0 to 6 hold units1 to
            ' units7 below.
            If Not currentTimesheet.GetHourEntries().Keys.Contains(m.rateId) Then
                Dim newTimesheetData As New ArrayList
                newTimesheetData.Add(CDec(0))
                newTimesheetData.Add(CDec(0))
                newTimesheetData.Add(CDec(0))
                newTimesheetData.Add(CDec(0))
                newTimesheetData.Add(CDec(0))
                newTimesheetData.Add(CDec(0))
                newTimesheetData.Add(CDec(0))
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Adding Project Rate: " & m.rateId, 65504, 0, 0)
                currentTimesheet.GetHourEntries().Add(m.rateId, newTimesheetData)

                If TimesheetSummary.GetRateTable() Is Nothing Then TimesheetSummary.SetRateTable(New Dictionary(Of Integer, CreateTimesheetRate))

                ' The rate table is keyed only by rate ID across all dates and people. The first
                ' message seen for an ID supplies its rate, and later messages with that ID leave
                ' it unchanged.
                If Not TimesheetSummary.GetRateTable().Keys.Contains(m.rateId) Then
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Adding Project Rate: " & m.rateId, 65505, 0, 0)
                    TimesheetSummary.GetRateTable().Add(m.rateId, m.rate)
                End If

            End If

            Dim tsData As ArrayList = currentTimesheet.GetHourEntries()(m.rateId)

            With tsData
                ' ArrayList items are typed Object, so each += is a late-bound addition onto the
                ' boxed decimal.
                .Item(0) += m.units1
                .Item(1) += m.units2
                .Item(2) += m.units3
                .Item(3) += m.units4
                .Item(4) += m.units5
                .Item(5) += m.units6
                .Item(6) += m.units7
            End With

            ' Every message ID is recorded on the summary it was added to, including repeats for
            ' the same rate.
            currentTimesheet.GetLineIds().Add(m.id)
        Next

        ' Totals are calculated only after all messages are folded in, so each summary works from
        ' its complete hour entries.
        For Each resources As Dictionary(Of String, TimesheetSummary) In tsList.Batches().Values
            For Each resource As TimesheetSummary In resources.Values
                resource.CalculateRateTotals()
            Next
        Next

        Return tsList

    End Function

    ''' <summary>
    ''' Calculates an end date for a timeshseet based on the start date and the processing time set.
    ''' </summary>
    ''' <param name="startDate">Starting date for the timesheet</param>
    ''' <param name="dateType">Type of date end</param>
    ''' <returns>End date of the timesheet</returns>
    Friend Function GetProcessDate(ByVal startDate As Date, ByVal dateType As String) As Date
        ' "Saturday" adds 7 days, and each later weekday adds one more, up to 13 for "Friday". Any
        ' other value, including Nothing, adds 7.
        Dim endDate As Date = startDate

        Select Case dateType
            Case "Saturday"
                endDate = startDate.AddDays(7)
            Case "Sunday"
                endDate = startDate.AddDays(8)
            Case "Monday"
                endDate = startDate.AddDays(9)
            Case "Tuesday"
                endDate = startDate.AddDays(10)
            Case "Wednesday"
                endDate = startDate.AddDays(11)
            Case "Thursday"
                endDate = startDate.AddDays(12)
            Case "Friday"
                endDate = startDate.AddDays(13)
            Case Else
                endDate = startDate.AddDays(7)
        End Select

        Return endDate

    End Function

    ''' <summary>
    ''' Grab a list of create timesheet messages in the queue.
    ''' </summary>
    ''' <returns>List of create timesheet messages</returns>
    Friend Function LoadTimesheetMessages() As List(Of CreateTimesheetMessage)

        Dim tsList As New List(Of CreateTimesheetMessage)

        ' Ordering by QueueItemID folds messages in queue order. Only the Message column is read
        ' here.
        Dim msgTable As DataTable = Globals.Gateway.ExecuteQuery("select QueueItemID, Message from " & TABLE_SERVICE_QUEUE & " where MessageTypeID = 4 order by QueueItemID", Nothing, 0)

        For Each r As DataRow In msgTable.Rows

            Dim ts As CreateTimesheetMessage = JsonConvert.DeserializeObject(Of CreateTimesheetMessage)(CStr(r("Message")), JsonSettings.DefaultOptions)

            tsList.Add(ts)

        Next

        Return tsList

    End Function

    ''' <summary>
    ''' Dequeue an item.
    ''' </summary>
    ''' <param name="ItemID">the item to dequeue.</param>
    Friend Sub ExecuteWithLog(ByVal ItemID As Integer)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Timesheet dequeued: " & ItemID, 65507, 0, 0)

        ' Removes the row matching ItemID from the service queue, and the Verbose log entry above
        ' records it first.
        Globals.Gateway.ExecuteBatch(DELETE_QUEUE_ITEM, New List(Of Object) From {ItemID}, 0, False)

    End Sub


End Module
