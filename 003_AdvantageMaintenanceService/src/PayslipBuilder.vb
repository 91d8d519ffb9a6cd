' Loads payroll data for one pay sequence and one pay date, and turns it into a filled-in payslip
' HTML string. The constructor runs six read queries built by the private SQL helpers. It then
' checks that each of the three single-row results holds exactly one row. Only after that does it
' build the company, the employee and the employee's payment, deduction and attachment lists,
' which the rest of the class reads through GetCompany and GetEmployee. GetPayslipHtml loads a
' stored template and has fillPayslipFields replace each placeholder token in turn, so callers
' should check IsDataValid first. GetPayslipTemplate is shared, and several of its tokens reuse
' the resolver ids that fillPayslipFields replaces, so the two must change together.
Imports AdvantageCommonCode
Imports System.Text
Imports System.Windows.Forms

Friend NotInheritable Class PayslipBuilder
#Region "Variables and constructor"
	''' <summary>
	''' Set only when _dataValid is True; otherwise it stays Nothing and GetCompany returns Nothing.
	''' </summary>
	Private ReadOnly _payrollCompany As PayrollCompany
	Private ReadOnly _secureDatabaseAccess As SecureDatabaseAccess
	''' <summary>
	''' Like _payrollCompany, built only for valid data, so GetEmployee returns Nothing after a
	''' failed check.
	''' </summary>
	Private ReadOnly _employee As Employee
	Private ReadOnly _selectedPaySeq As Integer
	Private ReadOnly _selectedPayDate As Date
	''' <summary>
	''' The three single-row tables are company configuration, release number and totals, and
	''' checkDataValid requires each to hold exactly one row. The payment, deduction and attachment
	''' tables may hold any number of rows, including none.
	''' </summary>
	Private ReadOnly _companyConfiguration As DataTable
	Private ReadOnly _releaseNumber As DataTable
	Private ReadOnly _employeePayments As DataTable
	Private ReadOnly _employeeTotals As DataTable
	Private ReadOnly _employeeDeductions As DataTable
	Private ReadOnly _employeeAttachments As DataTable
	''' <summary>
	''' Decided once in the constructor; the instance never re-queries, so seeing changed data needs
	''' a new PayslipBuilder.
	''' </summary>
	Private ReadOnly _dataValid As Boolean

	''' <summary>
	''' The pay sequence and pay date must be stored before the queries run, because the query
	''' builders read them from the fields. The release-number query embeds only the sequence, while
	''' the per-employee queries embed both the sequence and the formatted date.
	''' </summary>
	Public Sub New(ByRef pSecureDatabaseAccess As SecureDatabaseAccess, ByVal pSelectedPaySeq As Integer, ByVal pSelectedPayDate As Date)
		_selectedPaySeq = pSelectedPaySeq
		_selectedPayDate = pSelectedPayDate
		_secureDatabaseAccess = pSecureDatabaseAccess

		_companyConfiguration = _secureDatabaseAccess.executeReadQuery(getCompanyConfiguration)
		_releaseNumber = _secureDatabaseAccess.executeReadQuery(getReleaseNumber)
		_employeePayments = _secureDatabaseAccess.executeReadQuery(getEmployeePayments)
		_employeeTotals = _secureDatabaseAccess.executeReadQuery(getEmployeeTotals)
		_employeeDeductions = _secureDatabaseAccess.executeReadQuery(getEmployeeDeductions)
		_employeeAttachments = _secureDatabaseAccess.executeReadQuery(getEmployeeAttachments)

		' checkDataValid shows a message box for each failing check, so an invalid run can display
		' up to three messages before this becomes False.
		_dataValid = checkDataValid()
		If _dataValid = True Then
			' Rows(0) is reached only after checkDataValid confirmed exactly one row in each of
			' these tables.
			_payrollCompany = New PayrollCompany(_companyConfiguration.Rows(0))
			_employee = New Employee(_releaseNumber.Rows(0))
			_employee.employeePaymentsForPayslip = New List(Of EmployeePaymentForPayslip)
			_employee.employeeDeductionsForPayslip = New List(Of EmployeeDeductionForPayslip)

			' Payments keep the query's row order, which decides which of them land in the nine
			' payslip slots.
			For Each paymentRow As DataRow In _employeePayments.Rows
				_employee.employeePaymentsForPayslip.Add(New EmployeePaymentForPayslip(paymentRow))
			Next
			' Built after the employee because it takes the employee's directPaymentPeriod; it
			' receives only the totals row and that period.
			_employee.employeePaymentSummary = New EmployeePaymentSummary(_employeeTotals.Rows(0), _employee.directPaymentPeriod)
			For Each deductionRow As DataRow In _employeeDeductions.Rows
				_employee.employeeDeductionsForPayslip.Add(New EmployeeDeductionForPayslip(deductionRow))
			Next
			For Each attachmentRow As DataRow In _employeeAttachments.Rows
				_employee.employeeAttachments.Add(New EmployeeAttachment(attachmentRow))
			Next
		End If
	End Sub

	''' <summary>
	''' Returns Nothing when IsDataValid is False.
	''' </summary>
	Friend Function GetCompany() As PayrollCompany
		Return _payrollCompany
	End Function
	Friend Function IsDataValid() As Boolean
		Return _dataValid
	End Function
	Friend Function GetEmployee() As Employee
		Return _employee
	End Function


#End Region
#Region "SQL string building"
	''' <summary>
	''' The company configuration query takes no parameters; every other builder splices in
	''' _selectedPaySeq between resolved fragments.
	''' </summary>
	Private Function getCompanyConfiguration() As String
		Return StringResolver.ResolveString(-722452911)
	End Function
	Private Function getReleaseNumber() As String
		Return StringResolver.ResolveString(-722452969) & _selectedPaySeq & StringResolver.ResolveString(-722453462)
	End Function
	''' <summary>
	''' Each date-filtered builder has the same shape: prefix, pay sequence, middle fragment,
	''' formatted pay date, and the closing fragment -722459928 shared by all five.
	''' </summary>
	Private Function getEmployeePayments() As String
		Return StringResolver.ResolveString(-722453013) & _selectedPaySeq & _
		  StringResolver.ResolveString(-722453219) & getSelectorDateString() & StringResolver.ResolveString(-722459928)
	End Function
	Private Function getEmployeeTotals() As String
		Return StringResolver.ResolveString(-722459936) & _selectedPaySeq & StringResolver.ResolveString(-722458889) & _
		  getSelectorDateString() & StringResolver.ResolveString(-722459928)
	End Function
	Private Function getEmployeeDeductions() As String
		Return StringResolver.ResolveString(-722458944) & _selectedPaySeq & StringResolver.ResolveString(-722458645) & _
		  getSelectorDateString() & StringResolver.ResolveString(-722459928)
	End Function
	Private Function getEmployeeAttachments() As String
		Return StringResolver.ResolveString(-722458684) & _selectedPaySeq & StringResolver.ResolveString(-722459432) & _
		  getSelectorDateString() & StringResolver.ResolveString(-722459928)
	End Function
	Private Function getEmployeeExtraDetails() As String
		Return StringResolver.ResolveString(-722459474) & _selectedPaySeq & StringResolver.ResolveString(-722459169) & _
		  getSelectorDateString() & StringResolver.ResolveString(-722459928)
	End Function
	''' <summary>
	''' Date.ToString with a resolved pattern formats under the current culture, and the result is
	''' inserted into the query text as it is.
	''' </summary>
	Private Function getSelectorDateString() As String
		Return _selectedPayDate.ToString(StringResolver.ResolveString(-722459221))
	End Function

	''' <summary>
	''' Shared, so it needs no instance or database data and assembles the template purely from
	''' resolved fragments. Ids such as -722387490, -722394439, -722457777, -722316055 and
	''' -722333253 recur in a fixed pattern around each block, so a new block should copy the
	''' pattern of its neighbours.
	''' </summary>
	Friend Shared Function GetPayslipTemplate() As String
		Dim code As New StringBuilder(StringResolver.ResolveString(-722332675))
		code.Append(StringResolver.ResolveString(-722459240))
		code.Append(StringResolver.ResolveString(-722459286))
		code.Append(StringResolver.ResolveString(-722459305))
		code.Append(StringResolver.ResolveString(-722459351))
		code.Append(StringResolver.ResolveString(-722457867))
		code.Append(StringResolver.ResolveString(-722457932))
		code.Append(StringResolver.ResolveString(-722457986))
		code.Append(StringResolver.ResolveString(-722394439))
		code.Append(StringResolver.ResolveString(-722387490))
		code.Append(StringResolver.ResolveString(-722458045))
		code.Append(StringResolver.ResolveString(-722394439))
		code.Append(StringResolver.ResolveString(-722316055))
		code.Append(StringResolver.ResolveString(-722333253))
		code.Append(StringResolver.ResolveString(-722458059))
		code.Append(StringResolver.ResolveString(-722458102))
		code.Append(StringResolver.ResolveString(-722457628))
		code.Append(StringResolver.ResolveString(-722289079))
		code.Append(StringResolver.ResolveString(-722457641))
		code.Append(StringResolver.ResolveString(-722457708))
		code.Append(StringResolver.ResolveString(-722457777))
		' Nine payment slots, indices 0 to 8, with four indexed placeholders each.
		' fillPayslipFields also loops 0 to 8, so changing one count without the other leaves
		' slots unfilled or unused.
		For i As Integer = 0 To 8
			code.Append(StringResolver.ResolveString(-722387490))
			code.Append(StringResolver.ResolveString(-722457836) & i & StringResolver.ResolveString(-722458386))
			code.Append(StringResolver.ResolveString(-722458407) & i & StringResolver.ResolveString(-722458386))
			code.Append(StringResolver.ResolveString(-722458449) & i & StringResolver.ResolveString(-722458386))
			code.Append(StringResolver.ResolveString(-722458500) & i & StringResolver.ResolveString(-722458386))
			code.Append(StringResolver.ResolveString(-722394439))
		Next
		code.Append(StringResolver.ResolveString(-722316055))
		code.Append(StringResolver.ResolveString(-722457777))
		code.Append(StringResolver.ResolveString(-722387490))
		code.Append(StringResolver.ResolveString(-722458560))
		code.Append(StringResolver.ResolveString(-722458583))
		code.Append(StringResolver.ResolveString(-722387580))
		code.Append(StringResolver.ResolveString(-722394439))
		code.Append(StringResolver.ResolveString(-722387490))
		code.Append(StringResolver.ResolveString(-722458118))
		code.Append(StringResolver.ResolveString(-722458147))
		code.Append(StringResolver.ResolveString(-722458189))
		code.Append(StringResolver.ResolveString(-722458225))
		code.Append(StringResolver.ResolveString(-722458271))
		code.Append(StringResolver.ResolveString(-722394439))
		code.Append(StringResolver.ResolveString(-722316055))
		code.Append(StringResolver.ResolveString(-722333253))
		code.Append(StringResolver.ResolveString(-722458319))
		code.Append(StringResolver.ResolveString(-722457777))
		code.Append(StringResolver.ResolveString(-722387490))
		code.Append(StringResolver.ResolveString(-722456844))
		code.Append(StringResolver.ResolveString(-722456888))
		code.Append(StringResolver.ResolveString(-722394439))
		code.Append(StringResolver.ResolveString(-722387490))
		code.Append(StringResolver.ResolveString(-722456932))
		code.Append(StringResolver.ResolveString(-722456978))
		code.Append(StringResolver.ResolveString(-722394439))
		' These three fragments are the ids that fillPayslipFields replaces for employee pension,
		' student loan and admin fee, so here they act as whole placeholders.
		code.Append(StringResolver.ResolveString(-722457048))
		code.Append(StringResolver.ResolveString(-722457071))
		code.Append(StringResolver.ResolveString(-722456584))
		' Four deduction slots, each token built as -722456606, the index, then -722241989;
		' fillPayslipFields rebuilds exactly this token to replace it.
		For i As Integer = 0 To 3
			code.Append(StringResolver.ResolveString(-722456606) & i & StringResolver.ResolveString(-722241989))

		Next
		' Four attachment slots with the same token shape, built on -722456620.
		For i As Integer = 0 To 3
			code.Append(StringResolver.ResolveString(-722456620) & i & StringResolver.ResolveString(-722241989))

		Next
		code.Append(StringResolver.ResolveString(-722316055))
		code.Append(StringResolver.ResolveString(-722333253))
		code.Append(StringResolver.ResolveString(-722333253))
		code.Append(StringResolver.ResolveString(-722459240))
		code.Append(StringResolver.ResolveString(-722456643))
		code.Append(StringResolver.ResolveString(-722456720))
		code.Append(StringResolver.ResolveString(-722456757))
		code.Append(StringResolver.ResolveString(-722456789))
		code.Append(StringResolver.ResolveString(-722456821))
		code.Append(StringResolver.ResolveString(-722457365))
		code.Append(StringResolver.ResolveString(-722457397))
		code.Append(StringResolver.ResolveString(-722457429))
		code.Append(StringResolver.ResolveString(-722333253))
		code.Append(StringResolver.ResolveString(-722456643))
		code.Append(StringResolver.ResolveString(-722457777))
		code.Append(StringResolver.ResolveString(-722387490))
		code.Append(StringResolver.ResolveString(-722457452))
		code.Append(StringResolver.ResolveString(-722457503))
		code.Append(StringResolver.ResolveString(-722394439))
		code.Append(StringResolver.ResolveString(-722387490))
		code.Append(StringResolver.ResolveString(-722457554))
		code.Append(StringResolver.ResolveString(-722457595))
		code.Append(StringResolver.ResolveString(-722394439))
		code.Append(StringResolver.ResolveString(-722387490))
		code.Append(StringResolver.ResolveString(-722457140))
		code.Append(StringResolver.ResolveString(-722457191))
		code.Append(StringResolver.ResolveString(-722394439))
		' Placeholders for cash rounding brought forward and carried forward, payment period and
		' employer pension, each matched by the same id in fillPayslipFields.
		code.Append(StringResolver.ResolveString(-722457242))
		code.Append(StringResolver.ResolveString(-722457266))
		code.Append(StringResolver.ResolveString(-722457290))
		code.Append(StringResolver.ResolveString(-722457325))
		code.Append(StringResolver.ResolveString(-722316055))
		code.Append(StringResolver.ResolveString(-722333253))
		code.Append(StringResolver.ResolveString(-722456643))
		code.Append(StringResolver.ResolveString(-722457777))
		code.Append(StringResolver.ResolveString(-722387490))
		code.Append(StringResolver.ResolveString(-722457340))
		code.Append(StringResolver.ResolveString(-722464042))
		code.Append(StringResolver.ResolveString(-722394439))
		code.Append(StringResolver.ResolveString(-722387490))
		code.Append(StringResolver.ResolveString(-722464112))
		code.Append(StringResolver.ResolveString(-722464148))
		code.Append(StringResolver.ResolveString(-722394439))
		code.Append(StringResolver.ResolveString(-722387490))
		code.Append(StringResolver.ResolveString(-722464216))
		code.Append(StringResolver.ResolveString(-722464255))
		code.Append(StringResolver.ResolveString(-722394439))
		code.Append(StringResolver.ResolveString(-722387490))
		code.Append(StringResolver.ResolveString(-722463798))
		code.Append(StringResolver.ResolveString(-722463836))
		code.Append(StringResolver.ResolveString(-722394439))
		code.Append(StringResolver.ResolveString(-722387490))
		code.Append(StringResolver.ResolveString(-722463898))
		code.Append(StringResolver.ResolveString(-722463947))
		code.Append(StringResolver.ResolveString(-722394439))
		' Future employee and employer pension placeholders, replaced near the end of
		' fillPayslipFields.
		code.Append(StringResolver.ResolveString(-722464524))
		code.Append(StringResolver.ResolveString(-722464558))
		code.Append(StringResolver.ResolveString(-722316055))
		code.Append(StringResolver.ResolveString(-722333253))
		code.Append(StringResolver.ResolveString(-722333253))
		code.Append(StringResolver.ResolveString(-722459240))
		code.Append(StringResolver.ResolveString(-722464584))
		code.Append(StringResolver.ResolveString(-722457777))
		code.Append(StringResolver.ResolveString(-722387490))
		code.Append(StringResolver.ResolveString(-722464653))
		code.Append(StringResolver.ResolveString(-722394439))
		code.Append(StringResolver.ResolveString(-722387490))
		code.Append(StringResolver.ResolveString(-722464702))
		code.Append(StringResolver.ResolveString(-722464732))
		code.Append(StringResolver.ResolveString(-722464266))
		code.Append(StringResolver.ResolveString(-722464326))
		code.Append(StringResolver.ResolveString(-722394439))
		code.Append(StringResolver.ResolveString(-722316055))
		code.Append(StringResolver.ResolveString(-722333253))
		code.Append(StringResolver.ResolveString(-722456643))
		code.Append(StringResolver.ResolveString(-722457777))
		code.Append(StringResolver.ResolveString(-722387490))
		code.Append(StringResolver.ResolveString(-722464378))
		code.Append(StringResolver.ResolveString(-722464420))
		code.Append(StringResolver.ResolveString(-722394439))
		code.Append(StringResolver.ResolveString(-722316055))
		code.Append(StringResolver.ResolveString(-722333253))
		code.Append(StringResolver.ResolveString(-722333253))
		code.Append(StringResolver.ResolveString(-722333253))
		Return code.ToString
	End Function
#End Region
#Region "Deal end the main values"
	''' <summary>
	''' The template comes from a stored setting, not from GetPayslipTemplate, so the stored text
	''' must hold the tokens fillPayslipFields expects. String.Replace leaves the text unchanged for
	''' a token it cannot find, so a missing token adds nothing and an unknown token stays in the
	''' output.
	''' </summary>
	Friend Function GetPayslipHtml() As String
		Dim payslipHtml As String = AdvantageCommonCode.Settings.getValue(StringResolver.ResolveString(-722464485))
		payslipHtml = fillPayslipFields(payslipHtml)
		Return payslipHtml
	End Function

	''' <summary>
	''' Each Replace swaps every occurrence of one token. The method reads GetEmployee() and
	''' GetCompany() throughout, so it needs valid data. Optional amounts follow one rule: a value
	''' of 0 puts the -722462760 text in the token's place. Any other value goes in as a prefix, the
	''' amount formatted with -722294795, and the -722462853 suffix.
	''' </summary>
	Private Function fillPayslipFields(ByVal payslipHtml As String) As String
		' CStr turns the numeric reference into text; the name and NI number go in unchanged.
		payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722462978), CStr(GetEmployee().reference))
		payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722463013), GetEmployee().getTitleAndName())
		payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722463045), GetEmployee().processDate.ToString(StringResolver.ResolveString(-722307511)))
		payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722463058), GetEmployee().nINumber)
		' Slots past the payment count get the -722457628 text. With 3 payments, slots 0 to 2 are
		' filled and slots 3 to 8 are blanked. A tenth or later payment is never shown, because
		' the loop stops at 8.
		For i As Integer = 0 To 8
			If GetEmployee().employeePaymentsForPayslip.Count <= i Then
				payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722463076) & i & StringResolver.ResolveString(-722241989), StringResolver.ResolveString(-722457628))
				payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722463098) & i & StringResolver.ResolveString(-722241989), StringResolver.ResolveString(-722457628))
				payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722463126) & i & StringResolver.ResolveString(-722241989), StringResolver.ResolveString(-722457628))
				payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722463139) & i & StringResolver.ResolveString(-722241989), StringResolver.ResolveString(-722457628))
			Else
				payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722463076) & i & StringResolver.ResolveString(-722241989), GetEmployee().employeePaymentsForPayslip(i).Description)
				' Hours and amount share the -722294795 format, while the rate uses its own
				' -722463161 pattern.
				payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722463098) & i & StringResolver.ResolveString(-722241989), Format(GetEmployee().employeePaymentsForPayslip(i).HrsNoCur, StringResolver.ResolveString(-722294795)))
				payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722463126) & i & StringResolver.ResolveString(-722241989), Format(GetEmployee().employeePaymentsForPayslip(i).RateAmtCur, StringResolver.ResolveString(-722463161)))
				payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722463139) & i & StringResolver.ResolveString(-722241989), Format(GetEmployee().employeePaymentsForPayslip(i).AmtCur, StringResolver.ResolveString(-722294795)))
			End If
		Next
		payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722463170), Format(GetEmployee().holsTakenPlusBooked, StringResolver.ResolveString(-722294795)))
		payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722463193), Format(GetEmployee().holsEntitlementPlus, StringResolver.ResolveString(-722294795)))
		payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722463220), Format(GetEmployee().employeePaymentSummary.TaxPaid, StringResolver.ResolveString(-722294795)))
		payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722462733), Format(GetEmployee().employeePaymentSummary.NationalInsurance, StringResolver.ResolveString(-722294795)))
		' With EePension 0 the token becomes the -722462760 text and no pension line appears. With
		' 12.5 the amount is formatted and wrapped in the -722462806 prefix and the -722462853
		' suffix.
		If GetEmployee().employeePaymentSummary.EePension = 0 Then
			payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722457048), StringResolver.ResolveString(-722462760))
		Else
			payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722457048), StringResolver.ResolveString(-722462806) & Format(GetEmployee().employeePaymentSummary.EePension, StringResolver.ResolveString(-722294795)) & StringResolver.ResolveString(-722462853))
		End If
		If GetEmployee().employeePaymentSummary.StudentLoan = 0 Then
			payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722457071), StringResolver.ResolveString(-722462760))
		Else
			payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722457071), StringResolver.ResolveString(-722462870) & Format(GetEmployee().employeePaymentSummary.StudentLoan, StringResolver.ResolveString(-722294795)) & StringResolver.ResolveString(-722462853))
		End If
		If GetEmployee().employeePaymentSummary.AdminFee = 0 Then
			payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722456584), StringResolver.ResolveString(-722462760))
		Else
			payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722456584), StringResolver.ResolveString(-722462920) & Format(GetEmployee().employeePaymentSummary.AdminFee, StringResolver.ResolveString(-722294795)) & StringResolver.ResolveString(-722462853))
		End If
		' Up to four deductions appear. With 6 deductions the fifth and sixth are dropped; with 2,
		' slots 2 and 3 get the -722462760 text. A filled slot is the -722462967 prefix, the
		' description, the -722463494 separator, the formatted amount and the -722462853 suffix.
		For i As Integer = 0 To 3
			If GetEmployee().employeeDeductionsForPayslip.Count <= i Then
				payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722456606) & i & StringResolver.ResolveString(-722241989), StringResolver.ResolveString(-722462760))
			Else
				payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722456606) & i & StringResolver.ResolveString(-722241989), StringResolver.ResolveString(-722462967) & GetEmployee().employeeDeductionsForPayslip(i).Description & StringResolver.ResolveString(-722463494) & Format(GetEmployee().employeeDeductionsForPayslip(i).AmtCur, StringResolver.ResolveString(-722294795)) & StringResolver.ResolveString(-722462853))
			End If
		Next
		' Attachments follow the same four-slot rule, but show DefaultDescription and
		' TotalAmtDedn.
		For i As Integer = 0 To 3
			If GetEmployee().employeeAttachments.Count <= i Then
				payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722456620) & i & StringResolver.ResolveString(-722241989), StringResolver.ResolveString(-722462760))
			Else
				payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722456620) & i & StringResolver.ResolveString(-722241989), StringResolver.ResolveString(-722462967) & GetEmployee().employeeAttachments(i).DefaultDescription & StringResolver.ResolveString(-722463494) & Format(GetEmployee().employeeAttachments(i).TotalAmtDedn, StringResolver.ResolveString(-722294795)) & StringResolver.ResolveString(-722462853))
			End If
		Next
		' Address lines and postcode go in as they are, with no formatting or blank check.
		payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722463516), GetEmployee().addressLine1)
		payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722463551), GetEmployee().addressLine2)
		payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722463570), GetEmployee().addressLine3)
		payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722463605), GetEmployee().addressLine4)
		payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722463632), GetEmployee().addressLine5)
		payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722463651), GetEmployee().postCode)
		payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722463685), Format(GetEmployee().employeePaymentSummary.TotalGross, StringResolver.ResolveString(-722294795)))
		payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722463709), Format(GetEmployee().employeePaymentSummary.GrossForTax, StringResolver.ResolveString(-722294795)))
		payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722463723), Format(GetEmployee().employeePaymentSummary.StdNICEarns, StringResolver.ResolveString(-722294795)))
		' Cash rounding brought forward and carried forward are tested separately, so either can
		' show while the other is hidden.
		If GetEmployee().employeePaymentSummary.CashRndBF = 0 Then
			payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722457242), StringResolver.ResolveString(-722462760))
		Else
			payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722457242), StringResolver.ResolveString(-722463235) & Format(GetEmployee().employeePaymentSummary.CashRndBF, StringResolver.ResolveString(-722294795)) & StringResolver.ResolveString(-722462853))
		End If
		If GetEmployee().employeePaymentSummary.CashRndCF = 0 Then
			payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722457266), StringResolver.ResolveString(-722462760))
		Else
			payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722457266), StringResolver.ResolveString(-722463293) & Format(GetEmployee().employeePaymentSummary.CashRndCF, StringResolver.ResolveString(-722294795)) & StringResolver.ResolveString(-722462853))
		End If
		' The payment period token is always filled, with no zero check, wrapped in the -722463343
		' prefix and the shared suffix.
		payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722457290), StringResolver.ResolveString(-722463343) & GetEmployee().directPaymentPeriod & StringResolver.ResolveString(-722462853))
		' The test uses EmployerPens, but the label comes from ErPensionText.
		If GetEmployee().employeePaymentSummary.EmployerPens = 0 Then
			payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722457325), StringResolver.ResolveString(-722462760))
		Else
			payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722457325), StringResolver.ResolveString(-722462967) & GetEmployee().employeePaymentSummary.ErPensionText & StringResolver.ResolveString(-722463494) & Format(GetEmployee().employeePaymentSummary.EmployerPens, StringResolver.ResolveString(-722294795)) & StringResolver.ResolveString(-722462853))
		End If
		payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722463387), Format(GetEmployee().employeePaymentSummary.FutureTotalGross, StringResolver.ResolveString(-722294795)))
		payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722463422), Format(GetEmployee().employeePaymentSummary.FutureTaxGross, StringResolver.ResolveString(-722294795)))
		payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722463447), Format(GetEmployee().employeePaymentSummary.FutureTotalTax, StringResolver.ResolveString(-722294795)))
		payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722463459), Format(GetEmployee().employeePaymentSummary.FutureStdEarns, StringResolver.ResolveString(-722294795)))
		payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722461958), Format(GetEmployee().employeePaymentSummary.FutureNIC, StringResolver.ResolveString(-722294795)))
		' Future pensions repeat the zero rule, using EePensionTdText and ErPensionTdText as their
		' labels.
		If GetEmployee().employeePaymentSummary.FutureEmployeePens = 0 Then
			payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722464524), StringResolver.ResolveString(-722462760))
		Else
			payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722464524), StringResolver.ResolveString(-722462967) & GetEmployee().employeePaymentSummary.EePensionTdText & StringResolver.ResolveString(-722463494) & Format(GetEmployee().employeePaymentSummary.FutureEmployeePens, StringResolver.ResolveString(-722294795)) & StringResolver.ResolveString(-722462853))
		End If
		If GetEmployee().employeePaymentSummary.FutureEmployerPens = 0 Then
			payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722464558), StringResolver.ResolveString(-722462760))
		Else
			payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722464558), StringResolver.ResolveString(-722462967) & GetEmployee().employeePaymentSummary.ErPensionTdText & StringResolver.ResolveString(-722463494) & Format(GetEmployee().employeePaymentSummary.FutureEmployerPens, StringResolver.ResolveString(-722294795)) & StringResolver.ResolveString(-722462853))
		End If
		' Header fields: the company name comes from GetCompany(), TaxPeriod goes through CStr,
		' and RndNetPay uses the shared money format.
		payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722461980), GetCompany().name)
		payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722462001), GetEmployee().employeePaymentSummary.TaxCodeFormatted)
		payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722462018), GetEmployee().departmentReference)
		payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722462045), CStr(GetEmployee().employeePaymentSummary.TaxPeriod))
		payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722462064), GetEmployee().directPaymentMethod)
		payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722462087), GetEmployee().directPaymentPeriod)
		payslipHtml = payslipHtml.Replace(StringResolver.ResolveString(-722462110), Format(GetEmployee().employeePaymentSummary.RndNetPay, StringResolver.ResolveString(-722294795)))
		Return payslipHtml
	End Function

	''' <summary>
	''' Uses the access object passed in, not _secureDatabaseAccess, and reads a named column of the
	''' first row. An empty result throws at Rows(0), and a value that is not a date throws in
	''' CDate.
	''' </summary>
	Private Function getRunDate(ByVal pSecureDatabaseAccess As SecureDatabaseAccess) As Date
		Return CDate(pSecureDatabaseAccess.executeReadQuery(StringResolver.ResolveString(-722462124)).Rows(0)(StringResolver.ResolveString(-722461744)))
	End Function

	''' <summary>
	''' The tax year ends in the run date's own year when the date falls before month 4, or in month
	''' 4 on day 5 or earlier; otherwise it ends in the next year. For example, month 4 day 5 keeps
	''' the run date's year, while month 4 day 6 gives that year plus 1.
	''' </summary>
	Private Function getTaxYearEndDate(ByVal pSecureDatabaseAccess As SecureDatabaseAccess) As Date
		Dim runDate As Date = getRunDate(pSecureDatabaseAccess)
		Dim beforeApril As Boolean = runDate.Month < 4
		Dim isApril As Boolean = runDate.Month = 4
		Dim onOrBeforeFifth As Boolean = runDate.Day <= 5
		Dim taxYear As Integer = 0
		' AndAlso binds tighter than OrElse, so this reads beforeApril OrElse (isApril AndAlso
		' onOrBeforeFifth).
		If beforeApril OrElse isApril AndAlso onOrBeforeFifth Then
			taxYear = runDate.Year
		Else
			taxYear = runDate.Year + 1
		End If
		' Month 4 and day 5 are placed into a resolved format, and CDate parses the resulting text
		' by the current culture's date rules.
		Return CDate(String.Format(StringResolver.ResolveString(-722461754), 4, 5, taxYear))
	End Function

	''' <summary>
	''' All three checks always run, so every failure is reported, not only the first. The payment,
	''' deduction and attachment tables are not checked here.
	''' </summary>
	Private Function checkDataValid() As Boolean
		Dim valid As Boolean = True
		If _companyConfiguration.Rows.Count <> 1 Then
			MessageBox.Show(StringResolver.ResolveString(-722461782))
			valid = False
		End If
		If _releaseNumber.Rows.Count <> 1 Then
			' The message includes the pay sequence that failed to load.
			MessageBox.Show(StringResolver.ResolveString(-722461816) & _selectedPaySeq & StringResolver.ResolveString(-722461840))
			valid = False
		End If
		If _employeeTotals.Rows.Count <> 1 Then
			MessageBox.Show(StringResolver.ResolveString(-722461859))
			valid = False
		End If
		Return valid
	End Function

#End Region
End Class
