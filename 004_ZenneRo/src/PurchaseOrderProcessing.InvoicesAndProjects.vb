Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.Serialization.Json
Imports Newtonsoft.Json
Imports System.Web
Imports AdvantageCommonCode
Imports Act.Framework
Imports AdvantageCommonCode.ListFunctions
Imports Act.Shared.Collections
Imports TuesPechkin
Imports AdvantageCommonCode.LicenceFunctions
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports AdvantageCommonCode.TransportClasses

Partial Module PurchaseOrderProcessing

    ''' <summary>
    ''' Applies invoiced split quantities to their purchase orders, decides whether each order is
    ''' now complete, saves it, and queues it for the accountancy purchase order file. Each order is
    ''' loaded once and kept in pocList, so quantities from several headers and splits build up on
    ''' the same object before any save.
    ''' </summary>
    Friend Sub ProcessInvoicedPurchaseOrders(pocs As List(Of HeaderData), user As PurchaseOrderFunctions.PurchaseOrderUserRights, departmentFilter As Integer)

        Dim pocList As New Dictionary(Of Integer, PurchaseOrderFunctions.PurchaseOrder)
        For Each hd As HeaderData In pocs


            For Each sd As SplitData In hd.splits

                Dim poc As PurchaseOrderFunctions.PurchaseOrder = Nothing
                If pocList.Keys.Contains(sd.poId) Then
                    poc = pocList(sd.poId)
                Else
                    ' An order not yet in the dictionary is fetched with the caller's department
                    ' filter and keyed by its own id. Later splits for the same order then reuse
                    ' that loaded instance.
                    poc = PurchaseOrderProcessing.GetPurchaseOrderById(sd.poId, departmentFilter)
                    pocList.Add(poc.id, poc)

                End If

                ' A poItemId of -1 stands for the order's delivery charge rather than a goods
                ' line, so it only sets deliveryInvoiced and no line quantity changes.
                If sd.poItemId = -1 Then
                    poc.deliveryInvoiced = True
                Else
                    Dim lineNumber As Integer = 0
                    For Each lineItem As LineItemFunctions.LineItem In poc.lineItems
                        ' Lines are renumbered by their position in the list, so poItemId is
                        ' matched as a zero-based index. For example, a split with poItemId 2 adds
                        ' its qtyInvoiced to the third line.
                        lineItem.ITEM_NUMBER = lineNumber
                        If lineItem.ITEM_NUMBER = sd.poItemId Then
                            lineItem.QTY_INVOICED += sd.qtyInvoiced
                        End If
                        lineNumber += 1
                    Next
                End If

            Next

        Next

        For Each poc As PurchaseOrderFunctions.PurchaseOrder In pocList.Values.ToList

            Dim orderIncomplete As Boolean = False
            ' An order counts as incomplete if any line is short on delivery or on invoicing. For
            ' example, a line with 10 ordered, 10 delivered and 8 invoiced keeps the whole order
            ' incomplete.
            For Each lineItem As LineItemFunctions.LineItem In poc.lineItems

                'GoodsReceived alone is not the factor to watch out for.  PostedStatus alone is not a factor.  The goods item could be on a complete order that's being delivered early.
                If lineItem.QTY_DELIVERED < lineItem.QTY_ORDER Or lineItem.QTY_INVOICED < lineItem.QTY_ORDER Then
                    orderIncomplete = True
                End If
            Next

            Dim auditLine As PurchaseOrderFunctions.PurchaseOrderAuthorisation = Nothing
            ' A complete order gets an audit line and is marked complete before the status change,
            ' so ChangePurchaseOrderStatus sees the completed state.
            If Not orderIncomplete Then


                auditLine = New PurchaseOrderFunctions.PurchaseOrderAuthorisation(user.emailAddress, user.getName, user.getInitials, poc.awaitingAuthorisationInGroup, Now, "Order marked posted by user during entry of split delivery.")
                poc.addStatusAuditLine(auditLine)
                poc.markComplete()

                ChangePurchaseOrderStatus(poc, user.emailAddress, user, "Order marked complete by user when all items received.", departmentFilter)
            Else

                ' Orders still outstanding are given posted code 1 and an audit line recording
                ' that they stay incomplete.
                poc.POSTED_CODE = 1

                auditLine = New PurchaseOrderFunctions.PurchaseOrderAuthorisation(user.emailAddress, user.getName, user.getInitials, poc.awaitingAuthorisationInGroup, Now, "Order still marked incomplete by user when all items received.")
                poc.addStatusAuditLine(auditLine)


            End If

            ' The order is saved before being queued. isUpdate is set after the save and before
            ' serialization, so the queued JSON is built from the object with the flag raised.
            UpdatePurchaseOrder(poc, user.emailAddress, departmentFilter)
            poc.isUpdate = True

            Dim p As New ScheduledTask(ACCOUNTANCY_DESTINATION.PURCHASE_ORDER_FILE, JsonConvert.SerializeObject(poc, JsonSettings.DefaultOptions), ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING)

            p.Dispatch(True, departmentFilter)

        Next

    End Sub

    ''' <summary>
    ''' Serializes a split header and dispatches it, as a non-update, to the outstanding purchase
    ''' order file destination.
    ''' </summary>
    Friend Sub QueueHeaderUpdate(pocHeader As HeaderData, departmentFilter As Integer)

        Dim p As New ScheduledTask(ACCOUNTANCY_DESTINATION.OUTSTANDING_PURCHASE_ORDER_FILE, JsonConvert.SerializeObject(pocHeader, JsonSettings.DefaultOptions), ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING)

        p.Dispatch(False, departmentFilter)

    End Sub

    ''' <summary>
    ''' Records a link from a supplier invoice to each purchase order, or order line, that its
    ''' splits point at, then saves each touched order once. A missing invoice record or any
    ''' exception returns False before any order is saved, so partial links are never persisted.
    ''' </summary>
    Friend Function LinkSplitsToPurchaseOrders(invoiceData As HeaderData) As Boolean

        Dim pocList As New Dictionary(Of Integer, PurchaseOrderFunctions.PurchaseOrder)
        For Each poc As SplitData In invoiceData.splits

            Dim purchaseOrder As PurchaseOrderFunctions.PurchaseOrder = Nothing
            If pocList.Keys.Contains(poc.poId) Then
                purchaseOrder = pocList(poc.poId)
            Else
                ' Orders are loaded without a department filter (0) and cached by id, so several
                ' splits on one order add their links to a single instance.
                purchaseOrder = PurchaseOrderProcessing.GetPurchaseOrderById(poc.poId, 0)
                pocList.Add(purchaseOrder.id, purchaseOrder)

            End If

            ' As in ProcessInvoicedPurchaseOrders, -1 marks the delivery charge. The link is
            ' stored with poItemId -1 and takes its TRAN_NUMBER from the PIHEADA record whose
            ' number the split carries.
            If poc.poItemId = -1 Then
                Try
                    Dim pi As SplitData = Database.GetRecord(Of SplitData)("PIHEADA", poc.recordNumber)

                    If pi Is Nothing Then
                        Return False
                    End If

                    Dim invoiceLink As New PurchaseOrderFunctions.PiToPoLink
                    invoiceLink.poId = purchaseOrder.id
                    invoiceLink.poItemId = -1
                    invoiceLink.piTranNum = pi.TRAN_NUMBER

                    ' supplierInvoices may arrive as Nothing, so it is created on first use before
                    ' the link is appended.
                    If purchaseOrder.supplierInvoices Is Nothing Then
                        purchaseOrder.supplierInvoices = New List(Of PurchaseOrderFunctions.PiToPoLink)
                    End If
                    purchaseOrder.supplierInvoices.Add(invoiceLink)

                Catch ex As Exception

                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Error in PurchaseOrderProcessing.processNewPurchaseInvoice: " & ex.ToString, 52810, 0, 0)
                    Return False
                End Try
            End If

            ' Goods lines are matched by their stored ITEM_NUMBER, not by position. A split whose
            ' item number matches no line adds no link for that split.
            For Each lineItem As LineItemFunctions.LineItem In purchaseOrder.lineItems

                If lineItem.ITEM_NUMBER = poc.poItemId Then

                    Try
                        Dim pi As SplitData = Database.GetRecord(Of SplitData)("PIHEADA", poc.recordNumber)
                        If pi Is Nothing Then
                            Return False
                        End If

                        Dim invoiceLink As New PurchaseOrderFunctions.PiToPoLink
                        invoiceLink.poId = purchaseOrder.id
                        invoiceLink.poItemId = lineItem.ITEM_NUMBER
                        invoiceLink.piTranNum = pi.TRAN_NUMBER

                        If purchaseOrder.supplierInvoices Is Nothing Then
                            purchaseOrder.supplierInvoices = New List(Of PurchaseOrderFunctions.PiToPoLink)
                        End If
                        purchaseOrder.supplierInvoices.Add(invoiceLink)

                    Catch ex As Exception

                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Error in PurchaseOrderProcessing.processNewPurchaseInvoice: " & ex.ToString, 52811, 0, 0)
                        Return False
                    End Try

                End If

            Next

        Next

        ' Every cached order is saved here, including orders that gained no link in the loops
        ' above.
        For Each poc As PurchaseOrderFunctions.PurchaseOrder In pocList.Values.ToList

            UpdatePurchaseOrder(poc, Nothing, 0)
        Next

        Return True

    End Function


    ''' <summary>
    ''' Sends new splits to the control web service by queuing a web-request task. The request
    ''' carries the JSON from BuildNewSplitsRequest, and the task is dispatched as a non-update with
    ''' department filter 0.
    ''' </summary>
    Friend Sub ApplyExternalInvoices(splits As List(Of NewSplit))

        Dim splitJson As String = BuildNewSplitsRequest(splits)
        Dim w As New ScheduledTask(ACCOUNTANCY_DESTINATION.CONTROL_WEB_REQUEST, splitJson, ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING)
        w.Dispatch(False, 0)

    End Sub


    ''' <summary>
    ''' Wraps the splits in a "Splits Transfer" message tagged with the current licence id and
    ''' company id. The receiver can then attribute the splits to this installation and company.
    ''' </summary>
    Private Function BuildNewSplitsRequest(splits As List(Of NewSplit)) As String

        Dim x As New PurchaseOrderControlWebRequest
        x.messageType = "Splits Transfer"
        x.licenceId = AdvantageCommonCode.Licencing.Licence.getLicence.id
        x.companyId = CurrentCompany.GetId()
        x.newSplits = splits

        Return JsonConvert.SerializeObject(x, JsonSettings.DefaultOptions)

    End Function
    ''' <summary>
    ''' Reloads an order by ORDER_NUMBER and attaches only the line items in its linked chain.
    ''' Returns Nothing when the order record is not found.
    ''' </summary>
    Friend Function LoadPurchaseOrderWithLines(o As PurchaseOrderFunctions.PurchaseOrder) As PurchaseOrderFunctions.PurchaseOrder

        Dim original As PurchaseOrderFunctions.PurchaseOrder = Database.GetRecord(Of PurchaseOrderFunctions.PurchaseOrder)(PURCHASE_ORDER_NUMBER_OFFSET, o.ORDER_NUMBER)

        If original IsNot Nothing Then

            Dim lineItemFilters As New List(Of WhereClause)

            ' The query takes every line for this order number whose record number is at least
            ' FIRST_ITEM, sorted by ascending record number. A zero page size is passed, and the
            ' chain walk below then removes lines outside the chain.
            lineItemFilters.Add(New WhereClause("DO_NUM_PRTOD4", original.ORDER_NUMBER, CustomerFunctions.WhereClauseComparisonOperator.EQUALS))
            lineItemFilters.Add(New WhereClause("LINE_ITEMS_PRTTRA0", original.FIRST_ITEM, CustomerFunctions.WhereClauseComparisonOperator.GREATER_THAN_OR_EQUAL_TO))
            original.lineItems = Database.QueryRecordsWithPaging(Of LineItemFunctions.LineItem)("LINE_ITEMS_PRTTRA0", lineItemFilters, "LINE_ITEMS_UP1", "+RECORD_NUMBER", 0, 0, Nothing).GetItems()

            ' The chain is walked in a single pass over the sorted list, starting from FIRST_ITEM
            ' and following NEXT_ITEM. This only collects the whole chain when each NEXT_ITEM is a
            ' higher record number than its predecessor. A NEXT_ITEM of 0 ends the chain.
            Dim requiredItems As New List(Of Integer)
            requiredItems.Add(original.FIRST_ITEM)
            For Each lineItem As LineItemFunctions.LineItem In original.lineItems
                If requiredItems.Contains(lineItem.RecordNumber) Then
                    If lineItem.NEXT_ITEM = 0 Then
                        Exit For
                    Else
                        requiredItems.Add(lineItem.NEXT_ITEM)
                    End If
                End If
            Next

            ' Removal runs from the end of the list so earlier indexes stay valid. For example,
            ' with FIRST_ITEM 40, record 40 pointing to 42, and record 42 pointing to 0, a stray
            ' record 41 is dropped and records 40 and 42 are kept.
            For index As Integer = original.lineItems.Count - 1 To 0 Step -1

                If Not requiredItems.Contains(original.lineItems(index).RecordNumber) Then
                    original.lineItems.RemoveAt(index)
                End If

            Next

        End If

        Return original

    End Function

    ''' <summary>
    ''' Queues a "PROJECT_SYNC" task with no payload, passing the update flag and department filter
    ''' through to Dispatch.
    ''' </summary>
    Friend Sub QueueProjectSync(isUpdate As Boolean, departmentFilter As Integer)

        Dim p As New ScheduledTask("PROJECT_SYNC", Nothing, ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING)

        p.Dispatch(isUpdate, departmentFilter)

    End Sub

    ''' <summary>
    ''' Builds cost analyses for all projects, logging and swallowing any error. The per-company
    ''' "PurchaseOrderProcessedForDepartmentFilter" setting is then set to "True" and saved even
    ''' when the load failed.
    ''' </summary>
    Private Sub RebuildProjectCostCache()

        Try
            LoadProjectCostAnalyses(True, 0)
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Error in PurchaseOrderProcessing.cleanUpAndBuildSettings: " & ex.ToString, 52812, 0, 0)
        End Try
        Settings.setValue("PurchaseOrderProcessedForDepartmentFilter " & CompanySettings.BuildKeySuffix(CurrentCompany.GetId()), "True")
        Settings.saveSettings()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Initial PO sync complete.", 52813, 0, 0)

    End Sub

    ''' <summary>
    ''' Returns a cost analysis for each project with its unapproved purchase order costs attached.
    ''' When isUpdate is False, only projects with MAYBEOOD equal to True are read. When isUpdate is
    ''' True, filters stays Nothing and every project is read.
    ''' </summary>
    Private Function LoadProjectCostAnalyses(isUpdate As Boolean, departmentFilter As Integer) As List(Of ProjectFunctions.ProjectCostAnalysis)

        Dim pcas As New List(Of ProjectFunctions.ProjectCostAnalysis)

        Dim filters As List(Of WhereClause) = Nothing

        If Not isUpdate Then
            filters = New List(Of WhereClause)
            filters.Add(New WhereClause("MAYBEOOD", True, CustomerFunctions.WhereClauseComparisonOperator.EQUALS))
        End If

        Dim projects As List(Of ProjectFunctions.Project) = Database.QueryRecords(Of ProjectFunctions.Project)("HEADER", filters, "GENERAL", "+RECORD_NUMBER", Nothing)

        For Each project As ProjectFunctions.Project In projects

            ' The stored analysis is preferred. Only when none is stored is one computed from the
            ' database with the given department filter, and that result is saved so later calls
            ' find it.
            Dim pca As ProjectFunctions.ProjectCostAnalysis = Reporting.LoadProjectCostAnalysis(project)

            If pca Is Nothing Then
                pca = Database.GetProjectCostAnalysis(project.ProjectID, departmentFilter)
                Reporting.SaveProjectCostAnalysis(project.ProjectID, pca)
            End If


            ' Unapproved costs are recomputed on every call, whether the analysis came from
            ' storage or was just built.
            AddUnapprovedCosts(project.ProjectID, pca, departmentFilter)


            pcas.Add(pca)

        Next

        Return pcas

    End Function


    ''' <summary>
    ''' Replaces the analysis's unapproved list with one entry per order line that belongs to this
    ''' project, adding each line's cost to unapprovedCosts. Orders come from
    ''' Reporting.QueryPurchaseOrders with "MAYBEOOD" and ORDER_STATUS_ISSUED as its criteria.
    ''' </summary>
    Friend Sub AddUnapprovedCosts(projectID As Integer, analysisToAddTo As ProjectFunctions.ProjectCostAnalysis, departmentFilter As Integer)

        analysisToAddTo.unapproved = New List(Of ProjectFunctions.ProjectFutureCost)

        Dim orders As List(Of PurchaseOrderFunctions.PurchaseOrder) = Reporting.QueryPurchaseOrders(New List(Of Object) From {"MAYBEOOD", ORDER_STATUS_ISSUED}, departmentFilter)
        For Each orderheader As PurchaseOrderFunctions.PurchaseOrder In orders


            For Each lineItem As LineItemFunctions.LineItem In orderheader.lineItems

                If lineItem.PROJECT_ID = projectID Then
                    Dim cost As New ProjectFunctions.ProjectFutureCost
                    cost.orderDate = orderheader.ORDER_DATE
                    cost.costCodeId = lineItem.COST_CODE_ID
                    cost.productCode = lineItem.STOCK_CODE
                    cost.orderNumber = orderheader.id
                    cost.orderRef = orderheader.INVOICE_NUMBER
                    cost.ACCOUNT_REF = orderheader.ACCOUNT_REF
                    cost.orderRef = orderheader.INVOICE_NUMBER
                    cost.DEPT_NUMBER = lineItem.DEPT_NUMBER
                    cost.DESCRIPTION = lineItem.DESCRIPTION
                    cost.QTY_ORDER = lineItem.QTY_ORDER
                    cost.QTY_INVOICED = lineItem.QTY_INVOICED
                    cost.UNIT_PRICE = lineItem.UNIT_PRICE
                    cost.DISCOUNT_AMOUNT = lineItem.DISCOUNT_AMOUNT

                    analysisToAddTo.unapproved.Add(cost)

                    ' DISCOUNT_AMOUNT is applied as a percentage of the line value. For example, 4
                    ' units at 25 with a discount of 10 gives 4 × 25 × 90 / 100 = 90.
                    analysisToAddTo.unapprovedCosts += ((cost.QTY_ORDER * cost.UNIT_PRICE * (100 - cost.DISCOUNT_AMOUNT)) / 100)

                End If

            Next

        Next

    End Sub

    ''' <summary>
    ''' Finds the projects touched by new or updated splits and refreshes their cost analyses.
    ''' Returns False if any split is not yet readable or any refreshed analysis is still flagged as
    ''' possibly out of date. Nothing passed as a list is treated as an empty list.
    ''' </summary>
    Friend Function SyncProjectsForSplits(newSplits As List(Of Integer), updatedSplits As List(Of Integer), removedSplits As List(Of Integer)) As Boolean

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Entered PurchaseOrderProcessing.updateSplitsList", 52814, 0, 0)

        Dim isSuccessful As Boolean = True

        If newSplits Is Nothing Then
            newSplits = New List(Of Integer)
        End If
        If updatedSplits Is Nothing Then
            updatedSplits = New List(Of Integer)
        End If
        If removedSplits Is Nothing Then
            removedSplits = New List(Of Integer)
        End If

        ' Union also removes repeats. For example, new {5, 7} and updated {7, 9} give {5, 7, 9},
        ' so split 7 is read once.
        Dim changedSplitIds As IEnumerable(Of Integer) = newSplits.Union(updatedSplits)

        Dim projectIds As New List(Of Integer)


        For Each splitId As Integer In changedSplitIds

            Dim split As SplitData = Database.GetRecord(Of SplitData)("PIHEADA", splitId)
            ' One missing split ends the whole call with False before any project is refreshed, so
            ' the sync can be retried later as a whole.
            If split Is Nothing Then
                'We'll come back to this split when we have it on own database
                isSuccessful = False
                Return isSuccessful
            End If

            ' Splits with project id 0 belong to no project and are skipped. Each project id is
            ' collected only once.
            If split IsNot Nothing AndAlso split.projectId <> 0 Then
                If Not projectIds.Contains(split.projectId) Then
                    projectIds.Add(split.projectId)
                End If
            End If

        Next

        Dim cachedProjectAnalyses As New List(Of Integer)
        Dim projectsRequiringPopulation As New List(Of Integer)

        ' Projects are split by whether a stored analysis already exists. Those without one need a
        ' first save, and those with one need their stored copy replaced. A throwaway Project
        ' carrying only the id is enough for the lookup.
        For Each projectId As Integer In projectIds

            Dim project As New ProjectFunctions.Project
            project.ProjectID = projectId

            Dim analysis As ProjectFunctions.ProjectCostAnalysis = Reporting.LoadProjectCostAnalysis(project)

            If analysis Is Nothing Then
                projectsRequiringPopulation.Add(projectId)
            Else
                cachedProjectAnalyses.Add(projectId)
            End If

        Next


        ' No archived projects are passed, so this call never deletes a stored analysis.
        If Not RefreshCostCaches(projectsRequiringPopulation, cachedProjectAnalyses, New List(Of Integer)) Then
            isSuccessful = False
        End If

        SyncProjectsForSplits = isSuccessful

    End Function


    ''' <summary>
    ''' Recomputes analyses from the database (department filter 0) in three groups. New analyses go
    ''' through SaveProjectCostAnalysis, existing ones through StoreProjectCostAnalysis, and
    ''' archived projects are deleted with DeleteById. Nothing for any group skips that group.
    ''' </summary>
    Friend Function RefreshCostCaches(analysesNeedingPopulation As List(Of Integer), cachedAnalyses As List(Of Integer), archivedProjects As List(Of Integer)) As Boolean

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Entered PurchaseOrderProcessing.updateSplitsList", 52815, 0, 0)

        Dim isSuccessful As Boolean = True

        If analysesNeedingPopulation IsNot Nothing Then
            Dim c As Integer = 0

            For Each projectId As Integer In analysesNeedingPopulation

                ' c is a zero-based progress counter. For example, the first of three projects
                ' logs "(0/3)".
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Updating PCA for project " & projectId & " (" & c & "/" & analysesNeedingPopulation.Count & "): analysesNeedingPopulation", 52816, 0, 0)
                Try
                    Dim p As ProjectFunctions.ProjectCostAnalysis = Database.GetProjectCostAnalysis(projectId, 0)
                    Reporting.SaveProjectCostAnalysis(projectId, p)

                    ' An analysis still flagged mayBeOutOfDate makes the result False, but the
                    ' loop continues with the remaining projects.
                    If p.mayBeOutOfDate Then
                        isSuccessful = False
                    End If
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Error in PurchaseOrderProcessing.updateProjectCostAnalysisDetails: error retreiving ProjectCostAnalysis for project id=" & projectId & ":" & ex.ToString, 52817, 0, 0)
                    Exit For
                End Try
                c += 1
            Next
        End If

        If cachedAnalyses IsNot Nothing Then
            Dim c As Integer = 0

            For Each projectId As Integer In cachedAnalyses

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Updating PCA for project " & projectId & " (" & c & "/" & cachedAnalyses.Count & "): cachedAnalyses", 52818, 0, 0)
                Try
                    Dim p As ProjectFunctions.ProjectCostAnalysis = Database.GetProjectCostAnalysis(projectId, 0)
                    Reporting.StoreProjectCostAnalysis(projectId, p)

                    If p.mayBeOutOfDate Then
                        isSuccessful = False
                    End If
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Error in PurchaseOrderProcessing.updateProjectCostAnalysisDetails: error retreiving ProjectCostAnalysis for project id=" & projectId & ":" & ex.ToString, 52819, 0, 0)
                    Exit For
                End Try
                c += 1
            Next
        End If

        If archivedProjects IsNot Nothing Then
            For Each projectId As Integer In archivedProjects
                Try
                    Reporting.DeleteById(projectId)
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Error in PurchaseOrderProcessing.updateProjectCostAnalysisDetails: error removing progress from ProjectCostAnalysis for project id=" & projectId & ":" & ex.ToString, 52820, 0, 0)
                    Exit For
                End Try
            Next
        End If

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Exited PurchaseOrderProcessing.updateProjectCostAnalysisDetails", 52821, 0, 0)

        RefreshCostCaches = isSuccessful

    End Function


    ''' <summary>
    ''' Takes line-item record ids whose invoiced quantity was changed outside this module and
    ''' copies any increase onto the matching purchase order line. It adds an external invoice
    ''' entry, saves the order, and then queues the orders that touch a project.
    ''' </summary>
    Friend Function ApplyExternalInvoices(queueId As List(Of Integer)) As Boolean

        Dim isSuccessful As Boolean = True
        Dim existingInvoices As New HashSet(Of PurchaseOrderFunctions.PurchaseOrder)
        For Each id As Integer In queueId

            ' Records that are missing, or that show nothing invoiced, are skipped, so an
            ' uninvoiced line never changes its order.
            Dim invoice As LineItemFunctions.LineItem = Database.GetRecord(Of LineItemFunctions.LineItem)("LINE_ITEMS_PRTTRA0", id)

            'Need to check for previously invoiced otherwise creates some unexpected consequences.
            If invoice Is Nothing Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Error in PurchaseOrderProcessing.updateInvoiceData: Line Item " & id & " not found.", 52839, 0, 0)
                Continue For

            ElseIf invoice.QTY_INVOICED = 0 Then
                Continue For
            End If

            ' On these records INVOICE_NUMBER holds the order id and ITEM_NUMBER the zero-based
            ' position of the line on that order.
            Dim orderNumber As Integer = invoice.INVOICE_NUMBER
            Dim itemNumber As Integer = invoice.ITEM_NUMBER

            Dim po As PurchaseOrderFunctions.PurchaseOrder = Reporting.LoadPurchaseOrder(orderNumber)

            If po Is Nothing Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Error in PurchaseOrderProcessing.updateInvoiceData: Order Line Item " & itemNumber & " but no PO found for internal ID " & invoice.INVOICE_NUMBER & ": Skipped.", 52838, 0, 0)
                Continue For
            End If
            ' Guards the index. An order with 3 lines and ITEM_NUMBER 3 gives 3 < 4, so the record
            ' is skipped rather than read out of range.
            If po.lineItems.Count < itemNumber + 1 Then

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Error in PurchaseOrderProcessing.updateInvoiceData: Order Line Item " & itemNumber & " of poc with ID " & po.id & " with Internal ID " & invoice.INVOICE_NUMBER & " but LineItem List in POC does not match: Skipped.", 52835, 0, 0)
                Continue For
            End If

            Dim matchingLineItem As LineItemFunctions.LineItem = po.lineItems.Item(itemNumber)

            ' Stock code and ordered quantity must both agree. Otherwise the position is taken to
            ' point at a different line and the record is skipped.
            If invoice.STOCK_CODE <> matchingLineItem.STOCK_CODE Or invoice.QTY_ORDER <> matchingLineItem.QTY_ORDER Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Error in PurchaseOrderProcessing.updateInvoiceData: Order Line Item " & itemNumber & " but LineItem List in POC does not match: Skipped.", 52836, 0, 0)
                Continue For
            End If

            ' Only the increase is recorded. For example, if the record shows 6 invoiced and the
            ' order line shows 4, an external invoice of 2 is added and the line is set to 6. A
            ' zero or negative difference leaves the order untouched.
            Dim additionalInvoices As Decimal = invoice.QTY_INVOICED - matchingLineItem.QTY_INVOICED

            If additionalInvoices > 0 Then

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Error in PurchaseOrderProcessing.updateInvoiceData: invoice data update for  " & additionalInvoices & " invoiced for line " & itemNumber & " of poc with ID " & po.id & " with Internal ID " & invoice.INVOICE_NUMBER, 52837, 0, 0)

                Dim i As New PurchaseOrderFunctions.PocExternalInvoice
                i.qtyInvoiced = additionalInvoices
                i.timestamp = Date.Now
                If matchingLineItem.externalInvoices Is Nothing Then
                    matchingLineItem.externalInvoices = New List(Of PurchaseOrderFunctions.PocExternalInvoice)
                End If
                matchingLineItem.externalInvoices.Add(i)

                matchingLineItem.QTY_INVOICED = invoice.QTY_INVOICED

                po.ensurePostedCodeIsCorrect()

                Dim user As PurchaseOrderFunctions.PurchaseOrderUserRights = PurchaseOrderFunctions.PurchaseOrderUserRights.getDummyUserRightsObject

                po.checkForFinalInvoiceAndAddAuditLine(user)

                UpdatePurchaseOrder(po, Nothing, 0)

            End If

            ' Orders touching a project are queued even when no increase was applied. The HashSet
            ' collapses repeats according to the order type's equality.
            If invoice.PROJECT_ID <> 0 Then
                existingInvoices.Add(po)
            End If

        Next

        For Each po As PurchaseOrderFunctions.PurchaseOrder In existingInvoices

            QueuePurchaseOrderUpdate(po, 0)
        Next

        Return isSuccessful

    End Function

    ''' <summary>
    ''' Serializes a purchase order and dispatches it, as a non-update, to the outstanding purchase
    ''' order file destination.
    ''' </summary>
    Friend Sub QueuePurchaseOrderUpdate(poc As PurchaseOrderFunctions.PurchaseOrder, departmentFilter As Integer)


        Dim p As New ScheduledTask(ACCOUNTANCY_DESTINATION.OUTSTANDING_PURCHASE_ORDER_FILE, JsonConvert.SerializeObject(poc, JsonSettings.DefaultOptions), ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING)

        p.Dispatch(False, departmentFilter)

    End Sub


    ''' <summary>
    ''' Removes a web-attached document from an order on behalf of the user whose email address is
    ''' in the message. It adds an audit line, saves the order, forwards a log entry, and finally
    ''' deletes the stored file.
    ''' </summary>
    Friend Sub RemoveWebAttachedDocument(m As AdvantageCommonCode.TransportClasses.PurchaseOrderWebRemoveDocumentMessage)

        Dim user As New PurchaseOrderFunctions.PurchaseOrderUserRights
        user.emailAddress = m.emailAddress
        ' Rights are loaded using only the email address, so the audit line and log entry carry
        ' whatever name and initials LoadUserRights supplies.
        user = LoadUserRights(user, user.emailAddress, 0)

        Dim o As PurchaseOrderFunctions.PurchaseOrder = GetPurchaseOrderById(m.poId, 0)
        Dim documentToDelete As AdvantageCommonCode.TransportClasses.AttachedDocument = o.removeAttachedDocumentByWebsiteKey(m.documentToDeleteWebsiteKey)

        Dim auditLine As New PurchaseOrderFunctions.PurchaseOrderAuthorisation(user.emailAddress, user.getName, user.getInitials, o.awaitingAuthorisationInGroup, Now, "Document Removed.")
        o.addStatusAuditLine(auditLine)

        UpdatePurchaseOrder(o, user.emailAddress, 0)

        Dim logString As String = "PO Processing: Attached Document " & documentToDelete.name & " Successfully deleted from Purchase Order " & o.id & " by user " & user.name & " (" & user.emailAddress & ")."
        LogForwarder.ForwardLog(EventLogWriter.LogLevel.Information, ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING, logString, 0)

        Dim filePath As String = WebappMessageProcessing.GetDocumentPath(documentToDelete)

        ' The order is saved before the file is deleted. A failed delete only logs a warning and
        ' leaves the file on disk while the order no longer lists it.
        Try

            If System.IO.File.Exists(filePath) Then
                System.IO.File.Delete(filePath)
            End If


        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "PO Processing: error deleting document from Accounts Advantage directory '" & filePath & "'.", 52842, 0, 0)
        End Try

    End Sub


    ''' <summary>
    ''' Queues the order's attachment downloads and, when prePosted is True, emails the supplier.
    ''' Returns the email result when prePosted is True, and False with no email when prePosted is
    ''' False.
    ''' </summary>
    Friend Function EmailPurchaseOrder(poc As PurchaseOrderFunctions.PurchaseOrder, docType As PurchaseOrderFunctions.PurchaseOrderDocumentType, prePosted As Boolean, departmentFilter As Integer) As Boolean

        Dim result As Boolean = prePosted

        Try

            WebappMessageProcessing.EnqueueAttachmentDownloads(poc, departmentFilter)

            If result Then
                result = poc.emailSupplier(docType)
            End If

        Catch ex As RecoverableException

            If result Then
                Dim accountancyWriter As New ScheduledTask(ACCOUNTANCY_DESTINATION.OUTSTANDING_PURCHASE_ORDER_FILE, JsonConvert.SerializeObject(poc, JsonSettings.DefaultOptions), ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING)
                accountancyWriter.Dispatch(False, departmentFilter)

                result = True
            End If

        End Try

        Return result

    End Function


End Module
