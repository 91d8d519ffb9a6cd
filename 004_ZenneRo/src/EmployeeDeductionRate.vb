' Holds one rate value for a single slot of an employee deduction. EmployeeDeduction fills
' employeeDeductionsId with its own Index and rateId with the loop position, which lines the rate
' up with the same-numbered hours entry.
Imports System.Reflection

<Serializable>
<Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)>
Public Class EmployeeDeductionRate

    Public Sub New()

    End Sub

    Public Sub New(ByVal employeeId As Integer, ByVal employeeDeductionsId As Integer, ByVal rateId As Integer, ByVal rate As Decimal)

        Me.employeeId = employeeId
        Me.employeeDeductionsId = employeeDeductionsId
        Me.rateId = rateId
        Me.rate = rate

    End Sub

    Public Property employeeId() As Integer
    Public Property employeeDeductionsId() As Integer
    Public Property rateId() As Integer
    Public Property rate() As Decimal

End Class
