Partial Module PurchaseOrderFunctions

    Partial Public Class PurchaseOrder
        Inherits LedgerDocumentFunctions.LedgerDocument

#Region "Member Variables"

#End Region


#Region "Functions"

        Friend Function insertOrUpdatePo() As Boolean

            Dim saveOk As Boolean = False
            Dim updating As Boolean = Me.isUpdate Or Me.isAdminEdit

            '' Each insert or update is its own separate transaction
            Dim transactionUpdateInPlace As Boolean = False

            Dim purchaseOrderBeforeEdit As PurchaseOrder


            ' Each line needs its parent set before the totals and line-number steps below
            ' run.
            For Each li As LineItem In Me.lineItems
                li.parentDocument = Me
            Next


            '' Do any calculations ahead of Saving
            Me.calculateInvoiceTotals()

            ' Before we save - ensure all line item numbers are set correctly
            ' if any numbers are left at zero it causes a write conflict with our primary key
            Me.ensureLineItemNumbersAreSetCorrectly()

            '' Run a check to switch on the IsProjectInUse flag if we have a
            '' PROJECT_ID on any of the line items
            Me.areProjectsInUseOnPurchaseOrder()

            purchaseOrderBeforeEdit = Nothing

            If updating Then
                ' The stored version is loaded before anything is written, so it still
                ' reflects the order as it was before this edit.
                purchaseOrderBeforeEdit = PurchaseOrderProcessing.LoadPurchaseOrderWithLines(Me)
                transactionUpdateInPlace = determineIfPurchaseOrderCanBeUpdatedInPlace(purchaseOrderBeforeEdit)
            End If

            Dim process As String = Nothing
            If (updating And transactionUpdateInPlace = True) Then
                process = StringTable.GetString(-54475880) & Me.id
            Else
                process = StringTable.GetString(-54475807) & Me.id
            End If

            EventLogWriter.WriteLog(LogLevel.Verbose, process, 52506, 2, Me.sessionId)


            Dim res As Object = Nothing

            '' Are we updating an existing record or creating a new one?
            Try
                If updating And transactionUpdateInPlace = True Then

                    res = CallByName(SageAccountsSession.GetHandle(False, False), StringTable.GetString(-54476236), CallType.Get, StringTable.GetString(-54310881))

                    CallByName(res, StringTable.GetString(-54300665), CallType.Method, purchaseOrderBeforeEdit.RecordNumber)

                    CallByName(res, StringTable.GetString(-54476255), CallType.Method)
                Else
                    res = CallByName(SageAccountsSession.GetHandle(False, False), StringTable.GetString(-54476262), CallType.Get, StringTable.GetString(-54476265))
                End If

            Catch ex As InvalidRecordException

                '' Logging
                EventLogWriter.WriteLog(LogLevel.[Error], StringTable.GetString(-54476283), 52509, 2, Me.sessionId)

                saveOk = False

                If res IsNot Nothing Then
                    SystemHelpers.ReleaseComObject(res)
                    res = Nothing
                End If

                ' Returns before any record is written, so no status, stock or queue update
                ' happens for this save.
                Return saveOk

            End Try


            Dim doneAnyCreditNoteUpdates As Boolean = False

            If reapprovalRequired = True Then
                '' Call the function to pro-rata the quantities for line items that may have possibly been
                '' invoiced/delivered/received after the edit has taken place
                Dim editedOrder As New EditedPurchaseOrder
                editedOrder.CurrentPurchaseOrder = Nothing
                editedOrder.poPreviousVersion = Me.previousVersion
                editedOrder.updateOnOrderQuantitiesForEditedPurchaseOrder()
                ' Makes the line loop apply stock on-order updates to every line, even though
                ' this is an update.
                doneAnyCreditNoteUpdates = True

                EventLogWriter.WriteLog(LogLevel.Information, StringTable.GetString(-54476126) & STATUS, 52549, 0, 0)

                ' Orders still at status 0 are not placed on order.
                If Me.STATUS <> 0 Then
                    Me.placeOnOrder()
                End If

                ' Cleared so the same previous version is not applied again on a later save.
                previousVersion = Nothing

            End If


            If (updating And transactionUpdateInPlace = True) Then

                EventLogWriter.WriteLog(LogLevel.Verbose, StringTable.GetString(-54476035) & purchaseOrderBeforeEdit.lineItems.First.RecordNumber & StringTable.GetString(-54318096), 52541, 2, Me.sessionId)

                ' The first line's record number from the stored version is passed so the
                ' header is rewritten against the existing record rather than a new one.
                Me.createPOHeader(Me, CallByName(res, StringTable.GetString(-54304378), CallType.Get), purchaseOrderBeforeEdit.lineItems.First.RecordNumber)
            Else
                EventLogWriter.WriteLog(LogLevel.Verbose, StringTable.GetString(-54476082), 52507, 2, Me.sessionId)

                ' Zero is passed because a new record has no existing line to reuse.
                Me.createPOHeader(Me, CallByName(res, StringTable.GetString(-54417760), CallType.Get), 0)

            End If

            '' Set while any line still has an outstanding delivery quantity
            Dim isNowComplete As Boolean = False


            '' Loop through our line items
            Dim i As Integer = 0
            For Each item As LineItem In Me.lineItems

                If (updating And transactionUpdateInPlace = True) Then

                    ' Lines are paired by position, which holds only because the in-place
                    ' check required equal line counts and the same stock code at every index.
                    Dim lineItemBeforeEdit As LineItem = purchaseOrderBeforeEdit.lineItems(i)

                    '' Function to update line item recs
                    EventLogWriter.WriteLog(LogLevel.Verbose, StringTable.GetString(-54476503) & item.DESCRIPTION & StringTable.GetString(-54298159), 52542, 2, Me.sessionId)

                    Me.updatePOItem(item, lineItemBeforeEdit)

                Else

                    EventLogWriter.WriteLog(LogLevel.Verbose, StringTable.GetString(-54476528) & item.DESCRIPTION & StringTable.GetString(-54298159), 52508, 2, Me.sessionId)

                    Me.createPOItem(item, res)

                End If


                If updating Then
                    ' An uninitialised order that already has an allocated quantity on any
                    ' line is moved to status 2.
                    If Me.STATUS = 0 AndAlso item.QTY_ALLOCATED > 0 Then
                        Me.STATUS = 2
                    End If

                    If (item.QTY_DELIVERED < item.QTY_ORDER) Then
                        isNowComplete = True
                    End If
                End If

                ' Stock on-order quantities change only for new orders or after the
                ' re-approval step, not for an ordinary edit.
                If Not updating Or doneAnyCreditNoteUpdates Then
                    '' Item updates
                    doLineItemStockQuantityUpdates(item)
                End If


                ' An uncancel applies the stock update regardless of the previous condition.
                If doingUncancelOfPO = True Then
                    '' Item updates
                    doLineItemStockQuantityUpdates(item)

                End If


                CacheUpdateWorker.JobContext._stopEvent.Set()


                i = i + 1

            Next
            ' --------------------------------------------------------------   ' End loop through line items
            ' --------------------------------------------------------------


            '' Allow the admin user to force registration of no received quantity lines
            '' If we have forced registration, make sure the PO status gets updated to CLOSED OFF
            If isNowComplete = False And
                (STATUS = 6 Or
                STATUS = 2) _
                And Me.isAdminEdit = True Then
                '' Force the update in the record being written
                EventLogWriter.WriteLog(LogLevel.Information, StringTable.GetString(-54476421), 52550, 0, 0)


                ' Reached only on an admin edit where every line has QTY_DELIVERED at least
                ' QTY_ORDER and the status was 6 or 2.
                STATUS = 8
            End If


            '' Post the updated document to the purchase order table
            EventLogWriter.WriteLog(LogLevel.Verbose, StringTable.GetString(-54476379), 52510, 2, Me.sessionId)


            ' The outcome of the save is taken from this property read on the record object.
            saveOk = CBool(CallByName(res, StringTable.GetString(-54296728), CallType.Get))

            If saveOk Then

                '' Update the purchase order number - this will be used in some logging output later in processing
                Try
                    ' If reading or converting the order number fails, the error is swallowed;
                    ' ORDER_NUMBER and the line INVOICE_NUMBER values keep what they had
                    ' before. CInt fails on a non-integer order number, so some lines may be
                    ' left unchanged.
                    ORDER_NUMBER = CStr(CallByName(CallByName(res, StringTable.GetString(-54417760), CallType.Get, StringTable.GetString(-54352860)), StringTable.GetString(-54304304), CallType.Get))

                    For Each poLineItem As LineItem In lineItems
                        poLineItem.INVOICE_NUMBER = CInt(ORDER_NUMBER)
                    Next

                Catch

                End Try


                If poStatus = StringTable.GetString(-54474359) Then
                    Me.poStatus = StringTable.GetString(-54475120)
                End If


                EventLogWriter.WriteLog(LogLevel.Verbose, StringTable.GetString(-54476396), 52511, 2, Me.sessionId)

                ' These flags are cleared only after a successful save; after a failure they
                ' stay set for the next attempt.
                Me.reapprovalRequired = False
                Me.doingUncancelOfPO = False

                ' Orders without a raiser email address skip the order update and budget
                ' commitments.
                If Me.raisedByEmailAddress <> String.Empty Then

                    PurchaseOrderProcessing.UpdatePurchaseOrder(Me, Nothing, Me.sessionId)


                    ' Budget commitments are recorded for new orders and admin edits, not for
                    ' ordinary updates.
                    If isUpdate = False Or isAdminEdit = True Then
                        EventLogWriter.WriteLog(LogLevel.Verbose, StringTable.GetString(-54476295), 52512, 2, Me.sessionId)

                        PurchaseOrderProcessing.UpdateBudgetCommitments(Me, 1, Me.sessionId)

                    End If

                End If

            Else
                '' Writing back the purchase order failed with some type of error
                EventLogWriter.WriteLog(LogLevel.[Error], StringTable.GetString(-54476335), 52513, 2, Me.sessionId)

                Try
                    ' A recoverable error while logging out is ignored so the method still
                    ' returns False instead of throwing.
                    SageAccountsSession.LogoutOfCompany(2, SageAccountsSession.GetSettingsKeyName(), Me.sessionId)

                Catch ex As AdvantageCommonCode.RecoverableException
                    ' Do nothing - just carry on processing
                End Try


            End If

            ' The record object is released on both the success and failure paths.
            SystemHelpers.ReleaseComObject(res)

            '' Set it to nothing
            res = Nothing

            '' Release the buffer table from memory
            SystemHelpers.CollectGarbage()


            '' Logging for the Notes File here
            If Me.raisedByEmailAddress <> String.Empty Then

                Dim logMessage As String = Nothing

                If updating Then
                    logMessage = StringTable.GetString(-54476774) & Me.id & StringTable.GetString(-54476680) & Me.ORDER_NUMBER & StringTable.GetString(-54476681)
                Else
                    logMessage = StringTable.GetString(-54476774) & Me.id & StringTable.GetString(-54476726) & Me.ORDER_NUMBER
                End If

                '' Log to the Notes File
                Globals.Gateway.LogMessage(LogLevel.Information, ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING, logMessage, Me.sessionId)

            End If


            CacheUpdateWorker.JobContext._stopEvent.Set()

            ' The order is queued whether or not the save succeeded.
            PurchaseOrderProcessing.QueuePurchaseOrderUpdate(Me, Me.sessionId)

            Return saveOk

        End Function


        ''' <summary>
        ''' The full exception text is logged and then rethrown, so callers still see the
        ''' failure.
        ''' </summary>
        Friend Sub checkProjectCommittedBucketValuesForProjectsOnThisPo()
            Try
                checkProjectCommittedBucketValuesForProjectsOnThisPoInner()
            Catch ex As Exception
                EventLogWriter.WriteLog(LogLevel.[Error], StringTable.GetString(-54476645) & ex.ToString, 0, 0, 0)
                Throw
            End Try
        End Sub

        Private Sub checkProjectCommittedBucketValuesForProjectsOnThisPoInner()
            Dim projects As List(Of Integer) = getProjectsAffectedByPo()

            For Each projectId As Integer In projects
                ProjectFunctions.Project.checkCommittedCostBucketValueMatchesTransactionTotal(projectId)
                CacheUpdateWorker.JobContext._stopEvent.Set()
            Next
        End Sub

        ''' <summary>
        ''' Returns the distinct nonzero project IDs in line order. Zero means the line has no
        ''' project. For example, lines with projects 5, 0, 5, 7 give [5, 7].
        ''' </summary>
        Private Function getProjectsAffectedByPo() As List(Of Integer)
            Dim result As New List(Of Integer)

            For Each item As LineItem In Me.lineItems

                Dim projectId As Integer = item.PROJECT_ID

                If projectId <> 0 AndAlso Not result.Contains(projectId) Then
                    result.Add(projectId)
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' In-place update needs a prior version with at least one line, a nonzero order
        ''' number, the same line count and the same stock code at each position. For example,
        ''' codes A,B,C before and A,C,B after give False, as does adding a fourth line.
        ''' </summary>
        Private Function determineIfPurchaseOrderCanBeUpdatedInPlace(previousVersionOfPurchaseOrder As PurchaseOrder) As Boolean

            Dim result As Boolean = True

            Dim numberOfLinesInLineItems As Integer
            Dim numberOfLinesInLineItemsBeforeEdit As Integer

            If previousVersionOfPurchaseOrder Is Nothing OrElse previousVersionOfPurchaseOrder.lineItems.Count = 0 Then
                result = False
            ElseIf CDbl(Me.ORDER_NUMBER) = 0 Then
                result = False
            Else
                numberOfLinesInLineItems = Me.lineItems.Count
                numberOfLinesInLineItemsBeforeEdit = previousVersionOfPurchaseOrder.lineItems.Count

                '' Assume we don't mind reuse if the stock codes are the same - if they're not the same we better update using a new document number
                If numberOfLinesInLineItems <> numberOfLinesInLineItemsBeforeEdit Then
                    result = False
                Else

                    ' Stops at the first position whose stock code differs; one mismatch is
                    ' enough to force a new document.
                    For lineItemCount As Integer = 0 To numberOfLinesInLineItems - 1

                        Dim lineItemAfterEdit As LineItem = Me.lineItems(lineItemCount)
                        Dim lineItemBeforeEdit As LineItem = previousVersionOfPurchaseOrder.lineItems(lineItemCount)

                        If lineItemAfterEdit.STOCK_CODE <> lineItemBeforeEdit.STOCK_CODE Then
                            result = False
                            Exit For
                        End If
                    Next
                End If

            End If

            Return result

        End Function

        Private Sub doLineItemStockQuantityUpdates(ByVal item As LineItem)

            ' Orders at status 0 never change stock quantities.
            If Me.STATUS <> 0 Then   '' UNINITIALISED

                Dim thisLineItemsProduct As ProductFunctions.ProductCode

                thisLineItemsProduct = Globals.Database.GetRecord(Of ProductFunctions.ProductCode)(StringTable.GetString(-54300749), item.STOCK_CODE)

                ' Only products with ITEM_TYPE 0 have their on-order quantity raised, and the
                ' increase equals the line's QTY_ALLOCATED.
                If CDbl(thisLineItemsProduct.ITEM_TYPE) = 0 Then

                    ' Increase the On Order Columns by the allocated quantity
                    EventLogWriter.WriteLog(LogLevel.Verbose, StringTable.GetString(-54476597) & thisLineItemsProduct.STOCK_CODE & StringTable.GetString(-54468828) & item.QTY_ALLOCATED, 52540, 0, 0)

                    thisLineItemsProduct.updateQuantityField(StringTable.GetString(-54524334), item.QTY_ALLOCATED)
                End If
            End If

        End Sub

#End Region

    End Class


End Module
