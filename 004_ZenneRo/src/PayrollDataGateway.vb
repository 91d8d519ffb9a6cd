Imports AdvantageCommonCode

''' <summary>
''' The service's way to the payroll package: its COM session, and the lists read from the
''' company and employee objects of that session. Each list object is a cursor: Count entries,
''' moved by setting Index, each entry read by the record class's own constructor.
''' </summary>
Friend Module PayrollDataGateway

    ''' <summary>
    ''' The payroll runs retry as the accounts updates do: as many attempts, the same wait between.
    ''' </summary>
    Friend ReadOnly MaxAttempts As Integer = SageAccountsSession.ShortTimeoutSeconds
    Friend ReadOnly TimeoutSeconds As Integer = SageAccountsSession.MediumTimeoutSeconds

    Private Const NoPayrollEngine As String = "The payroll package's COM class is not named in this program, so no payroll session can be opened."

    ''' <summary>
    ''' The code names neither the payroll engine's class nor the members that log on to a company
    ''' with this folder, user and password, so every start is refused as recoverable.
    ''' </summary>
    Friend Sub StartComSession(dataPath As String, userName As String, password As String)
        Throw New RecoverableException(NoPayrollEngine)
    End Sub

    ''' <summary>
    ''' Nothing is held open by StartComSession, so there is nothing to release.
    ''' </summary>
    Friend Sub EndComSession()
    End Sub

    ''' <summary>
    ''' The company and employees of the session, for the payroll cache.
    ''' </summary>
    Friend Function ReadPayrollData() As SagePayrollData
        Throw New RecoverableException(NoPayrollEngine)
    End Function

    Friend Function GetPayrollDate() As Date
        Return SagePayrollControl.getSagePayrollData(False).company.processDate
    End Function

    ''' <summary>
    ''' True when every employee with hours on the timesheet is on the payroll.
    ''' </summary>
    Friend Function ValidateCompanyMapping(summary As TimesheetSummary) As Boolean
        Dim employees As List(Of Employee) = SagePayrollControl.getSagePayrollData(False).employees
        Return summary.GetHourEntries().Keys.All(Function(id) employees.Any(Function(e) e.reference = id))
    End Function

    Private Function readList(Of T)(cursor As Object, readEntry As Func(Of Object, T)) As List(Of T)
        Dim entries As New List(Of T)
        For position As Integer = 0 To CInt(cursor.Count) - 1
            cursor.Index = position
            entries.Add(readEntry(cursor))
        Next
        Return entries
    End Function

    Friend Function GetCostCentres(sdoCompany As Object) As List(Of CostCentre)
        Return readList(sdoCompany, Function(o) New CostCentre(o))
    End Function

    Friend Function GetDeductions(sdoCompany As Object) As List(Of Deduction)
        Return readList(sdoCompany, Function(o) New Deduction(o))
    End Function

    Friend Function GetDepartments(sdoCompany As Object) As List(Of Department)
        Return readList(sdoCompany, Function(o) New Department(o))
    End Function

    Friend Function GetPayments(sdoCompany As Object) As List(Of Payment)
        Return readList(sdoCompany, Function(o) New Payment(o))
    End Function

    Friend Function GetPensionSchemes(sdoCompany As Object) As List(Of PensionScheme)
        Return readList(sdoCompany, Function(o) New PensionScheme(o))
    End Function

    Friend Function GetEmployeeAbsences(sdoEmployee As Object, employeeReference As Integer) As List(Of EmployeeAbsence)
        Return readList(sdoEmployee, Function(o) New EmployeeAbsence(o, employeeReference))
    End Function

    Friend Function GetEmployeeDeductions(sdoEmployee As Object, employeeReference As Integer) As List(Of EmployeeDeduction)
        Return readList(sdoEmployee, Function(o) New EmployeeDeduction(o, employeeReference))
    End Function

    Friend Function GetEmployeePatterns(sdoEmployee As Object, employeeReference As Integer) As List(Of EmployeePattern)
        Return readList(sdoEmployee, Function(o) New EmployeePattern(o, employeeReference))
    End Function

    Friend Function GetEmployeePayments(sdoEmployee As Object, employeeReference As Integer) As List(Of EmployeePayment)
        Return readList(sdoEmployee, Function(o) New EmployeePayment(o, employeeReference))
    End Function

    Friend Function GetEmployeePensions(sdoEmployee As Object, employeeReference As Integer) As List(Of EmployeePension)
        Return readList(sdoEmployee, Function(o) New EmployeePension(o, employeeReference))
    End Function

    Friend Function GetEmployeeYtd(sdoEmployee As Object, employeeReference As Integer) As EmployeeYTD
        Return New EmployeeYTD(sdoEmployee, employeeReference)
    End Function

End Module
