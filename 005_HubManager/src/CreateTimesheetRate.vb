''' <summary>
''' Rates of one employee: the hourly rate, and the day and overtime rates with their thresholds.
''' </summary>
<Serializable>
Public Class CreateTimesheetRate
    Public Property rate As Decimal
    Public Property reference As String
    Public Property useDayRate As Boolean
    Public Property dayRateThreshold As Decimal
    Public Property dayRate As Decimal
    Public Property dayRateReference As String
    Public Property useOvertimeRate As Boolean
    Public Property overtimeRate As Decimal
    Public Property overtimeRateReference As String
End Class
