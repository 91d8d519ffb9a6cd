' Copies purchase order line data into ledger line objects, turns the order's text status into a
' numeric STATUS and writes the order back, and reloads an order by its number. On the update
' path, STATUS is set from poStatus, isUpdate is marked, and insertOrUpdatePo is called. If that
' throws, the code logs the error, zeroes ORDER_NUMBER, and falls back to
' PurchaseOrderProcessing.UpdatePurchaseOrder plus a workflow start. The two email wrappers run
' update with the ORDER_NUMBER rule and email the supplier only when update returns True.
' sessionId is the state passed to every PurchaseOrderProcessing call.
Imports AdvantageCommonCode

Partial Module PurchaseOrderFunctions

    Partial Public Class PurchaseOrder
        Inherits LedgerDocumentFunctions.LedgerDocument
        ''' <summary>
        ''' Session identifier passed unchanged to the email, update and workflow calls in
        ''' PurchaseOrderProcessing.
        ''' </summary>
        Friend sessionId As Integer

        ''' <summary>
        ''' Writes one LineItem into the ledger line object field by field; text fields are cut with
        ''' TruncateText to fixed widths, e.g. GLCODE and UNITOFSALE to 8 characters and JACODE,
        ''' COMMENT1 and COMMENT2 to 60.
        ''' </summary>
        Private Sub updateLineItemObjectFields(poLine As LineItemFunctions.LineItem, sdoPoLineItemObject As Object)

            ' Called first so that a service line has its details text before serviceItemText is
            ' copied near the end of this method.
            poLine.confirmDetailsTextIsPresentForServiceItem()

            ' The setup data's MAJOR_VERSION decides the DESCRIPTION width: 60 below version 29
            ' and 120 from 29 upward, so a 100-character description is kept whole only on version
            ' 29 or later.
            Dim setupData As SetupDataFunctions.SetupData = SetupDataFunctions.SetupData.getSetupData(Constants.ConnectionMode.act, False)
            Dim stockCodeMaxLength As Integer = 60
            If (setupData.MAJOR_VERSION >= 29) Then
                stockCodeMaxLength = 120
            End If

            sdoPoLineItemObject.Fields.Item("DISC_AMT").Value = poLine.DISCOUNT_AMOUNT - poLine.DISCOUNT_RATE
            sdoPoLineItemObject.Fields.Item("STOCK_CODE").Value = DataHelpers.TruncateText(poLine.STOCK_CODE, 30)
            sdoPoLineItemObject.Fields.Item("DESCRIPTION").Value = DataHelpers.TruncateText(poLine.DESCRIPTION, stockCodeMaxLength)
            sdoPoLineItemObject.Fields.Item("JACODE").Value = DataHelpers.TruncateText(poLine.JOB_REFERENCE, 60)
            sdoPoLineItemObject.Fields.Item("GLCODE").Value = DataHelpers.TruncateText(poLine.NOMINAL_CODE, 8)
            sdoPoLineItemObject.Fields.Item("TAX_CODE").Value = poLine.TAX_CODE
            sdoPoLineItemObject.Fields.Item("ALLOCATED").Value = poLine.QTY_ALLOCATED
            sdoPoLineItemObject.Fields.Item("DELIVERED").Value = poLine.QTY_DELIVERED
            sdoPoLineItemObject.Fields.Item("DESPATCHED").Value = poLine.QTY_DESPATCH
            sdoPoLineItemObject.Fields.Item("INVOICED").Value = poLine.QTY_INVOICED
            sdoPoLineItemObject.Fields.Item("QTY_ORDER").Value = poLine.QTY_ORDER
            sdoPoLineItemObject.Fields.Item("PRICE").Value = poLine.UNIT_PRICE
            sdoPoLineItemObject.Fields.Item("LINE_AMOUNT").Value = poLine.NET_AMOUNT
            sdoPoLineItemObject.Fields.Item("FULL_NET").Value = poLine.FULL_NET_AMOUNT
            sdoPoLineItemObject.Fields.Item("BASE_FULL_NET").Value = poLine.BASE_FULL_NET
            sdoPoLineItemObject.Fields.Item("BASE_NET").Value = poLine.BASE_NET
            sdoPoLineItemObject.Fields.Item("COMMENT1").Value = DataHelpers.TruncateText(poLine.COMMENT_1, 60)
            sdoPoLineItemObject.Fields.Item("COMMENT2").Value = DataHelpers.TruncateText(poLine.COMMENT_2, 60)
            sdoPoLineItemObject.Fields.Item("UNITOFSALE").Value = DataHelpers.TruncateText(poLine.UNIT_OF_SALE, 8)
            sdoPoLineItemObject.Fields.Item("VAT_RATE").Value = poLine.TAX_RATE

            ' Both branches write the same tax amounts; only AMTOVER differs, with 1 marking the
            ' tax as overridden and 0 as not overridden.
            If poLine.taxAmountIsOverridden Then
                sdoPoLineItemObject.Fields.Item("TAX_AMT").Value = poLine.TAX_AMOUNT
                sdoPoLineItemObject.Fields.Item("BASE_VAT").Value = poLine.BASE_TAX
                sdoPoLineItemObject.Fields.Item("AMTOVER").Value = 1
            Else
                sdoPoLineItemObject.Fields.Item("TAX_AMT").Value = poLine.TAX_AMOUNT
                sdoPoLineItemObject.Fields.Item("BASE_VAT").Value = poLine.BASE_TAX
                sdoPoLineItemObject.Fields.Item("AMTOVER").Value = 0
            End If

            sdoPoLineItemObject.Fields.Item("DUE_DATE").Value = poLine.DUE_DATE

            ' This assignment replaces the DISC_AMT value written at the top of the method, so the
            ' stored value is poLine.DISCOUNT_AMOUNT as it stands.
            sdoPoLineItemObject.Fields.Item("DISC_AMT").Value = poLine.DISCOUNT_AMOUNT
            sdoPoLineItemObject.Fields.Item("DISCOUNT").Value = poLine.DISCOUNT_RATE
            sdoPoLineItemObject.Fields.Item("JCCODE").Value = poLine.PROJECT_ID
            sdoPoLineItemObject.Fields.Item("COSTCODE").Value = poLine.COST_CODE_ID
            sdoPoLineItemObject.Fields.Item("DPCODE").Value = poLine.DEPT_NUMBER
            sdoPoLineItemObject.Fields.Item("FICODE").Value = poLine.FUND_NUMBER

            sdoPoLineItemObject.Fields.Item("INVOICENUM").Value = poLine.INVOICE_NUMBER

            ' Service products get the service type and carry their text; every other product is
            ' stored as a stock item with no service text.
            If poLine.lineProduct.isServiceProduct Then
                sdoPoLineItemObject.Fields.Item("TYPE").Value = Constants.SdoStockItemType.sdoServiceItem
                sdoPoLineItemObject.serviceItemText = poLine.serviceItemText
            Else
                sdoPoLineItemObject.Fields.Item("TYPE").Value = Constants.SdoStockItemType.sdoStockItem
            End If

        End Sub

        Friend Sub updateIfReferenceMatches()
            update(OrderMatchField.ORDER_NUMBER)
        End Sub

        ''' <summary>
        ''' Emails the supplier an UPDATED document only when update reports success; a failed
        ''' update sends nothing and returns False.
        ''' </summary>
        Friend Function updateIfReferenceMatchesAndEmailSupplierUpdated() As Boolean

            Dim poUpdated As Boolean = update(OrderMatchField.ORDER_NUMBER)
            If poUpdated Then
                Dim attachDocumentsToEmailsSentToSupplier As Boolean = PurchaseOrderProcessing.GetSystemSettings().attachDocumentsToEmailsSentToSupplier
                PurchaseOrderProcessing.SendPurchaseOrderEmail(Me, PurchaseOrderDocumentType.UPDATED, Nothing, attachDocumentsToEmailsSentToSupplier, sessionId)
            End If
            Return poUpdated

        End Function

        ''' <summary>
        ''' Works like the UPDATED variant above but sends a CANCELLED document type.
        ''' </summary>
        Friend Function updateIfReferenceMatchesAndEmailSupplierCancelled() As Boolean

            Dim poUpdated As Boolean = update(OrderMatchField.ORDER_NUMBER)
            If poUpdated Then
                Dim attachDocumentsToEmailsSentToSupplier As Boolean = PurchaseOrderProcessing.GetSystemSettings().attachDocumentsToEmailsSentToSupplier
                PurchaseOrderProcessing.SendPurchaseOrderEmail(Me, PurchaseOrderDocumentType.CANCELLED, Nothing, attachDocumentsToEmailsSentToSupplier, sessionId)
            End If
            Return poUpdated

        End Function

        ''' <summary>
        ''' Maps poStatus text to a numeric STATUS and then writes the order; the result comes from
        ''' insertOrUpdatePo or, after an exception, from the fallback UpdatePurchaseOrder call.
        ''' </summary>
        Friend Function update(updateRule As OrderMatchField) As Boolean
            Dim updated As Boolean = False
            Try

                ' For example, "Fully Delivered" gives 6 and "Credited" gives 3; "Partial
                ' Delivered", "Invoiced" and "Cancelled" all give 8; "Part Invoiced", Nothing and
                ' "" leave STATUS as it is; any other text resets it to 0.
                Select Case poStatus
                    Case "Bought"
                        ' A bought order keeps its current STATUS only if that value, cast to
                        ' OrderKind, is in DefaultStatuses; otherwise it drops to 0.
                        If Not DefaultStatuses.Contains(CType(CInt(Me.STATUS), OrderKind)) Then
                            Me.STATUS = 0
                        End If
                    Case "Partial Delivered"
                        Me.STATUS = 8
                    Case "Fully Delivered"
                        Me.STATUS = 6
                    Case "Invoiced"
                        Me.STATUS = 8
                    Case "Credited"
                        Me.STATUS = 3
                    Case "Part Invoiced"
                    Case "Cancelled"
                        Me.STATUS = 8
                    Case Nothing, ""
                    Case Else
                        Me.STATUS = 0
                End Select

                ' Marked as an update before the write call; the flag stays set even if the write
                ' throws and the fallback runs.
                Me.isUpdate = True

                updated = insertOrUpdatePo()

            Catch ex As Exception

                EventLogWriter.WriteLog(LogLevel.Error, "Failed to update PO " & Me.ORDER_NUMBER & ": " & ex.ToString, 52514, 0, 0)

                ' ORDER_NUMBER is zeroed before the order goes to UpdatePurchaseOrder; the log
                ' message above was built first, so it still shows the old number.
                Me.ORDER_NUMBER = 0

                updated = PurchaseOrderProcessing.UpdatePurchaseOrder(Me, Nothing, sessionId)

                ' Credited orders skip the workflow start; for other orders a disabled
                ' ServiceState is only logged, so the fallback's update result is still returned.
                If Me.poStatus <> "Credited" Then
                    Dim archiveResult As ServiceState = PurchaseOrderProcessing.StartPurchaseOrderWorkflow(Me, False, sessionId)
                    If Not archiveResult.GetEnabled() Then
                        EventLogWriter.WriteLog(LogLevel.Information, "Archive of purchase order file failed: " & archiveResult.GetStatusText(), 52515, 0, 0)
                    End If
                End If

            End Try

            Return updated

        End Function


        ''' <summary>
        ''' Looks the order up with PORDERNUM set to ORDER_NUMBER and loads it into this object,
        ''' passing forceReload through to loadPurchaseOrder.
        ''' </summary>
        Friend Sub loadPoByOrderNumber(forceReload As Boolean)

            Dim sdo As Object = SageAccountsSession.GetHandle(False, False).CreateObject("PurchaseOrder")
            sdo.Fields.Item("PORDERNUM").Value = Me.ORDER_NUMBER

            ' When Read(False) returns False, no record exists, and that becomes a
            ' RecoverableException naming the order number.
            If sdo.Read(False) Then
                Try
                    ' InvalidRecordException is swallowed, leaving the object as loadPurchaseOrder
                    ' left it; any other error is logged and rethrown as a RecoverableException
                    ' carrying its message.
                    loadPurchaseOrder(sdo, forceReload)
                Catch ire As InvalidRecordException
                Catch ex As Exception
                    EventLogWriter.WriteLog(LogLevel.Error, "Error loading purchase order: " & ex.Message, 52516, 0, 0)
                    Throw New RecoverableException("Error loading purchase order: " & ex.Message)
                End Try
            Else
                Throw New RecoverableException("PO " & Me.ORDER_NUMBER & " was not found in Advantage")
            End If

        End Sub


    End Class

End Module
