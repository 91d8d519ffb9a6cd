' Holds one deduction line for a payslip: its reference, description, total to deduct and AmtCur
' amount. The Friend constructor reads each column from a DataRow through
' DatabaseHelpers.GetRowValue rather than indexing the row directly.
Imports System.Reflection

<Serializable>
<Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)>
Public Class EmployeeDeductionForPayslip

	Public Sub New()

	End Sub

	Friend Sub New(ByVal row As DataRow)
		Reference = DatabaseHelpers.GetRowValue(row, "Reference")
		Description = DatabaseHelpers.GetRowValue(row, "Description")
		TotalToDeduct = DatabaseHelpers.GetRowValue(row, "TotalToDeduct")
		AmtCur = DatabaseHelpers.GetRowValue(row, "AmtCur")
	End Sub

	Public Property Reference() As String
	Public Property Description() As String
	Public Property TotalToDeduct() As Decimal
	Public Property AmtCur() As Decimal

End Class
