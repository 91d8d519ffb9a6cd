' Holds one total-to-deduct value for a single slot of an employee deduction. EmployeeDeduction
' sets employeeDeductionsId from its own Index and totalToDeductId from the loop position, so this
' entry matches the hours and rate entries that share its slot number.
Imports System.Reflection

<Serializable>
<Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)>
Public Class EmployeeDeductionTotalToDeduct

    Public Sub New()

    End Sub

    Public Sub New(ByVal employeeId As Integer, ByVal employeeDeductionsId As Integer, ByVal totalToDeductId As Integer, ByVal totalToDeduct As Decimal)

        Me.employeeId = employeeId
        Me.employeeDeductionsId = employeeDeductionsId
        Me.totalToDeductId = totalToDeductId
        Me.totalToDeduct = totalToDeduct

    End Sub

    Public Property employeeId() As Integer
    Public Property employeeDeductionsId() As Integer
    Public Property totalToDeductId() As Integer
    Public Property totalToDeduct() As Decimal

End Class
