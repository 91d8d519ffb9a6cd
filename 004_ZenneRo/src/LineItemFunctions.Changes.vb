' Keeps a document line item in step with the accounting tables and with edits made on its form.
' The two update methods find the line's record in the line table for the document type, locate
' and fetch it by record number, and write values back. They clear the table's field buffer and
' release the COM handles whether or not the commit works. The form handlers (the changeIn
' methods) round and compare the incoming value, set an override flag so later recalculation
' leaves that field alone, and then pass it to a private update method. Those update methods
' cascade through pricing, discount and net amount.
Imports AdvantageCommonCode

Partial Module LineItemFunctions

    ''' <summary>
    ''' Represents a line item within a ledger document.
    ''' </summary>
    Partial Public Class LineItem
        Inherits SageDataObject

        ''' <summary>
        ''' Pulls the saved line item to the in-memory Sage table so this object has access to the updated fields.
        ''' </summary>
        ''' <param name="documentType">The document type.</param>
        Friend Sub updateLineItem(documentType As LedgerDocumentFunctions.SageDocumentType)

            ' Declared outside the Try so the Finally block can release whichever table handle the
            ' Select assigns.
            Dim lineItemTable As Object = Nothing

            Try

                ' Invoices, purchase orders and sales orders each keep their lines in a separate
                ' table, so the document type picks the table name.
                Select Case documentType

                    Case LedgerDocumentFunctions.SageDocumentType.INVOICE

                        lineItemTable = SageAccountsSession.GetHandle(False, False).Sage50Table("InvoiceLines")

                    Case LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER

                        lineItemTable = SageAccountsSession.GetHandle(False, False).Sage50Table("PurchaseOrderLines")

                    Case LedgerDocumentFunctions.SageDocumentType.SALES_ORDER

                        lineItemTable = SageAccountsSession.GetHandle(False, False).Sage50Table("SalesOrderLines")

                End Select

                ' The record must be both located and then fetched by index before its fields hold
                ' this line's data. Each failure raises its own message, "could not be found" or
                ' "could not be retrieved".
                If lineItemTable.LocateByIndex(RecordNumber) Then

                    If lineItemTable.GetRecordByIndex(RecordNumber) Then

                        Dim theFields As Object = lineItemTable.Fields
                        ' Copies this object's values into the fetched record's field collection
                        ' before the commit below.
                        updateFieldValues(theFields)
                        ' The field collection is released before the commit. The record itself is
                        ' still written through the table handle.
                        SystemHelpers.ReleaseComObject(theFields)

                        Try

                            ' A False result from the table's update is turned into an exception,
                            ' so callers never see a silent failed commit.
                            If Not lineItemTable.updateRecord(RecordNumber) Then Throw New InvalidRecordException("The invoice line item could not be committed.")

                        Catch
                            Throw
                        Finally
                            ' Clearing the field buffer in Finally leaves the shared table clean,
                            ' whether the commit succeeded or threw.
                            lineItemTable.ClearFields()
                        End Try

                    Else
                        Throw New InvalidRecordException("Line item '" & RecordNumber & "' could not be retrieved.")
                    End If

                Else
                    Throw New InvalidRecordException("Line item '" & RecordNumber & "' could not be found.")
                End If

            Catch
                Throw
            Finally
                ' Runs on every path, including the exceptions raised above, so the COM table
                ' handle is never left held.
                SystemHelpers.ReleaseComObject(lineItemTable)
                lineItemTable = Nothing
            End Try

        End Sub

        ''' <summary>
        ''' Updates the quantities of the line record in the provided document table.
        ''' </summary>
        ''' <param name="theDocumentType">The table to update the line item within.</param>
        ''' <param name="updatePriceDetails">Should the price information be updated as well?</param>
        ''' <param name="updateDeliveryDate">Should the delivery date be updated?</param>
        Friend Sub updateQuantities(theDocumentType As LedgerDocumentFunctions.SageDocumentType, updatePriceDetails As Boolean, updateDeliveryDate As Boolean)

            ' Unlike updateLineItem, this method writes only a chosen set of fields rather than
            ' the whole record.
            Dim lineItemTable As Object = Nothing

            Try

                Select Case theDocumentType

                    Case LedgerDocumentFunctions.SageDocumentType.INVOICE

                        lineItemTable = SageAccountsSession.GetHandle(False, False).Sage50Table("InvoiceLines")

                    Case LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER

                        lineItemTable = SageAccountsSession.GetHandle(False, False).Sage50Table("PurchaseOrderLines")

                    Case LedgerDocumentFunctions.SageDocumentType.SALES_ORDER

                        lineItemTable = SageAccountsSession.GetHandle(False, False).Sage50Table("SalesOrderLines")

                End Select

                ' Uses the same locate-then-fetch sequence as updateLineItem, with the same two
                ' distinct failure messages.
                If lineItemTable.LocateByIndex(RecordNumber) Then

                    If lineItemTable.GetRecordByIndex(RecordNumber) Then

                        Dim theFields As Object = lineItemTable.Fields
                        ' The five quantity fields are always written, whatever the two flags say.
                        theFields("QTY_ALLOCATED").Value = Me.QTY_ALLOCATED
                        theFields("QTY_DELIVERED").Value = Me.QTY_DELIVERED
                        theFields("QTY_DESPATCH").Value = Me.QTY_DESPATCH
                        theFields("QTY_INTRASTAT_CONFIRMED").Value = Me.QTY_INTRASTAT_CONFIRMED
                        theFields("QTY_ORDER").Value = Me.QTY_ORDER
                        ' Price, net, tax and base-currency amounts are written only on request,
                        ' so a quantity-only update keeps the stored pricing.
                        If updatePriceDetails Then
                            theFields("UNIT_PRICE").Value = Me.UNIT_PRICE
                            theFields("NET_AMOUNT").Value = Me.NET_AMOUNT
                            theFields("FULL_NET_AMOUNT").Value = Me.FULL_NET_AMOUNT
                            theFields("TAX_AMOUNT").Value = Me.TAX_AMOUNT
                            theFields("BASE_NET").Value = Me.BASE_NET
                            theFields("BASE_FULL_NET").Value = Me.BASE_FULL_NET
                            theFields("BASE_TAX").Value = Me.BASE_TAX
                        End If
                        ' The invoiced quantity is written only for purchase order lines. For the
                        ' other two document types that field is left as stored.
                        If theDocumentType = LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER Then theFields("QTY_INVOICED").Value = Me.QTY_INVOICED
                        If updateDeliveryDate Then theFields("DELIVERY_DATE").Value = Me.DELIVERY_DATE

                        Try

                            ' A False result from the commit becomes an InvalidRecordException,
                            ' and the field buffer is cleared in Finally either way.
                            If Not lineItemTable.updateRecord(RecordNumber) Then Throw New InvalidRecordException("The invoice line item could not be committed.")

                        Catch
                            Throw
                        Finally
                            lineItemTable.ClearFields()
                        End Try

                        ' Released after the commit, and reached only when the commit succeeds.
                        ' The outer Finally still releases the table handle.
                        SystemHelpers.ReleaseComObject(theFields)

                    Else
                        Throw New InvalidRecordException("Line item '" & RecordNumber & "' could not be retrieved.")
                    End If

                Else
                    Throw New InvalidRecordException("Line item '" & RecordNumber & "' could not be found.")
                End If

            Catch
                Throw
            Finally
                SystemHelpers.ReleaseComObject(lineItemTable)
                lineItemTable = Nothing
            End Try

        End Sub

#Region "Form Methods"

        ''' <summary>
        ''' Get the next record number of a specified document type.
        ''' </summary>
        ''' <param name="theDocumentType">The document type to get the next record from.</param>
        ''' <param name="currentRecordNumber">The current record number to search from.</param>
        ''' <returns>Returns the next record number if one exists, zero otherwise.</returns>
        Friend Shared Function getNextLineItemFromLineItemRecord(theDocumentType As LedgerDocumentFunctions.SageDocumentType, currentRecordNumber As Integer) As Integer

            ' Starts at zero, but a record number that cannot be located throws instead of
            ' returning zero.
            getNextLineItemFromLineItemRecord = 0
            Dim lineItems As Object = Nothing

            Try

                Select Case theDocumentType

                    Case LedgerDocumentFunctions.SageDocumentType.INVOICE

                        lineItems = SageAccountsSession.GetHandle(False, False).Sage50Table("InvoiceLines")

                    Case LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER

                        lineItems = SageAccountsSession.GetHandle(False, False).Sage50Table("PurchaseOrderLines")

                    Case LedgerDocumentFunctions.SageDocumentType.SALES_ORDER

                        lineItems = SageAccountsSession.GetHandle(False, False).Sage50Table("SalesOrderLines")

                End Select

                ' Only locates the current record and reads its NEXT_ENTRY link. The result is
                ' whatever record number that field holds.
                If lineItems.LocateByIndex(currentRecordNumber) Then

                    Dim theFields As Object = lineItems.Fields
                    getNextLineItemFromLineItemRecord = theFields("NEXT_ENTRY").Value
                    SystemHelpers.ReleaseComObject(theFields)
                    ' Clears the table's field buffer after the read so the next user of this
                    ' table starts clean.
                    lineItems.ClearFields()

                Else
                    Throw New InvalidRecordException("Line item '" & currentRecordNumber & "' could not be found.")
                End If

            Catch
                Throw
            Finally
                SystemHelpers.ReleaseComObject(lineItems)
                lineItems = Nothing
            End Try

        End Function

        ''' <summary>Handles the product code being modified.</summary>
        ''' <param name="product">The product that this was changed to.</param>
        ''' <param name="programmaticallyUpdatingForm">Is the form being programmatically updated to reflect a change in the product?</param>
        Friend Sub changeInProduct(product As ProductFunctions.ProductCode, programmaticallyUpdatingForm As Boolean)

            ' A Nothing product is ignored, and the line keeps its current values.
            If product IsNot Nothing Then

                STOCK_CODE = product.STOCK_CODE

                ' A change made by the user resets every override flag, so the new product's
                ' defaults replace earlier hand edits. A programmatic refresh keeps the flags, and
                ' with them any overridden values.
                If Not programmaticallyUpdatingForm Then

                    Me.departmentCodeIsOverridden = False
                    Me.discountIsOverridden = False
                    Me.nominalCodeIsOverridden = False
                    Me.taxCodeIsOverridden = False
                    Me.taxAmountIsOverridden = False
                    Me.unitPriceIsOverridden = False
                    Me.descriptionIsOverridden = False
                    Me.unitOfSaleOverridden = False

                End If

                ' Description and unit of sale come from lineProduct, not from the product
                ' argument, and only where the user has not overridden them.
                If Not Me.descriptionIsOverridden Then DESCRIPTION = lineProduct.DESCRIPTION
                If Not Me.unitOfSaleOverridden Then UNIT_OF_SALE = lineProduct.UNIT_OF_SALE

                ' Recalculates the nominal code without cascading to the net amount, because the
                ' pricing below recalculates the amounts anyway.
                updateNominalCode(Nothing, True)
                updateDepartment(Nothing)

                Dim priceInformation As PriceFunctions.PriceCalculation = Nothing

                Select Case Me.documentType

                    Case LedgerDocumentFunctions.SageDocumentType.SALES_ORDER, LedgerDocumentFunctions.SageDocumentType.INVOICE

                        'First of all, get the total quantity of the other lines, excluding this one.
                        Dim totalQuantityOfOtherLines As Decimal = parentDocument.getTotalQuantityOfOtherLines(Me)

                        ' With an overridden unit price, a calculation is built around the price
                        ' already on the line. Otherwise the price comes from the price list
                        ' cache.
                        If Me.unitPriceIsOverridden Then
                            priceInformation = New PriceFunctions.PriceCalculation(Constants.AccountType.sales, lineProduct, parentDocument.ACCOUNT_REF, Me.QTY_ORDER, Me.UNIT_PRICE, Nothing, Nothing, totalQuantityOfOtherLines)
                        Else
                            priceInformation = PriceFunctions.PriceListCache.getProductPricingInformation(Constants.ConnectionMode.Local, 0, product.STOCK_CODE, parentDocument.ACCOUNT_REF, Me.QTY_ORDER, totalQuantityOfOtherLines)
                        End If

                        Me.updatePriceInformation(priceInformation)

                    Case LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER

                        Dim noSupplierPrices As Boolean = False

                        Try
                            ' If the setting cannot be read, the flag stays False, so supplier
                            ' pricing still goes ahead.
                            noSupplierPrices = AdvantageCommonCode.Settings.getBooleanValue("SYS_NO_SUPPLIER_PRICES")
                        Catch
                        End Try

                        If Not noSupplierPrices Then

                            ' With no supplier account on the document, there is no account-based
                            ' lookup. The line either keeps its overridden price and only
                            ' recomputes the discount amount, or falls back to the product's last
                            ' purchase price.
                            If parentDocument.ACCOUNT_REF IsNot Nothing Then

                                If Me.unitPriceIsOverridden Then
                                    priceInformation = New PriceFunctions.PriceCalculation(Constants.AccountType.purchaseOrder, lineProduct, parentDocument.ACCOUNT_REF, Me.QTY_ORDER, Me.UNIT_PRICE, Nothing, Nothing, Nothing)
                                Else
                                    priceInformation = PriceFunctions.PriceListCache.getProductPricingInformation(Constants.ConnectionMode.Local, 1, product.STOCK_CODE, parentDocument.ACCOUNT_REF, Me.QTY_ORDER, Nothing)
                                End If

                                Me.updatePriceInformation(priceInformation)

                            Else

                                If Me.unitPriceIsOverridden Then
                                    Me.updateDiscountAmount(Nothing)
                                Else
                                    ' The last purchase price is rounded to unit-price precision
                                    ' before it is applied, as with every other path that sets the
                                    ' unit price.
                                    Me.updateUnitPrice(DataHelpers.RoundUnitPrice(product.LAST_PURCHASE_PRICE))
                                End If

                            End If

                        End If

                    ' Any other document type throws before any pricing is applied, but after the
                    ' stock code, description and codes above have already been updated.
                    Case Else
                        Throw New NotImplementedException("The document type is not supported.")

                End Select

            End If

        End Sub

        ''' <summary>
        ''' Handles a unit price typed on the form.
        ''' </summary>
        Friend Sub changeInUnitPrice(unitPrice As Decimal)
            Try

                ' Rounding first means a value that differs only below unit-price precision is not
                ' treated as a change. In that case the override flag is not set.
                unitPrice = DataHelpers.RoundUnitPrice(unitPrice)
                If unitPrice <> Me.UNIT_PRICE Then
                    Me.unitPriceIsOverridden = True
                    Me.updateUnitPrice(unitPrice)
                End If
            Catch ex As RecoverableException
                'Ignore, form will detect the value supplied is invalid
            End Try
        End Sub

        ''' <summary>
        ''' Handles a quantity typed on the form.
        ''' </summary>
        Friend Sub changeInQuantity(quantity As Decimal)

            Try
                ' Any exception here, from rounding or from the re-pricing in updateQuantity, is
                ' logged as a warning and not rethrown.
                quantity = DataHelpers.RoundQuantity(quantity)
                If quantity <> QTY_ORDER Then updateQuantity(quantity)
            Catch e As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Quantity entered is invalid. " & e.ToString, 48008, 0, 0)
            End Try

        End Sub

        ''' <summary>
        ''' Handles a department picked from the combo box.
        ''' </summary>
        Friend Sub changeInDepartmentCode(departmentComboSelectedItem As Object)

            ' An empty selection does nothing. Any non-empty selection marks the department as
            ' overridden before the code is applied.
            If departmentComboSelectedItem IsNot Nothing Then

                Me.departmentCodeIsOverridden = True
                Dim selectedDepartmentCode As DepartmentFunctions.DepartmentCode = departmentComboSelectedItem
                If selectedDepartmentCode Is Nothing Then Throw New Exception("The Department Code has not been found. Please note that only local database files are supported.")
                updateDepartment(selectedDepartmentCode.DEPT_REF)

            End If

        End Sub

        ''' <summary>
        ''' Handles a discount percentage typed on the form.
        ''' </summary>
        Friend Sub changeInDiscountRate(formDiscountPercentage As Decimal)

            Try

                ' The percentage is compared after rounding to two places, midpoints away from
                ' zero, against DISCOUNT_AMOUNT, which holds the percentage. For example, 12.345
                ' rounds to 12.35, so a stored 12.35 counts as no change. The unrounded value is
                ' what gets passed on.
                If Math.Round(formDiscountPercentage, 2, MidpointRounding.AwayFromZero) <> Me.DISCOUNT_AMOUNT Then

                    Me.discountIsOverridden = True
                    updateDiscountRatesFromRate(formDiscountPercentage)

                End If

            Catch ex As RecoverableException

            End Try

        End Sub

        ''' <summary>
        ''' Handles a discount amount typed on the form.
        ''' </summary>
        Friend Sub changeInDiscountAmount(formDiscountAmount As Decimal)

            Try

                ' Math.Round with no mode rounds midpoints to even, so 2.345 becomes 2.34 and
                ' 2.355 becomes 2.36. This differs from the away-from-zero rounding used for the
                ' rate.
                Dim theDiscountAmount As Decimal = Math.Round(formDiscountAmount, 2)

                If theDiscountAmount <> totalDiscountAmount Then

                    Me.discountIsOverridden = True

                    updateDiscountRatesFromAmount(theDiscountAmount)
                    ' The net amount is recalculated explicitly here, after the rates have been
                    ' derived from the new amount.
                    updateNetAmount()

                End If

            Catch ex As RecoverableException
                'Do nothing. The form should be alerted by the format not being valid.
            End Try

        End Sub

        ''' <summary>
        ''' Handles a nominal code picked from the combo box.
        ''' </summary>
        Friend Sub changeInNominalCode(nominalComboSelectedItem As Object)

            If nominalComboSelectedItem IsNot Nothing Then

                Me.nominalCodeIsOverridden = True
                Dim selectedNominalCode As NominalFunctions.NominalCode = nominalComboSelectedItem
                If selectedNominalCode Is Nothing Then Throw New Exception("The Nominal Code has not been found. Please note that only local database files are supported.")
                ' Passing False makes the nominal change cascade into a net amount recalculation,
                ' unlike the recalculation done during a product change.
                updateNominalCode(selectedNominalCode.ACCOUNT_REF, False)

            End If

        End Sub

        ''' <summary>
        ''' Handles a tax amount typed on the form.
        ''' </summary>
        Friend Sub changeInTaxAmount(taxAmount As Decimal)

            ' The amount is compared unrounded. Any difference marks it as overridden and applies
            ' it directly.
            If taxAmount <> TAX_AMOUNT Then

                Me.taxAmountIsOverridden = True
                updateTaxAmount(taxAmount) 'Hardcode the value.

            End If

        End Sub

        ''' <summary>
        ''' Handles a tax code picked from the combo box.
        ''' </summary>
        Friend Sub changeInTaxCode(taxComboSelectedItem As Object)

            ' Both flags are set before the selection is checked, so they stay changed even when
            ' the lookup below throws.
            Me.taxCodeIsOverridden = True
            Me.taxAmountIsOverridden = False
            Dim selectedTaxCode As TaxFunctions.TaxCode = taxComboSelectedItem
            If selectedTaxCode Is Nothing Then Throw New Exception("The Tax Code has not been found. Please note that only local database files are supported.")
            updateTaxCode(selectedTaxCode.taxRateNumber)

        End Sub

        ''' <summary>Updates the department on the line item.</summary>
        ''' <param name="manualValue">The value that will be manually used instead of calculating the department. Otherwise Nothing.</param>
        Friend Sub updateDepartment(manualValue As Integer?)

            ' Nothing means the department is calculated for this line, unless it is overridden. A
            ' supplied value is applied whatever the flag says.
            If Not manualValue.HasValue Then

                If Not Me.departmentCodeIsOverridden Then DEPT_NUMBER = DepartmentFunctions.DepartmentCode.calculate(Me)

            Else
                ' CShort throws OverflowException for values outside the Int16 range.
                DEPT_NUMBER = CShort(manualValue.Value)
            End If

        End Sub

        ''' <summary>Sets the price values to match the provided pricing information.</summary>
        ''' <param name="priceInfo">The product pricing information.</param>
        Private Sub updatePriceInformation(priceInfo As PriceFunctions.PriceCalculation)

            ' The unit price is rounded to unit-price precision. The three discount components are
            ' copied as given, and the additional discount goes through the rate update.
            UNIT_PRICE = DataHelpers.RoundUnitPrice(priceInfo.unitPrice)
            customerDiscount = priceInfo.customerDiscount
            productDiscount = priceInfo.productDiscount
            categoryDiscount = priceInfo.categoryDiscount
            updateDiscountRatesFromRate(priceInfo.additionalDiscount)

        End Sub

        ''' <summary>Updates the value of the overridden discount.</summary>
        ''' <param name="manualValue">The value that will be manually used instead of calculating the discount. Otherwise Nothing.</param>
        Private Sub updateOverrideElementOfDiscountRate(manualValue As Decimal?)

            ' Nothing means the override discount takes the derived value. A supplied value
            ' replaces it directly.
            If Not manualValue.HasValue Then
                overrideDiscount = derivedOverrideDiscount
            Else
                overrideDiscount = manualValue.Value
            End If

        End Sub

        ''' <summary>Updates the relevant fields that should be cascaded to the document.</summary>
        ''' <param name="updateThisStatOnly">Updates the specified stat only, not cascading to the overall document stat.</param>
        Private Sub updateNominalCode(manualValue As String, updateThisStatOnly As Boolean)

            ' A supplied nominal code always wins. Nothing means it is recalculated, and only when
            ' the code is not overridden.
            If manualValue Is Nothing Then

                If Not Me.nominalCodeIsOverridden Then NOMINAL_CODE = NominalFunctions.NominalCode.calculate(Me)

            Else
                NOMINAL_CODE = manualValue
            End If

            If Not updateThisStatOnly Then updateNetAmount()

        End Sub

        ''' <summary>
        ''' Applies a quantity that has already been rounded.
        ''' </summary>
        Private Sub updateQuantity(quantity As Decimal)

            ' The quantity is stored before re-pricing, so both the discount lookup and the
            ' discount amount update work from the new value.
            QTY_ORDER = quantity
            ' An overridden discount keeps the line's current pricing. Only the discount amount is
            ' recomputed for the new quantity.
            If Not Me.discountIsOverridden Then

                'Relook up the price.
                Dim priceInformation As PriceFunctions.PriceCalculation = parentDocument.getDiscount(lineProduct, quantity, Me, UNIT_PRICE)
                updatePriceInformation(priceInformation)

            End If

            updateDiscountAmount(Nothing)

        End Sub

        ''' <summary>
        ''' Stores the price and then recalculates the discount amount, so the discount follows the
        ''' new price.
        ''' </summary>
        Private Sub updateUnitPrice(unitPrice As Decimal)

            UNIT_PRICE = unitPrice
            updateDiscountAmount(Nothing)

        End Sub

        Private Sub updateDiscountRatesFromAmount(discountAmount As Decimal)

            ' A zero quantity or zero price leaves nothing to discount, so every rate is zeroed
            ' and the division below is never reached. totalDiscountAmount is not changed on this
            ' path.
            If QTY_ORDER = 0 OrElse UNIT_PRICE = 0 Then

                DISCOUNT_AMOUNT = 0
                ADD_DISC_RATE = 0
                productDiscount = 0
                categoryDiscount = 0
                overrideDiscount = 0

            Else

                totalDiscountAmount = discountAmount
                ' Expresses the amount as a percentage of totalOrderPrice, rounded to four places.
                ' For example, 15 against 120 gives 0.125, then 12.5, stored as 12.5000.
                DISCOUNT_AMOUNT = Math.Round((totalDiscountAmount / totalOrderPrice) * 100, 4) 'To avoid rounding errors, divide first, then multiply by 100.
                overrideDiscount = derivedOverrideDiscount
                ' Both derived values are read after DISCOUNT_AMOUNT and totalDiscountAmount have
                ' been set, so they come from the new amount.
                ADD_DISC_RATE = derivedSageAdditionalDiscount

            End If

        End Sub

#End Region

    End Class

End Module
