''' <summary>
''' Holds one employee's year-to-date payroll totals: count, tax-year end, gross and tax to date,
''' and P45 gross and tax. The parameterless constructor builds an empty instance; the Friend
''' constructor copies each value from a late-bound source object and records the employee reference
''' it is given.
''' </summary>
<Serializable>
<Reflection.Obfuscation(Feature:="renaming", ApplyToMembers:=True, Exclude:=True, StripAfterObfuscation:=False)>
Public Class EmployeeYTD

    Public Property count As Integer
    Public Property employeeReference As Integer
    Public Property endOfTaxYear As DateTime
    Public Property nicGrossTD As Decimal
    Public Property p45Gross As Decimal
    Public Property p45Tax As Decimal
    Public Property taxGrossTD As Decimal
    Public Property totalGrossTD As Decimal
    Public Property totalTaxTD As Decimal

    Public Sub New()
        'just a stub to allow writing as a constructor
    End Sub


    ''' <summary>
    ''' Each member is resolved on sdoEmployeeYTD at run time, so a missing member raises an
    ''' exception and a value that cannot convert to the property's type fails here.
    ''' </summary>
    Friend Sub New(sdoEmployeeYTD As Object, employeeReference As Integer)

        Me.employeeReference = employeeReference
        Dim sdoYTD As Object = sdoEmployeeYTD
        Me.count = sdoYTD.Count
        Me.endOfTaxYear = sdoYTD.EndOfTaxYear
        Me.nicGrossTD = sdoYTD.NICGrossTD
        Me.p45Gross = sdoYTD.P45Gross
        Me.p45Tax = sdoYTD.P45Tax
        Me.taxGrossTD = sdoYTD.TaxGrossTD
        Me.totalGrossTD = sdoYTD.TotalGrossTD
        Me.totalTaxTD = sdoYTD.TotalTaxTD
        sdoYTD = Nothing

    End Sub

End Class
