''' <summary>
''' Builds timesheet pay lines from one week of hours per employee. Rate definitions per employee id
''' are held in a Shared dictionary common to every instance. Each instance holds a date, a period
''' label, its hourly entries and the resulting summary lines. BuildRateSummary reads the shared
''' rates and the instance's entries, splits each day's hours into normal, day-rate and overtime
''' parts, and stores one FieldSnapshot per rate reference through SetEmployeeIds. The rate
''' definitions must be set, through the Shared SetHourlyEntries overload, before the summary is
''' built.
''' </summary>
Friend Class TimesheetCalculator
    ''' <summary>
    ''' Every employee id in the hourly entries must have a key here. Otherwise the lookup in
    ''' BuildRateSummary throws KeyNotFoundException.
    ''' </summary>
    Private Shared _rateDefinitions As Dictionary(Of Integer, CreateTimesheetRate) = Nothing
    Private _timesheetDate As Date
    Private _periodLabel As String
    Private _hourlyEntries As Dictionary(Of Integer, ArrayList) = Nothing
    Private _summaryLines As List(Of FieldSnapshot) = Nothing
    Private _employeeIds As List(Of Integer) = Nothing

    Friend Shared Function GetRateDefinitions() As Dictionary(Of Integer, CreateTimesheetRate)
        Return _rateDefinitions
    End Function

    Friend Shared Sub SetHourlyEntries(value As Dictionary(Of Integer, CreateTimesheetRate))
        _rateDefinitions = value
    End Sub

    Friend Function GetTimesheetDate() As Date
        Return _timesheetDate
    End Function

    Friend Sub SetTimesheetDate(value As Date)
        _timesheetDate = value
    End Sub

    Friend Function GetPeriodLabel() As String
        Return _periodLabel
    End Function

    Friend Sub SetPeriodLabel(value As String)
        _periodLabel = value
    End Sub

    Friend Function GetHourlyEntries() As Dictionary(Of Integer, ArrayList)
        Return _hourlyEntries
    End Function

    Friend Sub SetHourlyEntries(value As Dictionary(Of Integer, ArrayList))
        _hourlyEntries = value
    End Sub

    Friend Function GetSummaryLines() As List(Of FieldSnapshot)
        Return _summaryLines
    End Function

    ''' <summary>
    ''' This overload fills _summaryLines, which GetSummaryLines returns. The List(Of Integer)
    ''' overload fills _employeeIds.
    ''' </summary>
    Friend Sub SetEmployeeIds(value As List(Of FieldSnapshot))
        _summaryLines = value
    End Sub

    Friend Function GetEmployeeIds() As List(Of Integer)
        Return _employeeIds
    End Function

    Friend Sub SetEmployeeIds(value As List(Of Integer))
        _employeeIds = value
    End Sub

    Friend Sub BuildRateSummary()
        Dim timesheetRatesByRef As New Dictionary(Of String, FieldSnapshot)

        For Each employeeId As Integer In GetHourlyEntries().Keys
            Dim timesheetRate As CreateTimesheetRate = GetRateDefinitions()(employeeId)
            Dim j As Integer = 0
            ' The loop runs exactly seven times, for j from 0 to 6. Each employee's ArrayList
            ' therefore needs at least seven entries, and each must convert with CDec.
            Do
                Dim hours As Decimal = CDec(GetHourlyEntries()(employeeId)(j))
                Dim remainingHoursForLine As Decimal = hours
                Dim dayRateHours As Decimal = 0
                Dim overtimeRateHours As Decimal = 0
                ' Day rate counts one day, not hours, and takes the threshold hours out of the
                ' normal remainder. With threshold 8 and day rate only, 10 hours give 1 day plus 2
                ' normal hours.
                If timesheetRate.useDayRate And remainingHoursForLine >= timesheetRate.dayRateThreshold Then
                    dayRateHours = 1
                    remainingHoursForLine -= timesheetRate.dayRateThreshold
                End If
                ' Overtime is every hour above the threshold. With threshold 8 and both rates on,
                ' 10 hours give 1 day, 2 overtime hours and 0 normal hours. With overtime only,
                ' they give 2 overtime and 8 normal hours.
                If timesheetRate.useOvertimeRate And hours > timesheetRate.dayRateThreshold Then
                    overtimeRateHours = hours - timesheetRate.dayRateThreshold
                    remainingHoursForLine -= overtimeRateHours
                End If
                If remainingHoursForLine > 0 Then
                    ' Lines are keyed by reference string, so employees sharing a reference add
                    ' into one line. The balance (rate) comes from whichever employee created the
                    ' line first.
                    If Not timesheetRatesByRef.Keys.Contains(timesheetRate.reference) Then
                        Dim normalActRate As New FieldSnapshot
                        normalActRate.SetCode(timesheetRate.reference)
                        normalActRate.SetBalance(timesheetRate.rate)
                        timesheetRatesByRef.Add(timesheetRate.reference, normalActRate)
                    End If
                    Dim normalRate As FieldSnapshot = timesheetRatesByRef(timesheetRate.reference)
                    normalRate.SetAmount(normalRate.GetAmount() + remainingHoursForLine)
                End If
                ' The day line's amount is a count of days, at most one per entry.
                If dayRateHours > 0 Then
                    If Not timesheetRatesByRef.Keys.Contains(timesheetRate.dayRateReference) Then
                        Dim dayActRate As New FieldSnapshot
                        dayActRate.SetCode(timesheetRate.dayRateReference)
                        dayActRate.SetBalance(timesheetRate.dayRate)
                        timesheetRatesByRef.Add(timesheetRate.dayRateReference, dayActRate)
                    End If
                    Dim dayRate As FieldSnapshot = timesheetRatesByRef(timesheetRate.dayRateReference)
                    dayRate.SetAmount(dayRate.GetAmount() + dayRateHours)
                End If
                If overtimeRateHours > 0 Then
                    If Not timesheetRatesByRef.Keys.Contains(timesheetRate.overtimeRateReference) Then
                        Dim overtimeActRate As New FieldSnapshot
                        overtimeActRate.SetCode(timesheetRate.overtimeRateReference)
                        overtimeActRate.SetBalance(timesheetRate.overtimeRate)
                        timesheetRatesByRef.Add(timesheetRate.overtimeRateReference, overtimeActRate)
                    End If
                    Dim overtimeRate As FieldSnapshot = timesheetRatesByRef(timesheetRate.overtimeRateReference)
                    overtimeRate.SetAmount(overtimeRate.GetAmount() + overtimeRateHours)
                End If
                j += 1
            Loop While j <= 6
        Next
        ' Replaces any previously stored summary lines with the lines accumulated for all
        ' employees.
        SetEmployeeIds(timesheetRatesByRef.Values.ToList)
    End Sub

End Class
