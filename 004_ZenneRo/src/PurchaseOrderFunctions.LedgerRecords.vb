' Copies purchase order data from the program's own PurchaseOrder and LineItem objects into
' late-bound SDO record objects. createPOHeader fills a header field collection that the caller
' hands in, taking values from a PurchaseOrder passed as a parameter, and it calls no save.
' createPOItem adds a new line to a posting object's Items collection. updatePOItem rewrites an
' already stored line in place by its record number. Both line paths hand the field copying to the
' shared updateLineItemObjectFields and then release the COM object they obtained.
Imports AdvantageCommonCodeCSharp


Partial Module PurchaseOrderFunctions

    Partial Public Class PurchaseOrder
        Inherits LedgerDocumentFunctions.LedgerDocument

#Region "Create a Purchase Order"
        ''' <summary>
        ''' Create purchase order data in an Advantage pobatch or ap_payments file
        ''' </summary>
        Private Sub createPOHeader(po As PurchaseOrderFunctions.PurchaseOrder, sdoPurchaseOrderObjectHeaderFieldsArray As Object,
                                       Optional ByVal firstItemPointer As UInteger = 0)

            'populate the ap_batch database header record fields
            EventLogWriter.WriteLog(LogLevel.Information, "Writing purchase order header fields", 52545, 0, 0)

            ' Runs before the field copy so that INVOICE_NUMBER, written further down with a 7
            ' character limit, already holds whatever value this call settles on.
            PurchaseOrderProcessing.EnsureInvoiceNumber(po)

            ' The field collection is late bound, so each field name is looked up at run time, and
            ' a misspelt name or an unsuitable value fails only when that line runs. Text fields
            ' go through TruncateText with the widths shown: 8 for account and nominal codes, 60
            ' for names and addresses.
            sdoPurchaseOrderObjectHeaderFieldsArray("ACCOUNT_REF").Value = DataHelpers.TruncateText(po.ACCOUNT_REF, 8)
            sdoPurchaseOrderObjectHeaderFieldsArray("NAME").Value = DataHelpers.TruncateText(po.NAME, 60)
            sdoPurchaseOrderObjectHeaderFieldsArray("ADDRESS_1").Value = DataHelpers.TruncateText(po.ADDRESS_1, 60)
            sdoPurchaseOrderObjectHeaderFieldsArray("ADDRESS_2").Value = DataHelpers.TruncateText(po.ADDRESS_2, 60)
            sdoPurchaseOrderObjectHeaderFieldsArray("ADDRESS_3").Value = DataHelpers.TruncateText(po.ADDRESS_3, 60)
            sdoPurchaseOrderObjectHeaderFieldsArray("ADDRESS_4").Value = DataHelpers.TruncateText(po.ADDRESS_4, 60)
            sdoPurchaseOrderObjectHeaderFieldsArray("ADDRESS_5").Value = DataHelpers.TruncateText(po.ADDRESS_5, 60)
            ' The numbered log entries 52545 to 52548 mark how far the header copy got, so the
            ' last one logged places a failure between two of them.
            EventLogWriter.WriteLog(LogLevel.Information, "Writing purchase order header fields", 52546, 0, 0)

            ' Analysis fields are written only when the product code is 22 or higher; with a code
            ' of 21 they are left as they are on the record.
            If SageAccountsSession.GetProductCode() >= 22 Then
                sdoPurchaseOrderObjectHeaderFieldsArray("ANALYSIS_1").Value = DataHelpers.TruncateText(po.ANALYSIS_1, 30)
                sdoPurchaseOrderObjectHeaderFieldsArray("ANALYSIS_2").Value = DataHelpers.TruncateText(po.ANALYSIS_2, 30)
                sdoPurchaseOrderObjectHeaderFieldsArray("ANALYSIS_3").Value = DataHelpers.TruncateText(po.ANALYSIS_3, 30)
            End If

            sdoPurchaseOrderObjectHeaderFieldsArray("CARR_DEPT_NUMBER").Value = po.CARR_DEPT_NUMBER
            sdoPurchaseOrderObjectHeaderFieldsArray("CARR_NET").Value = po.CARR_NET
            sdoPurchaseOrderObjectHeaderFieldsArray("CARR_NOM_CODE").Value = DataHelpers.TruncateText(po.CARR_NOM_CODE, 8)
            sdoPurchaseOrderObjectHeaderFieldsArray("CARR_TAX").Value = po.CARR_TAX
            sdoPurchaseOrderObjectHeaderFieldsArray("CARR_TAX_CODE").Value = po.CARR_TAX_CODE
            sdoPurchaseOrderObjectHeaderFieldsArray("COST_CODE_ID").Value = po.COST_CODE_ID
            sdoPurchaseOrderObjectHeaderFieldsArray("CURRENCYID").Value = po.CURRENCYID
            sdoPurchaseOrderObjectHeaderFieldsArray("CURRENCY_USED").Value = po.CURRENCY_USED
            sdoPurchaseOrderObjectHeaderFieldsArray("DEL_ADDRESS_1").Value = DataHelpers.TruncateText(po.DEL_ADDRESS_1, 60)
            sdoPurchaseOrderObjectHeaderFieldsArray("DEL_ADDRESS_2").Value = DataHelpers.TruncateText(po.DEL_ADDRESS_2, 60)
            sdoPurchaseOrderObjectHeaderFieldsArray("DEL_ADDRESS_3").Value = DataHelpers.TruncateText(po.DEL_ADDRESS_3, 60)
            sdoPurchaseOrderObjectHeaderFieldsArray("DEL_ADDRESS_4").Value = DataHelpers.TruncateText(po.DEL_ADDRESS_4, 60)
            sdoPurchaseOrderObjectHeaderFieldsArray("DEL_ADDRESS_5").Value = DataHelpers.TruncateText(po.DEL_ADDRESS_5, 60)
            sdoPurchaseOrderObjectHeaderFieldsArray("DELIVERY_NAME").Value = DataHelpers.TruncateText(po.DELIVERY_NAME, 60)
            sdoPurchaseOrderObjectHeaderFieldsArray("DISCOUNT_TYPE").Value = po.DISCOUNT_TYPE
            sdoPurchaseOrderObjectHeaderFieldsArray("DUE_DATE").Value = po.DUE_DATE
            sdoPurchaseOrderObjectHeaderFieldsArray("INVOICE_NUMBER").Value = DataHelpers.TruncateText(po.INVOICE_NUMBER, 7)
            sdoPurchaseOrderObjectHeaderFieldsArray("FOREIGN_RATE").Value = po.FOREIGN_RATE
            sdoPurchaseOrderObjectHeaderFieldsArray("SUPP_TEL_NUMBER").Value = DataHelpers.TruncateText(po.SUPP_TEL_NUMBER, 30)
            sdoPurchaseOrderObjectHeaderFieldsArray("CONTACT_NAME").Value = DataHelpers.TruncateText(po.CONTACT_NAME, 30)
            sdoPurchaseOrderObjectHeaderFieldsArray("ORDER_DATE").Value = po.ORDER_DATE
            sdoPurchaseOrderObjectHeaderFieldsArray("ORDER_NUMBER").Value = po.ORDER_NUMBER
            sdoPurchaseOrderObjectHeaderFieldsArray("NOTES_1").Value = DataHelpers.TruncateText(po.NOTES_1, 60)
            sdoPurchaseOrderObjectHeaderFieldsArray("NOTES_2").Value = DataHelpers.TruncateText(po.NOTES_2, 60)
            sdoPurchaseOrderObjectHeaderFieldsArray("NOTES_3").Value = DataHelpers.TruncateText(po.NOTES_3, 60)
            sdoPurchaseOrderObjectHeaderFieldsArray("PROJECT_ID").Value = po.PROJECT_ID
            sdoPurchaseOrderObjectHeaderFieldsArray("TAKEN_BY").Value = DataHelpers.TruncateText(po.TAKEN_BY, 60)
            sdoPurchaseOrderObjectHeaderFieldsArray("SETTLEMENT_DISC_RATE").Value = po.SETTLEMENT_DISC_RATE
            sdoPurchaseOrderObjectHeaderFieldsArray("SETTLEMENT_DUE_DAYS").Value = po.SETTLEMENT_DUE_DAYS
            sdoPurchaseOrderObjectHeaderFieldsArray("STATUS").Value = po.STATUS
            ' Always written as 0, whatever the PurchaseOrder holds.
            sdoPurchaseOrderObjectHeaderFieldsArray("SUPP_NUMBER").Value = 0
            sdoPurchaseOrderObjectHeaderFieldsArray("SUPP_ORDER_NUMBER").Value = DataHelpers.TruncateText(po.SUPP_ORDER_NUMBER, 60)
            sdoPurchaseOrderObjectHeaderFieldsArray("PRINTED").Value = po.PRINTED_CODE
            sdoPurchaseOrderObjectHeaderFieldsArray("POSTED").Value = po.POSTED_CODE
            EventLogWriter.WriteLog(LogLevel.Information, "Writing purchase order header fields", 52547, 0, 0)
            sdoPurchaseOrderObjectHeaderFieldsArray("BASE_TOT_NET").Value = po.BASE_TOT_NET
            sdoPurchaseOrderObjectHeaderFieldsArray("BASE_TOT_TAX").Value = po.BASE_TOT_TAX
            sdoPurchaseOrderObjectHeaderFieldsArray("ITEMS_NET").Value = po.ITEMS_NET
            sdoPurchaseOrderObjectHeaderFieldsArray("ITEMS_TAX").Value = po.ITEMS_TAX
            sdoPurchaseOrderObjectHeaderFieldsArray("FOREIGN_GROSS").Value = po.FOREIGN_GROSS
            sdoPurchaseOrderObjectHeaderFieldsArray("EURO_GROSS").Value = po.EURO_GROSS
            sdoPurchaseOrderObjectHeaderFieldsArray("BASE_CARR_NET").Value = po.BASE_CARR_NET
            sdoPurchaseOrderObjectHeaderFieldsArray("BASE_CARR_TAX").Value = po.BASE_CARR_TAX

            ' With the default of 0 the stored pointer is left alone. For a call with 17, a stored
            ' value of 17 passes silently, while a stored 0 logs a warning reading Expected: 17.
            ' Found: 0. In both cases the field is then set to 17, so the check only reports and
            ' never blocks the overwrite.
            If firstItemPointer > 0 Then
                EventLogWriter.WriteLog(LogLevel.Information, "Writing purchase order header FIRST_ITEM_POINTER", 52548, 0, 0)
                ' The Object value is converted implicitly to UInteger, so a stored value outside
                ' that range throws here before any comparison is made.
                Dim firstItemPointerCompare As UInteger = sdoPurchaseOrderObjectHeaderFieldsArray("FIRST_ITEM_POINTER").Value    ' populated after the SDO record is saved
                If firstItemPointerCompare <> firstItemPointer Then EventLogWriter.WriteLog(LogLevel.Warning, "Unexpected Purchase Order FIRST_ITEM_POINTER value.  Order: " & po.ORDER_NUMBER & ".  Expected: " & firstItemPointer & ".  Found: " & firstItemPointerCompare & ".", 52543, 0, 0)
                EventLogWriter.WriteLog(LogLevel.Information, "Writing purchase order header FIRST_ITEM_POINTER " & po.ORDER_NUMBER & ": " & firstItemPointer, 52544, 0, 0)
                sdoPurchaseOrderObjectHeaderFieldsArray("FIRST_ITEM_POINTER").Value = firstItemPointer
            End If

        End Sub

        ''' <summary>
        ''' Appends a new line to the posting object's Items collection and fills it; oPOPPost is
        ''' passed ByRef but never reassigned here.
        ''' </summary>
        Private Sub createPOItem(poLine As LineItemFunctions.LineItem, ByRef oPOPPost As Object)
            Dim sdoPoObjectLineItemFieldsArray As Object = oPOPPost.Items.Add()

            updateLineItemObjectFields(poLine, sdoPoObjectLineItemFieldsArray)

            ' Releasing the COM wrapper right after filling it keeps one wrapper per line from
            ' piling up while many lines are added.
            SystemHelpers.ReleaseComObject(sdoPoObjectLineItemFieldsArray)
            sdoPoObjectLineItemFieldsArray = Nothing
        End Sub

        Private Sub updatePOItem(poLine As LineItemFunctions.LineItem, existingLineItem As LineItemFunctions.LineItem)
            ' A fresh LineFields object is taken from the session handle rather than from a
            ' posting, so the change goes straight to the stored record by number.
            Dim sdoPoObjectLineItemFieldsArray As Object = SageAccountsSession.GetHandle(False, False).SDOObject("LineFields")

            ' Reading first loads the existing values, so any field that
            ' updateLineItemObjectFields does not set keeps what was stored.
            sdoPoObjectLineItemFieldsArray.Read(existingLineItem.RecordNumber)
            ' Ties the line to this order by converting this instance's ORDER_NUMBER, not a value
            ' from poLine; CInt throws if that value is not numeric. This also changes the
            ' caller's poLine object.
            poLine.INVOICE_NUMBER = CInt(ORDER_NUMBER)
            updateLineItemObjectFields(poLine, sdoPoObjectLineItemFieldsArray)
            ' Writing back to the same record number replaces the stored line in place instead of
            ' adding a new one.
            sdoPoObjectLineItemFieldsArray.Write(existingLineItem.RecordNumber)

            SystemHelpers.ReleaseComObject(sdoPoObjectLineItemFieldsArray)
            sdoPoObjectLineItemFieldsArray = Nothing
        End Sub

#End Region

    End Class

End Module
