' Carries one attachment's reference, default description and total deduction amount. The Friend
' constructor reads these three columns by name from a DataRow and converts each value to its
' property's type.
Imports System.Reflection

<Serializable>
<Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)>
Public Class EmployeeAttachment

	Public Sub New()

	End Sub

	Friend Sub New(ByVal row As DataRow)
		Reference = row.Item("Reference")
		DefaultDescription = row.Item("DefaultDescription")
		TotalAmtDedn = row.Item("TotalAmtDedn")
	End Sub

	Public Property Reference() As String
	Public Property DefaultDescription() As String
	Public Property TotalAmtDedn() As Decimal

End Class
