''' <summary>
''' Stores one rate at position rateId of payment entry employeePaymentsId for employee employeeId,
''' as EmployeePayment builds it from the source's Rate(n).
''' </summary>
<Serializable()>
<Reflection.Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)>
Public Class EmployeePaymentRate
    ''' <summary>
    ''' Leaves every property at its default of 0.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(employeeId As Integer, employeePaymentsId As Integer, rateId As Integer, rate As Decimal)
        Me.employeeId = employeeId
        Me.employeePaymentsId = employeePaymentsId
        Me.rateId = rateId
        Me.rate = rate
    End Sub

    Public Property employeeId As Integer
    Public Property employeePaymentsId As Integer
    Public Property rateId As Integer
    Public Property rate As Decimal
End Class
