' Builds and prices document line items, and imports them from spreadsheet rows. A chain of
' private update methods recomputes one line's figures in a fixed order: discount, net and base
' amounts, tax code, tax rate, tax amount, then gross. Each step ends by calling the next, so
' changing any early value refreshes everything after it. Shared calc…FromSheet helpers each read
' one group of cells for sub-line n of a row and write them onto a LineItem. importLineItems runs
' these helpers in a set order, filters out unwanted lines and returns the rest. The transfer
' class at the end contributes only an empty Friend constructor.
Option Explicit On
Option Strict On

Imports AdvantageCommonCode

Partial Module LineItemFunctions
    Partial Public Class LineItem
        Inherits SageDataObject


        ''' <summary>
        ''' Entry point of the recalculation chain: resets or rederives the discount components,
        ''' then calls updateDiscountAmount, which in turn cascades through net, tax and gross.
        ''' </summary>
        Private Sub updateDiscountRatesFromRate(ByVal totalDiscountRate As Decimal?)
            ' A zero quantity or zero unit price zeroes every discount component, so an earlier
            ' product, category or override discount is never carried onto a line worth nothing.
            If QTY_ORDER = 0 OrElse UNIT_PRICE = 0 Then
                DISCOUNT_AMOUNT = 0
                DISCOUNT_RATE = 0
                ADD_DISC_RATE = 0
                productDiscount = 0
                categoryDiscount = 0
                overrideDiscount = 0
            Else
                ' When no rate is passed, DISCOUNT_AMOUNT keeps its current value and only the
                ' derived parts below are refreshed.
                If totalDiscountRate IsNot Nothing Then DISCOUNT_AMOUNT = totalDiscountRate.Value
                overrideDiscount = derivedOverrideDiscount
                ADD_DISC_RATE = derivedSageAdditionalDiscount
                ' DISCOUNT_RATE is the sum of the two parts; for example, a customer discount of 5
                ' and a product discount of 10 give 15.
                DISCOUNT_RATE = customerDiscount + productDiscount
            End If
            updateDiscountAmount()
        End Sub


        ''' <summary>
        ''' Sets totalDiscountAmount, either computed or from a whole-number manual value converted
        ''' to Decimal, and then continues the chain into updateNetAmount.
        ''' </summary>
        Private Sub updateDiscountAmount(Optional ByVal manualValue As Integer? = Nothing)
            ' The computed amount is floored to whole pence: a price of 123.45 at a rate of 10
            ' gives 1234.5, floored to 1234 and divided by 100 to give 12.34.
            If manualValue Is Nothing Then totalDiscountAmount = _
                Math.Floor(totalOrderPrice * totalDiscountRate) / 100 Else _
                totalDiscountAmount = CDec(manualValue.Value)
            updateNetAmount()
        End Sub


        ''' <summary>
        ''' Rounds the full and discounted totals to two places, half away from zero, in both
        ''' document currency and base currency, then continues into the tax steps. It is Friend, so
        ''' other code in the assembly can restart the chain from this point.
        ''' </summary>
        Friend Sub updateNetAmount()
            FULL_NET_AMOUNT = Math.Round(totalOrderPrice, 2, MidpointRounding.AwayFromZero)
            ' Base values divide by foreignRateToUse: 100.00 at a rate of 1.25 gives 80.00, and
            ' 2.345 rounds to 2.35.
            BASE_FULL_NET = Math.Round(totalOrderPrice / foreignRateToUse, 2, MidpointRounding.AwayFromZero)
            NET_AMOUNT = Math.Round(discountedTotalPrice, 2, MidpointRounding.AwayFromZero)
            BASE_NET = Math.Round(discountedTotalPrice / foreignRateToUse, 2, MidpointRounding.AwayFromZero)
            updateTaxCode()
        End Sub


        ''' <summary>
        ''' Recomputes TAX_CODE from the whole line unless the code has been marked overridden (as
        ''' calcTaxCodeFromSheet does), or uses a manual value narrowed with CShort.
        ''' </summary>
        Private Sub updateTaxCode(Optional ByVal manualValue As Integer? = Nothing)
            If manualValue Is Nothing Then
                If Not taxCodeIsOverridden Then TAX_CODE = TaxFunctions.TaxCode.calculate(Me)
            Else
                TAX_CODE = CShort(manualValue.Value)
            End If
            updateTaxRate()
        End Sub


        ''' <summary>
        ''' Looks up the rate for TAX_CODE, or takes a manual rate, then recalculates the tax
        ''' amount.
        ''' </summary>
        Private Sub updateTaxRate(Optional ByVal manualValue As Decimal? = Nothing)
            If manualValue Is Nothing Then
                ' A code of -1 gives a zero rate without any lookup.
                If TAX_CODE = -1 Then
                    TAX_RATE = 0
                Else
                    TAX_RATE = TaxFunctions.TaxCode.getTaxRate(TAX_CODE)
                End If
            Else
                TAX_RATE = manualValue.Value
            End If
            updateTaxAmount()
        End Sub


        ''' <summary>
        ''' Tax is NET_AMOUNT times the rate over 100, rounded half away from zero: 100.00 at 20
        ''' gives 20.00. An overridden amount, such as one read from the sheet, is kept unchanged.
        ''' </summary>
        Private Sub updateTaxAmount(Optional ByVal manualValue As Decimal? = Nothing)
            If manualValue Is Nothing Then
                If Not taxAmountIsOverridden Then TAX_AMOUNT = Math.Round(NET_AMOUNT * TAX_RATE / 100, 2, MidpointRounding.AwayFromZero)
            Else
                TAX_AMOUNT = manualValue.Value
            End If
            ' BASE_TAX is always re-derived from TAX_AMOUNT, even when the amount itself was kept
            ' or set manually.
            BASE_TAX = Math.Round(TAX_AMOUNT / foreignRateToUse, 2, MidpointRounding.AwayFromZero)
            updateGrossAmount()
        End Sub


        ''' <summary>
        ''' Last step of the chain; it calls nothing further.
        ''' </summary>
        Private Sub updateGrossAmount(Optional ByVal manualValue As Decimal? = Nothing)
            If manualValue Is Nothing Then
                ' Math.Round on a Decimal with no mode rounds half to even, so 2.345 becomes 2.34
                ' here, unlike the half-away-from-zero rounding used in the earlier steps.
                grossAmount = Math.Round(NET_AMOUNT + TAX_AMOUNT, 2)
                Return
            End If
            grossAmount = manualValue.Value
        End Sub


        ''' <summary>
        ''' For service documents or service products that have no service item text, moves
        ''' COMMENT_1 into serviceItemText and clears the comment, so the text is not held in both
        ''' places.
        ''' </summary>
        Friend Sub confirmDetailsTextIsPresentForServiceItem()
            If Not isServiceDocumentOrServiceProduct() OrElse Not String.IsNullOrEmpty(serviceItemText) OrElse String.IsNullOrEmpty(COMMENT_1) Then Return
            serviceItemText = COMMENT_1
            COMMENT_1 = String.Empty
        End Sub


        ''' <summary>
        ''' Applies only to nominal template imports. A blank fund cell gives fund 0, while any
        ''' other validation failure from the integer read is rethrown.
        ''' </summary>
        Private Shared Sub calcCharityFundFromSheet(ByRef aLineItem As LineItem, ByVal data As ExcelWorksheet, ByVal row As Integer,
                                                    ByVal n As Integer, ByVal theImportType As ImportType)

            If theImportType <> ImportType.nominalTemplateImport Then Return
            Try
                aLineItem.FUND_NUMBER = data.getCellValueInteger(row, data.getMatchedColumn(SpreadsheetImportFields.nomFundNumber), False)
            Catch ex As CellValidationException
                'DEV-3340 if blank set to 0 in more than just /already/ on the nominal spreadsheet...
                If data.getCellValueString(row, data.getMatchedColumn(SpreadsheetImportFields.nomFundNumber)) = String.Empty Then aLineItem.FUND_NUMBER = 0 Else Throw
            End Try
        End Sub


        Private Shared Sub calcCommentsFromSheet(ByRef aLineItem As LineItem, ByVal data As ExcelWorksheet, ByVal row As Integer, ByVal n As Integer,
                                                 ByVal overrideComment As String, ByVal salesLedgerDocumentType As LedgerDocumentFunctions.SageDocumentType,
                                                 ByVal lineItemGroupingMode As String)
            Dim comment1ValueForSheet As String = data.getCellValueString(row, data.getMatchedColumn(CType(1000 * (n - 1) + 23, SpreadsheetImportFields)))
            aLineItem.COMMENT_2 = data.getCellValueString(row, data.getMatchedColumn(CType(1000 * (n - 1) + 36, SpreadsheetImportFields)))
            ' The override comment is applied except for grouped invoices or sales orders and
            ' ungrouped purchase orders. A non-empty sheet comment on a non-service product then
            ' replaces it.
            If Not (((salesLedgerDocumentType = LedgerDocumentFunctions.SageDocumentType.INVOICE Or salesLedgerDocumentType = LedgerDocumentFunctions.SageDocumentType.SALES_ORDER) And
                    lineItemGroupingMode = DOCUMENT_LINES_ARE_GROUPED) _
               Or (salesLedgerDocumentType = LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER And
                   lineItemGroupingMode = DOCUMENT_LINES_ARE_NOT_GROUPED)) Then _
                aLineItem.COMMENT_1 = overrideComment

            'DEV-3882 Comment 1 should be allowed on products other than messages
            If comment1ValueForSheet <> String.Empty _
            AndAlso Not aLineItem.lineProduct.isServiceProduct Then aLineItem.COMMENT_1 = comment1ValueForSheet

            ' Non-service comments are cut to their first 60 characters, so a 75-character comment
            ' keeps 60; service product comments are left at full length.
            If Not aLineItem.lineProduct.isServiceProduct Then
                If Not aLineItem.COMMENT_1 Is Nothing Then
                    If aLineItem.COMMENT_1.Length > 60 Then
                        aLineItem.COMMENT_1 = aLineItem.COMMENT_1.Substring(0, 60)
                    End If
                End If
            End If
        End Sub


        ''' <summary>
        ''' Only sales orders read the external order reference (offset 115) and the external order
        ''' line reference (offset 116) for sub-line n.
        ''' </summary>
        Private Shared Sub getExtraOrderReferencesFromSheet(ByVal aLineItem As LineItem, ByVal data As ExcelWorksheet,
                                                            ByVal row As Integer, ByVal n As Integer,
                                                            ByVal salesLedgerDocumentType As LedgerDocumentFunctions.SageDocumentType)
            If salesLedgerDocumentType <> LedgerDocumentFunctions.SageDocumentType.SALES_ORDER Then Return
            aLineItem.EXT_ORDER_REF = data.getCellValueString(row, data.getMatchedColumn(CType(1000 * (n - 1) + 115, SpreadsheetImportFields)))
            aLineItem.EXT_ORDER_LINE_REF = data.getCellValueInteger(row, data.getMatchedColumn(CType(1000 * (n - 1) + 116, SpreadsheetImportFields)), False)
        End Sub


        ''' <summary>
        ''' Only transaction imports read the cost code column. A reference that fails lookup
        ''' becomes a RecoverableException whose message carries row + 1, so row 4 is reported as 5.
        ''' </summary>
        Private Shared Sub calcCostCodeRefFromSheet(ByRef aLineItem As LineItem, ByVal data As ExcelWorksheet,
                                                    ByVal row As Integer, ByVal n As Integer,
                                                    ByVal theImportType As ImportType)
            Dim aCostCodeRef As String = Nothing

            If (aLineItem.STOCK_CODE = ProductFunctions.NOMINAL_ITEM_STOCK_CODE _
            Or theImportType = ImportType.transactionImport) _
            AndAlso theImportType = ImportType.transactionImport Then
                aCostCodeRef = data.getCellValueString(row, data.getMatchedColumn(SpreadsheetImportFields.productCostCode))
                If Not String.IsNullOrEmpty(aCostCodeRef) Then
                    Try
                        aLineItem.COST_CODE_ID = CostCodeFunctions.CostCode.getCostCodeFromListByReference(aCostCodeRef).CostCodeID
                    Catch ex As ReportGenerationException
                        Throw New RecoverableException(ex.Message + CELL_REFERENCE_ROW_PREFIX + CStr(row + 1))
                    End Try
                End If
            End If
        End Sub


        ''' <summary>
        ''' Department is read only when its column is matched, and is marked as overridden only
        ''' when the cell yields a number. Validation errors propagate, while a FatalException
        ''' leaves the department unchanged.
        ''' </summary>
        Private Shared Sub calcDepartmentNoFromSheet(ByRef aLineItem As LineItem, ByVal data As ExcelWorksheet, ByVal row As Integer, ByVal n As Integer)
            Try
                Dim departmentCodeColumn As SpreadsheetColumn = data.getMatchedColumn(CType(1000 * (n - 1) + 30, SpreadsheetImportFields))
                If departmentCodeColumn.isColumnMatched Then
                    Dim departmentNumber As Integer? = data.getCellValueIntegerAbsolute(row, departmentCodeColumn)
                    ' CShort raises an overflow for numbers outside the Short range, and neither
                    ' Catch below handles that.
                    If departmentNumber IsNot Nothing Then aLineItem.DEPT_NUMBER = CShort(departmentNumber.Value) : aLineItem.departmentCodeIsOverridden = True
                End If
            Catch ex As CellValidationException
                Throw
            Catch ex As FatalException
            End Try
        End Sub


        ''' <summary>
        ''' A non-empty description, or a blank one when blanks are allowed, replaces the line
        ''' description, cut to 60 characters. Otherwise the description already on the line is
        ''' kept.
        ''' </summary>
        Private Shared Sub calcDescriptionFromSheet(ByRef aLineItem As LineItem, ByVal data As ExcelWorksheet, ByVal row As Integer, ByVal n As Integer,
                                                    ByVal allowBlankDescription As Boolean)

            Dim descriptionForAnnotation As String = data.getCellValueString(row, data.getMatchedColumn(CType(1000 * (n - 1) + 19, SpreadsheetImportFields)))
            If Not String.IsNullOrEmpty(descriptionForAnnotation) Or allowBlankDescription Then
                If Not descriptionForAnnotation Is Nothing AndAlso descriptionForAnnotation.Length > 60 Then
                    aLineItem.DESCRIPTION = descriptionForAnnotation.Substring(0, 60)
                Else
                    aLineItem.DESCRIPTION = descriptionForAnnotation
                End If
            End If
        End Sub


        ''' <summary>
        ''' A due date comes from the settlement due date column. Any failure inside the Try,
        ''' including a text that is not a date, surfaces as the invalid settlement due date error.
        ''' </summary>
        Private Shared Sub calcDueDateFromSheet(ByRef aLineItem As LineItem, ByVal data As ExcelWorksheet, ByVal row As Integer, ByVal n As Integer,
                                                ByVal salesLedgerDocumentType As LedgerDocumentFunctions.SageDocumentType)
            Dim setByCell As Boolean = False
            Try
                Dim aDueDate As String = data.getCellValueString(row, data.getMatchedColumn(SpreadsheetImportFields.settlementDueDate))
                If aDueDate <> String.Empty Then
                    If IsDate(aDueDate) Then
                        aLineItem.DUE_DATE = CDate(aDueDate) : setByCell = True
                    Else
                        Throw New RecoverableException(aDueDate & ERROR_SUFFIX_TEXT_NOT_DATE)
                    End If
                End If
            Catch
                Throw New RecoverableException(ERROR_INVALID_SETTLEMENT_DUE_DATE)
            End Try
            ' When no date came from the cell, invoices, credits and purchase orders get no due
            ' date, while other types keep whatever DUE_DATE already holds.
            If setByCell Then Return
            Select Case salesLedgerDocumentType
                Case LedgerDocumentFunctions.SageDocumentType.INVOICE, LedgerDocumentFunctions.SageDocumentType.CREDIT
                    aLineItem.DUE_DATE = Nothing
                Case LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER
                    aLineItem.DUE_DATE = Nothing
            End Select
        End Sub


        ''' <summary>
        ''' A blank cell leaves the nominal code alone. A non-numeric value, or a code missing from
        ''' the nominal list, stops the import with a RecoverableException, while a FatalException
        ''' is swallowed.
        ''' </summary>
        Private Shared Sub calcNominalCodeFromSheet(ByRef aLineItem As LineItem, ByVal data As ExcelWorksheet, ByVal row As Integer, ByVal n As Integer)
            Try
                Dim nominalCodeValue As String = data.getCellValueString(row,
                    data.getMatchedColumn(CType(1000 * (n - 1) + 3, SpreadsheetImportFields)))
                If String.IsNullOrEmpty(nominalCodeValue) Then Return
                If Not IsNumeric(nominalCodeValue) Then Throw New RecoverableException(ERROR_NOMINAL_CODE_NOT_NUMERIC)
                If Not NominalFunctions.NominalCode.nominalCodeListContainsAccountRef(nominalCodeValue) Then _
                    Throw New RecoverableException(ERROR_NOMINAL_CODE_VALUE &
                    nominalCodeValue & ERROR_SUFFIX_NOMINAL_CODE_INVALID)
                aLineItem.NOMINAL_CODE = nominalCodeValue
                ' Marks the code as overridden, so a valid code taken from the sheet is flagged as
                ' chosen rather than derived.
                aLineItem.nominalCodeIsOverridden = True
            Catch ex As FatalException 'out of the blue - DEV-478
            End Try
        End Sub


        ''' <summary>
        ''' Runs for nominal item lines or any transaction import. An unknown reference is reported
        ''' with row + 1 in the same way as cost codes.
        ''' </summary>
        Private Shared Sub calcProjectRefFromSheet(ByRef aLineItem As LineItem, ByVal data As ExcelWorksheet, ByVal row As Integer, ByVal n As Integer,
                                                   ByVal theImportType As ImportType)
            Dim aProjectRef As String = Nothing

            If aLineItem.STOCK_CODE = ProductFunctions.NOMINAL_ITEM_STOCK_CODE _
            Or theImportType = ImportType.transactionImport Then
                aProjectRef = data.getCellValueString(row, data.getMatchedColumn(SpreadsheetImportFields.projectReference))
                If Not String.IsNullOrEmpty(aProjectRef) Then
                    Try
                        aLineItem.PROJECT_ID = ProjectFunctions.Project.getProjectFromListByReference(aProjectRef).ProjectID
                    Catch ex As ReportGenerationException
                        Throw New RecoverableException(ex.Message + CELL_REFERENCE_ROW_PREFIX + CStr(row + 1))
                    End Try
                End If
            End If
        End Sub


        ''' <summary>
        ''' A missing column or invalid cell gives quantity 1, and a negative quantity is raised to
        ''' 0, so -3 becomes 0.
        ''' </summary>
        Private Shared Sub calcQuantityFromSheet(ByRef aLineItem As LineItem, ByVal data As ExcelWorksheet, ByVal row As Integer, ByVal n As Integer,
                                                 ByVal theImportType As ImportType)
            Try
                aLineItem.QTY_ORDER = CDec(data.getCellValueDouble(row, data.getMatchedColumn(CType(1000 * (n - 1) + 21, SpreadsheetImportFields)), True))
            Catch ex As ColumnNotMatchedException
                aLineItem.QTY_ORDER = 1
            Catch ex As CellValidationException
                aLineItem.QTY_ORDER = 1
            End Try
            If aLineItem.QTY_ORDER < 0 Then aLineItem.QTY_ORDER = 0
            ' With the truncate setting on, quantities are capped at 99999999.99; the comparison
            ' is done in Double and converted back to Decimal.
            If Settings.getBooleanValue(SETTING_TRUNCATE_QTY) Then _
                aLineItem.QTY_ORDER = CDec(Math.Min(aLineItem.QTY_ORDER, 99999999.99))

        End Sub


        ''' <summary>
        ''' SERVICE_FLAG becomes 2 for service products or for document types outside
        ''' StockInvoiceTypeCodes, and 0 otherwise.
        ''' </summary>
        Private Shared Sub calcServiceFlagFromSheet(ByRef aLineItem As LineItem, ByVal data As ExcelWorksheet, ByVal row As Integer,
                                                    ByVal n As Integer, ByVal salesLedgerDocumentType As Short)
            If aLineItem.lineProduct.isServiceProduct _
            Or LedgerDocumentFunctions.StockInvoiceTypeCodes.Contains(salesLedgerDocumentType) = False Then
                aLineItem.SERVICE_FLAG = 2
            Else
                aLineItem.SERVICE_FLAG = 0
            End If
        End Sub
        
        ''' <summary>
        ''' Stock document types take the upper-cased sheet code for sub-line n (offset 18), and any
        ''' read failure is ignored. Other types always get the nominal item stock code.
        ''' </summary>
        Private Shared Sub calcStockCodeFromSheet(ByRef aLineItem As LineItem, ByVal data As ExcelWorksheet, ByVal row As Integer, ByVal n As Integer,
                                                  ByVal salesLedgerDocumentType As Short,
                                                  ByVal theImportType As ImportType)
            aLineItem.STOCK_CODE = String.Empty
            If LedgerDocumentFunctions.StockInvoiceTypeCodes.Contains(salesLedgerDocumentType) Then
                Try
                    Dim stockCodeValue As String = data.getCellValueString(row, data.getMatchedColumn(CType(1000 * (n - 1) + 18, SpreadsheetImportFields))).ToUpper
                    If Not String.IsNullOrEmpty(stockCodeValue) Then aLineItem.STOCK_CODE = stockCodeValue
                Catch
                End Try
                ' A blank stock code falls back to a per-import-type setting: the default stock
                ' code for goods, or the proxy code for nominal template and transaction imports.
                If aLineItem.STOCK_CODE = String.Empty Then
                    Dim alternativeStockCodeSettingName As String = Nothing
                    Select Case theImportType
                        Case ImportType.goodsImport
                            alternativeStockCodeSettingName = SETTING_IMPORT_DEFAULT_STOCK_CODE
                        Case ImportType.nominalTemplateImport
                            alternativeStockCodeSettingName = SETTING_IMPORT_NOMINAL_CODE_PROXY_STOCK_CODE
                        Case ImportType.transactionImport
                            alternativeStockCodeSettingName = SETTING_IMPORT_TRANSACTION_CODE_PROXY_STOCK_CODE
                    End Select
                    aLineItem.STOCK_CODE = Settings.getValue(alternativeStockCodeSettingName)
                End If
            Else
                aLineItem.STOCK_CODE = NOMINAL_ITEM_STOCK_CODE
            End If
        End Sub


        ''' <summary>
        ''' A readable tax amount is stored and marked as overridden, so updateTaxAmount keeps it.
        ''' </summary>
        Private Shared Sub calcTaxAmountFromSheet(ByRef aLineItem As LineItem, ByVal data As ExcelWorksheet, ByVal row As Integer, ByVal n As Integer)
            Try
                Dim aTaxAmount As Decimal = data.getCellValueDecimal(row, data.getMatchedColumn(CType(1000 * (n - 1) + 10, SpreadsheetImportFields)), True)
                If Not String.IsNullOrEmpty(CStr(aTaxAmount)) Then aLineItem.TAX_AMOUNT = aTaxAmount
                aLineItem.taxAmountIsOverridden = True
            Catch
                ' On any failure the amount is reset to 0 and the override is cleared, so the tax
                ' chain computes the amount itself.
                aLineItem.TAX_AMOUNT = 0
                aLineItem.taxAmountIsOverridden = False
            End Try
        End Sub


        ''' <summary>
        ''' A decodable tax code is stored and marked overridden so updateTaxCode will not
        ''' recalculate it; any failure leaves both untouched.
        ''' </summary>
        Private Shared Sub calcTaxCodeFromSheet(ByRef aLineItem As LineItem, ByVal data As ExcelWorksheet, ByVal row As Integer, ByVal n As Integer)
            Try
                aLineItem.TAX_CODE = CShort(TransactionFunctions.DecodeTaxCode(data.getCellValueString(row, data.getMatchedColumn(CType(1000 * (n - 1) + 9, SpreadsheetImportFields)))))
                aLineItem.taxCodeIsOverridden = True
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Reads the unit price for sub-line n (offset 20). If that fails, it falls back to the
        ''' gross price (offset 41) divided by quantity, which is why quantity must already be set.
        ''' </summary>
        Private Shared Sub calcUnitPriceFromSheet(ByRef aLineItem As LineItem, ByVal data As ExcelWorksheet, ByVal row As Integer, ByVal n As Integer,
                                                  ByVal theImportType As ImportType)
            Dim aUnitPrice As Decimal? = Nothing

            Try
                aUnitPrice = CDec(data.getCellValueDouble(row, data.getMatchedColumn(CType(1000 * (n - 1) + 20, SpreadsheetImportFields)), True))
            Catch
            End Try
            If aUnitPrice Is Nothing Then
                Try
                    Dim aGrossPrice As Decimal? = CDec(data.getCellValueDouble(row, data.getMatchedColumn(CType(1000 * (n - 1) + 41, SpreadsheetImportFields)), True))
                    ' Only a positive quantity allows the division: a gross of 120 over a quantity
                    ' of 4 gives a unit price of 30, while a quantity of 0 leaves the price unset.
                    If aLineItem.QTY_ORDER > 0 AndAlso aGrossPrice IsNot Nothing Then aUnitPrice = aGrossPrice / aLineItem.QTY_ORDER
                Catch 'anything - with defaults
                End Try
            End If

            ' When neither column gives a price, UNIT_PRICE and its override flag are left as they
            ' were.
            If aUnitPrice IsNot Nothing Then
                aLineItem.UNIT_PRICE = aUnitPrice.Value
                aLineItem.unitPriceIsOverridden = True

                If Settings.getBooleanValue(SETTING_TRUNCATE_PRICE) Then _
                    aLineItem.UNIT_PRICE = CDec(Math.Min(aLineItem.UNIT_PRICE, 99999999.99))
            End If
        End Sub


        ''' <summary>
        ''' Creates up to the configured number of sub-lines for one sheet row. Each line is filled
        ''' by the calc helpers and then kept or dropped; the list can be empty.
        ''' </summary>
        Friend Shared Function importLineItems(ByVal data As ExcelWorksheet, ByVal row As Integer, dummyInvoice As LedgerDocument,
            ByVal settingNamePrefix As String, ByVal theImportType As ImportType,
            ByVal salesLedgerDocumentType As LedgerDocumentFunctions.SageDocumentType, ByVal lineItemGroupingMode As String,
            ByVal overrideComment As String) As List(Of LineItem)

            Dim lineItemsForSheet As New List(Of LineItem)

            ' The count comes from the prefixed setting: a value of 3 runs n = 1, 2, 3, which
            ' shifts the field numbers by 0, 1000 and 2000.
            For n As Integer = 1 To Settings.getNumericValue(settingNamePrefix + SETTING_IMPORT_NUM_EXTRA_LINES)
                Dim aLineItem As New LineItem(dummyInvoice)
                ' Each line copies currency and foreign rate from the parent document, so the
                ' base-currency amounts divide by that document's rate.
                aLineItem.CURRENCY = aLineItem.parentDocument.CURRENCYID
                aLineItem.FOREIGN_RATE = aLineItem.parentDocument.FOREIGN_RATE
                ' Stock code must be set before the product lookup below, and quantity before unit
                ' price, because the price fallback divides by quantity.
                calcStockCodeFromSheet(aLineItem, data, row, n, CShort(salesLedgerDocumentType), theImportType)
                calcQuantityFromSheet(aLineItem, data, row, n, theImportType)
                calcUnitPriceFromSheet(aLineItem, data, row, n, theImportType)
                calcTaxCodeFromSheet(aLineItem, data, row, n)
                calcTaxAmountFromSheet(aLineItem, data, row, n)
                calcNominalCodeFromSheet(aLineItem, data, row, n)
                calcDepartmentNoFromSheet(aLineItem, data, row, n)
                ' The product is resolved from the stock code just set, then applied to the line.
                ' This is done before description and comments, which check whether the line's
                ' product is a service product.
                Dim theProduct As ProductFunctions.ProductCode = ProductFunctions.ProductCode.getProductInfoFromList(aLineItem.STOCK_CODE)
                aLineItem.changeInProduct(theProduct, True)
                calcDescriptionFromSheet(aLineItem, data, row, n, Settings.getBooleanValue(settingNamePrefix + SETTING_IMPORT_ALLOW_BLANK_ITEM_DESCRIPTIONS))
                calcCommentsFromSheet(aLineItem, data, row, n, overrideComment, salesLedgerDocumentType, lineItemGroupingMode)
                If aLineItem.serviceItemText = String.Empty _
                Then aLineItem.serviceItemText = data.getCellValueString(row, data.getMatchedColumn(CType(1000 * (n - 1) + 49, SpreadsheetImportFields)))
                ' Extra order references are filtered on the parent document's own type rather
                ' than on the type argument.
                getExtraOrderReferencesFromSheet(aLineItem, data, row, n, dummyInvoice.documentType)
                calcProjectRefFromSheet(aLineItem, data, row, n, theImportType)
                calcCostCodeRefFromSheet(aLineItem, data, row, n, theImportType)
                ' Non-message lines priced at zero are dropped unless the include-zero-fee setting
                ' is on. Zero-priced service lines with blank or placeholder text are also dropped
                ' when the ignore-blank-services setting is on.
                Dim addThisLineToInvoice As Boolean = True
                'hide 'zero charge' lines per DEV-450
                If aLineItem.UNIT_PRICE = 0 AndAlso aLineItem.isMessage = False _
                And Not Settings.getBooleanValue(settingNamePrefix + SETTING_IMPORT_INCLUDE_LINES_WITH_ZERO_FEE) _
                Then addThisLineToInvoice = False
                'hide service line 'blank' per DEV-5307
                If aLineItem.UNIT_PRICE = 0 AndAlso aLineItem.lineProduct.isServiceProduct AndAlso aLineItem.isMessage = False _
                AndAlso Settings.getBooleanValue(settingNamePrefix + SETTING_IMPORT_IGNORE_BLANK_SERVICES) _
                AndAlso (aLineItem.serviceItemText = String.Empty Or aLineItem.serviceItemText = BLANK_SERVICE_ITEM_TEXT) _
                Then addThisLineToInvoice = False
                'raise an error if line item will not fit (as entered)
                If aLineItem.UNIT_PRICE < 0 And Not ProductFunctions.ProductCode.isSpecialProduct(aLineItem.lineProduct.STOCK_CODE) Then Throw New RecoverableException(ERROR_ZERO_UNIT_PRICE_ONLY)

                ' Fund number, service flag, due date and job reference are set only on the first
                ' sub-line, and only if that line is kept. A dropped first line means no kept line
                ' carries them.
                If addThisLineToInvoice = True Then
                    If n = 1 Then
                        calcCharityFundFromSheet(aLineItem, data, row, n, theImportType)
                        calcServiceFlagFromSheet(aLineItem, data, row, n, CShort(salesLedgerDocumentType))
                        calcDueDateFromSheet(aLineItem, data, row, n, salesLedgerDocumentType)
                        aLineItem.JOB_REFERENCE = data.getCellValueString(row, data.getMatchedColumn(SpreadsheetImportFields.salesOrderJobRef))
                    End If
                    lineItemsForSheet.Add(aLineItem)
                End If
            Next

            Return lineItemsForSheet
        End Function
        
    End Class
        
    <Serializable(), System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Partial Public Class IxnorexOrderLineTO


#If False Then ' duplicate of the fields of IxnorexOrderLineTO in LineItemFunctions.IxnorexOrderLine.vb
        Private ReadOnly _prefixesByPublication As New Dictionary(Of String, String) From {{"The Ixnorex-upon-Avon Herald", "herald"},
                                                                                              {"The Times, The Sunday Times and Legal Notices (H&W)", "worcester"},
                                                                                              {"The Ixnorex-upon-Avon Herald Cheltenham Media Centre", "cheltenham"},
                                                                                              {"The Warwickshire Herald", "warwick"},
                                                                                              {"Your Warwickshire", "yourwarwickshire"}}

        Private _urn As Integer
        Private _lineId As Integer
        Private _financeAccount As String
        Private _custId As Integer
        Private _company As String
        Private _addressOne As String
        Private _addressTwo As String
        Private _addressThree As String
        Private _addressFour As String
        Private _addressFive As String
        Private _email As String
        Private _payType As String
        Private _classification As Integer
        Private _poNumber As String
        Private _narrativeLine As String
        Private _netAmount As Decimal
        Private _quantity As String
        Private _agencyAmount As Decimal
        Private _vat As String
        Private _publication As String
        Private _dateOfInsert As Date
        Private _operatorFromSQL As String
        Private _salesRep As String
#End If

        ''' <summary>
        ''' Empty Friend constructor, so only code in this assembly can create instances directly.
        ''' </summary>
        Friend Sub New()
        End Sub
    End Class

End Module
