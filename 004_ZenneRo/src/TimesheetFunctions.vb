''' <summary>
''' Defines a message-only exception type and a summary that turns a week of hours per rate key into
''' priced rate lines. TimesheetSummary keeps one rate table shared by every instance, plus
''' per-instance hour entries, rate lines, line ids, a date and a name, each behind paired Get/Set
''' methods. The constructors leave the rate table and hour entries as Nothing, so both must be set
''' before CalculateRateTotals runs. That method then replaces the rate lines with its aggregated
''' result.
''' </summary>
Public Module RecordExceptions

    Friend NotInheritable Class RecordFormatException
        Inherits System.Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

End Module

Friend NotInheritable Class TimesheetSummary

    ''' <summary>
    ''' Shared across all instances, so calling SetRateTable through any one changes the table every
    ''' summary reads.
    ''' </summary>
    Private Shared _defaultRateSettings As Dictionary(Of Integer, CreateTimesheetRate)
    Private _dateForRates As Date
    Private _dateType As String

    Private _weeklyData As Dictionary(Of Integer, ArrayList) 'array is list of hours worked, one per day of the week
    Private _timesheetAmounts As List(Of EmployeeMapping)
    Private _projectIDs As List(Of Integer)

    ''' <summary>
    ''' Starts the shared rate table as Nothing; it must be set before any totals are calculated.
    ''' </summary>
    Shared Sub New()
        SetRateTable(Nothing)
    End Sub

    Public Sub New()
        SetHourEntries(Nothing)
        SetRateLines(Nothing)
        SetLineIds(Nothing)
    End Sub
    Friend Shared Function GetRateTable() As Dictionary(Of Integer, CreateTimesheetRate)
        Return _defaultRateSettings
    End Function
    Friend Shared Sub SetRateTable(ByVal value As Dictionary(Of Integer, CreateTimesheetRate))
        _defaultRateSettings = value
    End Sub
    Friend Function GetReportDate() As Date
        Return _dateForRates
    End Function
    Friend Sub SetReportDate(ByVal value As Date)
        _dateForRates = value
    End Sub
    Friend Function GetSheetName() As String
        Return _dateType
    End Function
    Friend Sub SetSheetName(ByVal value As String)
        _dateType = value
    End Sub
    Friend Function GetHourEntries() As Dictionary(Of Integer, ArrayList)
        Return _weeklyData
    End Function
    Friend Sub SetHourEntries(ByVal value As Dictionary(Of Integer, ArrayList))
        _weeklyData = value
    End Sub
    Friend Function GetRateLines() As List(Of EmployeeMapping)
        Return _timesheetAmounts
    End Function
    Friend Sub SetRateLines(ByVal value As List(Of EmployeeMapping))
        _timesheetAmounts = value
    End Sub

    Friend Function GetLineIds() As List(Of Integer)
        Return _projectIDs
    End Function

    Friend Sub SetLineIds(ByVal value As List(Of Integer))
        _projectIDs = value
    End Sub

    ''' <summary>
    ''' For every hour key and each of the seven days, hours are split into standard hours, at most
    ''' one day-rate unit, and overtime. The results are summed into one EmployeeMapping per rate
    ''' reference. Every key must exist in the rate table, or the Dictionary indexer throws
    ''' KeyNotFoundException, and each list needs at least seven entries.
    ''' </summary>
    Friend Sub CalculateRateTotals()
        Dim distinctTimesheetAmounts As New Dictionary(Of String, EmployeeMapping)
        Dim existingAmount As EmployeeMapping
        Dim hours As Decimal
        Dim amount As EmployeeMapping
        For Each timesheetKey In GetHourEntries.Keys
            Dim timesheetRate As CreateTimesheetRate = GetRateTable()(timesheetKey)

            For i As Integer = 0 To 6
                Dim remainingHours As Decimal = GetHourEntries()(timesheetKey)(i)
                hours = remainingHours
                Dim dayRateHours As Decimal = Decimal.Zero
                Dim overtimeHours As Decimal = Decimal.Zero
                ' With a threshold of 8 and 10 hours: both options on gives 1 day unit, 2 overtime
                ' and 0 standard; day rate only gives 1 unit and 2 standard; overtime only gives 8
                ' standard and 2 overtime. Exactly 8 hours with day rate gives 1 unit and 0
                ' standard, since overtime needs strictly more than the threshold.
                If timesheetRate.useDayRate And hours >= timesheetRate.dayRateThreshold Then
                    dayRateHours = 1
                    hours = hours - timesheetRate.dayRateThreshold
                End If
                If timesheetRate.useOvertimeRate And remainingHours > timesheetRate.dayRateThreshold Then
                    overtimeHours = remainingHours - timesheetRate.dayRateThreshold
                    hours = hours - overtimeHours
                End If

                If hours > Decimal.Zero Then
                    ' Lines are merged by reference string, so two keys sharing a reference add to
                    ' one line, which keeps the rate from whichever created it first.
                    If Not distinctTimesheetAmounts.Keys.Contains(timesheetRate.reference) Then
                        amount = New EmployeeMapping
                        amount.setRateRef(timesheetRate.reference)
                        amount.setRateAmount(timesheetRate.rate)
                        distinctTimesheetAmounts.Add(timesheetRate.reference, amount)
                    End If
                    existingAmount = distinctTimesheetAmounts(timesheetRate.reference)
                    existingAmount.setHours(existingAmount.getHours + hours)
                End If
                If dayRateHours > Decimal.Zero Then
                    If Not distinctTimesheetAmounts.Keys.Contains(timesheetRate.dayRateReference) Then
                        amount = New EmployeeMapping
                        amount.setRateRef(timesheetRate.dayRateReference)
                        amount.setRateAmount(timesheetRate.dayRate)
                        distinctTimesheetAmounts.Add(timesheetRate.dayRateReference, amount)
                    End If

                    existingAmount = distinctTimesheetAmounts(timesheetRate.dayRateReference)
                    existingAmount.setHours(existingAmount.getHours + dayRateHours)

                End If
                If overtimeHours > Decimal.Zero Then
                    If Not distinctTimesheetAmounts.Keys.Contains(timesheetRate.overtimeRateReference) Then
                        amount = New EmployeeMapping
                        amount.setRateRef(timesheetRate.overtimeRateReference)
                        amount.setRateAmount(timesheetRate.overtimeRate)
                        distinctTimesheetAmounts.Add(timesheetRate.overtimeRateReference, amount)
                    End If
                    existingAmount = distinctTimesheetAmounts(timesheetRate.overtimeRateReference)
                    existingAmount.setHours(existingAmount.getHours + overtimeHours)
                End If
            Next
        Next
        ' The aggregated lines replace any previously stored rate lines; a day with zero hours
        ' contributes nothing.
        Me.SetRateLines(distinctTimesheetAmounts.Values.ToList)
    End Sub

End Class
