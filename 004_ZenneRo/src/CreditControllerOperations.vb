Imports Newtonsoft.Json

''' <summary>
''' The credit control operations on the UserSession store's patterns, templates, customers and
''' agencies, the reminder and agency runs of the job loop, and the credit-control requests.
''' </summary>
Partial Friend Module CreditControllerOperations

    Friend Function GetReminderPatterns(companyId As Integer) As List(Of CreditControllerFunctions.ReminderPattern)
        Return Globals.UserSession.LoadReminderPatterns(companyId)
    End Function

    ''' <summary>
    ''' Every e-mail template of the credit controller. The store's schema names this table only in
    ''' its hidden batches; this query names it and its columns after DcEmailTemplate.
    ''' </summary>
    Friend Function GetEmailTemplates(companyId As Integer) As List(Of CreditControllerFunctions.DcEmailTemplate)
        Dim templates As New List(Of CreditControllerFunctions.DcEmailTemplate)
        Dim table As DataTable = Globals.UserSession.ExecuteQuery("SELECT id, name, subject, header, html, footer FROM CREDIT_CONTROLLER_EMAIL_TEMPLATES", Nothing, companyId)
        For Each row As DataRow In table.Rows
            templates.Add(New CreditControllerFunctions.DcEmailTemplate With {.id = CInt(row("id")), .name = CStr(row("name")), .subject = CStr(row("subject")),
                                                                              .header = CStr(row("header")), .html = CStr(row("html")), .footer = CStr(row("footer"))})
        Next
        Return templates
    End Function

    ''' <summary>
    ''' The credit control customers with their contacts: those whose accounts balance is above
    ''' zero when includeWithOutstanding, the others when includeWithNone.
    ''' </summary>
    Friend Function GetCcCustomers(includeWithOutstanding As Boolean, includeWithNone As Boolean, logId As Integer) As List(Of CreditControllerFunctions.CcCustomer)
        Dim customers As New List(Of CreditControllerFunctions.CcCustomer)
        Dim table As DataTable = Globals.UserSession.ExecuteQuery("SELECT accountRef, customerContacts FROM CREDIT_CONTROLLER_CUSTOMERS", Nothing, logId)
        For Each row As DataRow In table.Rows
            Dim customer As New CreditControllerFunctions.CcCustomer With {.accountRef = CStr(row("accountRef"))}
            Try
                customer.customerContacts = JsonConvert.DeserializeObject(Of List(Of CreditControllerFunctions.CcCustomerContact))(CStr(row("customerContacts")), JsonSettings.DefaultOptions)
            Catch ex As Exception
                customer.customerContacts = New List(Of CreditControllerFunctions.CcCustomerContact)
            End Try
            Dim account As CustomerFunctions.Customer = CustomerFunctions.Customer.findByAccountRef(customer.accountRef)
            Dim hasOutstanding As Boolean = account IsNot Nothing AndAlso account.BALANCE > 0D
            If (hasOutstanding AndAlso includeWithOutstanding) OrElse (Not hasOutstanding AndAlso includeWithNone) Then
                customers.Add(customer)
            End If
        Next
        Return customers
    End Function

    Friend Sub UpdateCcCustomerRecord(customer As CreditControllerFunctions.CcCustomer, logId As Integer)
        Globals.UserSession.SaveCcCustomerContacts(customer)
    End Sub

    ''' <summary>
    ''' Keeps the customer's linked contacts (linked 1 to 3) in step with the e-mail field of the
    ''' account each is linked to, and saves the contacts when one changed. A customer without an
    ''' account is left as it is.
    ''' </summary>
    Friend Sub ProcessCcCustomer(customer As CreditControllerFunctions.CcCustomer)
        Dim account As CustomerFunctions.Customer = CustomerFunctions.Customer.findByAccountRef(customer.accountRef)
        If account Is Nothing Then Return
        Dim linkedFields As String() = {Nothing, account.E_MAIL, account.E_MAIL2, account.E_MAIL3}
        Dim changed As Boolean = False
        For Each contact As CreditControllerFunctions.CcCustomerContact In customer.customerContacts
            If contact.linked <> 0 AndAlso contact.emailAddress <> linkedFields(contact.linked) Then
                contact.emailAddress = linkedFields(contact.linked)
                changed = True
            End If
        Next
        If changed Then
            UpdateCcCustomerRecord(customer, 0)
        End If
    End Sub

    ''' <summary>ProcessCcCustomer for every credit control customer.</summary>
    Friend Sub SyncAllCustomers()
        For Each customer As CreditControllerFunctions.CcCustomer In GetCcCustomers(True, True, 0)
            ProcessCcCustomer(customer)
        Next
    End Sub

    ''' <summary>
    ''' Sends the reminder e-mails of the credit control customers with an outstanding balance, and
    ''' with includeAll of the others too. selection narrows them to the listed account refs or
    ''' account record numbers; Nothing takes them all. The result is SendReminderEmails'.
    ''' </summary>
    Friend Function GetCustomersForReminders(includeAll As Boolean, selection As Collections.IEnumerable) As Boolean
        Dim selected As List(Of Object) = If(selection Is Nothing, Nothing, selection.Cast(Of Object)().ToList())
        Dim accountRefs As New List(Of String)
        For Each customer As CreditControllerFunctions.CcCustomer In GetCcCustomers(True, includeAll, 0)
            Dim account As CustomerFunctions.Customer = CustomerFunctions.Customer.findByAccountRef(customer.accountRef)
            If selected Is Nothing OrElse selected.Contains(customer.accountRef) OrElse (account IsNot Nothing AndAlso selected.Contains(account.RecordNumber)) Then
                accountRefs.Add(customer.accountRef)
            End If
        Next
        Return CustomerCommandProcessor.SendReminderEmails(New List(Of String), accountRefs, New List(Of String))
    End Function

    ''' <summary>
    ''' Saves a changed reminder pattern (as a new one while its id is 0) and reloads the shared
    ''' pattern list.
    ''' </summary>
    Friend Sub ApplyReminderPatternChange(pattern As CreditControllerFunctions.ReminderPattern)
        Dim companyId As Integer = Globals.CurrentCompany.GetId()
        pattern.id = Globals.UserSession.SaveReminderPattern(pattern, pattern.id = 0, companyId)
        CreditControllerFunctions.ReminderPattern.setReminderPatternList(GetReminderPatterns(companyId))
    End Sub

    ''' <summary>Each listed agency's accounts are read again from the store.</summary>
    Friend Function UpdateAgencyLinks(agencyCodes As List(Of String)) As Boolean
        For Each code As String In agencyCodes
            Dim agency As CreditControllerFunctions.CcAgency = Globals.UserSession.LoadCcAgencyByCode(code, 0)
            If agency IsNot Nothing Then
                agency.accountRefs = Globals.UserSession.LoadAgencyAccountRefs(code)
                Globals.UserSession.UpdateCcAgency(agency, 0)
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Puts each account with the agency whose code stands in its agency field, the customer field
    ''' the ccAgencyField setting names. Empty fields and the codes listed in ccAgencyCodesToIgnore
    ''' are passed over.
    ''' </summary>
    Friend Sub AssignAgencyCodes()
        Dim suffix As String = CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId())
        Dim fieldName As String = AdvantageCommonCode.Settings.getValue(AdvantageCommonCode.Settings.CREDIT_CONTROLLER_AGENCY_FIELD & suffix)
        Dim ignoredCodes As List(Of String) = AdvantageCommonCode.Settings.getValue(AdvantageCommonCode.Settings.CREDIT_CONTROLLER_AGENCY_CODES_TO_IGNORE & suffix).Split(","c).Select(Function(c) c.Trim()).ToList()
        Dim accountsByCode As New Dictionary(Of String, List(Of String))
        For Each customer As CustomerFunctions.Customer In CustomerFunctions.Customer.getCustomers(Constants.ConnectionMode.Normal, False, False, Constants.LoadingMode.Normal, Nothing)
            Dim code As String = Trim(CStr(customer.GetPropertyValue(fieldName)))
            If code <> String.Empty AndAlso Not ignoredCodes.Contains(code) Then
                If Not accountsByCode.ContainsKey(code) Then accountsByCode(code) = New List(Of String)
                accountsByCode(code).Add(customer.ACCOUNT_REF)
            End If
        Next
        For Each entry As KeyValuePair(Of String, List(Of String)) In accountsByCode
            SaveAgencyAccounts(Globals.UserSession.LoadCcAgencyByCode(entry.Key, 0), entry.Key, entry.Value)
        Next
    End Sub

    ''' <summary>
    ''' Gives the agency these accounts. Without an agency one is created under the code, with the
    ''' default agency reminder pattern.
    ''' </summary>
    Private Sub SaveAgencyAccounts(agency As CreditControllerFunctions.CcAgency, code As String, accountRefs As List(Of String))
        If agency Is Nothing Then
            Globals.UserSession.SaveNewCcAgency(New CreditControllerFunctions.CcAgency With {.code = code, .name = code, .reminderPattern = Globals.UserSession.BuildDefaultReminderPattern(),
                                                                                           .externalContact = New CreditControllerFunctions.CcCustomerContact(), .internalContact = New CreditControllerFunctions.CcCustomerContact(), .accountRefs = accountRefs})
        Else
            agency.accountRefs = accountRefs
            Globals.UserSession.UpdateCcAgency(agency, 0)
        End If
    End Sub

    ''' <summary>An agency request of the job loop: Item1 is the agency's code, Item2 an account ref.</summary>
    Friend NotInheritable Class TupleHolder
        Private ReadOnly m_request As Tuple(Of String, String)

        Friend Sub New(request As Tuple(Of String, String))
            m_request = request
        End Sub

        ''' <summary>Adds the account to the agency, which is created when there is none.</summary>
        Friend Sub Process()
            Dim agency As CreditControllerFunctions.CcAgency = Globals.UserSession.LoadCcAgencyByCode(m_request.Item1, 0)
            Dim accountRefs As List(Of String) = If(agency Is Nothing, New List(Of String), agency.accountRefs)
            If Not accountRefs.Contains(m_request.Item2) Then accountRefs.Add(m_request.Item2)
            SaveAgencyAccounts(agency, m_request.Item1, accountRefs)
        End Sub
    End Class

    ''' <summary>
    ''' Answers a credit-control request. The reads return the store's patterns, templates and
    ''' agencies; a pattern or customer change is saved at once; a reminder or agency-links run is
    ''' queued as the job of that name. Any other command returns success with nothing filled.
    ''' </summary>
    Friend Function HandleRequest(request As CreditControllerFunctions.DebtChaserRequestMessage, companyId As Integer) As CreditControllerFunctions.DebtChaserResponseMessage
        Dim response As New CreditControllerFunctions.DebtChaserResponseMessage With {.operationSucceeded = True}
        Select Case request.command
            Case "GetReminderPatterns"
                response.reminderPatterns = GetReminderPatterns(companyId)
            Case "GetEmailTemplates"
                response.emailTemplates = GetEmailTemplates(companyId)
            Case "GetCcAgencies"
                response.agencies = Globals.UserSession.LoadCcAgencies(companyId)
            Case "ApplyReminderPatternChange"
                ApplyReminderPatternChange(request.reminderPattern)
            Case "UpdateCcCustomerRecord"
                UpdateCcCustomerRecord(request.ccCustomer, companyId)
                ProcessCcCustomer(request.ccCustomer)
            Case "CustomerRemindersByAccount"
                Dim parameters As New Dictionary(Of String, String) From {{"BuyersToCopy", JsonConvert.SerializeObject(request.accountRefs)}, {"includeAll", CStr(request.includeAll)}}
                response.operationSucceeded = New ScheduledTask("CustomerRemindersByAccount", JsonConvert.SerializeObject(parameters), ModuleNameHelper.ModuleKind.CUSTOMER_PROCESSING).Dispatch(True, companyId).GetEnabled()
            Case "AgencyLinks"
                Dim parameters As New Dictionary(Of String, String) From {{"ShelvesToCopy", JsonConvert.SerializeObject(request.agencyCodes)}}
                response.operationSucceeded = New ScheduledTask("AgencyLinks", JsonConvert.SerializeObject(parameters), ModuleNameHelper.ModuleKind.CUSTOMER_PROCESSING).Dispatch(True, companyId).GetEnabled()
        End Select
        Return response
    End Function

End Module
