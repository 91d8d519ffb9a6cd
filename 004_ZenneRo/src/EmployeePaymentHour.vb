''' <summary>
''' Stores one hours value at position hoursId of payment entry employeePaymentsId for employee
''' employeeId, as EmployeePayment builds it from the source's Hours(n).
''' </summary>
<Serializable()>
<Reflection.Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)>
Public Class EmployeePaymentHour
    ''' <summary>
    ''' Leaves every property at its default of 0.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(employeeId As Integer, employeePaymentsId As Integer, hoursId As Integer, hours As Decimal)
        Me.employeeId = employeeId
        Me.employeePaymentsId = employeePaymentsId
        Me.hoursId = hoursId
        Me.hours = hours
    End Sub

    Public Property employeeId As Integer
    Public Property employeePaymentsId As Integer
    Public Property hoursId As Integer
    Public Property hours As Decimal
End Class
