' Runs a licensed background loop that moves Ixnorex customers and order lines from a database
' into the accounts system. Run installs the thread context and calls runJobs. runJobs runs the
' daily job on its own thread on the first pass and again whenever the date changes, runs the live
' job on another thread on every pass, and joins each thread before starting the next. It then
' sleeps a configured number of minutes plus random seconds and milliseconds. Both jobs open the
' shared masterConn and close it in Finally, so they depend on never overlapping. The live job
' sends customers, writes their account refs back, builds sales orders grouped by URN and posts
' advert orders; the daily job posts per-publication invoice totals and marks the posted lines
' processed.
Imports ZenneRo.CustomerFunctions
Imports ZenneRo.LineItemFunctions
Imports ZenneRo.SalesOrderFunctions
Imports AdvantageCommonCode
Imports AdvantageCommonCode.Licencing


''' <summary>
''' The service creates instances with a thread context; each instance builds its own DataAccess
''' from settings and keeps it for its lifetime.
''' </summary>
Public NotInheritable Class IxnorexOrderExporter

    ''' <summary>
    ''' Kept from construction and passed to StartupCoordinator.SetThreadContext at the start of
    ''' Run.
    ''' </summary>
    Private threadContext As IndexHolder
    ''' <summary>
    ''' One connection object shared by the daily and live jobs. Each job opens it first and closes
    ''' it in its Finally; runJobs joins each job's thread before starting the next, so two jobs
    ''' never use it at the same time.
    ''' </summary>
    Private masterConn As DataAccess

    ''' <summary>
    ''' postAdCodeOrdersToSage skips None. Every other member needs an entry in each of the three
    ''' dictionaries below, or the lookup methods throw NotImplementedException.
    ''' </summary>
    Public Enum Publication
        None
        Accomodation
        Focus
        Herald
        Midweek
        Supplement

    End Enum

    ''' <summary>
    ''' Read by getIpaCodeFromPublication; the value becomes the code on each agency line of a
    ''' publication's invoice.
    ''' </summary>
    Private Shared ReadOnly _pubcodeDic As New Dictionary(Of Publication, String) From {
        {Publication.Accomodation, StringTable.GetString(-54021098)},
        {Publication.Focus, StringTable.GetString(-54021115)},
        {Publication.Herald, StringTable.GetString(-54021008)},
        {Publication.Midweek, StringTable.GetString(-54021009)},
        {Publication.Supplement, StringTable.GetString(-54021030)}
    }
    ''' <summary>
    ''' Read by getPayTypeVatValueFromPublication; the value is compared with each order line's
    ''' publication field to choose the lines that belong to that publication's totals.
    ''' </summary>
    Private Shared ReadOnly _pubcodeDicInt As New Dictionary(Of Publication, String) From {
        {Publication.Accomodation, StringTable.GetString(-54424688)},
        {Publication.Focus, StringTable.GetString(-54424702)},
        {Publication.Herald, StringTable.GetString(-54424588)},
        {Publication.Midweek, StringTable.GetString(-54424594)},
        {Publication.Supplement, StringTable.GetString(-54424616)}
    }
    ''' <summary>
    ''' Stored as Object and converted with CStr when each publication invoice is constructed.
    ''' </summary>
    Private Shared ReadOnly _stratPayTypeID As Object = StringTable.GetString(-54021047)
    ''' <summary>
    ''' Read by getSalesRepFromPublication; the value becomes the code on each net line of a
    ''' publication's invoice.
    ''' </summary>
    Private Shared ReadOnly _salesRepDic As New Dictionary(Of Publication, String) From {
        {Publication.Accomodation, StringTable.GetString(-54021050)},
        {Publication.Focus, StringTable.GetString(-54020939)},
        {Publication.Herald, StringTable.GetString(-54020960)},
        {Publication.Midweek, StringTable.GetString(-54020961)},
        {Publication.Supplement, StringTable.GetString(-54020982)}
    }

    ''' <summary>
    ''' The service argument s is not stored. Only the context and four settings values are used.
    ''' </summary>
    Friend Sub New(s As BackgroundServiceManagement.BackgroundService, ByVal context As IndexHolder)
        threadContext = context

        ' No connection is opened here. Each job opens masterConn at its start and closes it at
        ' its end.
        Dim server As String = AdvantageCommonCode.Settings.getParameter(StringTable.GetString(-54004518)).value
        Dim database As String = AdvantageCommonCode.Settings.getParameter(StringTable.GetString(-54004870)).value
        Dim user As String = AdvantageCommonCode.Settings.getParameter(StringTable.GetString(-54004776)).value
        Dim password As String = AdvantageCommonCode.Settings.getParameter(StringTable.GetString(-54005071)).value

        masterConn = New DataAccess(server, database, password, user)

    End Sub

    Friend Sub Run()

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Running very specific Ixnorex process", 62700, 0, 0)

        ' Installs the context held since construction on this thread before any job starts.
        StartupCoordinator.SetThreadContext(threadContext)

        Try

            ' runJobs loops without end while the operation is licensed. Run therefore normally
            ' leaves only through an abort, an exception, or an unlicensed operation.
            runJobs()

        Catch ex2 As Threading.ThreadAbortException
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Caught thread abort on background service thread, exiting gracefully", 62701, 0, 0)
            Return

        Catch ex As Exception

            ' Any other exception is logged with its stack trace and not rethrown. The job loop is
            ' not restarted, so processing stops until Run is called again.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Error in ixnorex process: " & ex.Message & ex.StackTrace, 62702, 0, 0)

        Finally
            ' Runs on every exit path, including abort and the unlicensed case.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Exiting Ixnorex processing", 62703, 0, 0)

        End Try

    End Sub

    ''' <summary>
    ''' Executes the order-line procedure with null publication and vat and discards its result. It
    ''' then repeats the customer and grouped-order steps of sendLiveToSage. Unlike the two jobs, it
    ''' does not open or close masterConn.
    ''' </summary>
    Private Sub runTest()
        Dim sql As String = "call getIxnorexOrderLinesForSage(@publication, @vat,@date);"

        Dim paramList As New List(Of KeyValuePair(Of String, Object))
        paramList.Add(New KeyValuePair(Of String, Object)("publication", DBNull.Value))
        paramList.Add(New KeyValuePair(Of String, Object)("vat", DBNull.Value))
        paramList.Add(New KeyValuePair(Of String, Object)("date", 52170))

        masterConn.ExecuteCommand(sql, False, paramList)

        Dim stratCust As List(Of IxnorexCustomerTO) = getCustomersForTest()

        Dim ipaCustDic As Dictionary(Of Long, String) = sendCustomerToSage(stratCust)
        sendSalesRecordToSage(ipaCustDic)

        ' Takes whichever account ref the dictionary enumerates first. Only that customer is read
        ' back and pushed below.
        Dim accRefList As New List(Of String) From {
            ipaCustDic.Values(0)
        }

        'Test one ixnorex customer
        Dim testStratCust As List(Of IxnorexCustomerTO) = getCustomersToSendToSage(accRefList)
        ' Sends that single customer's fields through the UPDATE in sendCustomerToSageProcess.
        makeCustomersOverSeaForTesting(testStratCust)

        Dim testDateOfOrder As String = Today.ToString("yyyy-MM-dd")

        Dim testOrders As List(Of IxnorexOrderLineTO) = getOrderLinesFromStoredProcedure(testDateOfOrder)
        makeOrdersOverSeaForTest(testOrders)

    End Sub

    ''' <summary>
    ''' The steps run in order: customers, account refs written back, grouped sales orders, advert
    ''' orders, and one customer pushed back. An exception at any step skips the remaining steps
    ''' until the next pass.
    ''' </summary>
    Private Sub sendLiveToSage()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Running Ixnorex Job - Live on new thread.", 62705, 0, 0)

        Try
            ' If opening fails, the method returns before the Try below. CloseConnection is
            ' therefore only called after a successful open.
            masterConn.OpenConnection()
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54021445) & ex.Message, 62706, 0, 0)
            Return
        End Try

        Try
            ' Read once, so every query in this pass uses the same day even if the pass runs past
            ' midnight.
            Dim dateOfOrder As String = Today.ToString("yyyy-MM-dd")

            'Get Customers 
            Dim stratCust As List(Of IxnorexCustomerTO) = getCustomersForTest()

            'Send Customer Data into Sage
            Dim ipaCustDic As Dictionary(Of Long, String) = sendCustomerToSage(stratCust)
            ' Must run after sendCustomerToSage because it writes that map's refs into the source
            ' customer table.
            sendSalesRecordToSage(ipaCustDic)

            ' Lines come back sorted by URN and then lineId. Each URN's run of lines becomes at
            ' most one sales order.
            Dim stratOrders As List(Of IxnorexOrderLineTO) = getOrderLinesFromStoredProcedure(dateOfOrder)
            makeOrdersOverSeaForTest(stratOrders)

            ' Each advert line becomes its own sales order under one fixed account ref taken from
            ' the string table.
            Dim advertOrders As List(Of IxnorexOrderLineTO) = getAdvertOrderLinesFromStoredProcedure(dateOfOrder)
            makeAdvertOrdersOverSeaForTest(advertOrders)

            Dim accRefList As New List(Of String) From {
                ipaCustDic.Values(0)
            }

            'Test one ixnorex customer
            Dim testStratCust As List(Of IxnorexCustomerTO) = getCustomersToSendToSage(accRefList)
            makeCustomersOverSeaForTesting(testStratCust)

        Catch ex As Exception
            ' Any failure in the steps above lands here. The next pass retries everything after
            ' the wait in runJobs.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54021388) & ex.ToString, 62707, 0, 0)

        Finally
            ' Runs whether or not a step failed, so the next job can open the connection again.
            masterConn.CloseConnection()

        End Try

    End Sub

    ''' <summary>
    ''' Uses the same open, run and close pattern as sendLiveToSage, around sendOrdersToSage only.
    ''' </summary>
    Private Sub sendDailyOrdersToSage()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54021839), 62709, 0, 0)

        Try
            masterConn.OpenConnection()
        Catch ex As Exception
            ' Uses the same message entry and event id 62706 as the live job's open failure, so
            ' the log does not tell the two jobs apart.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54021445) & ex.Message, 62706, 0, 0)
            Return
        End Try

        Try
            sendOrdersToSage()

        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54021865) & ex.ToString, 62708, 0, 0)

        Finally
            masterConn.CloseConnection()

        End Try

    End Sub

    ''' <summary>
    ''' Lines are marked processed only after posting returns. If a lookup or total throws, marking
    ''' is skipped and the exception reaches the Catch in sendDailyOrdersToSage. createInvoiceInSage
    ''' catches its own exceptions, so a single failed invoice does not stop the marking.
    ''' </summary>
    Private Sub sendOrdersToSage()

        Dim dateOfOrder As String = Today.ToString("yyyy-MM-dd")

        ' getOrderLineTo runs the procedure and returns the two lines built inside it, sorted by
        ' lineId.
        Dim stratOrders As List(Of IxnorexOrderLineTO) = getOrderLineTo(dateOfOrder)

        postAdCodeOrdersToSage(stratOrders)

        ' Collects the id of every line passed to posting, including lines of publications whose
        ' totals were zero and got no invoice.
        Dim lineIds As List(Of Integer) = stratOrders.Select(Function(c) c.lineId).ToList()

        ' Sends one command per id.
        markOrderLinesAsProcessed(lineIds)

    End Sub

    ''' <summary>
    ''' Generate a list of list of IxnorexOrderLines where each list of orderLines 
    ''' share the same order ups reference
    ''' </summary>
    ''' <param name="stratOrders"></param>
    ''' <returns></returns>
    Private Function getOrdersGroupedByURN(ByVal stratOrders As List(Of IxnorexOrderLineTO)) As List(Of List(Of IxnorexOrderLineTO))

        ' Empty input returns an empty list because the loop body never runs. For example, URNs 5,
        ' 5, 7 give the groups [5, 5] and [7]; an unsorted 5, 7, 5 would give three groups.
        Dim ordersGrpdByURN As New List(Of List(Of IxnorexOrderLineTO))

        Dim orderForUrn As New List(Of IxnorexOrderLineTO)

        For i As Integer = 0 To stratOrders.Count - 1
            Dim order As IxnorexOrderLineTO = stratOrders(i)
            orderForUrn.Add(order)
            ' Groups are cut wherever the next line's URN differs, so only adjacent lines
            ' share a group. The input arrives sorted by URN and then by lineId, so each
            ' URN's lines are adjacent and form one group, which becomes one sales order
            ' attempt.
            If i = stratOrders.Count - 1 OrElse stratOrders(i + 1).urn <> order.urn Then
                ordersGrpdByURN.Add(orderForUrn)
                ' A new list is started so the group just stored is not changed by later lines.
                orderForUrn = New List(Of IxnorexOrderLineTO)
            End If
        Next

        Return ordersGrpdByURN

    End Function

    ''' <summary>
    ''' Given a list of list of where each child list represents a sales order, create
    ''' a list of salesOrders
    ''' </summary>
    ''' <param name="ordersGrpdByUrn"></param>
    ''' <returns></returns>
    Private Function getSalesOrdersFromOrderLines(ByVal ordersGrpdByUrn As List(Of List(Of IxnorexOrderLineTO))) As List(Of SalesOrderFunctions.SalesOrder)

        ' Each group yields at most one sales order. The group's first line creates the order
        ' through getSalesOrderFromStratOrder, and every line of the group is then added to it as
        ' a LineItem.
        Dim stratSalesOrders As New List(Of SalesOrderFunctions.SalesOrder)

        Dim salesOrder As SalesOrderFunctions.SalesOrder = Nothing
        Dim stratLineItem As LineItem = Nothing

        For Each listOfOrders As List(Of IxnorexOrderLineTO) In ordersGrpdByUrn

            For Each order As IxnorexOrderLineTO In listOfOrders

                ' salesOrder is Nothing at the start of each group because it is reset after the
                ' inner loop, so only the first line of a group attempts creation.
                If salesOrder Is Nothing Then

                    salesOrder = getSalesOrderFromStratOrder(order)

                End If

                ' Nothing here means the customer was not found or the URN already has an order.
                ' Exit For leaves only the inner loop, so the whole group is skipped and the next
                ' group is tried.
                If salesOrder Is Nothing Then
                    Exit For
                End If

                stratLineItem = New LineItem(order, salesOrder)

                If stratLineItem Is Nothing Then
                    Exit For
                End If

                salesOrder.lineItems.Add(stratLineItem)

            Next

            ' Only a created order is kept; the skipped groups were already logged by
            ' getSalesOrderFromStratOrder.
            If Not salesOrder Is Nothing AndAlso Not stratLineItem Is Nothing Then stratSalesOrders.Add(salesOrder)
            ' Reset so the next group starts without an order.
            salesOrder = Nothing

        Next

        Return stratSalesOrders

    End Function

    ''' <summary>
    ''' Create a sales order for the URN of the given line if its customer is found in Sage
    ''' and no sales order with that URN exists yet
    ''' </summary>
    ''' <param name="stratOrderLine">a IxnorexOrderLineTO representing one line with a unique URN and line Id</param>
    ''' <returns></returns>
    Private Function getSalesOrderFromStratOrder(ByVal stratOrderLine As IxnorexOrderLineTO) As SalesOrderFunctions.SalesOrder

        ' The customer is found by matching its analysis field against the line's custId as a
        ' string. If no customer matches, the method logs and returns Nothing.
        Dim salesOrder As SalesOrderFunctions.SalesOrder = Nothing

        With stratOrderLine
            'first get customer. If they exist get ACCOUNT_REF. 
            Dim cust As Customer = Customer.findByAnalysis1(CStr(.custId))

            If cust Is Nothing Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54021810) & CStr(.urn) & StringTable.GetString(-54021715) & CStr(.custId) & StringTable.GetString(-54301379), 18113, 0, 0)
            ElseIf SalesOrderFunctions.SalesOrder.findByNotes1(CStr(.urn)) IsNot Nothing Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54021810) & CStr(.urn) & StringTable.GetString(-54021670), 18116, 0, 0)
            Else
                ' The order takes its account ref from the matched customer, not from the order
                ' line.
                salesOrder = New SalesOrderFunctions.SalesOrder(stratOrderLine, cust.ACCOUNT_REF)

            End If

        End With

        Return salesOrder

    End Function

    ''' <summary>
    ''' Given a list of ixnorex customer create a Sage cust for each and assign the sage account ref 
    ''' </summary>
    ''' <param name="stratCust">list of customers from ixnorex</param>
    Private Function sendCustomerToSage(ByVal stratCust As List(Of IxnorexCustomerTO)) As Dictionary(Of Long, String)

        ' When the customer list cannot be loaded, no customer is sent and an empty map is
        ' returned. Otherwise a customer whose ref is in the loaded code list is updated and any
        ' other customer is created. The pairing is recorded in both cases, even if the create or
        ' update failed and returned False.
        Dim ipaCustDic As New Dictionary(Of Long, String)

        If checkCustomersAreLoadedIntoSageCustomerList() Then
            For Each stCust As IxnorexCustomerTO In stratCust

                Dim cust As New Customer(stCust)

                ' Because VB string comparison treats Nothing as equal to String.Empty, customers
                ' with an empty or missing ref are left out of both the transfer and the map.
                If cust.ACCOUNT_REF <> String.Empty Then

                    If Customer.customerCodeListContainsAccountRef(cust.ACCOUNT_REF) Then
                        'if customer ref is in customer list of refs then update sale record
                        updateCustomerRecordInSage(cust)
                    Else
                        'if ref not in list then create customer
                        createCustomerInSage(cust)
                    End If

                    ' Dictionary.Add throws ArgumentException if two rows share an ipaCustId. That
                    ' exception ends this pass through the Catch in sendLiveToSage.
                    ipaCustDic.Add(stCust.ipaCustId, cust.ACCOUNT_REF)
                End If

            Next stCust

        End If

        Return ipaCustDic

    End Function

    ''' <summary>
    ''' Runs createSalesRecord under RetryingRunner.ExecuteGuarded. After success, the new ref is
    ''' added to the cached code list, so a later row in the same pass with that ref goes to
    ''' updateCustomerRecordInSage instead of a second create. An InvalidRecordException is logged
    ''' as a warning and any other exception as an error; both return False.
    ''' </summary>
    Private Function createCustomerInSage(ByVal cust As Customer) As Boolean

        Dim customerOK As Boolean = False

        Try
            RetryingRunner.ExecuteGuarded(New RetryingRunner.WorkItem(AddressOf cust.createSalesRecord), ModuleNameHelper.ModuleKind.CUSTOMER_PROCESSING, "New Customer", StringTable.GetString(-54337788) & cust.ACCOUNT_REF & StringTable.GetString(-54320286), StringTable.GetString(-54337788) & cust.ACCOUNT_REF & StringTable.GetString(-54320198), 0, StartupCoordinator.GetThreadContext(), True)

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Sage Customer record with an account ref of: " & cust.ACCOUNT_REF & StringTable.GetString(-54301379), 18104, 0, 0)

            'ensure the customer code just created is added to the customer list for use in record processing
            cust.ensureCustomerIsInList()

            customerOK = True

        Catch ex As InvalidRecordException
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54022109) & ex.ToString & ". Attempting to continue", 18101, 0, 0)

        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Caught an exception in createCustomerInSage. type " & ex.GetType.Name & ", " & ex.Message & ex.StackTrace, 18102, 0, 0)

        End Try

        Return customerOK

    End Function

    ''' <summary>
    ''' Throws after logging for None or for any member missing from _pubcodeDic.
    ''' postAdCodeOrdersToSage skips None before calling this.
    ''' </summary>
    Private Function getIpaCodeFromPublication(ByVal pub As Publication) As String

        Dim ipaCode As String = String.Empty

        If Not _pubcodeDic.TryGetValue(pub, ipaCode) Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Could not find corresponding Ixnorex code for enumerated type: " & pub.ToString & ", recieved from publication in ixnorexDS. Throwing exception ", 17711, 0, 0)
            Throw New NotImplementedException("Could not find corresponding Ixnorex code for enumerated type: " & pub.ToString)
        End If
        Return ipaCode

    End Function

    ''' <summary>
    ''' Same contract as getIpaCodeFromPublication, against _pubcodeDicInt. Its result decides which
    ''' lines count toward a publication.
    ''' </summary>
    Private Function getPayTypeVatValueFromPublication(ByVal pub As Publication) As String

        Dim payTypeVatValue As String = String.Empty

        If Not _pubcodeDicInt.TryGetValue(pub, payTypeVatValue) Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Could not find corresponding Ixnorex code for enumerated type: " & pub.ToString & StringTable.GetString(-54030472), 17712, 0, 0)
            Throw New NotImplementedException("Could not find corresponding Ixnorex code for enumerated type: " & pub.ToString)
        End If
        Return payTypeVatValue

    End Function

    ''' <summary>
    ''' Same contract again, against _salesRepDic. Its result is the code on the net invoice lines.
    ''' </summary>
    Private Function getSalesRepFromPublication(ByVal pub As Publication) As String

        Dim salesRep As String = String.Empty

        If Not _salesRepDic.TryGetValue(pub, salesRep) Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Could not find corresponding Ixnorex code for enumerated type: " & pub.ToString & StringTable.GetString(-54030519), 17713, 0, 0)
            Throw New NotImplementedException("Could not find corresponding Ixnorex code for enumerated type: " & pub.ToString)
        End If
        Return salesRep

    End Function

    ''' <summary>
    ''' Create a journal in Sage and handle success cases 
    ''' </summary> 
    Private Function createJournalInSage(ByVal header As HeaderData) As Boolean
        ' Runs header.createJournalInSage under ExecuteGuarded. It returns True only when the
        ' guarded call returns. InvalidRecordException is logged as a warning and any other
        ' exception as an error; both are swallowed.
        Dim journalCreated As Boolean = False
        Try
            RetryingRunner.ExecuteGuarded(New RetryingRunner.WorkItem(AddressOf header.createJournalInSage), ModuleNameHelper.ModuleKind.CUSTOMER_PROCESSING, "Making journal", "Making Journal", "Journal created successfully", 0, StartupCoordinator.GetThreadContext(), True)

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "journal successfully created in Sage with a Guid of: " & header.type & StringTable.GetString(-54030834), 18501, 0, 0)

            journalCreated = True

        Catch ex As InvalidRecordException
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54022109) & ex.ToString & ". Attempting to continue", 18502, 0, 0)

        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Caught an exception in createJournalInSage. type " & ex.GetType.Name & ", " & ex.Message & ex.StackTrace, 18503, 0, 0)

        End Try

        Return journalCreated
    End Function

    ''' <summary>
    ''' Failures are logged with event 18121 and not rethrown, so the caller continues with the next
    ''' publication.
    ''' </summary>
    Private Function createInvoiceInSage(ByVal inv As SalesInvoiceFunctions.Invoice) As Boolean

        Dim invoiceOK As Boolean = False

        Try
            RetryingRunner.ExecuteGuarded(New RetryingRunner.WorkItem(AddressOf inv.createInvoice), ModuleNameHelper.ModuleKind.CUSTOMER_PROCESSING, "Sales Invoice Insert", StringTable.GetString(-54270025) & inv.ACCOUNT_REF & StringTable.GetString(-54337897), StringTable.GetString(-54270025) & inv.ACCOUNT_REF & StringTable.GetString(-54337814), 0, StartupCoordinator.GetThreadContext(), True)

        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Caught an exception in createInvoiceInSage. type " & ex.GetType.Name & ", " & ex.Message & ex.StackTrace, 18121, 0, 0)

        End Try

        Return invoiceOK

    End Function

    ''' <summary>
    ''' For each publication, total the order lines and create an invoice with net and agency lines
    ''' for the non VAT and the VAT amounts.
    ''' </summary>
    ''' <param name="stratOrders"></param>
    Private Sub postAdCodeOrdersToSage(ByVal stratOrders As List(Of IxnorexOrderLineTO))

        ' Enum.GetValues yields members in declaration order, so publications are posted from
        ' Accomodation through Supplement. Example: a publication has two lines. One has the
        ' compared vat value, net 50 and agency 5; the other has a different vat, net 30 and
        ' agency 3. The totals are then netValue 50, agencyNetValue 5, vatValue 30 and
        ' agencyVatValue 3.
        Dim pubInvoice As SalesInvoiceFunctions.Invoice

        For Each pub As Publication In [Enum].GetValues(GetType(Publication))

            If pub <> Publication.None Then

                ' All three lookups run before the totals are summed. An unmapped member throws
                ' out of the loop, which leaves later publications unposted and, through
                ' sendOrdersToSage, every line unmarked.
                Dim payTypeVatValue As String = getPayTypeVatValueFromPublication(pub)
                Dim netValue, vatValue As Decimal
                Dim salesRep As String = getSalesRepFromPublication(pub)
                Dim ipaCode As String = getIpaCodeFromPublication(pub)

                ' Each line's Decimal is summed exactly. Lines whose vat equals the table value
                ' go to the net bucket, and every other vat value goes to the VAT bucket.
                netValue = stratOrders.Sum(Function(c) CDec(IIf(c.vat = StringTable.GetString(-54393752) AndAlso c.publication = payTypeVatValue, c.netAmount, 0)))
                vatValue = stratOrders.Sum(Function(c) CDec(IIf(c.vat <> StringTable.GetString(-54393752) AndAlso c.publication = payTypeVatValue, c.netAmount, 0)))
                Dim agencyNetValue As Decimal = stratOrders.Sum(Function(c) CDec(IIf(c.vat = StringTable.GetString(-54393752) AndAlso c.publication = payTypeVatValue, c.agencyAmount, 0)))
                Dim agencyVatValue As Decimal = stratOrders.Sum(Function(c) CDec(IIf(c.vat <> StringTable.GetString(-54393752) AndAlso c.publication = payTypeVatValue, c.agencyAmount, 0)))
                ' Supplies the header data for the invoice. It is Nothing only when no line
                ' matches this publication, and in that case both totals are zero and no invoice
                ' is built.
                Dim prevStratObj As IxnorexOrderLineTO = stratOrders.FirstOrDefault(Function(c) c.publication = payTypeVatValue)

                ' A publication whose lines cancel out in both buckets gets no invoice, for
                ' example net amounts of +40 and -40 with the same vat value.
                If netValue <> 0 OrElse vatValue <> 0 Then
                    pubInvoice = New SalesInvoiceFunctions.Invoice(prevStratObj, CStr(_stratPayTypeID))

                    If netValue <> 0 Then
                        ' The fourth argument marks the bucket: True for the net bucket here and
                        ' False for the VAT bucket below. The net line carries the sales rep code
                        ' and the agency line carries the publication code.
                        Dim lineItemNet As New LineItem(pubInvoice, pub.ToString, salesRep, True, netValue)
                        Dim lineItemAgency As New LineItem(pubInvoice, pub.ToString, ipaCode, True, agencyNetValue)

                        pubInvoice.lineItems.Add(lineItemNet)
                        pubInvoice.lineItems.Add(lineItemAgency)

                        createInvoiceInSage(pubInvoice)
                    End If

                    If vatValue <> 0 Then
                        ' These VAT-bucket lines are added to the same invoice object that already
                        ' holds the net-bucket lines, when both totals are non-zero.
                        Dim lineItemNet As New LineItem(pubInvoice, pub.ToString, salesRep, False, vatValue)
                        Dim lineItemAgency As New LineItem(pubInvoice, pub.ToString, ipaCode, False, agencyVatValue)

                        pubInvoice.lineItems.Add(lineItemNet)
                        pubInvoice.lineItems.Add(lineItemAgency)
                    End If

                    ' Runs for every invoice built in this branch, after the VAT lines have been
                    ' added if there were any.
                    createInvoiceInSage(pubInvoice)
                End If

            End If

        Next

    End Sub

    ''' <summary>
    ''' The sign of the amount chooses between two string table entries for type: zero and positive
    ''' amounts take the first, negative amounts the second. Each call builds one journal with a
    ''' single split and hands it to createJournalInSage, which logs failures and does not rethrow
    ''' them.
    ''' </summary>
    Private Sub postTransactionToSage(ByVal type As String, ByVal amount As Decimal, ByVal isNetAmount As Boolean)

        If amount >= 0 Then
            type = StringTable.GetString(-54030703)
        Else
            type = StringTable.GetString(-54030710)
        End If

        Dim header As New HeaderData(16, "2")

        Dim split As New SplitData(CStr(isNetAmount), Convert.ToBoolean(amount), CDec(type))
        header.splits.Add(split)

        createJournalInSage(header)

    End Sub

    ''' <summary>
    ''' These lines are created as a journal with nominal codes in Sage
    ''' </summary>
    ''' <param name="stratOrders"></param>
    Private Sub postNonAdCodeOrdersToSage(ByVal stratOrders As List(Of IxnorexOrderLineTO))

        ' These totals are Integers. CInt rounds each line's Decimal to the nearest integer, with
        ' halves going to the even neighbour, before the sum. For example, agency amounts 9.99 and
        ' 8.5 add up to 10 + 8 = 18, not 18.49.
        Dim nonVatAgencyAmount As Integer
        Dim nonVatNetAmount As Integer
        Dim vatNetAmount As Integer

        Dim payTypeNetText As String = StringTable.GetString(-54030703)
        Dim payTypeVatText As String = StringTable.GetString(-54030710)

        Dim netAmountNominalCodeText As String = StringTable.GetString(-54030713)
        Dim subAmountsNominalCodeText As String = StringTable.GetString(-54030608)

        nonVatNetAmount = stratOrders.Sum(Function(c) CInt(IIf(c.vat = StringTable.GetString(-54393752), c.netAmount, 0)))
        vatNetAmount = stratOrders.Sum(Function(c) CInt(IIf(c.vat <> StringTable.GetString(-54393752), c.netAmount, 0)))
        nonVatAgencyAmount = stratOrders.Sum(Function(c) CInt(IIf(c.vat = StringTable.GetString(-54393752), c.agencyAmount, 0)))
        Dim vatAgencyAmount As Integer = stratOrders.Sum(Function(c) CInt(IIf(c.vat <> StringTable.GetString(-54393752), c.agencyAmount, 0)))

        ' Each bucket posts four journals in pairs of opposite sign. For example, a net total of
        ' 99 posts 99 and then -99, and an agency total of 10 posts 10 and then -10. A bucket
        ' whose net total is zero posts nothing, even if its agency total is not zero.
        If nonVatNetAmount <> 0 Then
            postTransactionToSage(payTypeNetText, nonVatNetAmount, True)
            postTransactionToSage(payTypeVatText, -nonVatNetAmount, True)
            postTransactionToSage(netAmountNominalCodeText, nonVatAgencyAmount, True)
            postTransactionToSage(subAmountsNominalCodeText, -nonVatAgencyAmount, True)
        End If

        If vatNetAmount <> 0 Then
            postTransactionToSage(payTypeNetText, vatNetAmount, False)
            postTransactionToSage(payTypeVatText, -vatNetAmount, False)
            postTransactionToSage(netAmountNominalCodeText, vatAgencyAmount, False)
            postTransactionToSage(subAmountsNominalCodeText, -vatAgencyAmount, False)
        End If

    End Sub

    ''' <summary>
    ''' Runs salesOrder.createInvoice under ExecuteGuarded. Exceptions are logged with event 18120
    ''' and swallowed, so the caller moves on to the next order.
    ''' </summary>
    Private Function makeSalesOrderOverSea(ByVal salesOrder As SalesOrderFunctions.SalesOrder) As Boolean

        Dim salesOrderOK As Boolean = False

        Try
            RetryingRunner.ExecuteGuarded(New RetryingRunner.WorkItem(AddressOf salesOrder.createInvoice), ModuleNameHelper.ModuleKind.CUSTOMER_PROCESSING, "Sales Invoice Insert", StringTable.GetString(-54270025) & salesOrder.ACCOUNT_REF & StringTable.GetString(-54337897), StringTable.GetString(-54270025) & salesOrder.ACCOUNT_REF & StringTable.GetString(-54337814), 0, StartupCoordinator.GetThreadContext(), True)

        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Caught an exception in makeSalesRecord. type " & ex.GetType.Name & ", " & ex.Message & ex.StackTrace, 18120, 0, 0)

        End Try

        Return salesOrderOK

    End Function

    ''' <summary>
    ''' SalesOrder job
    ''' </summary>
    ''' <param name="stratOrders"></param>
    Private Sub makeOrdersOverSeaForTest(ByVal stratOrders As List(Of IxnorexOrderLineTO))

        'group by urn and then order by line
        Dim ordersGroupedByURN As List(Of List(Of IxnorexOrderLineTO)) = getOrdersGroupedByURN(stratOrders)

        ' Groups whose customer was missing, or whose URN already had an order, are not in this
        ' list.
        Dim SalesOrders As List(Of SalesOrderFunctions.SalesOrder) = getSalesOrdersFromOrderLines(ordersGroupedByURN)

        'Send salesOrders to sage
        For Each so As SalesOrderFunctions.SalesOrder In SalesOrders
            makeSalesOrderOverSea(so)
        Next

    End Sub

    ''' <summary>
    ''' Unlike the grouped path, this path does no customer lookup and no check for an existing
    ''' order with the same URN. Every line passed in is sent as a separate sales order.
    ''' </summary>
    Private Sub makeAdvertOrdersOverSeaForTest(ByVal stratOrders As List(Of IxnorexOrderLineTO))

        For Each orderLine As IxnorexOrderLineTO In stratOrders
            Dim so As New SalesOrderFunctions.SalesOrder(orderLine, StringTable.GetString(-54031041))
            makeSalesOrderOverSea(so)
        Next

    End Sub

    Private Function getCustomersForTest() As List(Of IxnorexCustomerTO)
        Dim paramList As New List(Of KeyValuePair(Of String, Object))

        Return masterConn.QueryList(Of IxnorexCustomerTO)(
            AddressOf IxnorexCustomerTO.callConstructor, "getIxnorexDataForSageCustomer",
            True, paramList)

    End Function

    ''' <summary>
    ''' Order lines used for testing the order processing
    ''' </summary>
    ''' <param name="dateOfOrder"></param>
    ''' <returns>the test order lines ordered by line id</returns>
    Private Function getOrderLineTo(ByVal dateOfOrder As String) As List(Of IxnorexOrderLineTO)

        ' Both built lines below share URN 99999, so grouping would place them in one group.
        ' testLineOne's publication uses the same table entry as the Herald value in
        ' _pubcodeDicInt, and testLineTwo's uses the Focus entry. In postAdCodeOrdersToSage,
        ' Herald therefore gets netValue 99 and agencyNetValue 9.99 from line one, because its vat
        ' uses the compared entry. Focus gets vatValue 88 and agencyVatValue 8.88 from line two
        ' when its vat string differs from the compared one.
        Dim testParamList As New List(Of KeyValuePair(Of String, Object))
        testParamList.Add(New KeyValuePair(Of String, Object)(StringTable.GetString(-54031094), StringTable.GetString(-54429656)))
        testParamList.Add(New KeyValuePair(Of String, Object)(StringTable.GetString(-54030980), StringTable.GetString(-54393752)))
        testParamList.Add(New KeyValuePair(Of String, Object)(StringTable.GetString(-54030999), dateOfOrder))

        masterConn.QueryList(Of IxnorexOrderLineTO)(
            AddressOf IxnorexOrderLineTO.callConstructor, "getIxnorexOrderLinesForSage",
            True, testParamList)

        Dim testLineOne As New IxnorexOrderLineTO()
        testLineOne.urn = 99999
        testLineOne.lineId = 1
        testLineOne.financeAccount = StringTable.GetString(-54031039)
        testLineOne.custId = 52157
        testLineOne.company = StringTable.GetString(-54030915)
        testLineOne.addressOne = StringTable.GetString(-54030940)
        testLineOne.addressTwo = StringTable.GetString(-54030954)
        testLineOne.addressThree = StringTable.GetString(-54030856)
        testLineOne.addressFour = StringTable.GetString(-54030870)
        testLineOne.addressFive = StringTable.GetString(-54030884)
        testLineOne.email = StringTable.GetString(-54030898)
        testLineOne.payType = StringTable.GetString(-54424694)
        testLineOne.classification = 907
        testLineOne.poNumber = StringTable.GetString(-54031308)
        testLineOne.narrativeLine = StringTable.GetString(-54031336)
        testLineOne.netAmount = 99D
        testLineOne.quantity = StringTable.GetString(-54031347)
        testLineOne.agencyAmount = 9.99D
        testLineOne.vat = StringTable.GetString(-54393752)
        testLineOne.publication = StringTable.GetString(-54424588)
        ' CDate parses the table string with the current culture and throws InvalidCastException
        ' if it cannot.
        testLineOne.dateOfInsert = CDate(StringTable.GetString(-54031245))
        testLineOne.operatorFromSQL = StringTable.GetString(-54031279)
        testLineOne.salesRep = StringTable.GetString(-54031283)

        Dim testLineTwo As New IxnorexOrderLineTO()
        testLineTwo.urn = 99999
        testLineTwo.lineId = 2
        testLineTwo.financeAccount = StringTable.GetString(-54031039)
        testLineTwo.custId = 52157
        testLineTwo.company = StringTable.GetString(-54030915)
        testLineTwo.addressOne = StringTable.GetString(-54030940)
        testLineTwo.addressTwo = StringTable.GetString(-54030954)
        testLineTwo.addressThree = StringTable.GetString(-54030856)
        testLineTwo.addressFour = StringTable.GetString(-54030870)
        testLineTwo.addressFive = StringTable.GetString(-54030884)
        testLineTwo.email = StringTable.GetString(-54030898)
        testLineTwo.payType = StringTable.GetString(-54424694)
        testLineTwo.classification = 907
        testLineTwo.poNumber = StringTable.GetString(-54031308)
        testLineTwo.narrativeLine = StringTable.GetString(-54031176)
        testLineTwo.netAmount = 88D
        testLineTwo.quantity = StringTable.GetString(-54031347)
        testLineTwo.agencyAmount = 8.88D
        testLineTwo.vat = StringTable.GetString(-54337013)
        testLineTwo.publication = StringTable.GetString(-54424702)
        testLineTwo.dateOfInsert = CDate(StringTable.GetString(-54031188))
        testLineTwo.operatorFromSQL = StringTable.GetString(-54031279)
        testLineTwo.salesRep = StringTable.GetString(-54031283)

        Dim ixnorexOrders As New List(Of IxnorexOrderLineTO)
        ixnorexOrders.Add(testLineOne)
        ixnorexOrders.Add(testLineTwo)

        ' Sorting by lineId alone is enough here because both lines share one URN.
        Return ixnorexOrders.OrderBy(Function(s) s.lineId).ToList()
    End Function

    Private Function getOrderLinesFromStoredProcedure(ByVal dateOfOrder As String) As List(Of IxnorexOrderLineTO)

        ' The second parameter's value is the same table entry that postAdCodeOrdersToSage
        ' compares each line's vat against.
        Dim paramList As New List(Of KeyValuePair(Of String, Object))
        paramList.Add(New KeyValuePair(Of String, Object)(StringTable.GetString(-54031094), StringTable.GetString(-54424694)))
        paramList.Add(New KeyValuePair(Of String, Object)(StringTable.GetString(-54030980), StringTable.GetString(-54393752)))
        paramList.Add(New KeyValuePair(Of String, Object)(StringTable.GetString(-54030999), dateOfOrder))

        Dim ixnorexOrders As List(Of IxnorexOrderLineTO) = masterConn.QueryList(Of IxnorexOrderLineTO)(
            AddressOf IxnorexOrderLineTO.callConstructor, "getIxnorexOrderLinesForSage",
            True, paramList)

        ' Sorting by URN and then lineId keeps a URN's lines together, because
        ' getOrdersGroupedByURN groups adjacent lines only.
        Return ixnorexOrders.OrderBy(Function(m) m.urn).ThenBy(Function(m) m.lineId).ToList()

    End Function

    ''' <summary>
    ''' Builds two lines the same way as getOrderLineTo. Their publication fields use table entries
    ''' that are not in _pubcodeDicInt. These lines only reach makeAdvertOrdersOverSeaForTest, which
    ''' does not group them.
    ''' </summary>
    Private Function getAdvertOrderLinesFromStoredProcedure(ByVal dateOfOrder As String) As List(Of IxnorexOrderLineTO)

        Dim testParamList As New List(Of KeyValuePair(Of String, Object))
        testParamList.Add(New KeyValuePair(Of String, Object)(StringTable.GetString(-54031094), StringTable.GetString(-54429672)))
        testParamList.Add(New KeyValuePair(Of String, Object)(StringTable.GetString(-54030980), StringTable.GetString(-54393752)))
        testParamList.Add(New KeyValuePair(Of String, Object)(StringTable.GetString(-54030999), dateOfOrder))

        masterConn.QueryList(Of IxnorexOrderLineTO)(
            AddressOf IxnorexOrderLineTO.callConstructor, "getIxnorexOrderLinesForSage",
            True, testParamList)

        Dim testLineOne As New IxnorexOrderLineTO()
        testLineOne.urn = 99999
        testLineOne.lineId = 1
        testLineOne.financeAccount = StringTable.GetString(-54031039)
        testLineOne.custId = 52157
        testLineOne.company = StringTable.GetString(-54030915)
        testLineOne.addressOne = StringTable.GetString(-54030940)
        testLineOne.addressTwo = StringTable.GetString(-54030954)
        testLineOne.addressThree = StringTable.GetString(-54030856)
        testLineOne.addressFour = StringTable.GetString(-54030870)
        testLineOne.addressFive = StringTable.GetString(-54030884)
        testLineOne.email = StringTable.GetString(-54030898)
        testLineOne.payType = StringTable.GetString(-54424694)
        testLineOne.classification = 907
        testLineOne.poNumber = StringTable.GetString(-54031308)
        testLineOne.narrativeLine = StringTable.GetString(-54031336)
        testLineOne.netAmount = 99D
        testLineOne.quantity = StringTable.GetString(-54031347)
        testLineOne.agencyAmount = 9.99D
        testLineOne.vat = StringTable.GetString(-54393752)
        testLineOne.publication = StringTable.GetString(-54031222)
        testLineOne.dateOfInsert = CDate(StringTable.GetString(-54031245))
        testLineOne.operatorFromSQL = StringTable.GetString(-54031279)
        testLineOne.salesRep = StringTable.GetString(-54031283)

        Dim testLineTwo As New IxnorexOrderLineTO()
        testLineTwo.urn = 99999
        testLineTwo.lineId = 2
        testLineTwo.financeAccount = StringTable.GetString(-54031039)
        testLineTwo.custId = 52157
        testLineTwo.company = StringTable.GetString(-54030915)
        testLineTwo.addressOne = StringTable.GetString(-54030940)
        testLineTwo.addressTwo = StringTable.GetString(-54030954)
        testLineTwo.addressThree = StringTable.GetString(-54030856)
        testLineTwo.addressFour = StringTable.GetString(-54030870)
        testLineTwo.addressFive = StringTable.GetString(-54030884)
        testLineTwo.email = StringTable.GetString(-54030898)
        testLineTwo.payType = StringTable.GetString(-54424694)
        testLineTwo.classification = 907
        testLineTwo.poNumber = StringTable.GetString(-54031308)
        testLineTwo.narrativeLine = StringTable.GetString(-54031176)
        testLineTwo.netAmount = 88D
        testLineTwo.quantity = StringTable.GetString(-54031347)
        testLineTwo.agencyAmount = 8.88D
        testLineTwo.vat = StringTable.GetString(-54337013)
        testLineTwo.publication = StringTable.GetString(-54031226)
        testLineTwo.dateOfInsert = CDate(StringTable.GetString(-54031188))
        testLineTwo.operatorFromSQL = StringTable.GetString(-54031279)
        testLineTwo.salesRep = StringTable.GetString(-54031283)

        Dim ixnorexOrders As New List(Of IxnorexOrderLineTO)
        ixnorexOrders.Add(testLineOne)
        ixnorexOrders.Add(testLineTwo)

        Return ixnorexOrders.OrderBy(Function(s) s.lineId).ToList()

    End Function

    Private Function checkCustomersAreLoadedIntoSageCustomerList() As Boolean

        ' A Nullable Boolean, where Nothing means not yet decided. The loop exits only after a
        ' value is set, so .Value at the end always has one.
        Dim customerListLoaded As Boolean?

        If Customer.isCustomerListLoaded Then

            customerListLoaded = True

        Else

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Loading customer code list", 18106, 29, 0)

            ' Makes up to 20 load attempts, with a 10,000 ms sleep after each failed attempt
            ' except the last. That is 19 sleeps, or at least 190 seconds, before giving up.
            Dim tries As Integer = 0
            Do
                tries += 1

                ' Replaces the cached customer list with every customer whose ACCOUNT_REF is not
                ' null, then tests whether the load took effect.
                Customer.setCustomers(SageDataCache(Of List(Of Customer)).Fetch("Customer.ACCOUNT_REF is not null"), True, True)

                If Customer.isCustomerListLoaded Then

                    customerListLoaded = True

                ElseIf tries = 20 Then
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Failed to load customer list to update sales record", 18107, 29, 0)
                    customerListLoaded = False
                End If

                If customerListLoaded IsNot Nothing Then Exit Do

                Threading.Thread.Sleep(10000)
            Loop

        End If

        Return customerListLoaded.Value

    End Function

    ''' <summary>
    ''' Builds one transfer object per ref from the matching Customer record. Such objects have
    ''' ipaCustId 0, and dialCode and customerNote left Nothing.
    ''' </summary>
    Private Function getCustomersToSendToSage(ByVal listOfAccountRefStrings As List(Of String)) As List(Of IxnorexCustomerTO)

        Dim custToProcess As New List(Of IxnorexCustomerTO)

        For Each finAccRef As String In listOfAccountRefStrings

            Dim c As Customer = Customer.findByAccountRef(finAccRef)
            Dim stratCust As IxnorexCustomerTO = New IxnorexCustomerTO(c)
            custToProcess.Add(stratCust)
        Next finAccRef

        Return custToProcess

    End Function

    ''' <summary>
    ''' Given the customer list, push each customer to its record.
    ''' </summary>
    Private Sub makeCustomersOverSeaForTesting(ByVal listOfStCust As List(Of IxnorexCustomerTO))

        ' Sends one UPDATE per customer with no error handling here. A failure propagates to the
        ' calling job's Catch and stops the remaining customers.
        For Each stCust As IxnorexCustomerTO In listOfStCust
            sendCustomerToSageProcess(stCust)
        Next stCust

    End Sub

    ''' <summary>
    ''' Push changes to a customer from Ixnorex to their corresponding record 
    ''' in Sage
    ''' </summary>
    ''' <param name="stCust"></param>
    Private Sub sendCustomerToSageProcess(ByVal stCust As IxnorexCustomerTO)

        ' ACCOUNT_REF is set to the same value it is matched on, so the row keeps its key. A ref
        ' with no matching row changes nothing. ANALYSIS1 receives the company value.
        Dim updateStr As String = "UPDATE customer set ACCOUNT_REF = @financeAcc, " &
                                  "ANALYSIS1 = @company, ADDRESS_LINE1 = @addrOne, ADDRESS_LINE2 = @addrTwo, " &
                                  "ADDRESS_LINE3 = @addrThree, ADDRESS_LINE4 = @addrFour, ADDRESS_LINE5 = @addrFive, " &
                                  "EMAIL_ADDRESS = @email, CONTACT_FIRSTNAME = @cntFirst, CONTACT_LASTNAME = @cntLast, " &
                                  "DIAL_CODE = @dialCode, TELEPHONE_NUMBER = @phone, ON_CREDITHOLD = @creditHold, NOTES3 = @cusNote WHERE ACCOUNT_REF = @financeAcc;"

        Dim paramList As New List(Of KeyValuePair(Of String, Object))

        paramList.Add(New KeyValuePair(Of String, Object)("financeAcc", stCust.sageAccNo))
        paramList.Add(New KeyValuePair(Of String, Object)("company", stCust.company))
        paramList.Add(New KeyValuePair(Of String, Object)("addrOne", stCust.addressOne))
        paramList.Add(New KeyValuePair(Of String, Object)("addrTwo", stCust.addressTwo))
        paramList.Add(New KeyValuePair(Of String, Object)("addrThree", stCust.addressThree))
        paramList.Add(New KeyValuePair(Of String, Object)("addrFour", stCust.addressFour))
        paramList.Add(New KeyValuePair(Of String, Object)("addrFive", stCust.addressFive))
        paramList.Add(New KeyValuePair(Of String, Object)("email", stCust.email))
        paramList.Add(New KeyValuePair(Of String, Object)("cntFirst", stCust.contactFirstName))
        paramList.Add(New KeyValuePair(Of String, Object)("cntLast", stCust.contactLastName))
        paramList.Add(New KeyValuePair(Of String, Object)("dialCode", stCust.dialCode))
        paramList.Add(New KeyValuePair(Of String, Object)("phone", stCust.telephoneNumber))
        paramList.Add(New KeyValuePair(Of String, Object)("creditHold", stCust.onCreditHold))
        paramList.Add(New KeyValuePair(Of String, Object)("cusNote", stCust.customerNote))

        masterConn.ExecuteCommand(updateStr, True, paramList)

    End Sub

    ''' <summary>
    ''' Runs one command per id, each with a single parameter. A repeated id runs the command again.
    ''' </summary>
    Private Sub markOrderLinesAsProcessed(ByVal lineIds As List(Of Integer))

        For Each lineId As Integer In lineIds
            Dim paramList As New List(Of KeyValuePair(Of String, Object))
            paramList.Add(New KeyValuePair(Of String, Object)(StringTable.GetString(-54031410), lineId))

            masterConn.ExecuteCommand(StringTable.GetString(-54031811), True, paramList)
        Next

    End Sub

    ''' <summary>
    ''' For each pair, writes the account ref into the source customer row whose ip_code equals the
    ''' key. Rows with no matching ip_code are left unchanged.
    ''' </summary>
    Private Sub sendSalesRecordToSage(ByVal ipaCustDic As Dictionary(Of Long, String))

        For Each ipaCust As KeyValuePair(Of Long, String) In ipaCustDic
            Dim paramList As New List(Of KeyValuePair(Of String, Object))
            paramList.Add(New KeyValuePair(Of String, Object)("ipacode_q", ipaCust.Key))
            paramList.Add(New KeyValuePair(Of String, Object)("financeAcc", ipaCust.Value))

            masterConn.ExecuteCommand("update customer set ACCOUNT_REF = @financeAcc where ip_code = @ipacode_q", True, paramList)
        Next

    End Sub

    ''' <summary>
    ''' The licence is checked once. If the operation is unlicensed, the method returns at once;
    ''' otherwise the loop never exits by itself.
    ''' </summary>
    Private Sub runJobs()

        If Licence.getLicence().isOperationLicensed(Operation.getOperationById(OperationId.IXNOREX_HERALD_SAGE_INTEGRATION)) Then

            Dim lastDailyRun As Date = Date.MinValue

            Do
                ' The first pass runs the daily job. Later passes on the same date skip it, and
                ' the first pass after the date changes runs it again, always before that pass's
                ' live job.
                If lastDailyRun = Date.MinValue OrElse lastDailyRun <> Today Then
                    lastDailyRun = Today

                    Dim dailyThread As New Threading.Thread(AddressOf sendDailyOrdersToSage) With {
                        .Name = StringTable.GetString(-54031749),
                        .IsBackground = True
                    }
                    dailyThread.Start()
                    ' Join blocks until the daily job ends, so the live job never starts while
                    ' masterConn is still in use.
                    dailyThread.Join()
                End If

                Dim liveThread As New Threading.Thread(AddressOf sendLiveToSage) With {
                    .Name = StringTable.GetString(-54031749),
                    .IsBackground = True
                }
                liveThread.Start()
                liveThread.Join()

                ' Forces a collection after each full pass, before the wait.
                GC.Collect()

                ' The five-argument TimeSpan takes days, hours, minutes, seconds and milliseconds,
                ' so the setting is read as minutes. With a setting of 90, Hours is 1 and Minutes
                ' is 30 in the log line, plus the random seconds.
                Dim waitTime As New TimeSpan(0, 0, AdvantageCommonCode.Settings.getNumericValue(StringTable.GetString(-54004693)), SystemHelpers.NextRandom(0, 59), SystemHelpers.NextRandom(0, 999))

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54031769) & CStr(waitTime.Hours) & StringTable.GetString(-54302082) & CStr(waitTime.Minutes) & StringTable.GetString(-54302100) & CStr(waitTime.Seconds) & StringTable.GetString(-54302116), 62704, 0, 0)

                Threading.Thread.Sleep(waitTime)
            Loop

        End If

    End Sub

    Private Sub sendCustomerOnCreditHoldToSage(ByVal customerOnCreditHoldInSage As Customer)


    End Sub

    ''' <summary>
    ''' Update the Sage sales record of a customer that is already in the Sage customer list
    ''' </summary>
    ''' <param name="cusToBeUpdated"></param>
    Private Function updateCustomerRecordInSage(ByVal cusToBeUpdated As Customer) As Boolean

        ' Checks list membership again even though sendCustomerToSage already did, and logs an
        ' error when the ref is absent. The lambda adapts updateSalesRecord(False) to the
        ' parameterless WorkItem. The method returns True only after the guarded update returns.
        Dim customerUpdated As Boolean = False

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54337629) & cusToBeUpdated.ACCOUNT_REF & StringTable.GetString(-54301379), 18109, 29, 0)

        If Not Customer.customerCodeListContainsAccountRef(cusToBeUpdated.ACCOUNT_REF) Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54337553) & cusToBeUpdated.ACCOUNT_REF & StringTable.GetString(-54300677), 18110, 29, 0)
        Else
            Try
                RetryingRunner.ExecuteGuarded(New RetryingRunner.WorkItem(Sub() cusToBeUpdated.updateSalesRecord(False)), ModuleNameHelper.ModuleKind.CUSTOMER_PROCESSING, StringTable.GetString(-54337590), StringTable.GetString(-54337788) & cusToBeUpdated.ACCOUNT_REF & StringTable.GetString(-54313286), StringTable.GetString(-54337788) & cusToBeUpdated.ACCOUNT_REF & StringTable.GetString(-54337995), 0, StartupCoordinator.GetThreadContext(), True)

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54337942) & cusToBeUpdated.ACCOUNT_REF & StringTable.GetString(-54301379), 18111, 0, 0)

                customerUpdated = True

            Catch ex As InvalidRecordException
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54022109) & ex.ToString & ". Attempting to continue", 18112, 0, 0)

            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54337860) & ex.ToString, 0, 0, 0)

            End Try
        End If

        Return customerUpdated

    End Function

    ''' <summary>
    ''' Does for each ref what getCustomersToSendToSage and makeCustomersOverSeaForTesting do
    ''' together, one ref at a time.
    ''' </summary>
    Private Sub sendCustomersToSageOverSea(ByVal accRefsForOrderFromFinAccs As List(Of String))

        For Each accountRef As String In accRefsForOrderFromFinAccs

            Dim c As Customer = Customer.findByAccountRef(accountRef)
            Dim stratCust As New IxnorexCustomerTO(c)
            sendCustomerToSageProcess(stratCust)
        Next accountRef

    End Sub

End Class

''' <summary>
''' One customer as the ixnorex stored procedure returns it, or as it is read back from an
''' accounts customer record.
''' </summary>
Public NotInheritable Class IxnorexCustomerTO
    ''' <summary>
    ''' The key in the map that sendCustomerToSage returns. It stays 0 when the object is built from
    ''' a Customer.
    ''' </summary>
    Public Property ipaCustId As Long
    Public Property sageAccNo As String
    Public Property company As String
    Public Property addressOne As String
    Public Property addressTwo As String
    Public Property addressThree As String
    Public Property addressFour As String
    Public Property addressFive As String
    Public Property email As String
    Public Property contactFirstName As String
    Public Property contactLastName As String
    Public Property dialCode As String
    Public Property telephoneNumber As String
    ''' <summary>
    ''' Bound to ON_CREDITHOLD by sendCustomerToSageProcess.
    ''' </summary>
    Public Property onCreditHold As Boolean
    Public Property customerNote As String

    ''' <summary>
    ''' Columns are read by position in the order of the properties above.
    ''' </summary>
    Friend Sub New(record As IDataRecord)
        ' If the procedure's column order changes, the values move into the wrong properties.
        ' Column 0 must convert to Long and column 13 to Boolean.
        ipaCustId = DataHelpers.ReadValue(record, 0)
        sageAccNo = DataHelpers.ReadValue(record, 1)
        company = DataHelpers.ReadValue(record, 2)
        addressOne = DataHelpers.ReadValue(record, 3)
        addressTwo = DataHelpers.ReadValue(record, 4)
        addressThree = DataHelpers.ReadValue(record, 5)
        addressFour = DataHelpers.ReadValue(record, 6)
        addressFive = DataHelpers.ReadValue(record, 7)
        email = DataHelpers.ReadValue(record, 8)
        contactFirstName = DataHelpers.ReadValue(record, 9)
        contactLastName = DataHelpers.ReadValue(record, 10)
        dialCode = DataHelpers.ReadValue(record, 11)
        telephoneNumber = DataHelpers.ReadValue(record, 12)
        onCreditHold = DataHelpers.ReadValue(record, 13)
        customerNote = DataHelpers.ReadValue(record, 14)
    End Sub

    ''' <summary>
    ''' The contact name is split at its first space into first and last name.
    ''' </summary>
    Friend Sub New(customer As Customer)
        sageAccNo = customer.ACCOUNT_REF
        company = customer.ANALYSIS_1
        addressOne = customer.ADDRESS_1
        addressTwo = customer.ADDRESS_2
        addressThree = customer.ADDRESS_3
        addressFour = customer.ADDRESS_4
        addressFive = customer.ADDRESS_5
        email = customer.E_MAIL
        ' A Nothing contact becomes an empty string. For example, "  A B C " gives first name "A"
        ' and last name "B C", "A" gives "A" and an empty last name, and Nothing gives two empty
        ' names.
        Dim contact As String = If(customer.CONTACT_NAME, String.Empty).Trim()
        Dim space As Integer = contact.IndexOf(" "c)
        contactFirstName = If(space < 0, contact, contact.Substring(0, space))
        contactLastName = If(space < 0, String.Empty, contact.Substring(space + 1))
        ' dialCode, customerNote and ipaCustId are not set by this constructor and keep their
        ' defaults.
        telephoneNumber = customer.TELEPHONE
        onCreditHold = customer.ACCOUNT_ON_HOLD
    End Sub

    ''' <summary>
    ''' Passed by AddressOf to QueryList, which calls it once per result row.
    ''' </summary>
    Friend Shared Function callConstructor(record As IDataRecord) As IxnorexCustomerTO
        Return New IxnorexCustomerTO(record)
    End Function
End Class
