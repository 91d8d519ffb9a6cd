' Holds one employee's personal, bank, tax and pay details, along with child lists of absences,
' deductions, patterns, payments and pensions, and a year-to-date object. The Friend constructor
' copies fields from a late-bound source object, then asks PayrollDataGateway for the child
' collections using the employee reference it just read. The DataRow constructor fills a smaller
' set of columns through DatabaseHelpers.GetRowValue and gives every child collection an empty
' instance instead. The two formatting methods at the end build display strings from the stored
' name fields.
Imports System.Reflection

<Serializable(),Obfuscation(Exclude:=True,StripAfterObfuscation:=False,ApplyToMembers:=True,Feature:="renaming")>
Public Class Employee

	''' <summary>
	''' Leaves every property at its default: strings, all collections and employeeYTDs are Nothing,
	''' and numbers are zero. Callers must check the collections before iterating them.
	''' </summary>
	Public Sub New()
	End Sub

	''' <summary>
	''' The parameter is typed Object, so every member read below is resolved at run time. A
	''' misspelt or missing member fails only when this runs, and that failure lands in the Catch.
	''' </summary>
	Friend Sub New(ByVal sdoEmployee As Object)
		' Any failure is logged and then rethrown, so no partly built object is returned.
		Try
			With sdoEmployee
				' Indexed members carry two slots, so index 0 fills the "0" properties and index 1
				' fills the "1" properties. Each value is converted implicitly to the property's
				' type. A value that cannot be converted throws InvalidCastException, which is
				' logged and rethrown.
				Me.account0Number = .accountNumber(0)
				Me.account0Name = .accountName(0)
				Me.account0Type = .accountType(0)
				Me.account1Number = .accountNumber(1)
				Me.account1Name = .accountName(1)
				Me.account1Type = .accountType(1)
				Me.addressLine1 = .addressLine1
				Me.addressLine2 = .addressLine2
				Me.addressLine3 = .addressLine3
				Me.addressLine4 = .addressLine4
				Me.addressLine5 = .addressLine5
				Me.analysis1 = .analysis1
				Me.analysis2 = .analysis2
				Me.analysis3 = .analysis3
				Me.bacs0Reference = .bacsReferences(0)
				Me.bacs1Reference = .bacsReferences(1)
				Me.bank0AddressLine1 = .bankAddressLine1(0)
				Me.bank0AddressLine2 = .bankAddressLine2(0)
				Me.bank0AddressLine3 = .bankAddressLine3(0)
				Me.bank0AddressLine4 = .bankAddressLine4(0)
				Me.bank0AddressLine5 = .bankAddressLine5(0)
				Me.bank1AddressLine1 = .bankAddressLine1(1)
				Me.bank1AddressLine2 = .bankAddressLine2(1)
				Me.bank1AddressLine3 = .bankAddressLine3(1)
				Me.bank1AddressLine4 = .bankAddressLine4(1)
				Me.bank1AddressLine5 = .bankAddressLine5(1)
				Me.bank0Fax = .bankFax(0)
				Me.bank1Fax = .bankFax(1)
				Me.bank0Name = .bankName(0)
				Me.bank1Name = .bankName(1)
				Me.bank0Postcode = .bankPostCode(0)
				Me.bank1Postcode = .bankPostCode(1)
				Me.bank0Telephone = .bankTelephone(0)
				Me.bank1Telephone = .bankTelephone(1)
				Me.buildingSociety0Number = .buildingSocietyRoll(0)
				Me.buildingSociety1Number = .buildingSocietyRoll(1)
				Me.contact = .contact
				Me.contactAddressLine1 = .contactAddressLine1
				Me.contactAddressLine2 = .contactAddressLine2
				Me.contactAddressLine3 = .contactAddressLine3
				Me.contactAddressLine4 = .contactAddressLine4
				Me.contactAddressLine5 = .contactAddressLine5
				Me.contactEmail = .contactEmail
				Me.contactMobileNumber = .contactMobileNumber
				Me.contactPostCode = .contactPostCode
				Me.contactTel = .contactTel()
				Me.costCentreReference = .costCentreReference()
				Me.count = .count
				Me.dateLeftPreviousEmp = .dateLeftPreviousEmp
				Me.dateOfBirth = .dateOfBirth
				' Several source members have different names from the properties they fill, such
				' as directorshipBegan, email and endDate. A rename must be matched on each side.
				Me.dateDirectorshipBegan = .directorshipBegan
				Me.departmentReference = .departmentReference
				Me.directorStatus = .directorStatus
				Me.disabled = .disabled
				Me.emailAddress = .email
				Me.employmentEndDate = .endDate
				Me.employmentStartDate = .employmentStartDate
				Me.enterPaymentNotes = .enterPaymentNotes
				Me.ethnicOrigin = .ethnicOrigin
				Me.forename = .forename
				Me.gender = .gender
				Me.index = .index
				Me.initialForm = .initialForm
				Me.initials = .initials
				Me.jobTitle = .jobTitle
				Me.maritalStatus = .maritalStatus
				Me.mobileTelephoneNumber = .mobileTelephoneNumber
				Me.nationality = .nationality
				Me.nextEmployeeReference = .nextEmployeeReference
				Me.nICategory = .niCategory
				Me.nIContractedOutFlag = .niContractedOutFlag
				Me.nINumber = .niNumber
				Me.p46StatementD = .p46StatementD
				Me.p46Statements = .p46Statements
				Me.paymentFrequency = .paymentFrequency
				Me.paymentMethod = .paymentMethod
				Me.payStatus = .payStatus
				Me.postCode = .postCode
				Me.previousSurname = .previousSurname
				Me.qDPatternStartDate = .qDPatternStartDate
				' The collection loads after the Try depend on this value. If an earlier line
				' throws, the constructor exits before they run.
				Me.reference = .reference
				Me.relationship = .relationship()
				Me.secondBankAccountSplitType = .secondBankAccountSplitType
				Me.secondBankAccountSplitAmount = .secondBankAccountSplitAmount
				Me.sensitivity = .sensitivity
				Me.sortCode0 = .sortCode(0)
				Me.sortCode1 = .sortCode(1)
				Me.surname = .surname
				Me.taxCode = .taxCode
				Me.taxCodePrevEmp = .taxCodePrevEmp
				Me.telephoneNumber = .telephoneNumber
				Me.title = .title
				Me.viewInP45StarterMailbox = .viewInP45StarterMailbox
				Me.viewInP46Mailbox = .viewInP46Mailbox
				Me.week1BasisFlag = .week1BasisFlag
				Me.week1BasisFlagPrevEmp = .week1BasisFlagPrevEmp
				Me.worksNumber = .worksNumber
			End With
		Catch ex As Exception
			' The message includes ex.ToString(), so the log records the exception type, its
			' message and its stack trace.
			EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Exception loading employees from database..." & ex.ToString(), 0, 0, 0)
			' A bare Throw keeps the original stack trace, which Throw ex would reset.
			Throw
		End Try

		' These loads sit outside the Try, so a failure here propagates without being logged by
		' this constructor. CInt narrows the Long reference: 1042 becomes 1042, but anything above
		' 2,147,483,647 throws OverflowException. employeeAttachments and the payslip properties
		' are never assigned in this constructor and stay Nothing.
		Me.employeeAbsences = PayrollDataGateway.GetEmployeeAbsences(sdoEmployee, CInt(reference))
		Me.employeeDeductions = PayrollDataGateway.GetEmployeeDeductions(sdoEmployee, CInt(reference))
		Me.employeePatterns = PayrollDataGateway.GetEmployeePatterns(sdoEmployee, CInt(reference))
		Me.employeePayments = PayrollDataGateway.GetEmployeePayments(sdoEmployee, CInt(reference))
		Me.employeePensions = PayrollDataGateway.GetEmployeePensions(sdoEmployee, CInt(reference))
		Me.employeeYTDs = PayrollDataGateway.GetEmployeeYtd(sdoEmployee, CInt(reference))

	End Sub

#Region "Dataset Constructors"

	''' <summary>
	''' There is no Try here, so a column value that cannot be converted by CStr, CDec, CBool, CInt
	''' or CDate throws straight to the caller without logging. Only about twenty properties are
	''' filled; the rest keep their defaults.
	''' </summary>
	Public Sub New(ByRef row As DataRow)

		' emp_No becomes the Long reference that ToString prints.
		reference = CLng(DatabaseHelpers.GetRowValue(row, "emp_No"))
		title = CStr(DatabaseHelpers.GetRowValue(row, "title"))
		forename = CStr(DatabaseHelpers.GetRowValue(row, "forename"))
		surname = CStr(DatabaseHelpers.GetRowValue(row, "surname"))
		nINumber = CStr(DatabaseHelpers.GetRowValue(row, "NINumber"))
		addressLine1 = CStr(DatabaseHelpers.GetRowValue(row, "home_addr_1"))
		addressLine2 = CStr(DatabaseHelpers.GetRowValue(row, "home_addr_2"))
		addressLine3 = CStr(DatabaseHelpers.GetRowValue(row, "home_addr_3"))
		addressLine4 = CStr(DatabaseHelpers.GetRowValue(row, "home_addr_4"))
		addressLine5 = CStr(DatabaseHelpers.GetRowValue(row, "home_addr_5"))
		postCode = CStr(DatabaseHelpers.GetRowValue(row, "home_postcode"))
		departmentReference = CStr(DatabaseHelpers.GetRowValue(row, "Department_Ref"))
		' These assignments replace the 0 initializers declared on the two holiday properties.
		holsTakenPlusBooked = CDec(DatabaseHelpers.GetRowValue(row, "pyPayrollAbsenceUnits"))
		holsEntitlementPlus = CDec(DatabaseHelpers.GetRowValue(row, "pyPayrollAbsenceEntitlement"))
		directPaymentMethod = CStr(DatabaseHelpers.GetRowValue(row, "pyEmployeeDirectMethod"))
		directPaymentPeriod = CStr(DatabaseHelpers.GetRowValue(row, "pyEmployeeDirectFrequency"))
		' CBool on a numeric value gives False for 0 and True for any other number.
		isLeaverCurrently = CBool(DatabaseHelpers.GetRowValue(row, "isLeaverCurrently"))
		isOnHold = CInt(DatabaseHelpers.GetRowValue(row, "isOnHold"))
		payslipPassword = CStr(DatabaseHelpers.GetRowValue(row, "payslipPassword"))
		processDate = CDate(DatabaseHelpers.GetRowValue(row, "processDate"))

		' Unlike the Friend constructor, this one sets employeeAttachments as well, and every
		' child collection is an empty instance rather than a gateway result. Code can iterate
		' them without a null check, but they will hold nothing until filled elsewhere.
		Me.employeeAbsences = New List(Of EmployeeAbsence)
		Me.employeeDeductions = New List(Of EmployeeDeduction)
		Me.employeePatterns = New List(Of EmployeePattern)
		Me.employeePayments = New List(Of EmployeePayment)
		Me.employeePensions = New List(Of EmployeePension)
		Me.employeeAttachments = New List(Of EmployeeAttachment)
		Me.employeeYTDs = New EmployeeYTD()

	End Sub

#End Region

#Region "Properties"
	Public Property account0Number() As String
	Public Property account0Name() As String
	Public Property account0Type() As String
	Public Property account1Number() As String
	Public Property account1Name() As String
	Public Property account1Type() As String
	Public Property addressLine1() As String
	Public Property addressLine2() As String
	Public Property addressLine3() As String
	Public Property addressLine4() As String
	Public Property addressLine5() As String
	Public Property analysis1() As String
	Public Property analysis2() As String
	Public Property analysis3() As String
	Public Property bacs0Reference() As String
	Public Property bacs1Reference() As String
	Public Property bank0AddressLine1() As String
	Public Property bank0AddressLine2() As String
	Public Property bank0AddressLine3() As String
	Public Property bank0AddressLine4() As String
	Public Property bank0AddressLine5() As String
	Public Property bank1AddressLine1() As String
	Public Property bank1AddressLine2() As String
	Public Property bank1AddressLine3() As String
	Public Property bank1AddressLine4() As String
	Public Property bank1AddressLine5() As String
	Public Property bank0Fax() As String
	Public Property bank1Fax() As String
	Public Property bank0Name() As String
	Public Property bank1Name() As String
	Public Property bank0Postcode() As String
	Public Property bank1Postcode() As String
	Public Property bank0Telephone() As String
	Public Property bank1Telephone() As String
	Public Property buildingSociety0Number() As String
	Public Property buildingSociety1Number() As String
	Public Property contact() As String
	Public Property contactAddressLine1() As String
	Public Property contactAddressLine2() As String
	Public Property contactAddressLine3() As String
	Public Property contactAddressLine4() As String
	Public Property contactAddressLine5() As String
	Public Property contactEmail() As String
	Public Property contactMobileNumber() As String
	Public Property contactPostCode() As String
	Public Property contactTel() As String
	Public Property costCentreReference() As String
	''' <summary>
	''' count and index are copied as-is from the source object in the Friend constructor. Nothing
	''' in this class reads them.
	''' </summary>
	Public Property count() As Integer
	Public Property dateLeftPreviousEmp() As Date
	Public Property dateOfBirth() As Date
	Public Property dateDirectorshipBegan() As Date
	Public Property departmentReference() As String
	Public Property directorStatus() As Integer
	Public Property disabled() As Integer
	Public Property emailAddress() As String
	''' <summary>
	''' employeeJobTitle is separate from jobTitle, and neither constructor assigns it.
	''' </summary>
	Public Property employeeJobTitle() As String
	Public Property employmentEndDate() As Date
	''' <summary>
	''' The explicit Nothing initializers match the default; they do not create empty lists.
	''' </summary>
	Public Property employeeAbsences() As List(Of EmployeeAbsence) = Nothing
	Public Property employeeDeductions() As List(Of EmployeeDeduction) = Nothing
	''' <summary>
	''' No constructor here assigns the payslip lists or employeePaymentSummary, so they are Nothing
	''' unless a caller sets them.
	''' </summary>
	Public Property employeeDeductionsForPayslip() As List(Of EmployeeDeductionForPayslip) = Nothing
	Public Property employeePatterns() As List(Of EmployeePattern) = Nothing
	Public Property employeePayments() As List(Of EmployeePayment) = Nothing
	Public Property employeePaymentsForPayslip() As List(Of EmployeePaymentForPayslip) = Nothing
	Public Property employeePaymentSummary() As EmployeePaymentSummary = Nothing
	Public Property employeePensions() As List(Of EmployeePension) = Nothing
	Public Property employeeAttachments() As List(Of EmployeeAttachment) = Nothing
	''' <summary>
	''' employeeYTDs has no initializer and is Nothing after the parameterless constructor. Each
	''' other constructor sets it.
	''' </summary>
	Public Property employeeYTDs() As EmployeeYTD
	Public Property employmentStartDate() As Date
	Public Property enterPaymentNotes() As String
	Public Property ethnicOrigin() As String
	Public Property forename() As String
	Public Property gender() As Integer
	Public Property index() As Integer
	Public Property initialForm() As Short
	Public Property initials() As String
	Public Property jobTitle() As String
	Public Property maritalStatus() As Integer
	Public Property mobileTelephoneNumber() As String
	Public Property nationality() As String
	Public Property nextEmployeeReference() As Integer
	Public Property nICategory() As Integer
	Public Property nIContractedOutFlag() As Integer
	Public Property nINumber() As String
	Public Property p46StatementD() As Boolean
	Public Property p46Statements() As Short
	Public Property paymentFrequency() As Integer
	Public Property paymentMethod() As Integer
	Public Property payStatus() As Integer
	Public Property postCode() As String
	Public Property previousSurname() As String
	Public Property qDPatternStartDate() As Date
	''' <summary>
	''' reference is stored as a Long, but the Friend constructor narrows it to Integer for every
	''' gateway call.
	''' </summary>
	Public Property reference() As Long
	Public Property relationship() As String
	Public Property secondBankAccountSplitType() As String
	Public Property secondBankAccountSplitAmount() As Decimal
	Public Property sensitivity() As Integer
	Public Property sortCode0() As String
	Public Property sortCode1() As String
	Public Property surname() As String
	Public Property taxCode() As String
	Public Property taxCodePrevEmp() As String
	Public Property telephoneNumber() As String
	Public Property title() As String
	Public Property viewInP45StarterMailbox() As Boolean
	Public Property viewInP46Mailbox() As Boolean
	Public Property week1BasisFlag() As Integer
	Public Property week1BasisFlagPrevEmp() As Boolean
	Public Property worksNumber() As String


	''' <summary>
	''' The 0 initializers apply only when the parameterless or Friend constructor is used, because
	''' the DataRow constructor overwrites both properties.
	''' </summary>
	Public Property holsTakenPlusBooked() As Decimal = 0
	Public Property holsEntitlementPlus() As Decimal = 0
	Public Property directPaymentMethod() As String
	Public Property directPaymentPeriod() As String
	''' <summary>
	''' This property and the ones after it are set only by the DataRow constructor. The Friend
	''' constructor leaves them at their defaults.
	''' </summary>
	Public Property isLeaverCurrently() As Boolean
	Public Property isOnHold() As Integer
	Public Property payslipPassword() As String
	Public Property processDate() As Date

#End Region

#Region "Methods"
	Public Function getTitleAndName() As String
		' The & operator treats a Nothing part as an empty string, and Trim removes only the outer
		' spaces. With title "" and forename "Ann", surname "Lee", the string " Ann Lee" becomes
		' "Ann Lee". With title "Mr", forename "" and surname "Lee", the result keeps the inner
		' double space: "Mr  Lee".
		Return (Me.title & " " & Me.forename & " " & Me.surname).Trim()
	End Function

	Public Overrides Function ToString() As String
		' The Long reference is converted to text by &. A reference of 1042 with surname "Lee"
		' gives "1042 - Lee", and a Nothing surname gives "1042 - ".
		Return (Me.reference & " - " & Me.surname)
	End Function
#End Region

End Class
