''' <summary>
''' Handles incoming customer request messages by comparing the request's command text with strings
''' from the string table, and fills one response message with the result. Lookup commands first
''' make sure the in-memory customer, nominal, tax, setup, currency, company-address and project
''' lists are populated from the data cache. Commands that create or update customers, invoices and
''' sales orders run through RetryingRunner.ExecuteGuarded, and the returned state is copied into
''' the response. Document commands fetch a stored template, replace its tokens, wrap a header and
''' footer around it, render it to PDF bytes and cache it as a file. They then queue an email with
''' that file attached. A separate credit-limit path compares each customer's balance percentage
''' against five configured thresholds and emails a warning to the matched sales consultant.
''' </summary>
Module CustomerCommandProcessor
    ''' <summary>
    ''' Set after the first request has loaded the process tables. Nothing in this module resets it,
    ''' so that load happens once per process, whichever command arrives first.
    ''' </summary>
    Private _dataLoaded As Boolean = False

    ''' <summary>
    ''' The response starts out as succeeded, and only failing branches set operationSucceeded to
    ''' False and copy a message into errorMessage. A command that matches no Case falls through and
    ''' returns that default successful but otherwise empty response. Exceptions not caught inside a
    ''' branch leave this method, including those from EnsureDataLoaded, which every branch that
    ''' uses it calls outside its Try.
    ''' </summary>
    Friend Function ProcessCustomerRequest(request As CustomerFunctions.CustomerRequestMessage, threadId As Integer) As CustomerFunctions.CustomerMessage
        ' The raw command is logged before any work, so a request that later throws still leaves a
        ' record of what was asked.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54344839) + request.command + StringTable.GetString(-54301379), 29001, 29, threadId)

        Dim response As CustomerFunctions.CustomerMessage = New CustomerFunctions.CustomerMessage
        ' This is an optimistic default. Branches without error handling, such as the plain list
        ' lookups, leave it True.
        response.operationSucceeded = True

        ' The flag is set only after LoadProcessTables returns. If that call throws, the flag
        ' stays False and the load is tried again on the next request.
        If Not _dataLoaded Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54270373), 29036, 29, threadId)
            DataCacheRefresher.LoadProcessTables(ModuleNameHelper.ModuleKind.CUSTOMER_PROCESSING)
            _dataLoaded = True
        End If

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54270288), 29037, 29, threadId)
        ' The named background service is enabled on every request, before the command is
        ' examined, so even an unrecognised command enables it.
        BackgroundServiceManagement.EnableService(StringTable.GetString(-54315481), True, threadId)

        Dim accountRef As String = request.accountRef
        ' Each Case label is looked up in the string table when it is matched. VB tests the labels
        ' in order and stops at the first one equal to request.command, so the earlier label wins
        ' if two ever resolve to the same text.
        Select Case request.command
            Case StringTable.GetString(-54344867)
                EnsureDataLoaded(threadId)
                Try
                    ' A ReportGenerationException from this record read becomes a failed response
                    ' carrying the exception message. Any other exception type leaves
                    ' ProcessCustomerRequest uncaught.
                    response.accountInformation = Globals.Database.GetRecord(Of CustomerFunctions.Customer)(StringTable.GetString(-54300867), accountRef)
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54345389) + accountRef + StringTable.GetString(-54301379), 29002, 29, threadId)
                Catch ex As ReportGenerationException
                    response.operationSucceeded = False
                    response.errorMessage = ex.Message
                End Try
            Case StringTable.GetString(-54344775)
                EnsureDataLoaded(threadId)

                ' The unspecified operator is normalised on the request object itself, before the
                ' local copies below are taken, so the caller's message is changed too.
                If request.comparisonOperator = CustomerFunctions.WhereClauseComparisonOperator.UNSPECIFIED Then request.comparisonOperator = CustomerFunctions.WhereClauseComparisonOperator.EQUALS

                Dim transactionType = request.transactionType
                Dim comparisonOperator = request.comparisonOperator
                Dim onlyUnpaid = request.onlyUnpaid

                ' For an IN comparison the transaction type is converted to a list so the where
                ' clause gets a collection. If the conversion throws, only a warning naming the
                ' value's runtime type is logged, and the original value goes into the clause
                ' unchanged.
                If comparisonOperator = CustomerFunctions.WhereClauseComparisonOperator.IN Then
                    Try
                        transactionType = transactionType.ToList(Of List(Of Object))()
                    Catch ex As Exception
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54345313) + transactionType.GetType().Name, 0, 0, 0)
                    End Try
                End If

                Try
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54345269) + accountRef + StringTable.GetString(-54301379), 29032, 29, threadId)
                    ' The customer record is read again here, independently of the other lookup
                    ' branch, so this response carries both the account details and its activity.
                    response.accountInformation = Globals.Database.GetRecord(Of CustomerFunctions.Customer)(StringTable.GetString(-54300867), accountRef)
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54345389) + accountRef + StringTable.GetString(-54301379), 29003, 29, threadId)

                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54345702) + accountRef + StringTable.GetString(-54301379), 29033, 29, threadId)

                    ' Three clauses always apply. The account reference must equal accountRef, the
                    ' transaction type is compared with the chosen operator, and a third field
                    ' must equal zero.
                    Dim clauses As List(Of WhereClause) = New List(Of WhereClause) From {
                        New WhereClause(StringTable.GetString(-54304274), accountRef, CustomerFunctions.WhereClauseComparisonOperator.EQUALS),
                        New WhereClause(StringTable.GetString(-54381059), transactionType, comparisonOperator),
                        New WhereClause(StringTable.GetString(-54381066), 0, CustomerFunctions.WhereClauseComparisonOperator.EQUALS)
                        }

                    If onlyUnpaid Then
                        ' The unpaid filter keeps rows whose field is strictly greater than 0.005.
                        ' A value of 0.004 is therefore excluded, while 0.01 is kept.
                        clauses.Add(New WhereClause(StringTable.GetString(-54381093), 0.005, CustomerFunctions.WhereClauseComparisonOperator.GREATER_THAN))
                    End If

                    ' Both the record read and this query share one ReportGenerationException
                    ' handler. If the query fails, accountInformation may already be filled while
                    ' the response reports failure.
                    response.accountActivity = Globals.Database.QueryRecords(Of HeaderData)(StringTable.GetString(-54384908), clauses,
                                                                                                StringTable.GetString(-54381117), StringTable.GetString(-54311067), Nothing)
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54345624) + accountRef + StringTable.GetString(-54301379), 29034, 29, threadId)
                Catch ex As ReportGenerationException
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54345662) + accountRef + StringTable.GetString(-54345569) + ex.ToString() + StringTable.GetString(-54318096), 29035, 29, threadId)
                    response.operationSucceeded = False
                    response.errorMessage = ex.Message
                End Try

            Case StringTable.GetString(-54344800)
                EnsureDataLoaded(threadId)
                ' The request's partial-match and punctuation flags are passed straight to the
                ' company-name search. This branch has no Try, so a lookup exception leaves
                ' ProcessCustomerRequest.
                response.companies = CustomerFunctions.Customer.findByCompanyName(request.companyName, request.partialMatchesAllowed, request.punctuationAllowed)
            Case StringTable.GetString(-54344821)
                EnsureDataLoaded(threadId)
                ' Returns the whole customer list from the data just ensured. Like the search
                ' branch, it catches nothing.
                response.companies = CustomerFunctions.Customer.getCustomers(ZenneRo.Constants.ConnectionMode.Standard, False, True, ZenneRo.Constants.LoadingMode.Normal, Nothing)
            Case StringTable.GetString(-54344708)
                EnsureDataLoaded(threadId)
                ' newCustomer is the request's own object. The account reference rewritten below
                ' is therefore changed on the caller's object as well as being returned in
                ' accountInformation.
                Dim newCustomer As CustomerFunctions.Customer = request.customer
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54345591) + newCustomer.ACCOUNT_REF + StringTable.GetString(-54301379), 29007, 29, threadId)
                Try
                    ' While the current reference already appears in the customer code list, a new
                    ' one is generated from the customer name. A supplied reference that is not
                    ' yet in the list is kept unchanged.
                    Do While CustomerFunctions.Customer.customerCodeListContainsAccountRef(newCustomer.ACCOUNT_REF)
                        newCustomer.ACCOUNT_REF = CustomerFunctions.Customer.generateUniqueAccountRefFromName(newCustomer.NAME)
                    Loop
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54345525) + newCustomer.ACCOUNT_REF + StringTable.GetString(-54337750), 29008, 29, threadId)
                    newCustomer.fullyLoaded = True
                    ' ExecuteGuarded runs createSalesRecord with the module kind, a label, two
                    ' messages built around the account reference, the thread id and the thread
                    ' context. The returned ServiceState supplies both the success flag and the
                    ' status text, so errorMessage is filled even when the create succeeded.
                    Dim createState As ServiceState = RetryingRunner.ExecuteGuarded(AddressOf newCustomer.createSalesRecord, ModuleNameHelper.ModuleKind.CUSTOMER_PROCESSING, StringTable.GetString(-54337763),
                                                                                   StringTable.GetString(-54337788) + newCustomer.ACCOUNT_REF + StringTable.GetString(-54320286),
                                                                                   StringTable.GetString(-54337788) + newCustomer.ACCOUNT_REF + StringTable.GetString(-54320198),
                                                                                   threadId, StartupCoordinator.GetThreadContext(), True)
                    response.operationSucceeded = createState.GetEnabled()
                    response.errorMessage = createState.GetStatusText()
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54337711) + newCustomer.ACCOUNT_REF + StringTable.GetString(-54301379), 29009, 29, threadId)
                    ' ensureCustomerIsInList is called whatever createState reported, and the
                    ' customer object is returned in the response in both cases.
                    newCustomer.ensureCustomerIsInList()
                    response.accountInformation = newCustomer
                Catch ex As System.Exception
                    response.operationSucceeded = False
                    response.errorMessage = ex.Message
                End Try

            Case StringTable.GetString(-54344733)
                EnsureDataLoaded(threadId)
                Dim existingCustomer As CustomerFunctions.Customer = request.customer
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54337629) + existingCustomer.ACCOUNT_REF + StringTable.GetString(-54301379), 29022, 29, threadId)
                ' An update is refused when the reference is not in the customer code list. Exit
                ' Select skips the guarded update and returns the failure message at once.
                If Not CustomerFunctions.Customer.customerCodeListContainsAccountRef(existingCustomer.ACCOUNT_REF) Then
                    response.operationSucceeded = False
                    response.errorMessage = StringTable.GetString(-54337553) + existingCustomer.ACCOUNT_REF + StringTable.GetString(-54300677)
                    Exit Select
                End If
                Try
                    Dim customer As CustomerFunctions.Customer = existingCustomer
                    ' The lambda adapts updateSalesRecord(False) to the work item that
                    ' ExecuteGuarded takes, whereas createSalesRecord is passed directly by
                    ' AddressOf.
                    Dim updateState As ServiceState = RetryingRunner.ExecuteGuarded(Sub() customer.updateSalesRecord(False), ModuleNameHelper.ModuleKind.CUSTOMER_PROCESSING, StringTable.GetString(-54337590),
                                                                                   StringTable.GetString(-54337788) + existingCustomer.ACCOUNT_REF + StringTable.GetString(-54313286),
                                                                                   StringTable.GetString(-54337788) + existingCustomer.ACCOUNT_REF + StringTable.GetString(-54337995),
                                                                                   threadId, StartupCoordinator.GetThreadContext(), True)
                    response.operationSucceeded = updateState.GetEnabled()
                    response.errorMessage = updateState.GetStatusText()
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54337942) + existingCustomer.ACCOUNT_REF + StringTable.GetString(-54301379), 29023, 29, threadId)
                Catch ex As Exception
                    ' Any exception, including one from ExecuteGuarded itself, is logged with its
                    ' full text, and the response carries only its message.
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54337860) + ex.ToString, 0, 0, 0)
                    response.operationSucceeded = False
                    response.errorMessage = ex.Message
                End Try

            ' Unlike the customer branches, the invoice and sales order branches do not call
            ' EnsureDataLoaded first.
            Case StringTable.GetString(-54344746)
                Dim invoice As SalesInvoiceFunctions.Invoice = request.invoice
                ' theInvoiceType is copied from INVOICE_TYPE_CODE before either creation path
                ' runs, so both work items see the same value.
                invoice.theInvoiceType = invoice.INVOICE_TYPE_CODE
                Dim workItem As RetryingRunner.WorkItem = Nothing

                ' When the request version is 1, or the second flag tested here is False, the line
                ' items are normalised and the If branch's creation method is used. Otherwise
                ' createInvoice runs with the lines exactly as sent.
                If request.version = 1 OrElse Not request.isAdvantageRequest Then
                    For Each lineItem As LineItemFunctions.LineItem In invoice.lineItems
                        ' In the numeric line fields, -1 means not supplied: the field becomes 0
                        ' and its override flag is left as it was. Any other value, including 0,
                        ' sets the flag. For example, DISCOUNT_AMOUNT -1 becomes 0 without the
                        ' flag, while DISCOUNT_AMOUNT 0 stays 0 and sets discountIsOverridden.
                        If lineItem.DEPT_NUMBER = -1 Then
                            lineItem.DEPT_NUMBER = 0
                        Else
                            lineItem.departmentCodeIsOverridden = True
                        End If
                        If lineItem.DISCOUNT_AMOUNT = -1 Then
                            lineItem.DISCOUNT_AMOUNT = 0
                        Else
                            lineItem.discountIsOverridden = True
                        End If
                        ' The nominal code uses Nothing rather than -1 as its not-supplied marker.
                        If lineItem.NOMINAL_CODE Is Nothing Then
                            lineItem.NOMINAL_CODE = 0
                        Else
                            lineItem.nominalCodeIsOverridden = True
                        End If
                        If lineItem.TAX_AMOUNT = -1 Then
                            lineItem.TAX_AMOUNT = 0
                        Else
                            lineItem.taxAmountIsOverridden = True
                        End If
                        If lineItem.TAX_CODE = -1 Then
                            lineItem.TAX_CODE = 0
                        Else
                            lineItem.taxCodeIsOverridden = True
                        End If
                        If lineItem.UNIT_PRICE = -1 Then
                            lineItem.UNIT_PRICE = 0
                        Else
                            lineItem.unitPriceIsOverridden = True
                        End If
                        ' Every line of an invoice with type code 2 gets the same fixed stock code
                        ' from the string table, replacing whatever stock code was sent.
                        If invoice.INVOICE_TYPE_CODE = 2 Then
                            lineItem.STOCK_CODE = StringTable.GetString(-54337892)
                        End If
                        ' Text fields keep their value either way; only the override flag depends
                        ' on them. Because VB compares Nothing as equal to an empty string, a
                        ' Nothing description also counts as not supplied.
                        If lineItem.DESCRIPTION <> String.Empty Then
                            lineItem.descriptionIsOverridden = True
                        End If
                        If lineItem.UNIT_OF_SALE <> String.Empty Then
                            lineItem.unitOfSaleOverridden = True
                        End If
                    Next
                    ' The work item is bound to this invoice instance here and only runs later,
                    ' inside the guarded runner.
                    workItem = AddressOf invoice.createNavigatorInvoice
                Else
                    workItem = AddressOf invoice.createInvoice
                End If

                Try
                    ' This follows the same guarded pattern as the customer branches, and the
                    ' status text is returned even after a successful create.
                    Dim invoiceState As ServiceState = RetryingRunner.ExecuteGuarded(workItem, ModuleNameHelper.ModuleKind.CUSTOMER_PROCESSING, StringTable.GetString(-54265143),
                                                                                    StringTable.GetString(-54270025) + invoice.ACCOUNT_REF + StringTable.GetString(-54337897),
                                                                                    StringTable.GetString(-54270025) + invoice.ACCOUNT_REF + StringTable.GetString(-54337814),
                                                                                    threadId, StartupCoordinator.GetThreadContext(), True)
                    response.operationSucceeded = invoiceState.GetEnabled()
                    response.errorMessage = invoiceState.GetStatusText()
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54270119) + invoice.ACCOUNT_REF + StringTable.GetString(-54301379), 29031, 29, threadId)
                Catch ex As System.Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54338269) + ex.ToString, 0, 0, 0)
                    response.operationSucceeded = False
                    response.errorMessage = ex.Message
                End Try

            Case StringTable.GetString(-54345158)
                ' Sales orders always go through createInvoice, with no line normalisation and no
                ' EnsureDataLoaded call.
                Dim salesOrder As SalesOrderFunctions.SalesOrder = request.salesOrder
                salesOrder.theInvoiceType = salesOrder.INVOICE_TYPE_CODE

                Try
                    Dim cashState As ServiceState = RetryingRunner.ExecuteGuarded(AddressOf salesOrder.createInvoice, ModuleNameHelper.ModuleKind.CUSTOMER_PROCESSING, StringTable.GetString(-54338304),
                                                                                 StringTable.GetString(-54338197) + salesOrder.ACCOUNT_REF + StringTable.GetString(-54337897),
                                                                                 StringTable.GetString(-54338197) + salesOrder.ACCOUNT_REF + StringTable.GetString(-54337814),
                                                                                 threadId, StartupCoordinator.GetThreadContext(), True)
                    response.operationSucceeded = cashState.GetEnabled()
                    response.errorMessage = cashState.GetStatusText()
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54338235) + salesOrder.ACCOUNT_REF + StringTable.GetString(-54301379), 29039, 29, threadId)
                Catch ex As System.Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54338269) + ex.ToString, 0, 0, 0)
                    response.operationSucceeded = False
                    response.errorMessage = ex.Message
                End Try

            ' The nominal, tax code, currency and project branches each read a list only after
            ' EnsureDataLoaded has populated it. None of them catches exceptions.
            Case StringTable.GetString(-54345181)
                EnsureDataLoaded(threadId)
                response.nominals = NominalFunctions.NominalCode.getNominalCodes(ZenneRo.Constants.ConnectionMode.Standard, False, False, Nothing)

            Case StringTable.GetString(-54345195)
                EnsureDataLoaded(threadId)
                response.taxCodes = TaxFunctions.TaxCode.getTaxCodes(ZenneRo.Constants.ConnectionMode.Standard, False)

            Case StringTable.GetString(-54345209)
                EnsureDataLoaded(threadId)
                response.currencies = CurrencyFunctions.Currency.getCurrencies(ZenneRo.Constants.ConnectionMode.Standard, False)

            Case StringTable.GetString(-54345109)
                EnsureDataLoaded(threadId)
                response.projects = ProjectFunctions.Project.getProjects(ZenneRo.Constants.ConnectionMode.Standard, False, True, False, Nothing, Nothing)

            Case StringTable.GetString(-54345123)
                ' GetEmailTemplate returns Nothing when no row matches, and that Nothing is placed
                ' in the response as it is.
                response.theEmailTemplate = GetEmailTemplate(request.templateType, threadId)

            Case StringTable.GetString(-54377222)
                ' Success here is only the row-count check in SaveEmailTemplate. errorMessage is
                ' never set on failure.
                response.operationSucceeded = SaveEmailTemplate(request.theEmailTemplate, threadId)

            Case StringTable.GetString(-54345150)
                ' The PDF bytes are rendered on demand and returned directly, without writing a
                ' cache file.
                response.pdfContent = GetInvoicePdfBytes(request.invoice, request.user, threadId)

            Case StringTable.GetString(-54345042)
                ' EmailInvoice catches its own exceptions, so this branch only copies the outcome.
                ' EmailInvoice sets _message only on success.
                Dim outcome As ServerMessaging.Outcome = EmailInvoice(request.invoice, request.user, CreditControllerFunctions.EmailTarget.CUSTOMER, threadId)
                response.operationSucceeded = outcome._succeeded
                response.errorMessage = outcome._message

            Case StringTable.GetString(-54345085)
                ' Same as the customer email, but the INTERNAL target sends to the requesting user
                ' instead of the customer's addresses.
                Dim outcome As ServerMessaging.Outcome = EmailInvoice(request.invoice, request.user, CreditControllerFunctions.EmailTarget.INTERNAL, threadId)
                response.operationSucceeded = outcome._succeeded
                response.errorMessage = outcome._message

            Case StringTable.GetString(-54344992)
                ' The sales-order PDF and email branches mirror the invoice ones, using the sales
                ' order from the request.
                response.pdfContent = GetSalesOrderPdfBytes(request.salesOrder, request.user, threadId)

            Case StringTable.GetString(-54345015)
                Dim outcome As ServerMessaging.Outcome = EmailSalesOrder(request.salesOrder, request.user, CreditControllerFunctions.EmailTarget.CUSTOMER, threadId)
                response.operationSucceeded = outcome._succeeded
                response.errorMessage = outcome._message

            Case StringTable.GetString(-54345417)
                Dim outcome As ServerMessaging.Outcome = EmailSalesOrder(request.salesOrder, request.user, CreditControllerFunctions.EmailTarget.INTERNAL, threadId)
                response.operationSucceeded = outcome._succeeded
                response.errorMessage = outcome._message

            Case StringTable.GetString(-54345455)
                Try
                    ' Consultant reads and writes go through the gateway, and any exception
                    ' becomes a failed response with its message.
                    response.salesConsultants = Globals.Gateway.GetSalesConsultants(threadId)
                Catch ex As System.Exception
                    response.operationSucceeded = False
                    response.errorMessage = ex.Message
                End Try

            Case StringTable.GetString(-54345360)
                Try
                    Globals.Gateway.SaveSalesConsultants(request.salesConsultants, threadId)
                Catch ex As Exception
                    response.operationSucceeded = False
                    response.errorMessage = ex.Message
                End Try

        End Select

        Return response
    End Function

    ''' <summary>
    ''' Checks seven in-memory lists in a fixed order: customers, nominal codes, tax codes, setup
    ''' data, currencies, company addresses and projects. A list that is not loaded is fetched from
    ''' the typed data cache and set. If it is still not loaded afterwards, its cache key is passed
    ''' to HandleFileChanged and a service exception is thrown, so the first failing list stops the
    ''' remaining checks. Lists that are already loaded are not fetched again.
    ''' </summary>
    Private Sub EnsureDataLoaded(threadId As Integer)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54338153), 29004, 29, threadId)
        Try
            If Not CustomerFunctions.Customer.isCustomerListLoaded() Then
                'force load
                CustomerFunctions.Customer.setCustomers(SageDataCache(Of List(Of CustomerFunctions.Customer)).Fetch(StringTable.GetString(-54300867)), True, True)
                If Not CustomerFunctions.Customer.isCustomerListLoaded() Then
                    ' After this handling of the key, the exception aborts the call. Because the
                    ' list is still unloaded, the next call to EnsureDataLoaded repeats this
                    ' fetch.
                    DataCacheRefresher.HandleFileChanged(StringTable.GetString(-54300867))
                    Throw New SageServiceException(StringTable.GetString(-54338070))
                End If
            End If

            If Not NominalFunctions.NominalCode.isNominalListLoaded() Then
                NominalFunctions.NominalCode.setNominalCodes(SageDataCache(Of List(Of NominalFunctions.NominalCode)).Fetch(StringTable.GetString(-54300910)))
                If Not NominalFunctions.NominalCode.isNominalListLoaded() Then
                    DataCacheRefresher.HandleFileChanged(StringTable.GetString(-54300910))
                    Throw New SageServiceException(StringTable.GetString(-54338107))
                End If
            End If

            If Not TaxFunctions.TaxCode.isTaxCodeListLoaded() Then
                TaxFunctions.TaxCode.setTaxCodes(SageDataCache(Of List(Of TaxFunctions.TaxCode)).Fetch(StringTable.GetString(-54338538)))
                If Not TaxFunctions.TaxCode.isTaxCodeListLoaded() Then
                    DataCacheRefresher.HandleFileChanged(StringTable.GetString(-54338538))
                    Throw New SageServiceException(StringTable.GetString(-54338440))
                End If
            End If


            If Not SetupDataFunctions.SetupData.isSetupDataLoaded() Then
                Try
                    ' First() on an empty cached list throws InvalidOperationException, which is
                    ' swallowed here. The loaded check below then turns that empty case into the
                    ' same service exception the other lists raise.
                    SetupDataFunctions.SetupData.setSetupData(SageDataCache(Of List(Of SetupDataFunctions.SetupData)).Fetch(StringTable.GetString(-54338476)).First())
                Catch ex As InvalidOperationException
                    'ignore exception as this may happen (or we may be lucky and have a valid record next time) 
                End Try

                If Not SetupDataFunctions.SetupData.isSetupDataLoaded() Then
                    DataCacheRefresher.HandleFileChanged(StringTable.GetString(-54338476))
                    Throw New SageServiceException(StringTable.GetString(-54338492))
                End If
            End If

            If Not CurrencyFunctions.Currency.isCurrencyDataLoaded() Then
                CurrencyFunctions.Currency.setCurrencies(SageDataCache(Of List(Of CurrencyFunctions.Currency)).Fetch(StringTable.GetString(-54300850)))
                If Not CurrencyFunctions.Currency.isCurrencyDataLoaded() Then
                    DataCacheRefresher.HandleFileChanged(StringTable.GetString(-54300850))
                    Throw New SageServiceException(StringTable.GetString(-54338401))
                End If
            End If


            If Not AddressFunctions.SageAddress.isAddressListLoaded(AddressFunctions.SageAddressTypes.COMPANY) Then
                ' Only the COMPANY address type is checked and loaded here.
                AddressFunctions.SageAddress.setAddresses(AddressFunctions.SageAddressTypes.COMPANY, SageDataCache(Of List(Of AddressFunctions.SageAddress)).Fetch(StringTable.GetString(-54338325)), True)
                If Not AddressFunctions.SageAddress.isAddressListLoaded(AddressFunctions.SageAddressTypes.COMPANY) Then
                    DataCacheRefresher.HandleFileChanged(StringTable.GetString(-54338325))
                    Throw New SageServiceException(StringTable.GetString(-54338345))
                End If
            End If

            If Not ProjectFunctions.Project.isProjectListLoaded() Then
                ProjectFunctions.Project.setProjects(SageDataCache(Of List(Of ProjectFunctions.Project)).Fetch(StringTable.GetString(-54300763)))
                If Not ProjectFunctions.Project.isProjectListLoaded() Then
                    DataCacheRefresher.HandleFileChanged(StringTable.GetString(-54300763))
                    Throw New SageServiceException(StringTable.GetString(-54338792))
                End If
            End If
            ' Reached only when all seven lists are loaded. It logs the completion time, formatted
            ' with a pattern from the string table.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54389214) + Now.ToString(StringTable.GetString(-54302570)), 29005, 29, threadId)
        Catch ex As AdvantageCommonCode.FatalException
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54338699), 29006, 29, threadId)
            Throw
        Catch ex As AdvantageCommonCode.RecoverableException
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Runs one parameterised query keyed by template type and maps only the first row. Any further
    ''' rows are ignored, and an empty result returns Nothing.
    ''' </summary>
    Private Function GetEmailTemplate(templateType As CustomerFunctions.SalesAssistantTemplateTypes, threadId As Integer) As CustomerFunctions.SalesAssistantEmailTemplate
        Dim template As CustomerFunctions.SalesAssistantEmailTemplate = Nothing
        Dim templateRow As DataRow
        Dim templateTable As DataTable
        Dim query As String = StringTable.GetString(-54338668)
        Dim parameters As List(Of Object) = New List(Of Object) From {templateType}

        templateTable = Globals.UserSession.ExecuteQuery(query, parameters, threadId)
        If templateTable.Rows.Count > 0 Then
            templateRow = templateTable.Rows(0)
            template = New CustomerFunctions.SalesAssistantEmailTemplate
            template.id = templateRow(StringTable.GetString(-54309517))
            template.templateType = templateRow(StringTable.GetString(-54339038))
            template.name = templateRow(StringTable.GetString(-54309543))
            template.subject = templateRow(StringTable.GetString(-54373547))
            ' The header is not read from the row but rebuilt by Email.BuildMessageBody on every
            ' fetch, even though SaveEmailTemplate writes template.header back.
            template.header = Email.BuildMessageBody(True, False, Nothing)
            template.html = templateRow(StringTable.GetString(-54373442))
            template.footer = templateRow(StringTable.GetString(-54373461))
        End If
        Return template

    End Function

    Private Function SaveEmailTemplate(template As CustomerFunctions.SalesAssistantEmailTemplate, threadId As Integer) As Boolean

        Dim updateWasOK As Boolean = True 'we will try optimistically.

        Dim query As String = StringTable.GetString(-54339049)
        ' The seven values are bound in list order to the query text from the string table, with
        ' the id last, so that order must match the query's parameters.
        Dim parameters As List(Of Object) = New List(Of Object) From {template.templateType, template.name, template.subject, template.header, template.html, template.footer, template.id}

        ' Exactly one affected row counts as success. Zero rows, or more than one, returns False
        ' and logs a warning.
        If Globals.UserSession.ExecuteBatch(query, parameters, 0, False).GetCount() = 1 Then ' 1 row updated or inserted - either way it worked
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, If(StringTable.GetString(-54338912) + CStr(template.id), String.Empty), 317, 27, threadId)
        Else 'something went wrong!
            updateWasOK = False
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54338833) + CStr(template.id) + StringTable.GetString(-54301379), 318, 27, threadId)
        End If

        Return updateWasOK
    End Function


    ''' <summary>
    ''' Builds an HTML fragment from fixed string-table pieces chosen by template type, always
    ''' starting and ending with fixed pieces. The two PDF types share one list, and INVOICE_PDF
    ''' adds one extra piece. The two covering-email types differ only in their fourth piece, as do
    ''' the two internal-email types. A type matching no case returns only the opening and closing
    ''' pieces.
    ''' </summary>
    Friend Function BuildTemplateTokenList(templateType As CustomerFunctions.SalesAssistantTemplateTypes) As String

        Dim newHtmlMarkup = New System.Text.StringBuilder(StringTable.GetString(-54374888))
        Select Case templateType

            Case CustomerFunctions.SalesAssistantTemplateTypes.SALES_ORDER_PDF, CustomerFunctions.SalesAssistantTemplateTypes.INVOICE_PDF
                newHtmlMarkup.Append(StringTable.GetString(-54339291))
                newHtmlMarkup.Append(StringTable.GetString(-54339479))
                newHtmlMarkup.Append(StringTable.GetString(-54339498))
                newHtmlMarkup.Append(StringTable.GetString(-54339401))
                newHtmlMarkup.Append(StringTable.GetString(-54339436))
                newHtmlMarkup.Append(StringTable.GetString(-54339339))
                newHtmlMarkup.Append(StringTable.GetString(-54339374))
                newHtmlMarkup.Append(StringTable.GetString(-54339822))
                newHtmlMarkup.Append(StringTable.GetString(-54339839))
                newHtmlMarkup.Append(StringTable.GetString(-54339729))
                newHtmlMarkup.Append(StringTable.GetString(-54339756))
                newHtmlMarkup.Append(StringTable.GetString(-54339651))
                newHtmlMarkup.Append(StringTable.GetString(-54339678))
                newHtmlMarkup.Append(StringTable.GetString(-54339701))
                newHtmlMarkup.Append(StringTable.GetString(-54339599))
                If templateType = CustomerFunctions.SalesAssistantTemplateTypes.INVOICE_PDF Then
                    newHtmlMarkup.Append(StringTable.GetString(-54340039))
                End If
                newHtmlMarkup.Append(StringTable.GetString(-54339980))
                newHtmlMarkup.Append(StringTable.GetString(-54340024))
                newHtmlMarkup.Append(StringTable.GetString(-54339915))
                newHtmlMarkup.Append(StringTable.GetString(-54339938))
                newHtmlMarkup.Append(StringTable.GetString(-54339845))
                newHtmlMarkup.Append(StringTable.GetString(-54339868))
                newHtmlMarkup.Append(StringTable.GetString(-54339903))
                newHtmlMarkup.Append(StringTable.GetString(-54340310))
                newHtmlMarkup.Append(StringTable.GetString(-54340314))
                newHtmlMarkup.Append(StringTable.GetString(-54340252))
                newHtmlMarkup.Append(StringTable.GetString(-54375326))
                newHtmlMarkup.Append(StringTable.GetString(-54340277))
            Case CustomerFunctions.SalesAssistantTemplateTypes.COVERING_EMAIL_SALES_ORDER
                newHtmlMarkup.Append(StringTable.GetString(-54340310))
                newHtmlMarkup.Append(StringTable.GetString(-54340206))
                newHtmlMarkup.Append(StringTable.GetString(-54340310))
                newHtmlMarkup.Append(StringTable.GetString(-54340105))
                newHtmlMarkup.Append(StringTable.GetString(-54340310))
                newHtmlMarkup.Append(StringTable.GetString(-54376845))
            Case CustomerFunctions.SalesAssistantTemplateTypes.COVERING_EMAIL_INVOICE
                newHtmlMarkup.Append(StringTable.GetString(-54340310))
                newHtmlMarkup.Append(StringTable.GetString(-54340206))
                newHtmlMarkup.Append(StringTable.GetString(-54340310))
                newHtmlMarkup.Append(StringTable.GetString(-54340561))
                newHtmlMarkup.Append(StringTable.GetString(-54340310))
                newHtmlMarkup.Append(StringTable.GetString(-54376845))
            Case CustomerFunctions.SalesAssistantTemplateTypes.INTERNAL_EMAIL_SALES_ORDER
                newHtmlMarkup.Append(StringTable.GetString(-54340310))
                newHtmlMarkup.Append(StringTable.GetString(-54340507))
                newHtmlMarkup.Append(StringTable.GetString(-54340310))
                newHtmlMarkup.Append(StringTable.GetString(-54340422))
            Case CustomerFunctions.SalesAssistantTemplateTypes.INTERNAL_EMAIL_INVOICE
                newHtmlMarkup.Append(StringTable.GetString(-54340310))
                newHtmlMarkup.Append(StringTable.GetString(-54340507))
                newHtmlMarkup.Append(StringTable.GetString(-54340310))
                newHtmlMarkup.Append(StringTable.GetString(-54340404))
        End Select
        newHtmlMarkup.Append(StringTable.GetString(-54375326))
        Return newHtmlMarkup.ToString()
    End Function

    ''' <summary>
    ''' Renders the invoice PDF and writes it through a CacheFileManager. The file name is a
    ''' string-table prefix plus the invoice number, and the returned string is that file's path.
    ''' Prepare runs after the location is set and before the path is read.
    ''' </summary>
    Friend Function EncodeInvoicePdf(invoice As SalesInvoiceFunctions.Invoice, user As AdvantageCommonCode.Licencing.User, threadId As Integer) As String
        Dim pdfFileBytes As Byte() = GetInvoicePdfBytes(invoice, user, threadId)
        Dim invoicePdfFileHandler = New CacheFileManager(pdfFileBytes)
        invoicePdfFileHandler.SetFileLocation(StringTable.GetString(-54340772) + invoice.INVOICE_NUMBER, Nothing)
        invoicePdfFileHandler.Prepare()
        Return invoicePdfFileHandler.GetFilePath()
    End Function

    ''' <summary>
    ''' The secondary value is the part of the rendered template after the split marker in
    ''' ReplaceDocumentTokens. Only when such a part exists is it wrapped with a message-body
    ''' opening, fixed pieces, the signature and an HTML template, and passed to the converter as
    ''' its second argument. Otherwise Nothing is passed.
    ''' </summary>
    Private Function GetInvoicePdfBytes(invoice As SalesInvoiceFunctions.Invoice, user As AdvantageCommonCode.Licencing.User, threadId As Integer) As Byte()

        Dim documentToPrint As ValueHolder = BuildInvoiceDocument(invoice, user, threadId)

        Dim encompassingHeader As String = Nothing
        If documentToPrint.GetSecondaryValue() IsNot Nothing Then
            Dim headerBuilder As System.Text.StringBuilder = New System.Text.StringBuilder

            headerBuilder.Append(Email.BuildMessageBody(True, True, StringTable.GetString(-54340791)))
            headerBuilder.Append(StringTable.GetString(-54340685))
            headerBuilder.Append(documentToPrint.GetSecondaryValue())
            headerBuilder.Append(StringTable.GetString(-54339822))
            headerBuilder.Append(Email.BuildSignature())
            headerBuilder.Append(ServerPdfHandler.BuildHtmlTemplate(Nothing))

            encompassingHeader = headerBuilder.ToString()
        End If

        Dim settings As PdfSettings = New PdfSettings
        ' Default PdfSettings are used. The third argument is a fixed string-table value that
        ' differs from the one used for sales-order PDFs.
        Return ServerPdfHandler.ConvertHtmlToPdf(documentToPrint.GetPrimaryValue(), encompassingHeader, StringTable.GetString(-54368148), settings, threadId)

    End Function

    ''' <summary>
    ''' Builds the email body from the covering or internal invoice template, then renders and
    ''' caches the invoice PDF. It reads the sender, subject and consultant settings for the current
    ''' company, chooses recipients by target and queues the email through SendDocumentEmail. Any
    ''' exception along the way is logged and gives a failed outcome with no message.
    ''' </summary>
    Private Function EmailInvoice(invoice As SalesInvoiceFunctions.Invoice, user As AdvantageCommonCode.Licencing.User, target As CreditControllerFunctions.EmailTarget, threadId As Integer) As ServerMessaging.Outcome
        Dim toString As String
        Dim salesAssistantEmailTemplate As CustomerFunctions.SalesAssistantEmailTemplate
        Dim toRecipients As HashSet(Of String)
        Dim outcome As New ServerMessaging.Outcome()
        outcome._succeeded = True
        Try
            Dim bodyHtmlBuilder As New System.Text.StringBuilder()
            salesAssistantEmailTemplate = Nothing

            ' A target other than CUSTOMER or INTERNAL leaves the template Nothing. Reading its
            ' header then throws, and the catch below reports failure.
            Select Case target
                Case CreditControllerFunctions.EmailTarget.CUSTOMER
                    salesAssistantEmailTemplate = GetEmailTemplate(CustomerFunctions.SalesAssistantTemplateTypes.COVERING_EMAIL_INVOICE, threadId)
                Case CreditControllerFunctions.EmailTarget.INTERNAL
                    salesAssistantEmailTemplate = GetEmailTemplate(CustomerFunctions.SalesAssistantTemplateTypes.INTERNAL_EMAIL_INVOICE, threadId)
            End Select

            bodyHtmlBuilder.Append(salesAssistantEmailTemplate.header)

            Dim docNoForEmailText As String = StringTable.GetString(-54340708) + invoice.INVOICE_NUMBER
            ' Only the primary value is used for the email body, so any part after the split
            ' marker is dropped here.
            Dim coveringEmailDocument As ValueHolder = ReplaceDocumentTokens(salesAssistantEmailTemplate.html, invoice, user, docNoForEmailText, Today)
            bodyHtmlBuilder.Append(coveringEmailDocument.GetPrimaryValue())

            bodyHtmlBuilder.Append(salesAssistantEmailTemplate.footer)

            ' The PDF is built from the INVOICE_PDF template, separately from the email body
            ' above, so each send replaces the invoice's tokens twice.
            Dim pdfFilePath As String = EncodeInvoicePdf(invoice, user, threadId)

            Dim customer As CustomerFunctions.Customer = Globals.Database.GetRecord(Of CustomerFunctions.Customer)(StringTable.GetString(-54300867), invoice.ACCOUNT_REF)

            ' The display name for the first address is the document's contact name, falling back
            ' to the customer's primary email address when it is empty or Nothing.
            Dim customerRecipientString As String = invoice.CONTACT_NAME
            If customerRecipientString = String.Empty Then
                customerRecipientString = customer.E_MAIL
            End If

            ' Each setting key is a string-table prefix plus a suffix built from the current
            ' company id, so every company has its own sender, reply-to, subject, title and
            ' consultant settings.
            Dim fromAddress As String = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54340724) + CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
            Dim replyToAddress As String = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54340617) + CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
            Dim emailSubject As String = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54340650) + CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
            Dim emailTitle As String = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54341070) + CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
            Dim consultantName As String = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54065725) + CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
            Dim consultantEmail As String = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54341110) + CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
            ' The HashSet drops an exact duplicate entry, such as E_MAIL2 and E_MAIL3 holding the
            ' same address, while toString still lists that address twice.
            toRecipients = New HashSet(Of String)
            Dim bccRecipients As List(Of String) = New List(Of String)

            Dim invoiceNo As String = StringTable.GetString(-54340708) + invoice.INVOICE_NUMBER
            toString = Nothing
            ' targetCustomerEmailIds chooses which of the customer's three address fields receive
            ' the mail. Id 1 is the primary address with the display name; ids 2 and 3 use a fixed
            ' prefix. For example, ids {2,3} give toString as entry2, separator, entry3. With no
            ' id selected, toRecipients stays empty and toString stays Nothing.
            Select Case target
                Case CreditControllerFunctions.EmailTarget.CUSTOMER
                    If invoice.targetCustomerEmailIds.Contains(1) Then
                        toString = customerRecipientString + StringTable.GetString(-54299025) + customer.E_MAIL + StringTable.GetString(-54299034)
                        toRecipients.Add(toString)
                    End If
                    If invoice.targetCustomerEmailIds.Contains(2) Then
                        Dim emailString As String = StringTable.GetString(-54341001) + customer.E_MAIL2 + StringTable.GetString(-54299034)
                        toRecipients.Add(emailString)
                        ' The separator goes only between entries, never before the first one.
                        If toString IsNot Nothing Then
                            toString += StringTable.GetString(-54300459)
                        End If
                        toString += emailString
                    End If
                    If invoice.targetCustomerEmailIds.Contains(3) Then
                        Dim emailString As String = StringTable.GetString(-54341001) + customer.E_MAIL3 + StringTable.GetString(-54299034)
                        toRecipients.Add(emailString)
                        If toString IsNot Nothing Then
                            toString += StringTable.GetString(-54300459)
                        End If
                        toString += emailString
                    End If
                Case CreditControllerFunctions.EmailTarget.INTERNAL
                    ' INTERNAL sends only to the requesting user and ignores
                    ' targetCustomerEmailIds.
                    toString = user.name + StringTable.GetString(-54299025) + user.emailAddress + StringTable.GetString(-54299034)
                    toRecipients.Add(toString)
            End Select

            ' The consultant is blind-copied only when the email setting has a value. Nothing and
            ' an empty string both compare equal to String.Empty here, so either one skips the
            ' copy.
            If consultantEmail <> String.Empty Then
                Dim bccRecipient As String = consultantName + StringTable.GetString(-54299025) + consultantEmail + StringTable.GetString(-54299034)
                bccRecipients.Add(bccRecipient)
            End If

            outcome._succeeded = SendDocumentEmail(fromAddress, replyToAddress, toRecipients.ToList(), emailSubject, emailTitle, bccRecipients.ToList(), invoice, invoiceNo,
                              bodyHtmlBuilder.ToString, threadId, New List(Of String) From {pdfFilePath})
            ' The outcome reports success only when SendDocumentEmail queued the email. Queueing errors are
            ' caught and logged inside SendDocumentEmail.
            If outcome._succeeded Then outcome._message = StringTable.GetString(-54341009) + toString

        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54341042) + ex.ToString, 29038, 0, threadId)
            outcome._succeeded = False
        End Try
        Return outcome
    End Function

    ''' <summary>
    ''' Assembles the printable invoice HTML from the INVOICE_PDF template. The primary value is the
    ''' template header, the token-replaced body and the template footer. The body's post-marker
    ''' part is kept as the secondary value for GetInvoicePdfBytes to wrap.
    ''' </summary>
    Private Function BuildInvoiceDocument(invoice As SalesInvoiceFunctions.Invoice, user As AdvantageCommonCode.Licencing.User, threadId As Integer) As ValueHolder
        Dim docHtmlBuilder As New System.Text.StringBuilder()

        Dim salesAssistantEmailTemplate As CustomerFunctions.SalesAssistantEmailTemplate = GetEmailTemplate(CustomerFunctions.SalesAssistantTemplateTypes.INVOICE_PDF, threadId)
        docHtmlBuilder.Append(salesAssistantEmailTemplate.header)

        Dim docNoForEmailText As String = StringTable.GetString(-54340708) + invoice.INVOICE_NUMBER
        Dim coveringEmailDocument As ValueHolder = ReplaceDocumentTokens(salesAssistantEmailTemplate.html, invoice, user, docNoForEmailText, Today)
        docHtmlBuilder.Append(coveringEmailDocument.GetPrimaryValue())

        docHtmlBuilder.Append(salesAssistantEmailTemplate.footer)

        Dim pdfDocument As ValueHolder = New ValueHolder()
        pdfDocument.SetPrimaryValue(docHtmlBuilder.ToString)
        pdfDocument.SetSecondaryValue(coveringEmailDocument.GetSecondaryValue())

        Return pdfDocument
    End Function

    ''' <summary>
    ''' Mirrors GetInvoicePdfBytes, using the sales-order document builder and its own fixed third
    ''' argument for the converter.
    ''' </summary>
    Private Function GetSalesOrderPdfBytes(salesOrder As SalesOrderFunctions.SalesOrder, user As AdvantageCommonCode.Licencing.User, threadId As Integer) As Byte()

        Dim documentToPrint As ValueHolder = BuildSalesOrderDocument(salesOrder, user, threadId)

        Dim encompassingHeader As String = Nothing
        If documentToPrint.GetSecondaryValue() IsNot Nothing Then
            Dim headerBuilder As System.Text.StringBuilder = New System.Text.StringBuilder

            headerBuilder.Append(Email.BuildMessageBody(True, True, StringTable.GetString(-54340791)))
            headerBuilder.Append(StringTable.GetString(-54340685))
            headerBuilder.Append(documentToPrint.GetSecondaryValue())
            headerBuilder.Append(StringTable.GetString(-54339822))
            headerBuilder.Append(Email.BuildSignature())
            headerBuilder.Append(ServerPdfHandler.BuildHtmlTemplate(Nothing))

            encompassingHeader = headerBuilder.ToString()
        End If

        Dim settings As PdfSettings = New PdfSettings
        Return ServerPdfHandler.ConvertHtmlToPdf(documentToPrint.GetPrimaryValue(), encompassingHeader, StringTable.GetString(-54367763), settings, threadId)

    End Function

    ''' <summary>
    ''' Follows the same flow as EmailInvoice, using the sales-order templates, order-number
    ''' references and the sales-order setting keys. The PDF caching steps are written inline here
    ''' instead of going through a helper.
    ''' </summary>
    Private Function EmailSalesOrder(salesOrder As SalesOrderFunctions.SalesOrder, user As AdvantageCommonCode.Licencing.User, target As CreditControllerFunctions.EmailTarget, threadId As Integer) As ServerMessaging.Outcome
        Dim toString As String
        Dim salesAssistantEmailTemplate As CustomerFunctions.SalesAssistantEmailTemplate
        Dim toRecipients As HashSet(Of String)
        Dim outcome As New ServerMessaging.Outcome()
        outcome._succeeded = True
        Try
            Dim bodyHtmlBuilder As New System.Text.StringBuilder()
            salesAssistantEmailTemplate = Nothing

            Select Case target
                Case CreditControllerFunctions.EmailTarget.CUSTOMER
                    salesAssistantEmailTemplate = GetEmailTemplate(CustomerFunctions.SalesAssistantTemplateTypes.COVERING_EMAIL_SALES_ORDER, threadId)
                Case CreditControllerFunctions.EmailTarget.INTERNAL
                    salesAssistantEmailTemplate = GetEmailTemplate(CustomerFunctions.SalesAssistantTemplateTypes.INTERNAL_EMAIL_SALES_ORDER, threadId)
            End Select

            bodyHtmlBuilder.Append(salesAssistantEmailTemplate.header)

            ' ORDER_NUMBER is converted with CStr, so the text follows VB's default conversion of
            ' that value.
            Dim docNoForEmailText As String = StringTable.GetString(-54340982) + CStr(salesOrder.ORDER_NUMBER)
            Dim coveringEmailDocument As ValueHolder = ReplaceDocumentTokens(salesAssistantEmailTemplate.html, salesOrder, user, docNoForEmailText, Today)
            bodyHtmlBuilder.Append(coveringEmailDocument.GetPrimaryValue())

            bodyHtmlBuilder.Append(salesAssistantEmailTemplate.footer)

            Dim pdfFileBytes As Byte() = GetSalesOrderPdfBytes(salesOrder, user, threadId)
            Dim salesOrderPdfFileHandler = New CacheFileManager(pdfFileBytes)
            ' The cache file is named from a string-table prefix plus the order number. Its path
            ' becomes the only attachment.
            salesOrderPdfFileHandler.SetFileLocation(StringTable.GetString(-54340866) + CStr(salesOrder.ORDER_NUMBER), Nothing)
            salesOrderPdfFileHandler.Prepare()
            Dim pdfFilePath As String = salesOrderPdfFileHandler.GetFilePath()

            Dim customer As CustomerFunctions.Customer = Globals.Database.GetRecord(Of CustomerFunctions.Customer)(StringTable.GetString(-54300867), salesOrder.ACCOUNT_REF)

            Dim customerRecipientString As String = salesOrder.CONTACT_NAME
            If customerRecipientString = String.Empty Then
                customerRecipientString = customer.E_MAIL
            End If

            Dim fromAddress As String = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54340888) + CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
            Dim replyToAddress As String = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54340912) + CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
            Dim emailSubject As String = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54341328) + CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
            Dim emailTitle As String = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54341347) + CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
            Dim consultantName As String = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54065069) + CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
            Dim consultantEmail As String = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54341262) + CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
            toRecipients = New HashSet(Of String)
            Dim bccRecipients As List(Of String) = New List(Of String)

            Dim orderNo As String = StringTable.GetString(-54340982) + CStr(salesOrder.ORDER_NUMBER)
            toString = Nothing
            Select Case target
                Case CreditControllerFunctions.EmailTarget.CUSTOMER
                    If salesOrder.targetCustomerEmailIds.Contains(1) Then
                        toString = customerRecipientString + StringTable.GetString(-54299025) + customer.E_MAIL + StringTable.GetString(-54299034)
                        toRecipients.Add(toString)
                    End If
                    If salesOrder.targetCustomerEmailIds.Contains(2) Then
                        Dim emailString As String = StringTable.GetString(-54341001) + customer.E_MAIL2 + StringTable.GetString(-54299034)
                        toRecipients.Add(emailString)
                        If toString IsNot Nothing Then
                            toString += StringTable.GetString(-54300459)
                        End If
                        toString += emailString
                    End If
                    If salesOrder.targetCustomerEmailIds.Contains(3) Then
                        Dim emailString As String = StringTable.GetString(-54341001) + customer.E_MAIL3 + StringTable.GetString(-54299034)
                        toRecipients.Add(emailString)
                        If toString IsNot Nothing Then
                            toString += StringTable.GetString(-54300459)
                        End If
                        toString += emailString
                    End If
                Case CreditControllerFunctions.EmailTarget.INTERNAL
                    toString = user.name + StringTable.GetString(-54299025) + user.emailAddress + StringTable.GetString(-54299034)
                    toRecipients.Add(toString)
            End Select

            If consultantEmail <> String.Empty Then
                Dim bccRecipient As String = consultantName + StringTable.GetString(-54299025) + consultantEmail + StringTable.GetString(-54299034)
                bccRecipients.Add(bccRecipient)
            End If

            outcome._succeeded = SendDocumentEmail(fromAddress, replyToAddress, toRecipients.ToList(), emailSubject, emailTitle, bccRecipients.ToList(), salesOrder, orderNo,
                              bodyHtmlBuilder.ToString, threadId, New List(Of String) From {pdfFilePath})
            If outcome._succeeded Then outcome._message = StringTable.GetString(-54341009) + toString

        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54341284) + ex.ToString, 29039, 0, threadId)
            outcome._succeeded = False
        End Try
        Return outcome
    End Function

    ''' <summary>
    ''' Mirrors BuildInvoiceDocument, using the SALES_ORDER_PDF template.
    ''' </summary>
    Private Function BuildSalesOrderDocument(salesOrder As SalesOrderFunctions.SalesOrder, user As AdvantageCommonCode.Licencing.User, threadId As Integer) As ValueHolder
        Dim docHtmlBuilder As New System.Text.StringBuilder()

        Dim salesAssistantEmailTemplate As CustomerFunctions.SalesAssistantEmailTemplate = GetEmailTemplate(CustomerFunctions.SalesAssistantTemplateTypes.SALES_ORDER_PDF, threadId)
        docHtmlBuilder.Append(salesAssistantEmailTemplate.header)

        Dim docNoForEmailText As String = StringTable.GetString(-54340982) + CStr(salesOrder.ORDER_NUMBER)
        Dim coveringEmailDocument As ValueHolder = ReplaceDocumentTokens(salesAssistantEmailTemplate.html, salesOrder, user, docNoForEmailText, Today)
        docHtmlBuilder.Append(coveringEmailDocument.GetPrimaryValue())

        docHtmlBuilder.Append(salesAssistantEmailTemplate.footer)

        Dim pdfDocument As ValueHolder = New ValueHolder()
        pdfDocument.SetPrimaryValue(docHtmlBuilder.ToString)
        pdfDocument.SetSecondaryValue(coveringEmailDocument.GetSecondaryValue())

        Return pdfDocument
    End Function

    ''' <summary>
    ''' Replaces template tokens in a fixed order: company tokens, document names and addresses,
    ''' delivery details, customer and reminder tokens, numbers, the template renderer, dates,
    ''' references, money totals, analysis fields and user details. The order matters because a
    ''' token replaced earlier is gone for later steps. The document's NAME fills the name token
    ''' before ReplaceCustomerTokens runs, so the customer's NAME only fills tokens the document
    ''' left. The cleaned HTML is then split at a marker into body and footer.
    ''' </summary>
    Private Function ReplaceDocumentTokens(html As String, document As LedgerDocumentFunctions.LedgerDocument, user As AdvantageCommonCode.Licencing.User, docNoForEmailText As String, reminderDate As Date) As ValueHolder

        Dim emailBodyHtml As String = html
        Dim customerName As String
        Dim sections As String()
        Dim customer As CustomerFunctions.Customer
        Dim customerCurrency As CurrencyFunctions.Currency
        Dim emailFooterHtml As String

        Dim companySetup As SetupDataFunctions.SetupData = SetupDataFunctions.SetupData.getSetupData(ZenneRo.Constants.ConnectionMode.Standard, False)

        customer = Globals.Database.GetRecord(Of CustomerFunctions.Customer)(StringTable.GetString(-54300867), document.ACCOUNT_REF)
        ' A missing contact name, empty or Nothing, falls back to a fixed string-table value.
        customerName = document.CONTACT_NAME
        If customerName = String.Empty Then
            customerName = StringTable.GetString(-54364924)
        End If

        emailBodyHtml = ReplaceCompanyTokens(emailBodyHtml)

        emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54392295), document.ACCOUNT_REF)
        emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54341220), document.NAME)
        emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54341237), customerName)
        emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54341121), customerName)
        emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54341150), document.ADDRESS_1)
        emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54341164), document.ADDRESS_2)
        emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54341178), document.ADDRESS_3)
        emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54341592), document.ADDRESS_4)
        emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54341606), document.ADDRESS_5)

        ' Balance and reminder tokens use the customer's own currency, while the totals below use
        ' the document's CURRENCYID, so the two can show different symbols.
        customerCurrency = CurrencyFunctions.Currency.getCurrencyById(customer.CURRENCY)

        ' When the document's delivery name is Nothing or whitespace, the token is left for
        ' ReplaceCustomerTokens to fill from the customer's DEL_NAME.
        If document.DELIVERY_NAME IsNot Nothing AndAlso document.DELIVERY_NAME.Trim() <> String.Empty Then
            emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54341620), document.DELIVERY_NAME)
        End If
        ' Delivery address tokens take the document's values unless all five lines are empty, and
        ' the first line counts as empty when it is only whitespace. Only in that case do the
        ' tokens fall through to the customer's delivery address.
        If Not (AdvantageCommonCode.ExtensionMethods.isNullEmptyOrWhiteSpace(document.DEL_ADDRESS_1) And document.DEL_ADDRESS_2 = String.Empty And document.DEL_ADDRESS_3 = String.Empty And document.DEL_ADDRESS_4 = String.Empty And document.DEL_ADDRESS_5 = String.Empty) Then
            emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54341518), document.DEL_ADDRESS_1)
            emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54341544), document.DEL_ADDRESS_2)
            emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54341554), document.DEL_ADDRESS_3)
            emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54341452), document.DEL_ADDRESS_4)
            emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54341478), document.DEL_ADDRESS_5)
        End If

        emailBodyHtml = ReplaceCustomerTokens(emailBodyHtml, customerCurrency, customer)
        ' Passing Nothing for all the reminder lists takes the branch that blanks the in-credit
        ' and credit-limit tokens and leaves the other reminder amounts unreplaced.
        emailBodyHtml = ReplaceReminderTokens(emailBodyHtml, customerCurrency, Nothing, Nothing, Nothing, Nothing, reminderDate)

        ' INVOICE_NUMBER fills its token for invoices and sales orders alike, since both arrive as
        ' a LedgerDocument.
        emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54341504), document.INVOICE_NUMBER)
        Try
            ' An empty order number on an invoice, or zero on any other document, becomes a fixed
            ' string-table fallback. The empty Catch discards any conversion error, and in that
            ' case the order-number token stays in the HTML.
            If document.GetType() Is GetType(SalesInvoiceFunctions.Invoice) Then
                emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54341399), IIf(document.ORDER_NUMBER = String.Empty, StringTable.GetString(-54341412), document.ORDER_NUMBER))
            Else
                emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54341399), IIf(document.ORDER_NUMBER = 0.0, StringTable.GetString(-54341412), document.ORDER_NUMBER))
            End If

        Catch
        End Try

        ' ExpandTemplate runs after the simple replacements and before the date and money tokens,
        ' using the company setup read at the start of this method.
        emailBodyHtml = DocumentTemplateRenderer.ExpandTemplate(document, companySetup, emailBodyHtml)

        ' All dates here use one shared format string from the string table.
        emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54341418), document.INVOICE_DATE.ToString(StringTable.GetString(-54392142)))

        emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54350019), document.ORDER_DATE.ToString(StringTable.GetString(-54392142)))
        ' A due date equal to Nothing (the default Date) blanks the due-date tokens instead of
        ' printing the minimum date. Two different tokens receive the same value.
        emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54350034), IIf(document.PAYMENT_DUE_DATE <> Nothing, document.PAYMENT_DUE_DATE.ToString(StringTable.GetString(-54392142)), String.Empty))
        emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54350063), IIf(document.PAYMENT_DUE_DATE <> Nothing, document.PAYMENT_DUE_DATE.ToString(StringTable.GetString(-54392142)), String.Empty))

        ' The customer order number falls back to the same fixed text as the order number. The
        ' supplier order number has no fallback.
        emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54349960), IIf(document.CUST_ORDER_NUMBER = String.Empty, StringTable.GetString(-54341412), document.CUST_ORDER_NUMBER))
        emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54349982), document.SUPP_ORDER_NUMBER)

        ' Each money token is the HTML currency symbol, a fixed separator and the amount in the
        ' shared numeric format. The symbol is looked up again for every token.
        emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54350004), CurrencyFunctions.Currency.getHtmlForCurrencySymbol(CurrencyFunctions.Currency.getCurrencyById(document.CURRENCYID).SYMBOL) + StringTable.GetString(-54301985) + Format(document.ITEMS_NET, StringTable.GetString(-54349890)))
        emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54349911), CurrencyFunctions.Currency.getHtmlForCurrencySymbol(CurrencyFunctions.Currency.getCurrencyById(document.CURRENCYID).SYMBOL) + StringTable.GetString(-54301985) + Format(document.CARR_NET, StringTable.GetString(-54349890)))
        emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54349928), CurrencyFunctions.Currency.getHtmlForCurrencySymbol(CurrencyFunctions.Currency.getCurrencyById(document.CURRENCYID).SYMBOL) + StringTable.GetString(-54301985) + Format(document.ITEMS_TAX, StringTable.GetString(-54349890)))
        emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54349942), CurrencyFunctions.Currency.getHtmlForCurrencySymbol(CurrencyFunctions.Currency.getCurrencyById(document.CURRENCYID).SYMBOL) + StringTable.GetString(-54301985) + Format(document.CARR_TAX, StringTable.GetString(-54349890)))

        ' With ITEMS_TAX 20 and CARR_TAX 5, the tax-total token shows 25. Adding ITEMS_NET 100 and
        ' CARR_NET 10, the gross token shows 135.
        emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54349827), CurrencyFunctions.Currency.getHtmlForCurrencySymbol(CurrencyFunctions.Currency.getCurrencyById(document.CURRENCYID).SYMBOL) + StringTable.GetString(-54301985) + Format((document.ITEMS_TAX + document.CARR_TAX), StringTable.GetString(-54349890)))
        emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54349859), CurrencyFunctions.Currency.getHtmlForCurrencySymbol(CurrencyFunctions.Currency.getCurrencyById(document.CURRENCYID).SYMBOL) + StringTable.GetString(-54301985) + Format((document.ITEMS_NET + document.CARR_NET + document.ITEMS_TAX + document.CARR_TAX), StringTable.GetString(-54349890)))

        emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54349888), document.ANALYSIS_1)
        emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54350283), document.ANALYSIS_2)
        emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54350298), document.ANALYSIS_3)

        ' The date token uses today's date. reminderDate only reaches ReplaceReminderTokens.
        emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54350325), user.name)
        emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54350221), Today.ToString(StringTable.GetString(-54392142)))
        emailBodyHtml = emailBodyHtml.Replace(StringTable.GetString(-54350226), docNoForEmailText)

        ' CleanHtml runs before the split, so the footer is separated only if the marker still
        ' exists after cleaning.
        emailBodyHtml = CreditControllerOperations.CleanHtml(emailBodyHtml)

        emailFooterHtml = Nothing
        ' With one marker, the text before it is the primary value and the text after it is the
        ' secondary. With no marker, the secondary stays Nothing. For A, marker, B, marker, C, the
        ' body is A, the footer is B, and C is dropped.
        sections = emailBodyHtml.Split(New String() {StringTable.GetString(-54350256)}, StringSplitOptions.None)
        If sections.Length > 1 Then
            emailBodyHtml = sections(0)
            emailFooterHtml = sections(1)
        End If

        Dim documentToReturn As ValueHolder = New ValueHolder()
        documentToReturn.SetPrimaryValue(emailBodyHtml)
        documentToReturn.SetSecondaryValue(emailFooterHtml)

        Return documentToReturn
    End Function

    ''' <summary>
    ''' Fills the company tokens from the setup record: name, five address lines, email, telephone,
    ''' VAT number and country code. Tokens not in the HTML are left alone.
    ''' </summary>
    Friend Function ReplaceCompanyTokens(htmlStringToReturn As String) As String
        Dim companySetup As SetupDataFunctions.SetupData = SetupDataFunctions.SetupData.getSetupData(ZenneRo.Constants.ConnectionMode.Standard, False)

        htmlStringToReturn = htmlStringToReturn.Replace(StringTable.GetString(-54350265), companySetup.NAME)
        htmlStringToReturn = htmlStringToReturn.Replace(StringTable.GetString(-54350165), companySetup.ADDRESS_1)
        htmlStringToReturn = htmlStringToReturn.Replace(StringTable.GetString(-54350187), companySetup.ADDRESS_2)
        htmlStringToReturn = htmlStringToReturn.Replace(StringTable.GetString(-54350081), companySetup.ADDRESS_3)
        htmlStringToReturn = htmlStringToReturn.Replace(StringTable.GetString(-54350119), companySetup.ADDRESS_4)
        htmlStringToReturn = htmlStringToReturn.Replace(StringTable.GetString(-54350141), companySetup.ADDRESS_5)
        htmlStringToReturn = htmlStringToReturn.Replace(StringTable.GetString(-54350547), companySetup.E_MAIL)
        htmlStringToReturn = htmlStringToReturn.Replace(StringTable.GetString(-54350565), companySetup.TELEPHONE)
        htmlStringToReturn = htmlStringToReturn.Replace(StringTable.GetString(-54350579), companySetup.VAT_REG_NUMBER)
        htmlStringToReturn = htmlStringToReturn.Replace(StringTable.GetString(-54350486), companySetup.COUNTRY_CODE)
        Return htmlStringToReturn
    End Function

    ''' <summary>
    ''' Fills customer-level tokens. ReplaceDocumentTokens calls it after the document fields, so
    ''' the name, contact, address and delivery tokens take customer values only where the document
    ''' left them. The two balance tokens have no separator between symbol and amount, unlike the
    ''' document totals. The base balance uses the base currency's symbol, and the foreign balance
    ''' uses the customer's currency.
    ''' </summary>
    Friend Function ReplaceCustomerTokens(newHTMLstring As String, customerCurrency As CurrencyFunctions.Currency, customer As CustomerFunctions.Customer) As String

        newHTMLstring = newHTMLstring.Replace(StringTable.GetString(-54350519), customer.VAT_REG_NUMBER)
        newHTMLstring = newHTMLstring.Replace(StringTable.GetString(-54350402), CurrencyFunctions.Currency.getHtmlForCurrencySymbol(CurrencyFunctions.Currency.getCurrencyById(SetupDataFunctions.SetupData.getBaseCurrencyId()).SYMBOL) + Format(customer.BALANCE, StringTable.GetString(-54349890)))
        newHTMLstring = newHTMLstring.Replace(StringTable.GetString(-54350428), CurrencyFunctions.Currency.getHtmlForCurrencySymbol(customerCurrency.SYMBOL) + Format(customer.TRADER_FOREIGN_BALANCE, StringTable.GetString(-54349890)))

        newHTMLstring = newHTMLstring.Replace(StringTable.GetString(-54341220), customer.NAME)
        Dim customerContact As String = customer.CONTACT_NAME
        ' The contact falls back to the same fixed text as in ReplaceDocumentTokens and fills two
        ' tokens.
        If customerContact = String.Empty Then customerContact = StringTable.GetString(-54364924)
        newHTMLstring = newHTMLstring.Replace(StringTable.GetString(-54341237), customerContact)

        newHTMLstring = newHTMLstring.Replace(StringTable.GetString(-54341121), customerContact)
        newHTMLstring = newHTMLstring.Replace(StringTable.GetString(-54341150), customer.ADDRESS_1)
        newHTMLstring = newHTMLstring.Replace(StringTable.GetString(-54341164), customer.ADDRESS_2)
        newHTMLstring = newHTMLstring.Replace(StringTable.GetString(-54341178), customer.ADDRESS_3)
        newHTMLstring = newHTMLstring.Replace(StringTable.GetString(-54341592), customer.ADDRESS_4)
        newHTMLstring = newHTMLstring.Replace(StringTable.GetString(-54341606), customer.ADDRESS_5)
        newHTMLstring = newHTMLstring.Replace(StringTable.GetString(-54350452), customer.VAT_REG_NUMBER)
        newHTMLstring = newHTMLstring.Replace(StringTable.GetString(-54350356), customer.COUNTRY_CODE)

        ' When all five delivery lines are empty, the first line token gets a fixed fallback text
        ' and the other four become empty. Otherwise DEL_ADDRESS_1 is used as it is, even if only
        ' a later line has content.
        Dim customerDelv As String = customer.DEL_ADDRESS_1
        If customer.DEL_ADDRESS_1 = String.Empty And customer.DEL_ADDRESS_2 = String.Empty And customer.DEL_ADDRESS_3 = String.Empty And customer.DEL_ADDRESS_4 = String.Empty And customer.DEL_ADDRESS_5 = String.Empty Then
            customerDelv = StringTable.GetString(-54350390)
        End If

        newHTMLstring = newHTMLstring.Replace(StringTable.GetString(-54341620), customer.DEL_NAME)
        newHTMLstring = newHTMLstring.Replace(StringTable.GetString(-54341518), customerDelv)
        newHTMLstring = newHTMLstring.Replace(StringTable.GetString(-54341544), customer.DEL_ADDRESS_2)
        newHTMLstring = newHTMLstring.Replace(StringTable.GetString(-54341554), customer.DEL_ADDRESS_3)
        newHTMLstring = newHTMLstring.Replace(StringTable.GetString(-54341452), customer.DEL_ADDRESS_4)
        newHTMLstring = newHTMLstring.Replace(StringTable.GetString(-54341478), customer.DEL_ADDRESS_5)

        newHTMLstring = newHTMLstring.Replace(StringTable.GetString(-54350789), CStr(customer.PAYMENT_DUE_DAYS))
        newHTMLstring = newHTMLstring.Replace(StringTable.GetString(-54350814), customer.getPaymentDueFromText())

        Return newHTMLstring
    End Function

    ''' <summary>
    ''' The recently-due list alone decides the branch. When it is Nothing, only the in-credit and
    ''' credit-limit tokens are blanked and the other four amount tokens stay in the HTML. Otherwise
    ''' all six are filled from the aging totals, using the customer's currency symbol and the
    ''' shared numeric format.
    ''' </summary>
    Friend Function ReplaceReminderTokens(htmlString As String, customerCurrency As CurrencyFunctions.Currency, reminderDataOncustomerCRNOTE As List(Of HeaderData), pastDueReminderData As List(Of HeaderData), recentlyDueReminderData As List(Of HeaderData), reminderPattern As CreditControllerFunctions.ReminderPattern, reminderDate As Date) As String
        If recentlyDueReminderData IsNot Nothing Then
            Dim reminderAmounts As CreditControllerOperations.AgingTotals = CreditControllerOperations.CalculateAgingTotals(reminderDataOncustomerCRNOTE, pastDueReminderData, recentlyDueReminderData, reminderPattern, reminderDate)
            htmlString = htmlString.Replace(StringTable.GetString(-54350835), CurrencyFunctions.Currency.getHtmlForCurrencySymbol(customerCurrency.SYMBOL) + Format(reminderAmounts.GetTotalBalance(), StringTable.GetString(-54349890)))
            htmlString = htmlString.Replace(StringTable.GetString(-54350729), CurrencyFunctions.Currency.getHtmlForCurrencySymbol(customerCurrency.SYMBOL) + Format(reminderAmounts.GetNextDue(), StringTable.GetString(-54349890)))
            htmlString = htmlString.Replace(StringTable.GetString(-54350781), CurrencyFunctions.Currency.getHtmlForCurrencySymbol(customerCurrency.SYMBOL) + Format(reminderAmounts.GetGrossDue(), StringTable.GetString(-54349890)))
            htmlString = htmlString.Replace(StringTable.GetString(-54350675), CurrencyFunctions.Currency.getHtmlForCurrencySymbol(customerCurrency.SYMBOL) + Format(reminderAmounts.GetPastDue(), StringTable.GetString(-54349890)))
            htmlString = htmlString.Replace(StringTable.GetString(-54350599), CurrencyFunctions.Currency.getHtmlForCurrencySymbol(customerCurrency.SYMBOL) + Format(reminderAmounts.GetInCredit(), StringTable.GetString(-54349890)))
            htmlString = htmlString.Replace(StringTable.GetString(-54350623), CurrencyFunctions.Currency.getHtmlForCurrencySymbol(customerCurrency.SYMBOL) + Format(reminderAmounts.GetCreditLimit(), StringTable.GetString(-54349890)))
        Else
            htmlString = htmlString.Replace(StringTable.GetString(-54350599), String.Empty)
            htmlString = htmlString.Replace(StringTable.GetString(-54350623), String.Empty)
        End If
        Return htmlString
    End Function

    ''' <summary>
    ''' Joins the To recipients with a separator, only for the log lines, then queues the email.
    ''' Only whether queueing succeeded is reported. StartSending is called after the attempt
    ''' whether it succeeded or failed.
    ''' </summary>
    Private Function SendDocumentEmail(fromAddress As String, replyToAddress As String, toRecipients As List(Of String), subject As String, title As String, bccRecipients As List(Of String), document As LedgerDocumentFunctions.LedgerDocument, reference As String, bodyHtml As String, threadId As Integer, attachments As List(Of String)) As Boolean
        Dim recipientList As String
        ' sendFailed starts True and is cleared only after QueueEmail returns and the log line is
        ' written. An exception from either one marks the send as failed.
        Dim sendFailed As Boolean = True
        recipientList = String.Empty
        For Each recipient As String In toRecipients
            If recipientList <> String.Empty Then
                recipientList += StringTable.GetString(-54351045)
            End If
            recipientList += recipient
        Next

        Try
            EmailDispatcher.QueueEmail(fromAddress, replyToAddress, toRecipients, subject, title, bccRecipients, reference, bodyHtml, String.Empty, threadId, attachments, False)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54351054) + recipientList + StringTable.GetString(-54384263) + reference, 29036, 2, threadId)
            sendFailed = False
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54384531) + recipientList + StringTable.GetString(-54384576) + ex.ToString, 29037, 2, threadId)
            AdvantageCommonCode.Settings.updateSettings(Nothing)
        End Try

        EmailDispatcher.StartSending(threadId)
        Return Not sendFailed

    End Function

    ''' <summary>
    ''' Checks credit limits for each account reference in order and stops at the first one whose
    ''' check returns False. The result is the last value returned, or True for an empty list.
    ''' </summary>
    Friend Function SendReminderEmails(contactRefs As List(Of String), accountRefs As List(Of String), otherRefs As List(Of String)) As Boolean
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54351088), 29040, 0, 0)

        Dim allSent As Boolean = True
        For Each accountRef As String In accountRefs
            allSent = CheckCustomerCreditLimit(accountRef)
            If Not allSent Then Exit For
        Next

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54351019), 29041, 0, 0)
        Return allSent
    End Function

    ''' <summary>
    ''' Reads the customer from the database and a group customer through the gateway, then loads
    ''' five threshold percentages from settings and walks them from the last to the first. The
    ''' first positive threshold that the customer's percentage reaches decides the result: nothing
    ''' is sent if the group also reaches it, otherwise one warning is sent. Returns False only when
    ''' sending that warning threw.
    ''' </summary>
    Private Function CheckCustomerCreditLimit(accountRef As String) As Boolean
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54350954) + accountRef, 29043, 0, 0)

        Dim thresholds As List(Of Decimal)
        Dim customer As CustomerFunctions.Customer
        Dim settingSuffix As String
        Dim thresholdIndex As Integer
        Dim analysisCode As String
        Dim groupCreditLimit As Decimal
        Dim customerCreditLimit As Decimal
        Dim analysisSetting As String

        Dim sendSucceeded As Boolean = True

        customer = Globals.Database.GetRecord(Of CustomerFunctions.Customer)(StringTable.GetString(-54300867), accountRef)

        Dim groupCustomer As CustomerFunctions.Customer = Globals.Gateway.LoadCustomer(accountRef, 0)
        ' The suffix is a fixed prefix plus the company id, except for company id 0, which uses
        ' the unsuffixed keys.
        settingSuffix = StringTable.GetString(-54312585) + CStr(Globals.CurrentCompany.GetId())
        If Globals.CurrentCompany.GetId() = 0 Then
            settingSuffix = String.Empty
        End If

        thresholds = New List(Of Decimal)
        ' The thresholds are stored in list order 0 to 4 and checked from index 4 downwards. A
        ' threshold of 0 or less is skipped.
        thresholds.Add(CDec(AdvantageCommonCode.Settings.getNumericValue(StringTable.GetString(-54350883) + settingSuffix)))
        thresholds.Add(CDec(AdvantageCommonCode.Settings.getNumericValue(StringTable.GetString(-54351303) + settingSuffix)))
        thresholds.Add(CDec(AdvantageCommonCode.Settings.getNumericValue(StringTable.GetString(-54351323) + settingSuffix)))
        thresholds.Add(CDec(AdvantageCommonCode.Settings.getNumericValue(StringTable.GetString(-54351359) + settingSuffix)))
        thresholds.Add(CDec(AdvantageCommonCode.Settings.getNumericValue(StringTable.GetString(-54351251) + settingSuffix)))

        analysisCode = Nothing

        analysisSetting = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54351287) + settingSuffix)

        ' The analysis setting chooses which of the customer's three analysis fields is used as
        ' the consultant lookup key. Any other value leaves analysisCode Nothing.
        Select Case analysisSetting
            Case StringTable.GetString(-54379654)
                analysisCode = customer.ANALYSIS_1
            Case StringTable.GetString(-54379667)
                analysisCode = customer.ANALYSIS_2
            Case StringTable.GetString(-54379684)
                analysisCode = customer.ANALYSIS_3
        End Select

        Dim customerBalance As Decimal = customer.BALANCE
        customerCreditLimit = customer.CREDIT_LIMIT
        Dim customerPercentage As Decimal = 0
        ' This is the percentage of credit used. A zero or negative limit leaves it at 0, so it
        ' never reaches a positive threshold. For example, balance 900 with limit 1000 gives 90.
        If customerCreditLimit > 0 Then customerPercentage = (customerBalance / customerCreditLimit) * 100

        Dim groupBalance As Decimal = groupCustomer.BALANCE
        groupCreditLimit = groupCustomer.CREDIT_LIMIT
        Dim groupPercentage As Decimal = 0
        If groupCreditLimit > 0 Then groupPercentage = (groupBalance / groupCreditLimit) * 100

        ' With thresholds {50, 75, 0, 90, 100} and a customer at 92 percent, index 4 (100) is not
        ' reached and index 3 (90) is. A warning is then sent, unless the group has a positive
        ' limit and is also at 90 or more, in which case the loop simply stops.
        For thresholdIndex = thresholds.Count - 1 To 0 Step -1
            If thresholds.Item(thresholdIndex) > 0 And customerPercentage >= thresholds.Item(thresholdIndex) Then
                ' Exit For here sends nothing and also stops any lower threshold from being tried.
                If groupCreditLimit > 0 And groupPercentage >= thresholds.Item(thresholdIndex) Then
                    Exit For
                End If
                Try
                    ' Any exception from the warning becomes a False result instead of
                    ' propagating. Exit For keeps it to at most one warning per call.
                    SendCreditLimitWarning(customer, accountRef, customerBalance, customerCreditLimit, customerPercentage, groupBalance, groupCreditLimit, groupPercentage, analysisCode, 0)
                Catch ex As Exception
                    sendSucceeded = False
                End Try
                Exit For
            End If
        Next

        ' The customer is saved whether or not a threshold matched or the warning failed. An
        ' exception here is not caught and reaches SendReminderEmails.
        Globals.Gateway.SaveCustomer(customer, 0)

        Return sendSucceeded

    End Function

    ''' <summary>
    ''' Builds an HTML warning with the customer's name, reference, balance, credit limit and
    ''' percentage, shown with the customer's currency symbol. It goes to the consultant found by
    ''' analysis code, or otherwise to the configured default consultant. If the sender or reply-to
    ''' setting is blank, it logs a warning and returns without sending.
    ''' </summary>
    Private Sub SendCreditLimitWarning(customer As CustomerFunctions.Customer, accountRef As String, customerBalance As Decimal, customerCreditLimit As Decimal, customerPercentage As Decimal, groupBalance As Decimal, groupCreditLimit As Decimal, groupPercentage As Decimal, analysisCode As String, threadId As Integer)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54351182) + accountRef, 29044, 0, 0)

        Dim messageBuilder As System.Text.StringBuilder
        Dim settingSuffix As String
        Dim consultant As CustomerFunctions.SalesConsultant
        Dim toRecipients As List(Of String)
        Dim bccRecipients As List(Of String)
        Dim consultantFound As Boolean = False

        consultant = Nothing
        Try
            ' Only a RecoverableException from the lookup is treated as no consultant. Other
            ' exceptions reach CheckCustomerCreditLimit, where they make its result False.
            consultant = Globals.Gateway.LoadSalesConsultant(analysisCode, threadId)

            consultantFound = True

        Catch ex As AdvantageCommonCode.RecoverableException
            'generate the email without a consultant name
        End Try

        messageBuilder = New System.Text.StringBuilder
        messageBuilder.Append(Email.BuildHtmlMessage(StringTable.GetString(-54351120), Nothing))

        Dim currencySymbol As String = CurrencyFunctions.Currency.getHtmlForCurrencySymbol(CurrencyFunctions.Currency.getCurrencyById(customer.CURRENCY).SYMBOL)
        messageBuilder.Append(StringTable.GetString(-54351141) + customer.NAME + StringTable.GetString(-54265421) + customer.ACCOUNT_REF + StringTable.GetString(-54351161))
        ' The message reads BALANCE and CREDIT_LIMIT from the customer record. At the call shown,
        ' these equal the balance and limit that were passed in.
        messageBuilder.Append(StringTable.GetString(-54351606) + currencySymbol + Format(customer.BALANCE, StringTable.GetString(-54349890)) + StringTable.GetString(-54351512))
        messageBuilder.Append(StringTable.GetString(-54351522) + currencySymbol + Format(customer.CREDIT_LIMIT, StringTable.GetString(-54349890)) + StringTable.GetString(-54351512))
        messageBuilder.Append(StringTable.GetString(-54351429) + Format(customerPercentage, StringTable.GetString(-54349890)) + StringTable.GetString(-54351470))

        Dim fromAddress As String
        Dim replyToAddress As String
        Dim consultantName As String
        Dim consultantEmail As String
        Dim copyAddress As String
        Dim emailReference As String = StringTable.GetString(-54351120)
        toRecipients = New List(Of String)
        bccRecipients = New List(Of String)
        Dim extraRecipients As List(Of String) = New List(Of String)

        ' Same suffix rule as in CheckCustomerCreditLimit: company id 0 uses the unsuffixed keys.
        settingSuffix = StringTable.GetString(-54312585) + CStr(Globals.CurrentCompany.GetId())
        If Globals.CurrentCompany.GetId() = 0 Then
            settingSuffix = String.Empty
        End If

        fromAddress = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54351365) + settingSuffix)
        replyToAddress = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54351410) + settingSuffix)
        consultantName = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54351859) + settingSuffix)
        consultantEmail = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54351780) + settingSuffix)
        Dim copyName As String = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54351705) + settingSuffix)
        copyAddress = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54351639) + settingSuffix)

        ' When a consultant is found, it receives the warning and the configured default
        ' consultant is blind-copied. Otherwise the message states the analysis code and goes only
        ' to the default consultant.
        If consultantFound Then
            toRecipients.Add(consultant.name + StringTable.GetString(-54299025) + consultant.emailAddress + StringTable.GetString(-54299034))
            bccRecipients.Add(consultantName + StringTable.GetString(-54299025) + consultantEmail + StringTable.GetString(-54299034))
        Else
            messageBuilder.Append(StringTable.GetString(-54352077) + analysisCode + StringTable.GetString(-54352035))
            toRecipients.Add(consultantName + StringTable.GetString(-54299025) + consultantEmail + StringTable.GetString(-54299034))
        End If

        ' The extra copy address is added as a blind copy only when it is not blank.
        If Not AdvantageCommonCode.ExtensionMethods.isNullEmptyOrWhiteSpace(copyAddress) Then
            bccRecipients.Add(copyName + StringTable.GetString(-54299025) + copyAddress + StringTable.GetString(-54299034))
        End If

        messageBuilder.Append(StringTable.GetString(-54300084))

        ' This check runs after the recipients and message are built, so a blank sender or
        ' reply-to discards them and returns normally. The caller therefore still counts the call
        ' as a success.
        If AdvantageCommonCode.ExtensionMethods.isNullEmptyOrWhiteSpace(fromAddress) Or AdvantageCommonCode.ExtensionMethods.isNullEmptyOrWhiteSpace(replyToAddress) Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54352056), 29042, 0, 0)
            Exit Sub
        End If

        ' extraRecipients is always empty here, and DispatchEmail receives the built HTML along
        ' with several fixed arguments.
        Email.DispatchEmail(fromAddress, replyToAddress, toRecipients, StringTable.GetString(-54298970), StringTable.GetString(-54299127), bccRecipients, extraRecipients, emailReference, messageBuilder.ToString, Nothing, 0, False, Nothing, False, StringTable.GetString(-54351918))

    End Sub
End Module
