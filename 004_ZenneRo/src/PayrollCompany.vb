' Holds one payroll company's name, dates and related lists. It is filled either from a late-bound
' company object, which also pulls its cost centres, deductions, departments, payments and pension
' schemes through PayrollDataGateway, or from a data row that supplies only the name.
Imports System.Web.SessionState
Imports System.Text
Imports System.Data.Odbc

<Serializable>
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")> _
Public Class PayrollCompany
	''' <summary>
	''' Leaves every property at its default: both dates Date.MinValue, name and all lists Nothing.
	''' </summary>
	Public Sub New()
	End Sub

	Friend Sub New(ByVal sdoCompany As Object)
		' Each read goes through CallByName with CallType.Get, so a missing member on the source
		' object fails at run time on that line.
		Me.enrolmentReviewDate = CallByName(sdoCompany, StringResolver.GetString(-54514447), CallType.Get)
		Me.name = CallByName(sdoCompany, StringResolver.GetString(-54309543), CallType.Get)
		Me.processDate = CallByName(sdoCompany, StringResolver.GetString(-54410908), CallType.Get)
		Me.costCentres = PayrollDataGateway.GetCostCentres(sdoCompany)
		Me.deductions = PayrollDataGateway.GetDeductions(sdoCompany)
		Me.departments = PayrollDataGateway.GetDepartments(sdoCompany)
		Me.payments = PayrollDataGateway.GetPayments(sdoCompany)
		Me.pensionSchemes = PayrollDataGateway.GetPensionSchemes(sdoCompany)
	End Sub

	''' <summary>
	''' Only name is set here, using the same resolved key as the object constructor; dates stay
	''' Date.MinValue and every list stays Nothing.
	''' </summary>
	Public Sub New(ByRef row As DataRow)
		Me.name = CStr(DatabaseHelpers.GetRowValue(row, StringResolver.GetString(-54309543)))
	End Sub

	Public Property enrolmentReviewDate() As Date = Date.MinValue

	Public Property name() As String

	Public Property processDate() As Date = Date.MinValue

	Public Property costCentres() As List(Of CostCentre) = Nothing

	Public Property deductions() As List(Of Deduction) = Nothing

	Public Property departments() As List(Of Department) = Nothing

	Public Property payments() As List(Of Payment) = Nothing

	Public Property pensionSchemes() As List(Of PensionScheme) = Nothing

End Class
