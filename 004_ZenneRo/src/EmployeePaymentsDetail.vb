''' <summary>
''' Builds a flat, serializable payment summary for one employee from a DataRow, copying each column
''' into a typed property, and chooses the tax period column based on the payment period argument.
''' The to-date totals and the decimal pension to-date values are not read from the row, so they
''' stay zero unless assigned after construction. A second class holds an employee identifier, a
''' payment identifier, a total-to-pay identifier and an amount.
''' </summary>
<Serializable>
 <System.Reflection.Obfuscation(ApplyToMembers := True, Exclude := True, Feature := "renaming", StripAfterObfuscation := False)> _
Public Class EmployeePaymentSummary

    ''' <summary>
    ''' Leaves every property at its default: Nothing for strings and zero for numbers.
    ''' </summary>
    Sub New()
        End Sub

    ''' <summary>
    ''' Each column is found by a name returned from StringTable.GetString, and each Object value is
    ''' converted implicitly to the property's type. A missing column name or a value that cannot
    ''' convert, such as DBNull going into a Decimal, throws, so the object is never left
    ''' half-filled.
    ''' </summary>
    Friend Sub New(row As DataRow , paymentPeriod As String )
        Reference = row(StringTable.GetString(-54303763))
        TaxPaid = row(StringTable.GetString(-54411063))
        NationalInsurance = row(StringTable.GetString(-54411065))
        HolPay = row(StringTable.GetString(-54403281))
        SSPPaid = row(StringTable.GetString(-54403302))
        StatutoryPay = row(StringTable.GetString(-54403320))
        SalarySacAmount = row(StringTable.GetString(-54403203))
        EePension = row(StringTable.GetString(-54403229))
        StudentLoan = row(StringTable.GetString(-54403245))
        AdminFee = row(StringTable.GetString(-54403259))
        TotalGross = row(StringTable.GetString(-54403150))
        GrossForTax = row(StringTable.GetString(-54403163))
        StdNICEarns = row(StringTable.GetString(-54403177))
        CashRndBF = row(StringTable.GetString(-54403079))
        CashRndCF = row(StringTable.GetString(-54403095))
        ErPensionText = row(StringTable.GetString(-54403111))
        EmployerPens = row(StringTable.GetString(-54403123))
        FutureTotalGross = row(StringTable.GetString(-54403522))
        FutureTaxGross = row(StringTable.GetString(-54403545))
        FutureTotalTax = row(StringTable.GetString(-54403574))
        FutureStdEarns = row(StringTable.GetString(-54403471))
        FutureNIC = row(StringTable.GetString(-54403484))
        EePensionTdText = row(StringTable.GetString(-54403500))
        ErPensionTdText = row(StringTable.GetString(-54403398))
        FutureEmployeePens = row(StringTable.GetString(-54403424))
        FutureEmployerPens = row(StringTable.GetString(-54403445))
        TaxCodeFormatted = row(StringTable.GetString(-54403342))
        RndNetPay = row(StringTable.GetString(-54403365))
        ' Only one payment period value reads the first period column. Every other value,
        ' including unexpected ones, reads the second.
        If paymentPeriod = StringTable.GetString(-54403381) Then
            TaxPeriod = row(StringTable.GetString(-54403783))
        Else
            TaxPeriod = row(StringTable.GetString(-54403786))
        End If
    End Sub

    Public Property Reference As String

    Public Property TaxPaid As Decimal

    Public Property NationalInsurance As Decimal

    Public Property HolPay As Decimal

    Public Property SSPPaid As Decimal

    Public Property StatutoryPay As Decimal

    Public Property SalarySacAmount As Decimal

    Public Property EePension As Decimal

    Public Property StudentLoan As Decimal

    Public Property AdminFee As Decimal

    Public Property TotalGross As Decimal

    Public Property GrossForTax As Decimal

    Public Property StdNICEarns As Decimal

    Public Property CashRndBF As Decimal

    Public Property CashRndCF As Decimal

    Public Property ErPensionText As String

    Public Property EmployerPens As Decimal

    Public Property FutureTotalGross As Decimal

    Public Property FutureTaxGross As Decimal

    Public Property FutureTotalTax As Decimal

    Public Property FutureStdEarns As Decimal

    Public Property FutureNIC As Decimal

    Public Property FutureEmployeePens As Decimal

    Public Property FutureEmployerPens As Decimal

    Public Property TaxCodeFormatted As String

    Public Property RndNetPay As Decimal

    ''' <summary>
    ''' The row constructor fills this from one of two columns, depending on paymentPeriod.
    ''' </summary>
    Public Property TaxPeriod As Integer

    ''' <summary>
    ''' This and the four to-date properties after it are not set by the row constructor.
    ''' </summary>
    Public Property TotalGrossPayTD As Decimal

    Public Property GrossForTaxTD As Decimal

    Public Property TaxPaidTD As Decimal

    Public Property EarningsForNiTD As Decimal

    Public Property NationalInsuranceTD As Decimal

    Public Property EePensionTdText As String

    ''' <summary>
    ''' Only the text form, EePensionTdText, comes from the row, so this value stays zero after row
    ''' construction. ErPensionTd below behaves the same way.
    ''' </summary>
    Public Property EePensionTd As Decimal

    Public Property ErPensionTdText As String

    Public Property ErPensionTd As Decimal

End Class

<Serializable>
 <System.Reflection.Obfuscation(ApplyToMembers := True, Exclude := True, Feature := "renaming", StripAfterObfuscation := False)> _
Public Class EmployeePaymentTotalToPay
    Property employeeId As Integer
    Property employeePaymentsId As Integer
    Property totalToPayId As Integer
    Property totalToPay As Decimal

    Sub New()

    End Sub

    ''' <summary>
    ''' Me. is required because each parameter has the same name as a property, and VB names ignore
    ''' case. The values are stored as given, without checks.
    ''' </summary>
    Sub New(employeeId As Integer, employeePaymentsId As Integer, totalToPayId As Integer, totalToPay As Decimal)
        Me.employeeId = employeeId
        Me.employeePaymentsId = employeePaymentsId
        Me.totalToPayId = totalToPayId
        Me.totalToPay = totalToPay
    End Sub
End Class
