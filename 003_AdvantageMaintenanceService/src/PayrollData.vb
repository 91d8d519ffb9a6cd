''' <summary>
''' The payroll records a payslip is built from, each read from one row of the payroll database.
''' Columns that the service's copies of these classes hide are named through the same hidden ids.
''' </summary>
Friend Module PayrollRows
    ''' <summary>
    ''' Nothing for a DBNull value or a missing column.
    ''' </summary>
    Friend Function GetRowValue(row As DataRow, column As String) As Object
        ' Checking Contains first, with AndAlso short-circuiting, keeps row(column) from being
        ' read for a column the table lacks, which would throw instead of giving Nothing. DBNull
        ' is then turned into Nothing as well, so callers see either a real value or Nothing.
        If row.Table.Columns.Contains(column) AndAlso Not IsDBNull(row(column)) Then
            Return row(column)
        End If
        ' The callers' conversions turn this Nothing into a default. CStr gives Nothing, CLng and
        ' CDec give 0, and CDate gives Date.MinValue. A missing or null column therefore never
        ' throws here but quietly becomes that default.
        Return Nothing
    End Function
End Module

''' <summary>
''' Holds the company name taken from one row. The column name comes from
''' StringResolver.ResolveString rather than from a literal.
''' </summary>
Friend NotInheritable Class PayrollCompany
    Friend Sub New(row As DataRow)
        name = CStr(GetRowValue(row, StringResolver.ResolveString(-54309543)))
    End Sub

    Friend Property name As String
End Class

''' <summary>
''' One employee built from one row. Only employeeAttachments gets a list here. The payment and
''' deduction lists and the payment summary stay Nothing until something outside the constructor
''' assigns them.
''' </summary>
Friend NotInheritable Class Employee
    Friend Sub New(row As DataRow)
        ' A missing or null emp_No gives reference 0 through CLng(Nothing). A value that is
        ' present but not numeric throws InvalidCastException.
        reference = CLng(GetRowValue(row, "emp_No"))
        title = CStr(GetRowValue(row, "title"))
        forename = CStr(GetRowValue(row, "forename"))
        surname = CStr(GetRowValue(row, "surname"))
        nINumber = CStr(GetRowValue(row, "NINumber"))
        addressLine1 = CStr(GetRowValue(row, "home_addr_1"))
        addressLine2 = CStr(GetRowValue(row, "home_addr_2"))
        addressLine3 = CStr(GetRowValue(row, "home_addr_3"))
        addressLine4 = CStr(GetRowValue(row, "home_addr_4"))
        addressLine5 = CStr(GetRowValue(row, "home_addr_5"))
        postCode = CStr(GetRowValue(row, "home_postcode"))
        departmentReference = CStr(GetRowValue(row, "Department_Ref"))
        ' Missing holiday columns give 0 rather than an error, so a payslip cannot tell an absent
        ' figure from a real zero.
        holsTakenPlusBooked = CDec(GetRowValue(row, "pyPayrollAbsenceUnits"))
        holsEntitlementPlus = CDec(GetRowValue(row, "pyPayrollAbsenceEntitlement"))
        directPaymentMethod = CStr(GetRowValue(row, "pyEmployeeDirectMethod"))
        directPaymentPeriod = CStr(GetRowValue(row, "pyEmployeeDirectFrequency"))
        ' A missing or null processDate becomes Date.MinValue through CDate(Nothing).
        processDate = CDate(GetRowValue(row, "processDate"))
        employeeAttachments = New List(Of EmployeeAttachment)
    End Sub

    Friend Property reference As Long
    Friend Property title As String
    Friend Property forename As String
    Friend Property surname As String
    Friend Property nINumber As String
    Friend Property addressLine1 As String
    Friend Property addressLine2 As String
    Friend Property addressLine3 As String
    Friend Property addressLine4 As String
    Friend Property addressLine5 As String
    Friend Property postCode As String
    Friend Property departmentReference As String
    Friend Property holsTakenPlusBooked As Decimal
    Friend Property holsEntitlementPlus As Decimal
    Friend Property directPaymentMethod As String
    Friend Property directPaymentPeriod As String
    Friend Property processDate As Date
    ''' <summary>
    ''' Not set by the constructor, so these three lists and the summary below are Nothing on a new
    ''' Employee.
    ''' </summary>
    Friend Property employeePaymentsForPayslip As List(Of EmployeePaymentForPayslip)
    Friend Property employeeDeductionsForPayslip As List(Of EmployeeDeductionForPayslip)
    Friend Property employeeAttachments As List(Of EmployeeAttachment)
    Friend Property employeePaymentSummary As EmployeePaymentSummary

    ''' <summary>
    ''' Nothing parts concatenate as empty text, and Trim only removes spaces at the ends. With
    ''' title Nothing, forename Ann and surname Lee, the text " Ann Lee" trims to "Ann Lee". With an
    ''' empty forename, the two spaces between title and surname stay.
    ''' </summary>
    Friend Function getTitleAndName() As String
        Return (title & " " & forename & " " & surname).Trim()
    End Function
End Class

Friend NotInheritable Class EmployeePaymentForPayslip
    Friend Sub New(row As DataRow)
        Description = CStr(GetRowValue(row, "Description"))
        HrsNoCur = CDec(GetRowValue(row, "HrsNoCur"))
        RateAmtCur = CDec(GetRowValue(row, "RateAmtCur"))
        ' AmtCur comes from the column zAmountCur here, while a deduction line reads a column
        ' named AmtCur.
        AmtCur = CDec(GetRowValue(row, "zAmountCur"))
    End Sub

    Friend Property Description As String
    Friend Property HrsNoCur As Decimal
    Friend Property RateAmtCur As Decimal
    Friend Property AmtCur As Decimal
End Class

Friend NotInheritable Class EmployeeDeductionForPayslip
    Friend Sub New(row As DataRow)
        Description = CStr(GetRowValue(row, "Description"))
        AmtCur = CDec(GetRowValue(row, "AmtCur"))
    End Sub

    Friend Property Description As String
    Friend Property AmtCur As Decimal
End Class

''' <summary>
''' Unlike the classes above, this reads the row directly. A missing column throws ArgumentException
''' and a DBNull value throws InvalidCastException instead of becoming a default.
''' </summary>
Friend NotInheritable Class EmployeeAttachment
    Friend Sub New(row As DataRow)
        DefaultDescription = CStr(row("DefaultDescription"))
        TotalAmtDedn = CDec(row("TotalAmtDedn"))
    End Sub

    Friend Property DefaultDescription As String
    Friend Property TotalAmtDedn As Decimal
End Class

''' <summary>
''' The pay totals of one payslip. The tax period column depends on the payment period.
''' </summary>
Friend NotInheritable Class EmployeePaymentSummary
    ''' <summary>
    ''' Reads each column straight from the row and relies on implicit conversion from Object to
    ''' each property's type. A missing column or a DBNull value therefore throws, rather than
    ''' falling back to the default GetRowValue would give.
    ''' </summary>
    Friend Sub New(row As DataRow, paymentPeriod As String)
        TaxPaid = row(StringResolver.ResolveString(-54411063))
        NationalInsurance = row(StringResolver.ResolveString(-54411065))
        EePension = row(StringResolver.ResolveString(-54403229))
        StudentLoan = row(StringResolver.ResolveString(-54403245))
        AdminFee = row(StringResolver.ResolveString(-54403259))
        TotalGross = row(StringResolver.ResolveString(-54403150))
        GrossForTax = row(StringResolver.ResolveString(-54403163))
        StdNICEarns = row(StringResolver.ResolveString(-54403177))
        CashRndBF = row(StringResolver.ResolveString(-54403079))
        CashRndCF = row(StringResolver.ResolveString(-54403095))
        ErPensionText = row(StringResolver.ResolveString(-54403111))
        EmployerPens = row(StringResolver.ResolveString(-54403123))
        FutureTotalGross = row(StringResolver.ResolveString(-54403522))
        FutureTaxGross = row(StringResolver.ResolveString(-54403545))
        FutureTotalTax = row(StringResolver.ResolveString(-54403574))
        FutureStdEarns = row(StringResolver.ResolveString(-54403471))
        FutureNIC = row(StringResolver.ResolveString(-54403484))
        EePensionTdText = row(StringResolver.ResolveString(-54403500))
        ErPensionTdText = row(StringResolver.ResolveString(-54403398))
        FutureEmployeePens = row(StringResolver.ResolveString(-54403424))
        FutureEmployerPens = row(StringResolver.ResolveString(-54403445))
        TaxCodeFormatted = row(StringResolver.ResolveString(-54403342))
        RndNetPay = row(StringResolver.ResolveString(-54403365))
        ' Exactly one payment period value selects the first tax period column. Any other value,
        ' Nothing included, takes the second column.
        If paymentPeriod = StringResolver.ResolveString(-54403381) Then
            TaxPeriod = row(StringResolver.ResolveString(-54403783))
        Else
            TaxPeriod = row(StringResolver.ResolveString(-54403786))
        End If
    End Sub

    Friend Property TaxPaid As Decimal
    Friend Property NationalInsurance As Decimal
    Friend Property EePension As Decimal
    Friend Property StudentLoan As Decimal
    Friend Property AdminFee As Decimal
    Friend Property TotalGross As Decimal
    Friend Property GrossForTax As Decimal
    Friend Property StdNICEarns As Decimal
    Friend Property CashRndBF As Decimal
    Friend Property CashRndCF As Decimal
    Friend Property ErPensionText As String
    Friend Property EmployerPens As Decimal
    Friend Property FutureTotalGross As Decimal
    Friend Property FutureTaxGross As Decimal
    Friend Property FutureTotalTax As Decimal
    Friend Property FutureStdEarns As Decimal
    Friend Property FutureNIC As Decimal
    Friend Property FutureEmployeePens As Decimal
    Friend Property FutureEmployerPens As Decimal
    Friend Property EePensionTdText As String
    Friend Property ErPensionTdText As String
    Friend Property TaxCodeFormatted As String
    Friend Property RndNetPay As Decimal
    Friend Property TaxPeriod As Integer
End Class
