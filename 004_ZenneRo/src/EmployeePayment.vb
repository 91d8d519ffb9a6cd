''' <summary>
''' Holds one employee payment entry read from a late-bound source object. The Friend constructor
''' copies the scalar fields first, then builds three parallel lists with one item per position from
''' 0 to count - 1. Each item carries the employee id, this entry's index and its position, so it
''' can be matched back to this entry.
''' </summary>
<Serializable()>
<Reflection.Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)>
Public Class EmployeePayment
    Public Sub New()

    End Sub

    ''' <summary>
    ''' All members of sdoEmployeePayment are resolved at run time, so a missing member throws only
    ''' when it is read.
    ''' </summary>
    Friend Sub New(sdoEmployeePayment As Object, employeeId As Integer)
        Me.employeeId = employeeId

        With sdoEmployeePayment

            count = .Count
            defaultHours = .defaultHours
            defaultRate = .defaultRate
            index = .index
            reference = .reference


            paymentHours = New List(Of EmployeePaymentHour)
            paymentRates = New List(Of EmployeePaymentRate)
            paymentTotalsToDeduct = New List(Of EmployeePaymentTotalToPay)

            ' The loop is bounded by count, read from the source. With a count of 2, each list
            ' gets positions 0 and 1; with a count of 0, the lists stay empty.
            For n = 0 To count - 1
                Dim hPaymentHour As New EmployeePaymentHour(Me.employeeId, Me.index, n, .Hours(n))
                Me.paymentHours.Add(hPaymentHour)

                Dim hPaymentRate As New EmployeePaymentRate(Me.employeeId, Me.index, n, .Rate(n))
                Me.paymentRates.Add(hPaymentRate)

                Dim hPaymentTotToPay As New EmployeePaymentTotalToPay(Me.employeeId, Me.index, n, .TotalToPay(n))
                Me.paymentTotalsToDeduct.Add(hPaymentTotToPay)
            Next
        End With


    End Sub

    Public Property count As Integer
    Public Property defaultHours As Decimal
    Public Property defaultRate As Decimal
    Public Property employeeId As Integer
    Public Property index As Integer
    ''' <summary>
    ''' These lists stay Nothing after the parameterless constructor; only the Friend constructor
    ''' creates them.
    ''' </summary>
    Public Property paymentHours As List(Of EmployeePaymentHour) = Nothing
    Public Property paymentRates As List(Of EmployeePaymentRate) = Nothing
    Public Property paymentTotalsToDeduct As List(Of EmployeePaymentTotalToPay) = Nothing
    Public Property reference As String
End Class
