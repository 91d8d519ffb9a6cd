''' <summary>
''' The pricing of one product for one account: the unit price from the account's price lists and
''' the discounts that apply to the ordered quantity.
''' </summary>
Partial Public Module PriceFunctions

    ''' <summary>
    ''' Every caller passes the mode, the product, the account reference, the quantity ordered, an
    ''' overriding unit price, two discount overrides and the quantity of the same category on the
    ''' document's other lines, in that order (LedgerDocument.getDiscount, LineItem, PriceListCache).
    ''' </summary>
    Partial Public NotInheritable Class PriceCalculation

        ''' <summary>The list price for the account, then the customer's discount for the quantity.</summary>
        Private Sub setListPriceAndCustomerDiscount(ByVal priceMode As Constants.AccountType, ByVal accountRef As String)
            ListPrice = 0D
            _discountFirst = 0D
            _discountSecond = 0D
            _discountThird = 0D
            _calculated = False
            If Product Is Nothing Then Return
            If isPurchase(priceMode) Then
                _supplier = SupplierFunctions.SupplierCode.findByAccountRef(accountRef)
                ListPrice = Product.LAST_PURCHASE_PRICE
                If _supplier IsNot Nothing Then
                    ListPrice = priceFromList(PriceListType.SUPPLIER, _supplier.PRICE_LIST_REF, ListPrice)
                End If
            Else
                _account = CustomerFunctions.Customer.findByAccountRef(accountRef)
                ListPrice = CDec(Product.SALES_PRICE)
                If _account IsNot Nothing Then
                    ListPrice = priceFromList(PriceListType.CUSTOMER, _account.PRICE_LIST_REF, ListPrice)
                    ListPrice = priceFromList(PriceListType.SPECIAL, _account.ACCOUNT_REF, ListPrice)
                    _discountFirst = accountDiscount(_quantity)
                End If
            End If
            _calculated = True
        End Sub

        Private Shared Function isPurchase(priceMode As Constants.AccountType) As Boolean
            Return priceMode = Constants.AccountType.purchaseOrder OrElse priceMode = Constants.AccountType.SUPPLIER OrElse priceMode = Constants.AccountType.sdoSupplier OrElse priceMode = Constants.AccountType.DocumentAccountSupplier
        End Function

        ''' <summary>The price of the product on the list, or the price passed in when the list has none.</summary>
        Private Function priceFromList(listType As PriceListType, listRef As String, currentPrice As Decimal) As Decimal
            If String.IsNullOrEmpty(listRef) Then Return currentPrice
            Dim prices As List(Of Price) = PriceListCache.Prices
            If prices Is Nothing Then Return currentPrice
            Dim listed As Price = prices.FirstOrDefault(Function(p) p.type = listType AndAlso p.extRef = listRef.Trim AndAlso p.stockCode = Product.STOCK_CODE)
            If listed Is Nothing Then Return currentPrice
            Return listed.calculateCurrentPrice(CDec(Product.SALES_PRICE), Product.LAST_PURCHASE_PRICE)
        End Function

        ''' <summary>
        ''' The customer's discount: the account rate for an invoice value discount, or the rate of
        ''' the product's quantity discount table (A to E) reached by the quantity.
        ''' </summary>
        Private Function accountDiscount(quantity As Decimal) As Decimal
            Select Case CType(_account.DISCOUNT_TYPE, CustomerDiscountType)
                Case CustomerDiscountType.INVOICE_VALUE_DISCOUNT
                    Return _account.DISCOUNT_RATE
                Case CustomerDiscountType.QUANTITY_DISCOUNT_A To CustomerDiscountType.QUANTITY_DISCOUNT_E
                    Return Product.getDiscountPercentage(Chr(Asc("A"c) + _account.DISCOUNT_TYPE - CustomerDiscountType.QUANTITY_DISCOUNT_A), quantity)
                Case Else
                    Return 0D
            End Select
        End Function

        ''' <summary>An overriding unit price replaces the list price.</summary>
        Private Sub setUnitPriceOverride(ByVal unitPriceOverride As Decimal?)
            If unitPriceOverride.HasValue Then ListPrice = unitPriceOverride.Value
        End Sub

        Private Sub setDiscountSecond(ByVal productDiscountOverride As Decimal?)
            If productDiscountOverride.HasValue Then _discountSecond = productDiscountOverride.Value
        End Sub

        Private Sub setDiscountThird(ByVal categoryDiscountOverride As Decimal?)
            If categoryDiscountOverride.HasValue Then _discountThird = categoryDiscountOverride.Value
        End Sub

        ''' <summary>
        ''' Lines of the same category on the rest of the document count towards the quantity discount:
        ''' the extra rate their quantity reaches is the category discount.
        ''' </summary>
        Private Sub setNewPrice(ByVal quantityOfOtherLines As Decimal?)
            If Not quantityOfOtherLines.HasValue OrElse quantityOfOtherLines.Value <= 0D OrElse _account Is Nothing Then Return
            _discountThird = accountDiscount(_quantity + quantityOfOtherLines.Value) - _discountFirst
        End Sub

        Friend ReadOnly Property unitPrice As Decimal
            Get
                Return ListPrice
            End Get
        End Property

        Friend ReadOnly Property customerDiscount As Decimal
            Get
                Return _discountFirst
            End Get
        End Property

        Friend ReadOnly Property productDiscount As Decimal
            Get
                Return _discountSecond
            End Get
        End Property

        Friend ReadOnly Property categoryDiscount As Decimal
            Get
                Return _discountThird
            End Get
        End Property

        ''' <summary>The three discounts applied one after another, as one percentage: 10 and 10 give 19.</summary>
        Friend ReadOnly Property additionalDiscount As Decimal
            Get
                Return 100D - (100D - _discountFirst) * (100D - _discountSecond) * (100D - _discountThird) / 10000D
            End Get
        End Property

        Friend Function getUnitPrice() As Decimal
            Return ListPrice
        End Function

        Friend Function getFullNetAmount() As Decimal
            Return Math.Round(ListPrice * _quantity, 2, MidpointRounding.AwayFromZero)
        End Function

        Friend Function getSaleDiscountValue() As Decimal
            Return Math.Round(getFullNetAmount() * additionalDiscount / 100D, 2, MidpointRounding.AwayFromZero)
        End Function

    End Class

    Partial Friend NotInheritable Class PriceListCache

        ''' <summary>The price list of a type and reference.</summary>
        Friend Shared Function getPriceList(listType As PriceListType, reference As String) As PriceList
            If PriceLists Is Nothing Then PriceLists = PriceList.getPriceLists(currentMode, False)
            Dim found As PriceList = Nothing
            If PriceLists IsNot Nothing Then found = PriceLists.FirstOrDefault(Function(l) l.type = listType AndAlso l.reference = reference)
            If found Is Nothing Then Throw New PriceLookupException(Chr(listType) & reference)
            Return found
        End Function

        ''' <summary>
        ''' The price of a product for a customer (kind 0) or a supplier (kind 1) at a quantity, with
        ''' the quantity of the same category on the document's other lines.
        ''' </summary>
        Friend Shared Function getProductPricingInformation(mode As Constants.ConnectionMode, kind As Integer, stockCode As String, accountRef As String, quantity As Decimal, quantityOfOtherLines As Decimal?) As PriceCalculation
            currentMode = mode
            If PriceLists Is Nothing Then PriceLists = PriceList.getPriceLists(mode, False)
            If Prices Is Nothing Then Prices = Price.getPrices(mode, Constants.LoadingMode.LoadFull, False)
            Dim product As ProductFunctions.ProductCode = ProductFunctions.ProductCode.getProductInfoFromList(stockCode)
            Dim priceMode As Constants.AccountType = If(kind = 0, Constants.AccountType.sales, Constants.AccountType.purchaseOrder)
            Return New PriceCalculation(priceMode, product, accountRef, quantity, Nothing, Nothing, Nothing, quantityOfOtherLines)
        End Function

        Friend Shared Function calculateBuyingPrice(mode As Constants.ConnectionMode, kind As Integer, stockCode As String, supplierRef As String, quantity As Decimal, quantityOfOtherLines As Decimal?) As PriceCalculation
            Return getProductPricingInformation(mode, 1, stockCode, supplierRef, quantity, quantityOfOtherLines)
        End Function

    End Class

End Module
