Imports Newtonsoft.Json

''' <summary>
''' The credit control operations on the UserSession store's patterns and customers. (The reminder
''' and agency runs that callers also name are not in this file.)
''' </summary>
Partial Friend Module CreditControllerOperations

    Friend Function GetReminderPatterns(companyId As Integer) As List(Of CreditControllerFunctions.ReminderPattern)
        Return Globals.UserSession.LoadReminderPatterns(companyId)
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

End Module
