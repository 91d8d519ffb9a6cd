' Captures one employee deduction together with its hours, rates and totals to deduct, one entry
' per slot. The Friend constructor copies scalar values from a late-bound source object. It then
' walks Count slots and wraps each slot's indexed Hours, Rate and TotalToDeduct values in child
' objects. Each child is tagged with the employee id, this deduction's Index and the slot number.
Imports System.Reflection

<Serializable>
<Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)>
Public Class EmployeeDeduction

    Public Sub New()

    End Sub

    Friend Sub New(ByVal sdoEmployeeDeduction As Object, ByVal employeeId As Integer)

        Dim index As Integer

        Me.employeeReference = employeeId

        With sdoEmployeeDeduction
            Me.count = .Count
            Me.defaultHours = .DefaultHours
            Me.defaultRate = .defaultRate
            ' This must be set before the loop, because every child object stores this value as
            ' its employeeDeductionsId.
            Me.index = .Index
            Me.reference = .Reference

            Me.deductionHours = New List(Of EmployeeDeductionHour)
            Me.deductionRates = New List(Of EmployeeDeductionRate)
            Me.deductionTotalsToDeduct = New List(Of EmployeeDeductionTotalToDeduct)

            ' The three lists grow in step and stay aligned by slot. For example, a count of 3
            ' runs slots 0, 1 and 2 and gives three entries per list, while a count of zero or
            ' less leaves all three lists empty.
            For index = 0 To Me.count - 1
                Dim deductionHour As New EmployeeDeductionHour(employeeId, Me.index, index, .Hours(index))
                Me.deductionHours.Add(deductionHour)

                Dim deductionRate As New EmployeeDeductionRate(employeeId, Me.index, index, .Rate(index))
                Me.deductionRates.Add(deductionRate)

                Dim deductionTotalToDeduct As New EmployeeDeductionTotalToDeduct(employeeId, Me.index, index, .TotalToDeduct(index))
                Me.deductionTotalsToDeduct.Add(deductionTotalToDeduct)
            Next
        End With
    End Sub

    Public Property count() As Int32
    Public Property defaultHours() As Decimal
    Public Property defaultRate() As Decimal
    Public Property deductionHours() As List(Of EmployeeDeductionHour) = Nothing
    Public Property deductionRates() As List(Of EmployeeDeductionRate) = Nothing
    Public Property deductionTotalsToDeduct() As List(Of EmployeeDeductionTotalToDeduct) = Nothing
    Public Property employeeReference() As Integer
    Public Property index() As Int32
    Public Property reference() As String

End Class
