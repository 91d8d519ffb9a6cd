''' <summary>
''' Builds a SageDataBatch for one record type named by a REST operation string, choosing between
''' two sources. When getFromSage is True, or the type has only a direct reader, records are read
''' with Direct connection mode as SageDataObjects and then wrapped into one complete batch at the
''' end of the method. Otherwise the type's file loader receives serviceType and returns a ready
''' batch that already carries its rows and paging state. Stock batches for one service type also
''' get special products put at the front.
''' </summary>
Public NotInheritable Class SageBatchFactory

    ''' <summary>
    ''' Returns the batch for restOperation; the getFromSage flag is only consulted by the cases
    ''' that have a file loader.
    ''' </summary>
    Friend Shared Function getSageDataBatch(ByVal restOperation As String, serviceType As Integer, ByVal getFromSage As Boolean) As SageDataBatch

        ' Each case sets at most one of these two: dataBatch for a batch built by a file loader,
        ' or dataObjects for records read directly that still need wrapping below.
        Dim dataBatch As SageDataBatch = Nothing
        Dim dataObjects As IEnumerable(Of SageDataObject) = Nothing

        ' Cases with an If getFromSage test choose between the direct reader and the file loader,
        ' while every other case reads directly from Sage, so asking for those from the file still
        ' gives live data.
        Select Case restOperation

            Case "BANKCODE"
                'banks always come from sage
                dataObjects = BankFunctions.BankCode.getBankCodes(Constants.ConnectionMode.Direct, True)

            Case "BANKREMITTANCE"
                If getFromSage Then
                    dataObjects = BankRemittanceData.getBankRemittances(Constants.ConnectionMode.Direct, True)
                Else
                    ' The file loader gets serviceType and builds the whole batch itself, so the
                    ' wrapping step below is skipped unless it returns Nothing.
                    dataBatch = BankRemittanceData.loadBatchFromSageFile(serviceType)
                End If

            Case "CATEGORY"

                dataObjects = CategoryFunctions.Category.getCategories(Constants.ConnectionMode.Direct, True)

            Case "CODE"
                dataObjects = ChartOfAccountsFunctions.ChartData.getCharts(Constants.ConnectionMode.Direct, True)

            Case "COUNTRY"
                dataObjects = CountryFunctions.Country.getCountries(Constants.ConnectionMode.Direct, True)

            Case "CREDITNOTE"
                If getFromSage Then
                    ' This case goes to the supplier code functions on both paths, the direct
                    ' reader here and loadBatchFromSageFile below.
                    dataObjects = SupplierFunctions.SupplierCode.getSupplierCodes(Constants.ConnectionMode.Direct, True, False, True, False, Nothing, Nothing)
                Else
                    dataBatch = SupplierFunctions.SupplierCode.loadBatchFromSageFile(serviceType)
                End If

            Case "CUSTOMER"
                If getFromSage Then
                    ' The Nothing arguments and LoadingMode.All are handed to the customer reader
                    ' unchanged; this method puts no filter of its own on the customers returned.
                    dataObjects = CustomerFunctions.Customer.getCustomers(Constants.ConnectionMode.Direct, True, False, Constants.LoadingMode.All, Nothing)
                Else
                    dataBatch = CustomerFunctions.Customer.loadBatchFromSageFile(serviceType)
                End If

            Case "NOMINAL"
                dataObjects = NominalFunctions.NominalCode.getNominalCodes(Constants.ConnectionMode.Direct, True, False, Nothing)

            Case "DEPARTMENT"
                dataObjects = DepartmentFunctions.DepartmentCode.getDepartmentCodes(Constants.ConnectionMode.Direct, True, False, False, Nothing)

            Case "PROJECT"
                If getFromSage Then
                    dataObjects = ProjectFunctions.Project.getProjects(Constants.ConnectionMode.Direct, True, False, False, Nothing, Nothing)
                Else
                    dataBatch = ProjectFunctions.Project.loadBatchFromSageFile(serviceType)
                End If

            Case "COSTCODE"
                dataObjects = CostCodeFunctions.CostCode.getCostCodes(Constants.ConnectionMode.Direct, True, False, False, Nothing)

            Case "STOCK"
                If getFromSage Then
                    dataObjects = ProductFunctions.ProductCode.getProductCodes(Constants.ConnectionMode.Direct, True, True, Constants.LoadingMode.All, True, False, Nothing)
                Else
                    dataBatch = ProductFunctions.ProductCode.loadBatchFromSageFile(serviceType)

                    ' Only a serviceType of 1 adds the special products, and only on the file
                    ' path; inserting at index 0 places them before every row that came from the
                    ' file.
                    If serviceType = 1 Then
                        'add special products
                        dataBatch.GetRows().InsertRange(0, ProductFunctions.ProductCode.getSpecialProductsListWithHash())
                    End If
                End If

            Case "TAXCODE"
                dataObjects = TaxFunctions.TaxCode.getTaxCodes(Constants.ConnectionMode.Direct, True)

            Case "CONTROLDATA"
                ' Control data comes back as a single record, so it is put in a one-element list
                ' to pass through the same conversion as the types that return many records.
                dataObjects = New List(Of SageDataObject) From {TaxFunctions.ControlData.getControlData(Constants.ConnectionMode.Direct, True)}

            Case "CHARITYFUND"
                If getFromSage Then
                    dataObjects = CharityFundFunctions.CharityFund.getCharityFunds(Constants.ConnectionMode.Direct, True, False, False, Nothing)
                Else
                    dataBatch = CharityFundFunctions.CharityFund.loadBatchFromSageFile(serviceType)
                End If

            Case "SETUPDATA"
                ' Setup data is a single record as well and is wrapped in the same one-element way
                ' as control data.
                dataObjects = New List(Of SageDataObject) From {SetupDataFunctions.SetupData.getSetupData(Constants.ConnectionMode.Direct, True)}

            Case "HEADER"
                If getFromSage Then
                    dataObjects = HeaderData.getHeaders(Constants.ConnectionMode.Direct, True)
                Else
                    dataBatch = HeaderData.loadBatchFromSageFile(serviceType)
                End If

            Case "SPLITDATA"
                If getFromSage Then
                    dataObjects = SplitData.getSplits(Constants.ConnectionMode.Direct, True)
                Else
                    dataBatch = SplitData.loadBatchFromSageFile(serviceType)
                End If

            Case "STOCKCATEGORY"
                dataObjects = ProductFunctions.StockCategory.getStockCategories(Constants.ConnectionMode.Direct, True)

            Case "STOCKCURRENCY"
                dataObjects = CurrencyFunctions.Currency.getCurrencies(Constants.ConnectionMode.Direct, True)

            Case "PRICELIST"
                dataObjects = PriceList.getPriceLists(Constants.ConnectionMode.Direct, True)

            Case "PRICE"
                dataObjects = Price.getPrices(Constants.ConnectionMode.Direct, Constants.LoadingMode.All, True)

            Case "COMPANYADDRESS"
                ' Company addresses have no file path, while customer and supplier delivery
                ' addresses below use the same address functions, told apart only by the
                ' SageAddressTypes value.
                dataObjects = AddressFunctions.SageAddress.getAddresses(Constants.ConnectionMode.Direct, AddressFunctions.SageAddressTypes.COMPANY, True, Nothing)

            Case "CUSTOMERDELIVADDRESS"

                If getFromSage Then
                    dataObjects = AddressFunctions.SageAddress.getAddresses(Constants.ConnectionMode.Direct, AddressFunctions.SageAddressTypes.CUSTOMER, True, Nothing)
                Else
                    ' The address type is passed to the file loader as well, so both paths pick
                    ' out the same kind of address.
                    dataBatch = AddressFunctions.SageAddress.loadBatchFromSageFile(serviceType, AddressFunctions.SageAddressTypes.CUSTOMER)
                End If

            Case "SUPPLIERDELIVADDRESS"
                If getFromSage Then
                    dataObjects = AddressFunctions.SageAddress.getAddresses(Constants.ConnectionMode.Direct, AddressFunctions.SageAddressTypes.SUPPLIER, True, Nothing)
                Else
                    dataBatch = AddressFunctions.SageAddress.loadBatchFromSageFile(serviceType, AddressFunctions.SageAddressTypes.SUPPLIER)
                End If

            Case "BUDGET"
                If getFromSage Then
                    dataObjects = FinancialBudgetFunctions.FinancialBudget.getFinancialBudgets(Constants.ConnectionMode.Direct, True)
                Else
                    dataBatch = FinancialBudgetFunctions.FinancialBudget.loadBatchFromSageFile(serviceType)
                End If

            Case "INVOICE"
                If getFromSage Then
                    dataObjects = SalesInvoiceFunctions.Invoice.getInvoices(Constants.ConnectionMode.Direct, True, 0)
                Else
                    dataBatch = SalesInvoiceFunctions.Invoice.loadBatchFromSageFile(serviceType)
                End If

            Case "INVOICELINE"
                If getFromSage Then
                    ' Invoice, sales order and purchase order lines share one LineItem reader and
                    ' one file loader, and the SageDocumentType given to each decides which
                    ' document's lines are returned.
                    dataObjects = LineItemFunctions.LineItem.getLineItems(LedgerDocumentFunctions.SageDocumentType.INVOICE, Constants.ConnectionMode.Direct, True)
                Else
                    dataBatch = LineItemFunctions.LineItem.loadBatchFromSageFile(serviceType, LedgerDocumentFunctions.SageDocumentType.INVOICE)
                End If

            Case "PCNLINE"

                If getFromSage Then
                    ' PCN lines use SageTransaction members that take no connection mode, unlike
                    ' the other direct readers here.
                    dataObjects = SageTransaction.GetRecords()
                Else
                    dataBatch = SageTransaction.CreateBatch(serviceType)
                End If


            Case "PROJTRANSACT"

                If getFromSage Then
                    ' Project transactions follow the same two-path pattern through
                    ' ProjectTransaction's own member names, with serviceType going only to
                    ' BuildBatch.
                    dataObjects = ProjectTransaction.GetAllTransactions()
                Else
                    dataBatch = ProjectTransaction.BuildBatch(serviceType)
                End If

            Case "PROJECTSTATUS"
                dataObjects = ProjectStatus.getProjectStatuses(Constants.ConnectionMode.Direct, True)

            Case "SALESORDER"
                If getFromSage Then
                    dataObjects = SalesOrderFunctions.SalesOrder.getSalesOrders(Constants.ConnectionMode.Direct, True, Constants.LoadingMode.All)
                Else
                    dataBatch = SalesOrderFunctions.SalesOrder.loadBatchFromSageFile(serviceType)
                End If

            Case "SORLINE"
                If getFromSage Then
                    dataObjects = LineItemFunctions.LineItem.getLineItems(LedgerDocumentFunctions.SageDocumentType.SALES_ORDER, Constants.ConnectionMode.Direct, True)
                Else
                    dataBatch = LineItemFunctions.LineItem.loadBatchFromSageFile(serviceType, LedgerDocumentFunctions.SageDocumentType.SALES_ORDER)
                End If

            ' The case label is matched exactly as written here, so a caller must send this exact
            ' spelling to reach purchase orders.
            Case "PUCHASEORDER"

                If getFromSage Then
                    dataObjects = PurchaseOrderFunctions.PurchaseOrder.getPurchaseOrders(Constants.ConnectionMode.Direct, True, Constants.LoadingMode.All)
                Else
                    dataBatch = PurchaseOrderFunctions.PurchaseOrder.loadBatchFromSageFile(serviceType)
                End If

            Case "PORLINE"
                If getFromSage Then
                    dataObjects = LineItemFunctions.LineItem.getLineItems(LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER, Constants.ConnectionMode.Direct, True)
                Else
                    dataBatch = LineItemFunctions.LineItem.loadBatchFromSageFile(serviceType, LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER)
                End If

            Case "GOODSRECEIVEDNOTE"
                If getFromSage Then
                    dataObjects = GoodsNoteFunctions.GoodsReceivedNote.getGoodsNotes(Constants.ConnectionMode.Direct, True)
                Else
                    dataBatch = GoodsNoteFunctions.GoodsReceivedNote.loadBatchFromSageFile(serviceType)
                End If

            Case "STOCKTRANSACTION"

                If getFromSage Then
                    dataObjects = StockUpdateFunctions.StockTransaction.getStockTransactions(Constants.ConnectionMode.Direct, True)
                Else
                    dataBatch = StockUpdateFunctions.StockTransaction.loadBatchFromSageFile(serviceType)
                End If

        End Select

        ' This runs after every direct read and for any operation that produced no batch. The
        ' whole record set goes into this one batch, so it reports no further data and a next
        ' start record number of 0.
        If dataBatch Is Nothing Then
            dataBatch = New SageDataBatch
            dataBatch.SetHasMoreData(False)
            dataBatch.SetNextBatchStartRecordNumber(0)

            Try
                ' ToList enumerates here, so a Nothing dataObjects (unknown restOperation, or a
                ' file loader that returned Nothing) is caught and gives an empty batch instead of
                ' an error; an exception raised while reading records propagates to the caller.
                ' Live rows all get hash 0.
                dataBatch.SetRows(dataObjects.ToList.ConvertAll(Function(x) New SageDataObjectWithHash(x, 0UI)))
            Catch When dataObjects Is Nothing
                ' A missing source gives zero rows.
                dataBatch.SetRows(New List(Of SageDataObjectWithHash))
            End Try
        End If

        ' A batch from a file loader is returned exactly as the loader built it, including its own
        ' paging values.
        Return dataBatch

    End Function

End Class
