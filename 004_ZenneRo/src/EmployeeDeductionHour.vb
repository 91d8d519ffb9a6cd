' Holds one hours value for a single slot of an employee deduction. EmployeeDeduction builds these
' using its own Index as employeeDeductionsId and the loop position as hoursId, so that pair
' identifies the slot.
Imports System.Reflection

<Serializable>
<Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)>
Public Class EmployeeDeductionHour

    Public Sub New()

    End Sub

    Public Sub New(ByVal employeeId As Integer, ByVal employeeDeductionsId As Integer, ByVal hoursId As Integer, ByVal hours As Decimal)

        Me.employeeId = employeeId
        Me.employeeDeductionsId = employeeDeductionsId
        Me.hoursId = hoursId
        Me.hours = hours

    End Sub

    Public Property employeeId() As Integer
    Public Property employeeDeductionsId() As Integer
    Public Property hoursId() As Integer
    Public Property hours() As Decimal

End Class
