Imports ZenneRo.PriceFunctions

''' <summary>Tax, price, line, BOM and posting rules of the business functions, on data set in memory.</summary>
<Collection("Shared caches")>
Public Class BusinessTests

    ''' <summary>
    ''' Loads the company settings and three tax rates (0, 20 and 17.5 percent) into the shared
    ''' caches. Tests that compute tax, amounts, periods or formats call this first, because another
    ''' test in the collection may have replaced those caches.
    ''' </summary>
    Private Shared Sub SetUpCompany()
        SetupDataFunctions.SetupData.setSetupData(New SetupDataFunctions.SetupData With {.STOCK_QTYDP = 2, .STOCK_UNITDP = 2, .FINYEAR_MONTH = 3, .S1_TAX_CODE = 0, .S2_TAX_CODE = 0, .S3_TAX_CODE = 0})
        TaxFunctions.TaxCode.setTaxCodes(New List(Of TaxFunctions.TaxCode) From {
            New TaxFunctions.TaxCode With {.taxRateNumber = 0, .RATE = 0D},
            New TaxFunctions.TaxCode With {.taxRateNumber = 1, .RATE = 20D},
            New TaxFunctions.TaxCode With {.taxRateNumber = 2, .RATE = 17.5D}})
    End Sub

    ''' <summary>
    ''' The tax code defaults to 1, which is the 20 percent rate set in SetUpCompany.
    ''' </summary>
    Private Shared Function Product(code As String, Optional taxCode As Short = 1) As ProductFunctions.ProductCode
        Return New ProductFunctions.ProductCode With {.STOCK_CODE = code, .TAX_CODE = taxCode}
    End Function

    ' Job: tax gross/net.
    <Fact>
    Public Sub Tax_NetToGrossAndBack()
        SetUpCompany()
        ' Net to gross multiplies by 1 plus the rate: 100 at 20 percent gives 120, and at 17.5
        ' percent gives 117.5.
        Assert.Equal(120D, TaxFunctions.TaxCode.netToGross(100D, 1))
        Assert.Equal(117.5D, TaxFunctions.TaxCode.netToGross(100D, 2))
        Assert.Equal(100D, TaxFunctions.TaxCode.grossToNet(120D, 1))
        ' Gross to net divides by 1.2: 10 / 1.2 is 8.333..., and 8.33 is what comes back.
        Assert.Equal(8.33D, TaxFunctions.TaxCode.grossToNet(10D, 1))
        ' A rate number with no cached tax code, such as 100, throws instead of falling back to a
        ' rate.
        Assert.Throws(Of RecordExceptions.RecordFormatException)(Function() TaxFunctions.TaxCode.getTaxRate(100))
    End Sub

    <Fact>
    Public Sub Tax_LineCodeComesFromOverrideThenAccountThenProduct()
        SetUpCompany()
        ' OVR sets OVERRIDE_PRODUCT_TAX and STD does not; both have default tax code 0.
        CustomerFunctions.Customer.setCustomers(New List(Of CustomerFunctions.Customer) From {
            New CustomerFunctions.Customer With {.ACCOUNT_REF = "OVR", .DEF_TAX_CODE = 0, .OVERRIDE_PRODUCT_TAX = 1},
            New CustomerFunctions.Customer With {.ACCOUNT_REF = "STD", .DEF_TAX_CODE = 0, .OVERRIDE_PRODUCT_TAX = 0}}, True, True)

        Dim line = New LineItemFunctions.LineItem(New SalesInvoiceFunctions.Invoice With {.ACCOUNT_REF = "OVR"})
        line.setLineProduct(Product("WIDGET", 2))
        ' For an account that overrides product tax, the account's default code 0 wins over the
        ' product's code 2.
        Assert.Equal(0S, TaxFunctions.TaxCode.calculate(line))

        line.parentDocument.ACCOUNT_REF = "STD"
        ' Switching the parent document to STD makes the product's code 2 apply, so the account is
        ' read on each calculation.
        Assert.Equal(2S, TaxFunctions.TaxCode.calculate(line))

        ' An override set on the line itself beats both the account and the product.
        line.taxCodeIsOverridden = True
        line.TAX_CODE = 1
        Assert.Equal(1S, TaxFunctions.TaxCode.calculate(line))
    End Sub

    ' Job: line totals (discount, net, tax and gross of a line).
    <Fact>
    Public Sub LineItem_DiscountNetTaxGross()
        SetUpCompany()
        Dim line = New LineItemFunctions.LineItem(New SalesInvoiceFunctions.Invoice With {.ACCOUNT_REF = "STD"})
        line.taxCodeIsOverridden = True
        line.TAX_CODE = 1
        line.QTY_ORDER = 3D
        line.UNIT_PRICE = 10D
        line.changeInDiscountRate(10D)

        ' Trace: 3 x 10 gives a full net of 30, and the 10 percent discount leaves 27 net. Tax at
        ' code 1's 20 percent is 5.4, so the gross is 27 + 5.4 = 32.4.
        Assert.Equal(30D, line.FULL_NET_AMOUNT)
        Assert.Equal(27D, line.NET_AMOUNT)
        Assert.Equal(20D, line.TAX_RATE)
        Assert.Equal(5.4D, line.TAX_AMOUNT)
        Assert.Equal(32.4D, line.grossAmount)
    End Sub

    ' Job: price rules.
    <Theory>
    <InlineData(Price.DiscountAppType.FIXED, 7.77, 7.77)>
    <InlineData(Price.DiscountAppType.DECREASE_PERCENT, 15, 17)>
    <InlineData(Price.DiscountAppType.DECREASE_VALUE, 2.5, 17.5)>
    <InlineData(Price.DiscountAppType.MARKUP_COST, 25, 12.5)>
    <InlineData(Price.DiscountAppType.MARKUP_VALUE, 1, 11)>
    <InlineData(Price.DiscountAppType.MARKUP_SALES, 10, 22)>
    Public Sub Price_RecalculatesByDiscountType(kind As Price.DiscountAppType, value As Decimal, expected As Decimal)
        Dim p As New Price With {.discountType = kind, .value = value, .rounderMethod = RounderMethod.ROUND_TO, .rounderDirection = RounderDirection.NEAREST, .rounderMultipleOf = 0.01D, .type = PriceListType.SPECIAL}
        ' With a sales price of 20 and a cost of 10, a fixed value is used as given. Decreases
        ' work from 20: 15 percent gives 17 and 2.5 off gives 17.5. Cost markups work from 10: 25
        ' percent gives 12.5 and +1 gives 11. A sales markup of 10 percent on 20 gives 22.
        ' Rounding to the nearest 0.01 changes none of them.
        Assert.Equal(expected, p.calculateCurrentPrice(20D, 10D))
    End Sub

    <Theory>
    <InlineData(RounderMethod.ROUND_TO, RounderDirection.UP, 0.05, 0, 12.35)>
    <InlineData(RounderMethod.ROUND_TO, RounderDirection.DOWN, 0.05, 0, 12.3)>
    <InlineData(RounderMethod.MULTIPLES_OF, RounderDirection.UP, 1, -0.01, 12.99)>
    <InlineData(RounderMethod.MULTIPLES_OF, RounderDirection.NEAREST, 0.5, 0, 12.5)>
    Public Sub Price_Rounding(method As RounderMethod, direction As RounderDirection, multiple As Decimal, adjustment As Decimal, expected As Decimal)
        ' roundPrice takes the adjustment before the multiple, the reverse of the InlineData
        ' order. Rounding 12.34 up to 0.05 gives 12.35, and down gives 12.30. Up to a multiple of
        ' 1 gives 13, which the -0.01 adjustment turns into 12.99. To the nearest 0.5 gives 12.5.
        Assert.Equal(expected, CDec(New Price().roundPrice(12.34D, method, direction, adjustment, multiple)))
    End Sub

    ' The customer's price list and quantity discount table give the unit price and discounts.
    <Fact>
    Public Sub PriceCalculation_PriceListAndQuantityDiscount()
        SetUpCompany()
        Dim widget = Product("WIDGET")
        widget.SALES_PRICE = 20.0
        widget.LAST_PURCHASE_PRICE = 10D
        ' Discount tables are indexed from 0, so B is discountTables(1), the table the customer's
        ' QUANTITY_DISCOUNT_B type uses.
        widget.addDiscountTable("A")
        widget.addDiscountTable("B")
        ' Breaks: 5 percent from 10 units, and 10 percent from 50 units.
        widget.discountTables(1).discountBreaks(0).quantity = 10D
        widget.discountTables(1).discountBreaks(0).rate = 5D
        widget.discountTables(1).discountBreaks(1).quantity = 50D
        widget.discountTables(1).discountBreaks(1).rate = 10D
        CustomerFunctions.Customer.setCustomers(New List(Of CustomerFunctions.Customer) From {
            New CustomerFunctions.Customer With {.ACCOUNT_REF = "TRADE", .PRICE_LIST_REF = "TRADE", .DISCOUNT_TYPE = CustomerDiscountType.QUANTITY_DISCOUNT_B}}, True, True)
        PriceListCache.PriceLists = New List(Of PriceList) From {New PriceList With {.type = PriceListType.CUSTOMER, .reference = "TRADE"}}
        PriceListCache.Prices = New List(Of Price) From {New Price With {.type = PriceListType.CUSTOMER, .extRef = "TRADE", .stockCode = "WIDGET", .discountType = Price.DiscountAppType.MARKUP_COST, .value = 50, .rounderMethod = RounderMethod.ROUND_TO, .rounderDirection = RounderDirection.NEAREST, .rounderMultipleOf = 0.01D}}

        Dim calc As New PriceCalculation(Constants.AccountType.sales, widget, "TRADE", 20D, Nothing, Nothing, Nothing, Nothing)
        ' The TRADE list prices WIDGET at cost 10 plus 50 percent, which is 15. A quantity of 20
        ' reaches the 10-unit break, so the discount is 5 percent. The full net is 20 x 15 = 300,
        ' and 5 percent of that is 15.
        Assert.Equal(15D, calc.unitPrice)
        Assert.Equal(5D, calc.customerDiscount)
        Assert.Equal(300D, calc.getFullNetAmount())
        Assert.Equal(15D, calc.getSaleDiscountValue())

        ' An overriding price replaces the list price; discounts compound.
        Dim overridden As New PriceCalculation(Constants.AccountType.sales, widget, "TRADE", 60D, 12D, 10D, Nothing, Nothing)
        ' The given price 12 replaces the list price, and 60 units reach the 10 percent break. The
        ' extra 10 percent compounds with it: 1 - 0.9 x 0.9 = 0.19, which is 19.
        Assert.Equal(12D, overridden.getUnitPrice())
        Assert.Equal(10D, overridden.customerDiscount)
        Assert.Equal(19D, overridden.additionalDiscount)
    End Sub

    ' Job: BOM cost and how many can be assembled.
    ' A list of prices handed out before a reload (PriceListCache keeps one) keeps its prices.
    <Fact>
    Public Sub PricesHandedOutBeforeAReloadKeepTheirContents()
        Price.setPrices(New List(Of Price) From {New Price With {.reference = "1TRADE   WIDGET"}}, True)
        Dim held As List(Of Price) = Price.getPrices(Constants.ConnectionMode.Direct, Constants.LoadingMode.LoadFull, False)

        ' The reload puts a new list in the cache, so held still has only the WIDGET price.
        Price.setPrices(New List(Of Price) From {New Price With {.reference = "1TRADE   GADGET"}}, True)

        Assert.Equal("1TRADE   WIDGET", Assert.Single(held).reference)
    End Sub

    <Fact>
    Public Sub Bom_CostAndMaxAssemble()
        SetUpCompany()
        Dim kit = Product("KIT")
        kit.isBom = True
        ' The dictionary keys order the components: the kit needs 4 of A and 3 of B.
        kit.components = New Dictionary(Of Integer, ProductFunctions.BomComponent) From {{1, New ProductFunctions.BomComponent("A", 4D)}, {2, New ProductFunctions.BomComponent("B", 3D)}}
        Dim a = Product("A")
        a.LAST_PURCHASE_PRICE = 2.5D
        a.QTY_IN_STOCK = 13D
        a.QTY_ALLOCATED = 1D
        Dim b = Product("B")
        b.LAST_PURCHASE_PRICE = 1.2D
        b.QTY_IN_STOCK = 10D
        ' The components are found by stock code in the shared product cache, so A and B are
        ' loaded there together with the kit.
        ProductFunctions.ProductCode.setProductCodes(New List(Of ProductFunctions.ProductCode) From {kit, a, b}, True)

        ' Cost: 4 x 2.5 + 3 x 1.2 = 10 + 3.6 = 13.6. Assembly: A has 13 - 1 = 12 free, which
        ' covers 3 kits, and B has 10, which covers 3 whole kits, so the maximum is 3.
        kit.calculateBomCostPrice()
        Assert.Equal(13.6D, kit.calculatedCostPrice)
        Assert.Equal(3, kit.calculateMaxAssemble())
        ' A product that is not a BOM returns this string instead of computing a cost.
        Assert.Equal("W217_na", Product("PLAIN").calculateBomCostPrice())
    End Sub

    ' Job: posting rules - a sales invoice split posts its net, the debtors total and the tax,
    ' and the postings balance.
    <Fact>
    Public Sub SplitDetails_SalesInvoicePostings()
        SetUpCompany()
        ' The control record points at nominal record numbers 5 and 6, which the nominal cache
        ' maps to the account refs 1100 and 2200 used in the postings.
        TaxFunctions.ControlData.setControlData(New TaxFunctions.ControlData With {.DEBTORS_NO = 5, .STAX_NO = 6})
        NominalFunctions.NominalCode.setNominalCodes(New List(Of NominalFunctions.NominalCode) From {
            New NominalFunctions.NominalCode With {.RecordNumber = 5, .ACCOUNT_REF = "1100"},
            New NominalFunctions.NominalCode With {.RecordNumber = 6, .ACCOUNT_REF = "2200"}})
        Dim split As New SplitData With {.typeAsSdoInteger = 1, .NOMINAL_CODE = "4000", .netAmount = 100D, .taxAmount = 20D, .transactionDate = New Date(2024, 5, 1), .POSTED_DATE = New Date(2024, 5, 2)}

        Dim postings = SplitDetails.createSplitDetails(split, 0, False)

        Assert.Equal({4000, 1100, 2200}, postings.Select(Function(p) p.NOMINAL_CODE_AS_INTEGER).ToArray())
        ' Net 100 is credited to 4000, the gross of 100 + 20 = 120 is debited to debtors, and the
        ' tax of 20 is credited to the tax account, so the three postings sum to 0.
        Assert.Equal({-100D, 120D, -20D}, postings.Select(Function(p) p.AMOUNT).ToArray())
        Assert.Equal(0D, postings.Sum(Function(p) p.AMOUNT))
        ' May 2024 falls in the financial year that starts in April 2024 and ends in 2025.
        Assert.Equal(2025S, postings(0).tranFinYear)
    End Sub

    <Fact>
    Public Sub SetupData_FinancialPeriodFromDate()
        SetUpCompany()
        ' With FINYEAR_MONTH 3, 31 March 2024 falls in the last period, 11, of year 2024, and 1
        ' April starts period 0 of 2025. Periods count from 0, and a year takes the label of the
        ' calendar year it ends in.
        Dim march = SetupDataFunctions.SetupData.getPeriodFromDate(New Date(2024, 3, 31))
        Assert.Equal(2024, march.glYear)
        Assert.Equal(11, march.periodNumber)
        Dim april = SetupDataFunctions.SetupData.getPeriodFromDate(New Date(2024, 4, 1))
        Assert.Equal(2025, april.glYear)
        Assert.Equal(0, april.periodNumber)
        ' STOCK_QTYDP of 2 gives a quantity format with two decimal places.
        Assert.Equal("0.00", SetupDataFunctions.SetupData.getQuantityFormat())
    End Sub
    ' The reminder amounts: past due and coming due add up, credit notes come off.
    <Fact>
    Public Sub CreditControl_AgingTotals()
        CustomerFunctions.Customer.setCustomers(New List(Of CustomerFunctions.Customer) From {New CustomerFunctions.Customer With {.ACCOUNT_REF = "LATE", .CREDIT_LIMIT = 500D}}, True, True)
        Dim h = Function(amount As Decimal) New HeaderData With {.ACCOUNT_REF = "LATE", .outstandingAmount = amount}
        ' The credit note of -30 counts as 30 in credit, and the past-due items 100 + 50 give 150.
        ' Adding the 20 coming due makes a gross due of 170, and 170 - 30 leaves a balance of 140.
        ' The limit of 500 comes from the cached LATE customer.
        Dim totals = CreditControllerOperations.CalculateAgingTotals(New List(Of HeaderData) From {h(-30D)}, New List(Of HeaderData) From {h(100D), h(50D)}, New List(Of HeaderData) From {h(20D)}, Nothing, Date.Today)
        Assert.Equal(150D, totals.GetPastDue())
        Assert.Equal(170D, totals.GetGrossDue())
        Assert.Equal(30D, totals.GetInCredit())
        Assert.Equal(140D, totals.GetTotalBalance())
        Assert.Equal(500D, totals.GetCreditLimit())
    End Sub

    <Fact>
    Public Sub AnUpdatedProductIsWhatALookupByCodeReturns()
        SetupDataFunctions.SetupData.setSetupData(New SetupDataFunctions.SetupData With {.STOCK_QTYDP = 2, .STOCK_UNITDP = 2})
        Dim widget As New ProductFunctions.ProductCode With {.STOCK_CODE = "WIDGET", .DESCRIPTION = "Old"}
        ProductFunctions.ProductCode.setProductCodes(New List(Of ProductFunctions.ProductCode) From {widget}, True)

        Dim updated As New ProductFunctions.ProductCode With {.STOCK_CODE = "WIDGET", .DESCRIPTION = "New", .fullyLoaded = True}
        ' A lookup by code afterwards sees the updated record's description, not the one first
        ' loaded.
        ProductFunctions.ProductCode.updateProductCode(updated)

        Assert.Equal("New", ProductFunctions.ProductCode.getProductInfoFromList("WIDGET").DESCRIPTION)
    End Sub

    ' The package's country list keeps its own codes (Zambia ZA, Zimbabwe ZI, Tuvalu TV, Vietnam VM,
    ' Chad CD, Cambodia CB); an ISO code missing from it is mapped to the package's code for the same
    ' country.
    <Fact>
    Public Sub IsoCodesAreMappedToThePackagesOwnCountries()
        CountryFunctions.Country.setCountries(New List(Of CountryFunctions.Country) From {
            New CountryFunctions.Country With {.COUNTRY_CODE = "ZA", .COUNTRY_NAME = "Zambia"},
            New CountryFunctions.Country With {.COUNTRY_CODE = "ZI", .COUNTRY_NAME = "Zimbabwe"},
            New CountryFunctions.Country With {.COUNTRY_CODE = "TV", .COUNTRY_NAME = "Tuvalu"},
            New CountryFunctions.Country With {.COUNTRY_CODE = "VM", .COUNTRY_NAME = "Vietnam"},
            New CountryFunctions.Country With {.COUNTRY_CODE = "CD", .COUNTRY_NAME = "Chad"},
            New CountryFunctions.Country With {.COUNTRY_CODE = "CB", .COUNTRY_NAME = "Cambodia"}})

        Assert.Equal("Zambia", CountryFunctions.Country.getCountryFromList("ZM").COUNTRY_NAME)
        Assert.Equal("Zimbabwe", CountryFunctions.Country.getCountryFromList("ZW").COUNTRY_NAME)
        Assert.Equal("Vietnam", CountryFunctions.Country.getCountryFromList("VN").COUNTRY_NAME)
        Assert.Equal("Cambodia", CountryFunctions.Country.getCountryFromList("KH").COUNTRY_NAME)
    End Sub

    <Fact>
    Public Sub ALineWithNoForeignRateIsCheckedAtRateOne()
        Dim line = New LineItemFunctions.LineItem(New SalesInvoiceFunctions.Invoice With {.ACCOUNT_REF = "STD"})
        line.FULL_NET_AMOUNT = 100D
        line.BASE_FULL_NET = 100D
        ' A zero foreign rate is checked as a rate of 1, so a base of 100 for a full net of 100
        ' shows no rounding error.
        line.FOREIGN_RATE = 0D

        Assert.False(line.hasRoundingError)

        ' 100 at a rate of 1.2 is 83.33 in base currency: no rounding error.
        line.BASE_FULL_NET = 83.33D
        line.FOREIGN_RATE = 1.2D
        Assert.False(line.hasRoundingError)
    End Sub

    ' A reload of a shared list leaves the list a caller got before it as it was.
    <Fact>
    Public Sub ADepartmentListHeldBeforeAReloadKeepsItsCodes()
        DepartmentFunctions.DepartmentCode.setDepartmentCodes(New List(Of DepartmentFunctions.DepartmentCode) From {New DepartmentFunctions.DepartmentCode With {.DEPT_REF = "1", .NAME = "Sales"}})
        ' held is the list the cache handed out, and the reload must leave its single entry in
        ' place.
        Dim held = DepartmentFunctions.DepartmentCode.getDepartmentCodes(Constants.ConnectionMode.Normal, False, False)

        DepartmentFunctions.DepartmentCode.setDepartmentCodes(New List(Of DepartmentFunctions.DepartmentCode) From {New DepartmentFunctions.DepartmentCode With {.DEPT_REF = "1", .NAME = "Sales"}})

        Assert.Equal("1", Assert.Single(held).DEPT_REF)
    End Sub

    ''' <summary>The accounts session's data objects with no project, and a column that takes items.</summary>
    Public NotInheritable Class NoProjects
        Public ReadOnly Property Recordset As New List(Of Object)
        Public Property ProjectRecord As Object
    End Class
    ''' <summary>
    ''' populateColumnList is given this object and fills its Items list.
    ''' </summary>
    Public NotInheritable Class Column
        Public ReadOnly Property Items As New List(Of String)
    End Class

    ' The first project load through the data objects still offers the no-project entry "-".
    <Fact>
    Public Sub AProjectColumnOffersNoProjectAfterADataObjectLoad()
        ' One constant reaches private static and instance fields alike.
        Const Any As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Instance
        TestSettings.NewSettings(IO.Path.GetTempPath(), New Dictionary(Of String, String) From {{"OutlookExportDisableDirectFileAccess", "True"}})
        UseProductCode(26)
        ' Reflection reads the session's private singleton and puts a NoProjects object in as its
        ' connection, so the project load reads an empty record set.
        Dim session As Object = GetType(SageAccountsSession).GetField("_instance", Any).GetValue(Nothing)
        GetType(SageAccountsSession).GetField("exclusiveConnection", Any).SetValue(session, New NoProjects())
        GetType(SageAccountsSession).GetField("MYOBLockFileExists", Any).SetValue(session, True)
        ' Clearing dummyProject and resetting the list makes the load start from nothing, so the
        ' "-" entry must come from this load.
        GetType(ProjectFunctions.Project).GetField("dummyProject", Any).SetValue(Nothing, Nothing)
        ProjectFunctions.Project.resetList()
        Dim col As New Column()

        ProjectFunctions.Project.populateColumnList(col)

        ' No project rows are returned, yet the no-project entry is still offered.
        Assert.Equal(New String() {"-"}, col.Items.ToArray())
    End Sub

    <Fact>
    Public Sub ABudgetListHeldBeforeAReloadKeepsItsRows()
        FinancialBudgetFunctions.FinancialBudget.setFinancialBudgets(New List(Of FinancialBudgetFunctions.FinancialBudget) From {New FinancialBudgetFunctions.FinancialBudget With {.NominalRefn = "4000"}})
        ' held must keep the 4000 row after the reload below puts a 5000 row in the cache.
        Dim held = FinancialBudgetFunctions.FinancialBudget.getFinancialBudgets(Constants.ConnectionMode.Normal, False)

        FinancialBudgetFunctions.FinancialBudget.setFinancialBudgets(New List(Of FinancialBudgetFunctions.FinancialBudget) From {New FinancialBudgetFunctions.FinancialBudget With {.NominalRefn = "5000"}})

        Assert.Equal("4000", Assert.Single(held).NominalRefn)
    End Sub

    <Fact>
    Public Sub ACountryListHeldBeforeAReloadKeepsItsCountries()
        CountryFunctions.Country.setCountries(New List(Of CountryFunctions.Country) From {New CountryFunctions.Country With {.COUNTRY_CODE = "UK"}})
        ' held must keep UK after the reload below loads GM.
        Dim held = CountryFunctions.Country.getCountries(Constants.ConnectionMode.Normal, False)

        CountryFunctions.Country.setCountries(New List(Of CountryFunctions.Country) From {New CountryFunctions.Country With {.COUNTRY_CODE = "GM"}})

        Assert.Equal("UK", Assert.Single(held).COUNTRY_CODE)
    End Sub

    <Fact>
    Public Sub ThePriceListCacheStillFindsItsListAfterAReload()
        ' Clearing PriceLists first makes the lookup depend on what setPriceLists loads.
        PriceListCache.PriceLists = Nothing
        PriceList.setPriceLists(New List(Of PriceList) From {New PriceList With {.type = PriceListType.CUSTOMER, .reference = "TRADE"}})
        Assert.Equal("TRADE", PriceListCache.getPriceList(PriceListType.CUSTOMER, "TRADE").reference)

        ' Reloading with an equal list must leave the cache still able to find TRADE.
        PriceList.setPriceLists(New List(Of PriceList) From {New PriceList With {.type = PriceListType.CUSTOMER, .reference = "TRADE"}})

        Assert.Equal("TRADE", PriceListCache.getPriceList(PriceListType.CUSTOMER, "TRADE").reference)
    End Sub

End Class
