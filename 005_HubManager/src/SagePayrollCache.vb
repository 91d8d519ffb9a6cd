''' <summary>
''' Process-wide cache of the payroll company and employees, loaded on first request.
''' </summary>
Friend NotInheritable Class SagePayrollCache
    Private Shared _locker As New Object
    Private Shared _inMemoryInstantiated As Boolean = False
    Private Shared _payrollData As SagePayrollData = Nothing

    Friend Shared Function IsCacheLoaded() As Boolean
        Return _inMemoryInstantiated
    End Function

    ''' <summary>
    ''' Passing Nothing is ignored, so storing never empties an existing cache.
    ''' </summary>
    Friend Shared Sub StoreSagePayrollData(ByVal payrollData As SagePayrollData)
        If Not payrollData Is Nothing Then
            SyncLock (_locker)
                ClearCache()
                _payrollData = payrollData
                _inMemoryInstantiated = True
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Takes no lock itself. StoreSagePayrollData calls it while already holding _locker.
    ''' </summary>
    Friend Shared Sub ClearCache()
        If Not _payrollData Is Nothing Then
            _payrollData = Nothing
        End If
        _payrollData = Nothing
        _inMemoryInstantiated = False
    End Sub

    ''' <summary>
    ''' refreshFlag True forces a reload from PayrollDataAccess even when the data is already
    ''' loaded.
    ''' </summary>
    Friend Shared Function GetPayrollData(refreshFlag As Boolean) As SagePayrollData
        ' Check to see if the SagePayrollData is already instantiated but does not contain
        ' the correct employee and dept data if the Refresh reference data screen
        ' has been used to update the DB tables and has refreshed the payroll data. If the refresh
        ' has been performed refreshFlag=true then need to recreate the payroll data.
        If refreshFlag Or Not _inMemoryInstantiated Then
            instantiateSagePayrollData()
        End If
        SyncLock _locker
            Return _payrollData
        End SyncLock
    End Function

    Private Shared Sub instantiateSagePayrollData()
        Dim sagePayrollData As New SagePayrollData
        sagePayrollData.company = PayrollDataAccess.GetPayrollCompany()
        sagePayrollData.employees = PayrollDataAccess.GetEmployees()
        StoreSagePayrollData(sagePayrollData)
    End Sub

End Class
