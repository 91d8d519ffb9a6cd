''' <summary>
''' The payroll company and employees held in memory for the process, read from the payroll
''' session on first use or set from the data cache.
''' </summary>
Friend NotInheritable Class SagePayrollControl
    Private Shared payrollDataLock As New Object
    Private Shared payrollData As SagePayrollData = Nothing

    Friend Shared Function isSagePayrollDataLoaded() As Boolean
        Return payrollData IsNot Nothing
    End Function

    ''' <summary>
    ''' Nothing keeps the data held.
    ''' </summary>
    Friend Shared Sub setSagePayrollData(newPayrollData As SagePayrollData)
        If newPayrollData IsNot Nothing Then
            SyncLock payrollDataLock
                payrollData = newPayrollData
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' forceReload reads the payroll session again even when data is held.
    ''' </summary>
    Friend Shared Function getSagePayrollData(forceReload As Boolean) As SagePayrollData
        If forceReload OrElse Not isSagePayrollDataLoaded() Then
            setSagePayrollData(PayrollDataGateway.ReadPayrollData())
        End If
        SyncLock payrollDataLock
            Return payrollData
        End SyncLock
    End Function
End Class
