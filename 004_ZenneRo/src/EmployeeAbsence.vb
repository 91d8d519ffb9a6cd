' Holds one employee absence record as a plain serializable data object. The Friend constructor
' fills each property by copying the same-named member of a late-bound source object, then adds
' the employee reference passed in, since the source does not supply it.
Imports System.Reflection

<Serializable>
<Obfuscation(Feature:="renaming", Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False)>
Public Class EmployeeAbsence

	Public Sub New()
	End Sub

	Friend Sub New(ByVal sdoEmployeeAbsence As Object, ByVal employeeReference As Int32)
		Me.employeeReference = employeeReference
		' The source is typed Object, so every member below is looked up at run time. A missing
		' member, or a value that cannot convert to the property's type, throws on that line.
		With sdoEmployeeAbsence
			Me.absenceCategory = .AbsenceCategory
			Me.absenceType = .AbsenceType
			Me.absenceStartDate = .AbsenceStartDate
			Me.absenceEndDate = .AbsenceEndDate
			Me.comment = .Comment
			Me.count = .Count
			Me.dateSetPermanent = .DateSetPermanent
			Me.diaryChar = .DiaryChar
			Me.halfDayType = .HalfDayType
			Me.numberOfDays = .NumberOfDays
		End With
	End Sub

	Public Property absenceCategory() As Int16
	Public Property absenceType() As String
	Public Property absenceStartDate() As Date
	Public Property absenceEndDate() As Date
	Public Property comment() As String
	Public Property count() As Int32
	Public Property dateSetPermanent() As Date
	Public Property diaryChar() As Char
	Public Property employeeReference() As Integer
	Public Property halfDayType() As Int16
	Public Property numberOfDays() As Int16

End Class
