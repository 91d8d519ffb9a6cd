' Holds one pattern entry for an employee. The Friend constructor copies Count, QDOrder, QDPattern
' and Index from a late-bound source object and sets the employee reference passed in, since the
' source does not supply it.
Imports System.Reflection

<Serializable>
<Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)>
Public Class EmployeePattern

	Public Sub New()

	End Sub

	Friend Sub New(ByVal sdoEmployeePattern As Object, ByVal employeeReference As Int32)
		Me.employeeReference = employeeReference
		With sdoEmployeePattern
			Me.count = .Count
			Me.qdOrder = .QDOrder
			Me.qdPattern = .QDPattern
			Me.index = .Index
		End With
	End Sub

	Public Property count() As Int32
	Public Property employeeReference() As Integer
	Public Property qdOrder() As Int32
	Public Property qdPattern() As String
	Public Property index() As Int32
End Class
