''' <summary>
''' One costed timesheet line: the rate reference, its rate and the hours (or days) summed for it
''' (TimesheetSummary.CalculateRateTotals).
''' </summary>
Friend NotInheritable Class EmployeeMapping
    Private _rateRef As String
    Private _rateAmount As Decimal
    Private _hours As Decimal

    Friend Function getRateRef() As String
        Return _rateRef
    End Function
    Friend Sub setRateRef(ByVal value As String)
        _rateRef = value
    End Sub
    Friend Sub setRateAmount(ByVal value As Decimal)
        _rateAmount = value
    End Sub
    Friend Function getHours() As Decimal
        Return _hours
    End Function
    Friend Sub setHours(ByVal value As Decimal)
        _hours = value
    End Sub
End Class
