Imports AdvantageCommonCode

''' <summary>
''' Reads the payroll package's company file in a payroll data folder (one of the two files the
''' setup wizard looks for): comma-separated rows, the company first (name, then its payroll
''' date), then one row per employee starting with the employee number.
''' </summary>
Friend Module PayrollDataAccess

    Private Function ReadRows(ByVal dataPath As String) As List(Of String())
        Dim file As String = dataPath & ResourceStrings.GetString(-95962818)
        If Not System.IO.File.Exists(file) Then file = dataPath & ResourceStrings.GetString(-95962863)
        Return System.IO.File.ReadAllLines(file).Where(Function(l) l.Trim() <> String.Empty).Select(Function(l) l.Split(","c).Select(Function(f) f.Trim()).ToArray()).ToList()
    End Function

    Private Function CompanyRow(ByVal dataPath As String) As String()
        Dim rows As List(Of String()) = ReadRows(dataPath)
        If rows.Count = 0 Then Throw New RecoverableException(ResourceStrings.GetString(-95962809))
        Return rows(0)
    End Function

    ''' <summary>The company row's fields joined by spaces.</summary>
    Friend Function GetCombinedRowText(ByVal dataPath As String) As String
        Return String.Join(" ", CompanyRow(dataPath))
    End Function

    ''' <summary>The company name: the first field of the company row.</summary>
    Friend Function GetFirstRowValue(ByVal dataPath As String) As String
        Return CompanyRow(dataPath)(0)
    End Function

    Friend Function GetPayrollCompany() As String
        Return GetFirstRowValue(AppState.CurrentCompany.GetPayrollDataPath())
    End Function

    Friend Function GetPayrollDate() As Date
        Return CDate(CompanyRow(AppState.CurrentCompany.GetPayrollDataPath())(1))
    End Function

    Friend Function GetEmployees() As List(Of String())
        Return ReadRows(AppState.CurrentCompany.GetPayrollDataPath()).Skip(1).ToList()
    End Function

    ''' <summary>
    ''' True when every employee of the calculator is on the payroll.
    ''' </summary>
    Friend Function SynchroniseEmployees(ByVal calculator As TimesheetCalculator) As Boolean
        Dim numbers As New HashSet(Of String)(GetEmployees().Select(Function(r) r(0)))
        Return calculator.GetEmployeeIds().All(Function(id) numbers.Contains(CStr(id)))
    End Function

End Module
