' Handles bulk invoicing requests by command: it reads and writes bin sites, routes, monthly
' collections and each collection's per-site entries in Globals.PrimaryStore, and starts invoice
' creation. ExecuteRequest is the entry point. It logs, loads the process tables once per process,
' enables the service and then picks a handler by matching the command string; any exception a
' handler throws becomes a failed response instead of escaping. Writes follow one pattern: build a
' positional parameter list in the order the stored statement expects, call ExecuteBatch, and
' treat a count of exactly 1 as success; on inserts, GetLimit gives the new row id. A collection
' is saved first and the id it gets is handed to its site entries.
Imports ZenneRo.BulkInvoicingFunctions
Imports Newtonsoft.Json

Friend Module BulkInvoicingCommands
    ''' <summary>
    ''' Module-level flag that lives for the whole process, so the enablement log line and the
    ''' LoadProcessTables call happen only on the first request, not once per request.
    ''' </summary>
    Private bulkInvoicingLicenseWarningWritten As Boolean = False

    ''' <summary>
    ''' The response starts as succeeded. Only two things set it to False: the delete-site guard,
    ''' and the catch below.
    ''' </summary>
    Friend Function ExecuteRequest(ByVal message As BulkInvoicingRequestMessage, ByVal serviceId As Integer, ByVal threadId As Integer) As BulkInvoicingResponseMessage
        Dim response As BulkInvoicingResponseMessage = New BulkInvoicingResponseMessage()

        response.operationSucceeded = True
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "18075: bulk invoicing message processing started; invoice module operation: " + message.command, 57000, 57, serviceId)

        If Not bulkInvoicingLicenseWarningWritten Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "28343: Customer has Bulk Invoicing functionality enabled.", 57015, 57, serviceId)
            DataCacheRefresher.LoadProcessTables(ModuleNameHelper.ModuleKind.BULK_INVOICING)
            bulkInvoicingLicenseWarningWritten = True
        End If

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "28862: Set progress percent = 0", 57016, 57, serviceId)
        ' This runs before the Select, so it happens for every command, even one that matches no
        ' Case.
        BackgroundServiceManagement.EnableService(StringTable.GetString(-54315481), True, serviceId)

        Try

            ' A command that matches no Case does nothing, and the response still reports success
            ' with no data.
            Select Case message.command

                Case StringTable.GetString(-54270319)
                    response.sites = LoadBinSites(serviceId)

                Case StringTable.GetString(-54270322)
                    response.routes = LoadRoutes(serviceId)

                Case StringTable.GetString(-54270210)
                    ' The caller decides between the two paths. An update matches by site.id,
                    ' while InsertBinSite writes a new id back into message.site.
                    If message.siteExistsAlready Then
                        SaveBinSite(message.site, serviceId)
                    Else
                        InsertBinSite(message.site, serviceId)
                    End If

                Case StringTable.GetString(-54270239)
                    ' Deletion is refused when the site already has a collection stored for the
                    ' current year and month taken from Today. For example, a request made in
                    ' month 3 is blocked only by collections stored for month 3 of that year.
                    If SiteHasCollections(message.site, Today.Year, Today.Month, serviceId) Then
                        response.operationSucceeded = False
                        response.errorMessage = "Last collection has already been scheduled"
                    Else
                        DeleteBinSite(message.site, serviceId)
                    End If

                Case StringTable.GetString(-54270256)
                    ' The import runs on its own named thread, with serviceId as the start state,
                    ' so ExecuteRequest returns success at once. Errors the thread logs itself
                    ' never reach this response.
                    Dim loadSitesAndProductsThread As New Threading.Thread(Sub(state As Object) loadSitesAndProducts(CInt(state))) With {.Name = "loadSitesAndProducts"}
                    loadSitesAndProductsThread.Start(serviceId)

                Case StringTable.GetString(-54270270)
                    If message.routeExistsAlready Then
                        SaveRoute(message.route, serviceId)
                    Else
                        InsertRoute(message.route, serviceId)
                    End If

                Case StringTable.GetString(-54270668)
                    ' Each returned collection already carries its site entries, which
                    ' LoadBinCollections loads one query per collection.
                    response.collections = LoadBinCollections(message.route, message.year, message.month, serviceId)

                Case StringTable.GetString(-54270693)
                    SaveBinCollection(message.route, message.year, message.month, message.collection, serviceId)

                Case StringTable.GetString(-54270706)
                    ' Collections are saved in list order. If one save throws, the earlier ones
                    ' are already written and the rest are skipped; the exception is then reported
                    ' through the catch below.
                    SaveBinCollections(message.route, message.year, message.month, message.collections, serviceId)

                Case StringTable.GetString(-54270604)
                    createBulkInvoices(message.invoices, serviceId)

            End Select

        Catch ex As Exception
            response.operationSucceeded = False
            response.errorMessage = ex.Message
        End Try

        Return response

    End Function

    ''' <summary>
    ''' Maps every row of the stored query to a BinSite. Every column except the products column is
    ''' converted with CInt or CStr, so a DBNull in any of them throws InvalidCastException, and
    ''' ExecuteRequest reports that as a failed request.
    ''' </summary>
    Friend Function LoadBinSites(ByVal serviceId As Integer) As List(Of BinSite)
        Dim sites As List(Of BinSite) = New List(Of BinSite)
        Dim sitesTbl As DataTable = Globals.PrimaryStore.ExecuteQuery(StringTable.GetString(-54270492), Nothing, serviceId)
        Dim site As BinSite
        Dim productsJson As String

        For Each siteRow As DataRow In sitesTbl.Rows
            site = New BinSite()
            site.id = CInt(siteRow(StringTable.GetString(-54309517)))
            site.ref = CStr(siteRow(StringTable.GetString(-54270898)))
            site.name = CStr(siteRow(StringTable.GetString(-54309543)))
            site.address1 = CStr(siteRow(StringTable.GetString(-54270792)))
            site.address2 = CStr(siteRow(StringTable.GetString(-54270807)))
            site.address3 = CStr(siteRow(StringTable.GetString(-54270810)))
            site.address4 = CStr(siteRow(StringTable.GetString(-54270825)))
            site.address5 = CStr(siteRow(StringTable.GetString(-54270844)))
            site.poNumber = CStr(siteRow(StringTable.GetString(-54270731)))
            ' CType accepts any stored integer, even one that matches no named InvoicingMode
            ' member.
            site.invoicingMode = CType(CInt(siteRow(StringTable.GetString(-54270750))), InvoicingMode)
            site.accountRef = CStr(siteRow(StringTable.GetString(-54270762)))

            ' DBNull and an empty string both give an empty product list. Otherwise the JSON is
            ' read with the same JsonSettings.DefaultOptions used when saving. Stored text "null"
            ' deserializes to Nothing, not to an empty list.
            If IsDBNull(siteRow(StringTable.GetString(-54321624))) Then
                site.products = New List(Of ProductPrice)
            Else
                productsJson = CStr(siteRow(StringTable.GetString(-54321624)))

                If productsJson = String.Empty Then
                    site.products = New List(Of ProductPrice)
                Else
                    site.products = JsonConvert.DeserializeObject(Of List(Of ProductPrice))(productsJson, JsonSettings.DefaultOptions)
                End If

            End If

            sites.Add(site)
        Next

        Return sites
    End Function

    Friend Sub SaveBinSite(ByVal site As BinSite, ByVal serviceId As Integer)

        Dim sql As String = StringTable.GetString(-54271175)
        ' The whole product list is stored as one JSON text column. A Nothing list is written as
        ' "null".
        Dim products As String = JsonConvert.SerializeObject(site.products, JsonSettings.DefaultOptions)
        Dim params As List(Of Object) = New List(Of Object)

        ' The order is positional and must match the stored statement. The eleven site fields come
        ' first and site.id comes twelfth, so reordering these calls silently writes values into
        ' the wrong columns.
        params.Add(site.ref)
        params.Add(site.name)
        params.Add(site.address1)
        params.Add(site.address2)
        params.Add(site.address3)
        params.Add(site.address4)
        params.Add(site.address5)
        params.Add(site.poNumber)
        params.Add(site.invoicingMode)
        params.Add(site.accountRef)
        params.Add(products)
        params.Add(site.id)

        ' Any count other than 1 only logs a warning. Nothing is thrown, so ExecuteRequest still
        ' reports success.
        If Globals.PrimaryStore.ExecuteBatch(sql, params, serviceId, False).GetCount() = 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "18076: Bulk invoicing site updated successfully.  Id: " & site.id & String.Empty, 57001, 57, serviceId)
        Else
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Bulk invoicing site update didn't succeeded. Id: " & site.id & " Manual intervention is probably required.", 57002, 57, serviceId)
        End If

    End Sub

    ''' <summary>
    ''' Only site.id is passed to the stored statement. ExecuteRequest calls this only after
    ''' SiteHasCollections finds nothing for the current month.
    ''' </summary>
    Friend Sub DeleteBinSite(ByVal site As BinSite, ByVal serviceId As Integer)

        Dim sql As String = StringTable.GetString(-54271003)
        Dim products As String = JsonConvert.SerializeObject(site.products, JsonSettings.DefaultOptions)
        Dim params As List(Of Object) = New List(Of Object)

        params.Add(site.id)

        If Globals.PrimaryStore.ExecuteBatch(sql, params, serviceId, False).GetCount() = 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "31276: Site products updated to make last collection for current month.  Id: " & site.id & String.Empty, 57018, 57, serviceId)
        Else
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Site products update didn't work.  Id: " & site.id & " Manual intervention is probably required.", 57019, 57, serviceId)
        End If

    End Sub

    ''' <summary>
    ''' Takes the same eleven parameters as SaveBinSite but without the id. On a count of 1 the new
    ''' id from GetLimit is written into the caller's site object. On any other count the method
    ''' returns whatever id the site already carried.
    ''' </summary>
    Friend Function InsertBinSite(ByVal site As BinSite, ByVal serviceId As Integer) As Integer

        Dim sql As String = StringTable.GetString(-54271369)
        Dim products As String = JsonConvert.SerializeObject(site.products, JsonSettings.DefaultOptions)
        Dim params As List(Of Object) = New List(Of Object)

        params.Add(site.ref)
        params.Add(site.name)
        params.Add(site.address1)
        params.Add(site.address2)
        params.Add(site.address3)
        params.Add(site.address4)
        params.Add(site.address5)
        params.Add(site.poNumber)
        params.Add(site.invoicingMode)
        params.Add(site.accountRef)
        params.Add(products)

        ' Passing True here, as every insert in this module does, goes with reading GetLimit
        ' afterwards as the new row id.
        Dim openTableResponse As PageState = Globals.PrimaryStore.ExecuteBatch(sql, params, serviceId, True)

        If openTableResponse.GetCount() = 1 Then
            site.id = openTableResponse.GetLimit()
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "18077: Customer site service inserted successfully.  Id: " & site.id & String.Empty, 57005, 57, serviceId)
        Else
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Customer site insert didn't worked.  Manual intervention is probably required.", 57006, 57, serviceId)
        End If

        Return site.id

    End Function

    ''' <summary>
    ''' Runs on the thread started by ExecuteRequest. It first loads the subscribed items and the
    ''' recurring line items keyed by id; if either load throws, it logs the error and returns
    ''' without inserting any site or running the maintenance queries. Each subscribed item then
    ''' becomes a new BinSite, with its prices taken from its chain of line items, and is passed to
    ''' InsertBinSite.
    ''' </summary>
    Private Sub loadSitesAndProducts(ByVal serviceId As Integer)

        Dim productCode As Integer = SageAccountsSession.GetProductCode()
        Dim subscribedItems As List(Of ImportHelpers.ImportRecord) = Nothing
        Dim lineItems As Dictionary(Of Integer, LineItemFunctions.LineItem) = Nothing
        Dim site As BinSite

        Try
            subscribedItems = ImportHelpers.ImportRecord.getSubscribedPriceModuleItems(Sage50FileLayout.Sage50AccountsDtaFile.INVRECUR)
            lineItems = LineItemFunctions.LineItem.loadRecurringInvoiceLineItemsByDirectFileAccess(productCode)
        Catch ex As Exception

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "16424: Failed to load Subscribed price module items; loaded 0 items: " & ex.ToString, 57016, CShort(serviceId), 0)

            Return

        End Try

        For Each subscribedItem As ImportHelpers.ImportRecord In subscribedItems
            site = New BinSite()
            ' The account reference is stored upper-cased, so "abc01" and "ABC01" produce the same
            ' ref.
            site.ref = subscribedItem.AccountReference.ToUpper()
            site.name = subscribedItem.Analysis3
            site.address1 = subscribedItem.Analysis4
            site.address2 = subscribedItem.Analysis5
            site.address3 = subscribedItem.StockCode
            site.address4 = subscribedItem.JobReference
            site.address5 = subscribedItem.TakenBy
            site.poNumber = subscribedItem.Analysis2
            site.accountRef = subscribedItem.Name

            ' If Analysis4 is empty, all five address lines are replaced from Address2 to Address5
            ' and Analysis1, even lines that were already filled. For example, a StockCode of "X"
            ' in address3 is overwritten by Address4.
            If site.address1 = String.Empty Then
                site.address1 = subscribedItem.Address2
                site.address2 = subscribedItem.Address3
                site.address3 = subscribedItem.Address4
                site.address4 = subscribedItem.Address5
                site.address5 = subscribedItem.Analysis1
            End If

            ' The name falls back to Address1 only when Analysis3 is empty.
            If site.name = String.Empty Then
                site.name = subscribedItem.Address1
            End If

            site.products = New List(Of ProductPrice)
            Dim stockCodes As New List(Of String)

            ' Follows a linked chain of line items. GetInvRecurAddress gives the first id, each
            ' item's NEXT_ITEM gives the next, and 0 ends the chain. For example, 12 → 40 → 0
            ' means two lookups.
            Dim invRecurId As Integer = subscribedItem.GetInvRecurAddress()
            While invRecurId <> 0
                Try
                    ' An id missing from lineItems throws KeyNotFoundException and is caught
                    ' below. The chain stops there, but the products already gathered are kept and
                    ' the site is still inserted.
                    Dim invRecur As LineItemFunctions.LineItem = lineItems(invRecurId)

                    Dim priceItem As New ProductPrice
                    priceItem.productCode = invRecur.STOCK_CODE
                    priceItem.price = invRecur.UNIT_PRICE

                    ' For each stock code the first price wins. For example, lines A@5, B@3, A@7
                    ' give the products A@5 and B@3.
                    If Not stockCodes.Contains(priceItem.productCode) Then
                        site.products.Add(priceItem)
                        stockCodes.Add(priceItem.productCode)
                    End If

                    invRecurId = invRecur.NEXT_ITEM
                Catch ex As Exception

                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "16424: Failed to load Subscribed price module items; loaded 0 items: " & ex.ToString, 57017, CShort(serviceId), 0)

                    Exit While

                End Try
            End While

            ' The insert happens however the chain walk ended, and it always goes through
            ' InsertBinSite rather than an update.
            InsertBinSite(site, serviceId)

        Next

        ' This is reached only after every subscribed item has been processed. An exception from
        ' an insert ends the thread before this line.
        RunMaintenanceQueries(serviceId)

    End Sub

    ''' <summary>
    ''' Both calls run the same stored statement with no parameters, and their results are ignored.
    ''' </summary>
    Friend Sub RunMaintenanceQueries(ByVal serviceId As Integer)
        Dim sql As String = StringTable.GetString(-54271673)

        Globals.PrimaryStore.ExecuteBatch(sql, Nothing, serviceId, False)
        Globals.PrimaryStore.ExecuteBatch(sql, Nothing, serviceId, False)
    End Sub

    ''' <summary>
    ''' Reads the id and name with the same column keys that LoadBinSites uses. A DBNull in any
    ''' column throws on conversion.
    ''' </summary>
    Friend Function LoadRoutes(ByVal serviceId As Integer) As List(Of Route)
        Dim routes As List(Of Route) = New List(Of Route)
        Dim routesTbl As DataTable = Globals.PrimaryStore.ExecuteQuery(StringTable.GetString(-54271500), Nothing, serviceId)
        Dim routeItem As Route

        For Each routeRow As DataRow In routesTbl.Rows
            routeItem = New Route()
            routeItem.id = CInt(routeRow(StringTable.GetString(-54309517)))
            routeItem.name = CStr(routeRow(StringTable.GetString(-54309543)))
            routeItem.active = CBool(routeRow(StringTable.GetString(-54271538)))
            routes.Add(routeItem)
        Next

        Return routes
    End Function

    ''' <summary>
    ''' The parameters are name, active and then id last. As in SaveBinSite, a count other than 1
    ''' only logs a warning.
    ''' </summary>
    Friend Sub SaveRoute(ByVal collectionRoute As Route, ByVal serviceId As Integer)
        Dim sql As String = StringTable.GetString(-54271939)
        Dim params As List(Of Object) = New List(Of Object)

        params.Add(collectionRoute.name)
        params.Add(collectionRoute.active)
        params.Add(collectionRoute.id)

        If Globals.PrimaryStore.ExecuteBatch(sql, params, 0, False).GetCount() = 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54272000) & collectionRoute.id & String.Empty, 57003, 57, serviceId)
        Else
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54271900) & collectionRoute.id & " Manual intervention is probably required.", 57004, 57, serviceId)
        End If
    End Sub

    ''' <summary>
    ''' newId starts at -1, but the method returns collectionRoute.id. So on failure it returns the
    ''' id the route already had, not -1.
    ''' </summary>
    Friend Function InsertRoute(ByVal collectionRoute As Route, ByVal serviceId As Integer) As Integer
        Dim newId As Integer = -1
        Dim sql As String = StringTable.GetString(-54271821)
        Dim params As List(Of Object) = New List(Of Object)

        params.Add(collectionRoute.name)
        params.Add(collectionRoute.active)

        Dim openTableResponse As PageState = Globals.PrimaryStore.ExecuteBatch(sql, params, serviceId, True)

        If openTableResponse.GetCount() = 1 Then
            newId = openTableResponse.GetLimit()
            collectionRoute.id = newId
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54271751) & collectionRoute.id & String.Empty, 57007, 57, serviceId)
        Else
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54271780), 57008, 57, serviceId)
        End If

        Return collectionRoute.id
    End Function

    ''' <summary>
    ''' Returns True when the stored query finds at least one row for this site id in the given year
    ''' and month.
    ''' </summary>
    Friend Function SiteHasCollections(ByVal site As BinSite, ByVal year As Integer, ByVal month As Integer, ByVal serviceId As Integer) As Boolean
        Dim sql As String = StringTable.GetString(-54264016)
        Dim params As List(Of Object) = New List(Of Object)

        params.Add(site.id)
        params.Add(year)
        params.Add(month)

        Return Globals.PrimaryStore.ExecuteQuery(sql, params, serviceId).Rows.Count > 0
    End Function

    ''' <summary>
    ''' Each collection row triggers its own LoadCollectionSites query, so a month with N
    ''' collections costs N + 1 queries.
    ''' </summary>
    Friend Function LoadBinCollections(ByVal collectionRoute As Route, ByVal year As Integer, ByVal month As Integer, ByVal serviceId As Integer) As List(Of BinCollection)
        Dim collections As List(Of BinCollection) = New List(Of BinCollection)
        Dim sql As String = StringTable.GetString(-54263957)
        Dim params As List(Of Object) = New List(Of Object)
        Dim collection As BinCollection

        params.Add(collectionRoute.id)
        params.Add(year)
        params.Add(month)

        Dim collectionsTbl As DataTable = Globals.PrimaryStore.ExecuteQuery(sql, params, serviceId)

        For Each collectionRow As DataRow In collectionsTbl.Rows
            collection = New BinCollection()
            collection.id = CInt(collectionRow(StringTable.GetString(-54309517)))
            collection.siteId = CInt(collectionRow(StringTable.GetString(-54263850)))
            collection.productCode = CStr(collectionRow(StringTable.GetString(-54263867)))
            ' The price is read with CDec and the two flags with CBool. As elsewhere, a DBNull in
            ' any column throws.
            collection.price = CDec(collectionRow(StringTable.GetString(-54264265)))
            collection.flatFee = CBool(collectionRow(StringTable.GetString(-54264285)))
            collection.invoicesCreated = CBool(collectionRow(StringTable.GetString(-54264303)))
            collection.siteCollections = LoadCollectionSites(collection.id, serviceId)
            collections.Add(collection)
        Next

        Return collections
    End Function

    Friend Function LoadCollectionSites(ByVal collectionId As Integer, ByVal serviceId As Integer) As List(Of CollectionSite)
        Dim sites As List(Of CollectionSite) = New List(Of CollectionSite)
        Dim sql As String = StringTable.GetString(-54264313)
        Dim params As List(Of Object) = New List(Of Object)
        Dim site As CollectionSite

        params.Add(collectionId)

        Dim sitesTbl As DataTable = Globals.PrimaryStore.ExecuteQuery(sql, params, serviceId)

        For Each siteRow As DataRow In sitesTbl.Rows
            site = New CollectionSite()
            site.id = CInt(siteRow(StringTable.GetString(-54309517)))
            site.DayInMonth = CInt(siteRow(StringTable.GetString(-54264085)))
            site.CollectedBins = CInt(siteRow(StringTable.GetString(-54264091)))
            site.CollectedWeight = CInt(siteRow(StringTable.GetString(-54264120)))
            site.AbsentBins = CInt(siteRow(StringTable.GetString(-54264527)))
            site.AbsentWeight = CInt(siteRow(StringTable.GetString(-54264549)))
            site.Status = CType(CInt(siteRow(StringTable.GetString(-54264569))), BinStatus)
            sites.Add(site)
        Next

        Return sites
    End Function

    ''' <summary>
    ''' collection.id is not sent. The parent id given to the site entries is whatever GetLimit
    ''' returns from this call.
    ''' </summary>
    Friend Sub SaveBinCollection(ByVal collectionRoute As Route, ByVal year As Integer, ByVal month As Integer, ByVal collection As BinCollection, ByVal serviceId As Integer)
        Dim sql As String = StringTable.GetString(-54264462)
        Dim params As List(Of Object) = New List(Of Object)

        params.Add(collectionRoute.id)
        params.Add(collection.siteId)
        params.Add(year)
        params.Add(month)
        params.Add(collection.productCode)
        params.Add(collection.price)
        params.Add(collection.flatFee)
        params.Add(collection.invoicesCreated)

        Dim openTableResponse As PageState = Globals.PrimaryStore.ExecuteBatch(sql, params, serviceId, True)

        ' A count other than 1 only logs a warning. The site entries are still saved under the
        ' value GetLimit returns.
        If openTableResponse.GetCount() <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Adding an item re scheduled collection - something went wrong.  Manual intervention is required.", 57010, 57, serviceId)
        End If

        ' siteCollectionsToBeDeleted may be Nothing, and SaveCollectionSites checks for that.
        SaveCollectionSites(collection.siteCollections, collection.siteCollectionsToBeDeleted, openTableResponse.GetLimit(), serviceId)

    End Sub

    Friend Sub SaveBinCollections(ByVal collectionRoute As Route, ByVal year As Integer, ByVal month As Integer, ByVal collections As List(Of BinCollection), ByVal serviceId As Integer)
        For Each collection As BinCollection In collections
            SaveBinCollection(collectionRoute, year, month, collection, serviceId)
        Next
    End Sub

    ''' <summary>
    ''' sites must not be Nothing, because the For Each would throw. Each entry's id is replaced by
    ''' the value SaveCollectionSite returns. Deletions run only after all the saves.
    ''' </summary>
    Friend Sub SaveCollectionSites(ByVal sites As List(Of CollectionSite), ByVal idsToDelete As List(Of Integer), ByVal parentCollectionId As Integer, ByVal serviceId As Integer)
        Dim savedIds As List(Of Integer) = New List(Of Integer)

        For Each site As CollectionSite In sites
            site.id = SaveCollectionSite(site, parentCollectionId, serviceId)
            savedIds.Add(site.id)
        Next

        ' This guard matters because an empty list would produce "IN ()" in the DELETE text built
        ' by DeleteCollectionSites.
        If idsToDelete IsNot Nothing AndAlso idsToDelete.Count > 0 Then
            DeleteCollectionSites(parentCollectionId, idsToDelete, serviceId)
        End If
    End Sub

    ''' <summary>
    ''' parentCollectionId comes first, followed by the six entry fields; site.id is not sent.
    ''' GetLimit is returned as the id even when the count is not 1.
    ''' </summary>
    Friend Function SaveCollectionSite(ByVal site As CollectionSite, ByVal parentCollectionId As Integer, ByVal serviceId As Integer) As Integer
        Dim sql As String = StringTable.GetString(-54264630)
        Dim params As List(Of Object) = New List(Of Object)

        params.Add(parentCollectionId)
        params.Add(site.DayInMonth)
        params.Add(site.CollectedBins)
        params.Add(site.CollectedWeight)
        params.Add(site.AbsentBins)
        params.Add(site.AbsentWeight)
        params.Add(site.Status)

        Dim openTableResponse As PageState = Globals.PrimaryStore.ExecuteBatch(sql, params, serviceId, True)

        If openTableResponse.GetCount() <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Adding a site re scheduled collection - something went wrong.  Manual intervention is required.", 57012, 57, serviceId)
        End If

        Return openTableResponse.GetLimit()
    End Function

    ''' <summary>
    ''' The ids are joined into the IN list, so {4, 9} becomes "id IN (4,9)". The collection id is
    ''' the only bound parameter, which limits the delete to rows under that collection. The caller
    ''' must pass a non-empty list.
    ''' </summary>
    Friend Sub DeleteCollectionSites(ByVal id As Integer, ByVal idsToDeleteOrArchive As List(Of Integer), ByVal serviceId As Integer)
        Dim idsString As String = String.Join(",", idsToDeleteOrArchive)
        Dim sql As String = "DELETE FROM collection_site WHERE collection_id = @collection_id AND id IN (" & idsString & ")"
        Dim params As List(Of Object) = New List(Of Object)
        Dim response As PageState

        params.Add(id)

        response = Globals.PrimaryStore.ExecuteBatch(sql, params, serviceId, True)

        ' Logs only when at least one row was removed; ids that don't match stay silent.
        If response.GetCount() > 0 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54265180) & response.GetCount() & StringTable.GetString(-54265195), 57013, 57, serviceId)
        End If

    End Sub

    ''' <summary>
    ''' The invoices are stored on the context before the delegate is built, so CreateBulkInvoices
    ''' works on this request's list. The current thread context is passed to ExecuteGuarded as
    ''' well.
    ''' </summary>
    Private Sub createBulkInvoices(ByVal invoices As List(Of SalesInvoiceFunctions.Invoice), ByVal serviceId As Integer)
        Dim context As New InvoiceBatchContext()
        context.SetInvoices(invoices)
        RetryingRunner.ExecuteGuarded(New RetryingRunner.WorkItem(AddressOf context.CreateBulkInvoices), ModuleNameHelper.ModuleKind.BULK_INVOICING, StringTable.GetString(-54265143), StringTable.GetString(-54265540), StringTable.GetString(-54265589), serviceId, StartupCoordinator.GetThreadContext(), False)
    End Sub

    Partial Friend NotInheritable Class InvoiceBatchContext
        Private _invoices As List(Of SalesInvoiceFunctions.Invoice)

        ''' <summary>
        ''' A new context starts from SetInvoices(Nothing), so it holds no list until SetInvoices is
        ''' called again.
        ''' </summary>
        Public Sub New()
            SetInvoices(Nothing)
        End Sub
    End Class

End Module
