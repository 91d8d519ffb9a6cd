''' <summary>
''' The payroll company and its employees, as PayrollDataAccess reads them; SagePayrollCache
''' holds one.
''' </summary>
Friend NotInheritable Class SagePayrollData
    Friend company As String
    Friend employees As List(Of String())
End Class
