' Records, cancels and applies purchase-order deliveries, and builds or stores the email templates
' and PDF content used when an order is sent. DeliverPurchaseOrder and CancelDeliveries reload the
' order, change it, add an audit line, save it through UpdatePurchaseOrder and dispatch a
' scheduled task carrying the serialised result. After a delivery, system settings decide whether
' a completion or partial-delivery email is sent. ReceiveDelivery and ApplyDeliveryUpdate both
' call updateStatusForPurchaseOrder and pass the first line-item record number it returns to
' CollectDeliveryRecordNumbers, which builds the chain of record numbers. ApplyDeliveryLines then
' uses that list to adjust stock on order and write stock movements for each delivery line. Inner
' steps signal problems with RecoverableException or FatalException, while the Friend methods that
' return an Outcome turn any exception into a failed, logged result.
Imports AdvantageCommonCode
Imports ZenneRo.CustomerFunctions
Imports ZenneRo.PurchaseOrderControlWebIntegration
Imports ZenneRo.LineItemFunctions
Imports ZenneRo.PurchaseOrderFunctions
Imports ZenneRo.ProductFunctions
Imports ZenneRo.CreditControllerFunctions
Imports Newtonsoft.Json

Partial Module PurchaseOrderProcessing

	''' <summary>
	''' Only the id of the passed order is used: the order is reloaded by id and client, so the
	''' delivery is recorded against the stored state. The method never throws; all failures are
	''' reported through the returned Outcome.
	''' </summary>
	Friend Function DeliverPurchaseOrder(ByVal po As PurchaseOrder, ByVal delivery As PoDelivery,
																				 ByVal userRights As PurchaseOrderUserRights, ByVal clientId As Integer) As ServerMessaging.Outcome
		Dim result As New ServerMessaging.Outcome
		Try
			po = GetPurchaseOrderById(po.id, clientId)

			Try
				' When recordDelivery rejects the delivery with a RecoverableException, the method
				' returns at once, before any audit line, save, scheduled task or email.
				po.recordDelivery(delivery, False, GetSystemSettings())
			Catch e As RecoverableException
				result._message = StringTable.GetString(-54491056) & e.Message
				result._succeeded = False
				Return result
			End Try

			' The audit line records the acting user's address, name and initials, the group the
			' order is awaiting authorisation in, and the current time. It is added before the
			' save so that it is stored with the delivery.
			Dim auth As PurchaseOrderAuthorisation = New PurchaseOrderAuthorisation(userRights.emailAddress, userRights.getName,
																																							userRights.getInitials, po.awaitingAuthorisationInGroup, Now, StringTable.GetString(-54490968))
			po.addStatusAuditLine(auth)

			' A failed save only changes the message. The task is still dispatched, emails may
			' still be sent, and the outcome still reports success.
			If UpdatePurchaseOrder(po, userRights.emailAddress, clientId) Then
				result._message = StringTable.GetString(-54490992)
			Else
				result._message = StringTable.GetString(-54490894)
			End If

			' The scheduled task carries the whole updated order as JSON, using the shared default
			' serializer options, and is dispatched for this client.
			Dim scfLogRow As New ScheduledTask(StringTable.GetString(-54318676), JsonConvert.SerializeObject(po, JsonSettings.DefaultOptions), ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING)
			scfLogRow.Dispatch(True, clientId)

      Dim settings As PocSystemSettings = GetSystemSettings()

			EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54490936) & CStr(settings.enableDeliveryManagement) & StringTable.GetString(-54298159), 52843, 0, 0)
      ' Notification emails are considered only when delivery management is enabled. orderComplete
      ' then chooses between the final-delivery and the partial-delivery email, and each has its
      ' own setting.
      If settings.enableDeliveryManagement Then

        If po.orderComplete Then
          EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54491265) & CStr(settings.sendEmailNotificationsForFinalDeliveries) & StringTable.GetString(-54298159), 52844, 0, 0)
          If settings.sendEmailNotificationsForFinalDeliveries Then
            ' A failed email appends text to the message but leaves the success flag set.
            If Not SendPurchaseOrderEmail(po, PurchaseOrderEmailType.PO_MARKED_COMPLETE_EMAIL, clientId, Nothing, Nothing) Then
              result._message &= StringTable.GetString(-54491241)
            End If
          End If
        Else
          EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54491163) & CStr(settings.sendEmailNotificationsForPartialDeliveries) & StringTable.GetString(-54298159), 52845, 0, 0)
          If settings.sendEmailNotificationsForPartialDeliveries Then
            If Not SendPurchaseOrderEmail(po, PurchaseOrderEmailType.PARTIAL_DELIVERY_RECEIVED_EMAIL, clientId, Nothing, Nothing) Then
              result._message &= StringTable.GetString(-54491241)
            End If
          End If
        End If

      End If

			result._succeeded = True
		Catch ex As Exception
			result._message = StringTable.GetString(-54491535) & ex.Message
			EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], result._message & StringTable.GetString(-54354758) & ex.StackTrace, 52792, 0, 0)
			result._succeeded = False
		End Try

		Return result
	End Function

	''' <summary>
	''' Reloads the order by id and has PurchaseOrderDeliveryCancellation undo its deliveries, then
	''' adds an audit line and saves. Unlike DeliverPurchaseOrder, the scheduled task serialises the
	''' cancellation object rather than the order. A failed save changes only the message, and any
	''' exception becomes a failed, logged outcome.
	''' </summary>
	Friend Function CancelDeliveries(ByVal po As PurchaseOrder, userRights As PurchaseOrderUserRights, ByVal clientId As Integer) As ServerMessaging.Outcome

		Dim result As New ServerMessaging.Outcome

		Try
			po = GetPurchaseOrderById(po.id, clientId)

			Dim cancellation As PurchaseOrderDeliveryCancellation = New PurchaseOrderDeliveryCancellation(po, userRights,
																																																		GetSystemSettings())
			cancellation.cancelDeliveries()

			Dim auth As PurchaseOrderAuthorisation = New PurchaseOrderAuthorisation(userRights.emailAddress, userRights.getName,
																																							userRights.getInitials, po.awaitingAuthorisationInGroup, Now, StringTable.GetString(-54491571))
			po.addStatusAuditLine(auth)

			If UpdatePurchaseOrder(po, userRights.emailAddress, clientId) Then
				result._message = StringTable.GetString(-54491466)
			Else
				result._message = StringTable.GetString(-54491396)
			End If
			Dim scfLogRow As New ScheduledTask(StringTable.GetString(-54318699), JsonConvert.SerializeObject(cancellation, JsonSettings.DefaultOptions), ModuleNameHelper.ModuleKind.PURCHASE_ORDER_PROCESSING)
			scfLogRow.Dispatch(True, clientId)
			result._succeeded = True
		Catch ex As Exception
			result._message = StringTable.GetString(-54491535) & ex.Message
			EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], result._message & StringTable.GetString(-54354758) & ex.StackTrace, 52793, 0, 0)
			result._succeeded = False
		End Try

		Return result

	End Function

	''' <summary>
	''' There are some updates to be performed when the PO status is marked as fully delivered
	''' </summary>
	Friend Sub ReceiveDelivery(ByVal po As PurchaseOrder, ByVal clientId As Integer)


		po = GetPurchaseOrderById(po.id, 0)

		' An order with no deliveries list is logged as an error and left untouched.
		If po.deliveries Is Nothing Then
			EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54491450), 52841, 0, 0)
			Return
		End If

		' The stored record, keyed by order number, decides whether stock on order still needs
		' updating: any non-zero STATUS clears the flag, so ReleaseStockOnOrder is skipped. A
		' missing record aborts with a RecoverableException.
		Dim fileContents As PurchaseOrder = Globals.Database.GetRecord(Of PurchaseOrder)(StringTable.GetString(-54310881), po.ORDER_NUMBER)
		If fileContents Is Nothing Then
			Throw New RecoverableException(StringTable.GetString(-54491737) & po.id & StringTable.GetString(-54473103) & po.ORDER_NUMBER & StringTable.GetString(-54491767))
		Else
			If fileContents.STATUS <> 0 Then
				po.stockOnOrderUpdateRequired = False
			End If
		End If

		EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54491669) & po.ORDER_NUMBER & StringTable.GetString(-54491689), 52794, 0, 0)

		' First - update the purchase order fully delivered and received status - 
		Dim firstItemRecordNumber As Integer = 0
		Try
			' updateStatusForPurchaseOrder returns the record number of the order's first line
			' item, which seeds the record-number chain. Any failure is rethrown as a
			' RecoverableException that carries the full inner exception text.
			firstItemRecordNumber = po.updateStatusForPurchaseOrder(True)
		Catch ex As Exception
			Throw New RecoverableException(StringTable.GetString(-54492111) & po.id & StringTable.GetString(-54473103) & po.ORDER_NUMBER & StringTable.GetString(-54305581) & ex.ToString)
		End Try

		' Update the fully delivered and received statuses for the purchase order line items
		Dim lineNumbers As List(Of Integer) = CollectDeliveryRecordNumbers(po, firstItemRecordNumber)
		EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54305726) & lineNumbers.Count & StringTable.GetString(-54492147) & po.ORDER_NUMBER & StringTable.GetString(-54491689), 52795, 0, 0)

		' ReleaseStockOnOrder adds each ordered quantity to stock on order, then saves the order
		' with stockOnOrderUpdateRequired cleared.
		If po.stockOnOrderUpdateRequired Then
			EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54492042), 52796, 0, 0)
			ReleaseStockOnOrder(po, clientId)
		End If

		' A fresh copy is loaded after any save by ReleaseStockOnOrder and is used to check
		' whether the last stored delivery already has a GRN number. deliveryToUpdate is the last
		' delivery of po, and that is the object the GRN numbers are written to.
		Dim poToUpdate As PurchaseOrder = GetPurchaseOrderById(po.id, clientId)
		Dim deliveryToUpdate As PoDelivery = po.deliveries.Last

		' Let's retrieve the delivery information from the file, to see if the GRN was created already
		Dim fileDelivery As PoDelivery = Nothing

		If poToUpdate.deliveries IsNot Nothing Then
			fileDelivery = poToUpdate.deliveries.Last
		End If

		Dim grnCreationResult As OrderKeys

		' A GRN is created only when no stored delivery exists or its GRN number is zero. A
		' failure to create it is logged and processing carries on with the delivery's GRN fields
		' unchanged.
		If fileDelivery Is Nothing OrElse fileDelivery.grnNumber = 0 Then
			EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54491930), 52797, 0, 0)
			Try
				grnCreationResult = po.createGrnForDelivery(deliveryToUpdate)
				deliveryToUpdate.grnNumber = grnCreationResult.getGrnNumber()
				deliveryToUpdate.grnRecordNumbers = grnCreationResult.getAllGrnIds()
			Catch e As Exception
				EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54492372) & e.ToString, 52798, 0, 0)
			End Try
			UpdatePurchaseOrder(poToUpdate, Nothing, clientId)
		End If

		CacheUpdateWorker.JobContext._stopEvent.Set()
		' Each delivery line is matched to the record number at its line index in lineNumbers, and
		' po.update then persists the in-memory order.
		ApplyDeliveryLines(deliveryToUpdate, po, lineNumbers)

		CacheUpdateWorker.JobContext._stopEvent.Set()
		po.update()

	End Sub

	''' <summary>
	''' Does the things a purchase order needs when it's completed
	''' </summary>
	Friend Sub ApplyDeliveryUpdate(ByVal po As PurchaseOrder, ByVal clientId As Integer)

		' Unlike ReceiveDelivery, this does not reload the order, check for missing deliveries,
		' release stock on order or create a GRN; po.deliveries must already hold at least one
		' delivery.
		Dim fileContents As PurchaseOrder = Globals.Database.GetRecord(Of PurchaseOrder)(StringTable.GetString(-54310881), po.ORDER_NUMBER)
		' Only the existence of the stored record is checked here. Its STATUS is not consulted, so
		' stockOnOrderUpdateRequired keeps whatever value po already has.
		If fileContents Is Nothing Then
			Throw New RecoverableException(StringTable.GetString(-54491737) & po.id & StringTable.GetString(-54473103) & po.ORDER_NUMBER & StringTable.GetString(-54491767))
		End If

		EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54491669) & po.ORDER_NUMBER & StringTable.GetString(-54492298), 52827, 0, 0)

		' First - update the purchase order fully delivered and received status - 
		Dim firstItemRecordNumber As Integer = 0
		Try
			firstItemRecordNumber = po.updateStatusForPurchaseOrder(True)
		Catch ex As Exception
			Throw New RecoverableException(StringTable.GetString(-54492111) & po.id & StringTable.GetString(-54473103) & po.ORDER_NUMBER & StringTable.GetString(-54305581) & ex.ToString)
		End Try

		' Update the fully delivered and received statuses for the purchase order line items
		Dim lineNumbers As List(Of Integer) = CollectDeliveryRecordNumbers(po, firstItemRecordNumber)
		EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54305726) & lineNumbers.Count & StringTable.GetString(-54492147) & po.ORDER_NUMBER & StringTable.GetString(-54491689), 52828, 0, 0)

		Dim poToUpdate As PurchaseOrder = GetPurchaseOrderById(po.id, clientId)

		Dim deliveryToUpdate As PoDelivery = po.deliveries.Last

		ApplyDeliveryLines(deliveryToUpdate, po, lineNumbers)

		CacheUpdateWorker.JobContext._stopEvent.Set()
		CacheUpdateWorker.JobContext._stopEvent.Set()
		po.update()


	End Sub

	''' <summary>
	''' For each delivery that already has GRN record numbers, deletes each of those goods received
	''' notes by record number. A failed deletion is logged as a warning and the loop moves to the
	''' next record. Deliveries with a null or empty list are skipped, but a null outer list throws.
	''' </summary>
	Private Sub ApplyExternalInvoices(ByVal purchaseOrderDeliveries As List(Of PoDelivery))

		For Each d As PoDelivery In purchaseOrderDeliveries

			If d.grnRecordNumbers IsNot Nothing AndAlso d.grnRecordNumbers.Count > 0 Then

				' There's a GRN already created. The purchase order grn lines aren't used, since the delivery has failed
				' the second pass through. Delete related grn
				For Each g As Integer In d.grnRecordNumbers
					Try
						EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54492334) & g, 52833, 0, 0)
						GoodsNoteFunctions.GoodsReceivedNote.deleteRecordByRecordNumber(g)
					Catch e As Exception
						EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54492245) & g & StringTable.GetString(-54305581) & e.ToString, 52832, 0, 0)
					End Try
				Next

			End If

		Next

	End Sub

	''' <summary>
	''' Builds the chain of line-item record numbers that starts at firstItemRecordNumber and
	''' follows each item's NEXT_ITEM link, so that index n holds the record for order line n. For
	''' example, items 101→102, 102→105 and 105→0 starting at 101 yield [101, 102, 105]. A link is
	''' followed only if its item comes later in the query's order than its predecessor, because the
	''' scan is a single pass.
	''' </summary>
	Private Function CollectDeliveryRecordNumbers(ByVal po As PurchaseOrder, ByVal firstItemRecordNumber As Integer) As List(Of Integer)

		Dim order As New List(Of Integer)
		order.Add(firstItemRecordNumber)

		' There's always one line item record per purchase order, but it can be cross referenced if the PO is 
		' received as multiple deliveries, or if it originated from a quote.

		Dim lineNumberFound As Boolean = False

		Dim whereClauses As New List(Of WhereClause)
		whereClauses.Add(New WhereClause(StringTable.GetString(-54311138), po.ORDER_NUMBER, WhereClauseComparisonOperator.EQUALS))

		' All line items with this order number are fetched in one call, and the sort arguments
		' fix the order that the single-pass walk below depends on.
		Dim soLineItems As List(Of LineItem) = Globals.Database.QueryRecordsWithPaging(Of LineItem)(StringTable.GetString(-54311163), whereClauses, StringTable.GetString(-54311053), StringTable.GetString(-54311067), 0, 0, Nothing).GetItems()

		For Each purchaseOrderlineItem As LineItem In soLineItems

			If purchaseOrderlineItem.RecordNumber = order.First Then
				lineNumberFound = True
			End If

			' And does not short-circuit, so Contains runs for every item. The check limits
			' appends to items already in the chain, and a zero NEXT_ITEM ends the walk.
			If lineNumberFound And order.Contains(CInt(purchaseOrderlineItem.RecordNumber)) Then
				If purchaseOrderlineItem.NEXT_ITEM = 0 Then
					Exit For
				End If
				order.Add(purchaseOrderlineItem.NEXT_ITEM)
			End If

		Next

		' If the first record number never appears among the order's line items, a
		' RecoverableException is thrown. A first item found with a zero NEXT_ITEM returns a
		' one-element list.
		If Not lineNumberFound Then
			Throw New RecoverableException(StringTable.GetString(-54492167) & order.First & StringTable.GetString(-54492191) & po.id & StringTable.GetString(-54430205) & po.ORDER_NUMBER & StringTable.GetString(-54492214))
		End If

		Return order

	End Function

	''' <summary>
	''' For each non-special line item whose product has ITEM_TYPE 0, adds QTY_ORDER to the quantity
	''' field that ApplyDeliveryLines later reduces. It then clears stockOnOrderUpdateRequired and
	''' saves. A missing product throws part way through, leaving earlier lines updated, the flag
	''' still set and nothing saved.
	''' </summary>
	Private Sub ReleaseStockOnOrder(ByVal po As PurchaseOrder, ByVal clientId As Integer)

		For idx As Integer = 0 To po.lineItems.Count - 1

			' For each line item - retrieve the product
			Dim lineItemProduct As String = po.lineItems(idx).STOCK_CODE

			If Not ProductCode.isSpecialProduct(lineItemProduct) Then

				EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54492562) & idx & StringTable.GetString(-54492604) & lineItemProduct & StringTable.GetString(-54492499) & po.ORDER_NUMBER, 52799, 0, 0)

				Dim product As ProductCode = Globals.Database.GetRecord(Of ProductCode)(StringTable.GetString(-54300749), lineItemProduct)
				If product Is Nothing Then
					Throw New RecoverableException(StringTable.GetString(-54492516) & lineItemProduct & StringTable.GetString(-54492421))
				Else
					' Add the quantity on order to the product's stock on order field
					Try
						' ITEM_TYPE is converted with CDbl, so a non-numeric value throws here;
						' that exception is caught and only logged, like a failed quantity update.
						If CDbl(product.ITEM_TYPE) = 0 Then
							product.updateQuantityField(StringTable.GetString(-54524334), po.lineItems(idx).QTY_ORDER)
						End If
					Catch ex As Exception
						EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54492472) & po.id & StringTable.GetString(-54473103) & po.ORDER_NUMBER & StringTable.GetString(-54492917) & (idx + 1) & StringTable.GetString(-54492922) & po.lineItems(idx).STOCK_CODE & StringTable.GetString(-54492820) & ex.Message, 52800, 0, 0)
					End Try
				End If
			End If

		Next

		po.stockOnOrderUpdateRequired = False

		UpdatePurchaseOrder(po, Nothing, clientId)

	End Sub

	''' <summary>
	''' This may be a special case of the ability to edit a purchase order, such that where 
	''' the purchase order has been physically delivered, ASH is updated to take into account all the changes to 
	''' purchase order lines, such as unit price changes or quantity changes.  At present it is only handling unit price 
	''' changes
	''' </summary>
	Private Sub ApplyDeliveryLines(ByVal delivery As PoDelivery, ByVal po As PurchaseOrder, ByVal recordNumbers As List(Of Integer))

		' Each delivery line's line value indexes both po.lineItems and recordNumbers, so
		' recordNumbers must follow line-item order. An index beyond either list throws, leaving
		' earlier lines already applied.
		For idx As Integer = 0 To delivery.lines.Count - 1

			Dim lineNumber As Integer

			Dim productLineChanged As Boolean = False
			lineNumber = delivery.lines(idx).line

			' This code section may relate to editing a purchase order on the back of a received delivery
			If delivery.lines(idx).unitPriceChanged Then
				EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54492855) & delivery.lines(idx).newUnitPrice & StringTable.GetString(-54492745) & idx & StringTable.GetString(-54492772) & lineNumber & StringTable.GetString(-54298159), 52826, 0, 0)
				' The new price is applied first and marks the line as changed. That flag later
				' triggers recalculateing of invoice totals and is passed to updateQuantities.
				po.lineItems(lineNumber).changeInUnitPrice(delivery.lines(idx).newUnitPrice)
				productLineChanged = True
			End If

			' qty drives the stock movement below and may be negative, while qtyToTakeOffOrder is
			' removed from stock on order independently of it.
			Dim delta As Decimal = delivery.lines(idx).qty
			Dim quantityToTakeOffOrder As Decimal = delivery.lines(idx).qtyToTakeOffOrder

			EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54492679) & idx & StringTable.GetString(-54492772) & lineNumber & StringTable.GetString(-54492726) & delta & StringTable.GetString(-54298159), 52801, 0, 0)

			If lineNumber > po.lineItems.Count - 1 Then
				Throw New FatalException(StringTable.GetString(-54475675) & lineNumber & StringTable.GetString(-54475701) & po.id & StringTable.GetString(-54493129) & po.ORDER_NUMBER & StringTable.GetString(-54298159))
			End If
			If lineNumber > recordNumbers.Count - 1 Then
				Throw New FatalException(StringTable.GetString(-54475675) & lineNumber & StringTable.GetString(-54493155) & po.id & StringTable.GetString(-54493129) & po.ORDER_NUMBER & StringTable.GetString(-54493112) & recordNumbers.Count & StringTable.GetString(-54492997))
			End If

			If productLineChanged Then
				po.calculateInvoiceTotals()
			End If

			Try
				' The line item takes its record number from the chain before its quantities are
				' updated, so the update targets that stored record. A zero record number skips
				' the update with an error log. Failures inside updateQuantities are only logged,
				' but any other failure here, such as CUInt overflowing on a negative number,
				' becomes a RecoverableException.
				po.lineItems(lineNumber).RecordNumber = CUInt(recordNumbers(lineNumber))
				If po.lineItems(lineNumber).RecordNumber <> 0 Then
					Try
						po.lineItems(lineNumber).updateQuantities(LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER, productLineChanged, True)
					Catch e As Exception
						EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54493040) & po.id & StringTable.GetString(-54473103) & po.ORDER_NUMBER & StringTable.GetString(-54492917) & lineNumber & StringTable.GetString(-54305581) & e.Message, 52802, 0, 0)
					End Try
				Else
					EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54492949) & lineNumber, 52803, 0, 0)
				End If
			Catch e As Exception
				Throw New RecoverableException(StringTable.GetString(-54485200) & lineNumber & StringTable.GetString(-54485130) & po.id & StringTable.GetString(-54473103) & po.ORDER_NUMBER & StringTable.GetString(-54384576) & e.ToString)
			End Try

			' For this case, the product line item is separate from the overall PO quantity below..
			Dim product As String = po.lineItems(lineNumber).STOCK_CODE

			If Not ProductCode.isSpecialProduct(product) Then

				EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54485145) & lineNumber & StringTable.GetString(-54492604) & product & StringTable.GetString(-54318096), 52804, 0, 0)
				Dim pc As ProductCode = Globals.Database.GetRecord(Of ProductCode)(StringTable.GetString(-54300749), product)

				If pc Is Nothing Then
					Throw New RecoverableException(StringTable.GetString(-54492516) & product & StringTable.GetString(-54485058))
				End If

				' Stock-on-order changes and stock movements apply only to products whose
				' ITEM_TYPE is 0, and the warning is logged for those even when the quantity is
				' zero.
				If CDbl(pc.ITEM_TYPE) = 0 Then
					EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54485120) & pc.STOCK_CODE & StringTable.GetString(-54468828) & (-quantityToTakeOffOrder), 52834, 0, 0)

					If quantityToTakeOffOrder <> 0 Then
						' This uses the same field ReleaseStockOnOrder increased. For example, 10
						' placed on order with 4 to take off leaves 6.
						pc.updateQuantityField(StringTable.GetString(-54524334), -quantityToTakeOffOrder)
					End If

					Dim unitPrice As Decimal

					' A positive FOREIGN_RATE converts the price by division: a UNIT_PRICE of
					' 12.00 at a rate of 1.2 gives 10.00. A rate of zero or below leaves the price
					' as it is.
					If po.FOREIGN_RATE > 0 Then
						unitPrice = po.lineItems(lineNumber).UNIT_PRICE / po.FOREIGN_RATE
					Else
						unitPrice = po.lineItems(lineNumber).UNIT_PRICE
					End If

					' A positive delta is written as a goods receipt; CInt(po.ORDER_NUMBER) throws
					' if the order number is not numeric.
					If delta > 0 Then
						StockUpdateFunctions.WriteStockUpdate(pc, delta, po.ORDER_NUMBER, StringTable.GetString(-54485031), delivery.deliveryReceivedDate, Constants.StockMovementType.GOODS_RECEIPT, unitPrice, delivery.grnNumber, CInt(po.ORDER_NUMBER))
					ElseIf delta <> 0 Then
						' A negative delta is written with its sign flipped, as a purchase-order
						' amendment with a zero reference number; for example, a delta of −3
						' records a movement of 3.
						StockUpdateFunctions.WriteStockUpdate(pc, -delta, po.ORDER_NUMBER, StringTable.GetString(-54485034), delivery.deliveryReceivedDate, Constants.StockMovementType.PURCHASE_ORDER_AMENDMENT, unitPrice, delivery.grnNumber, 0)
					End If
				End If
			End If

		Next

	End Sub

	''' <summary>
	''' Runs a query with the template type as its only argument and maps the first row, if any; an
	''' empty result returns Nothing. The header is built by Email.BuildMessageBody rather than read
	''' from the row. A DBNull in any column converted with CInt or CStr throws.
	''' </summary>
	Private Function LoadEmailTemplate(ByVal templateType As PurchaseOrderTemplateTypes, ByVal clientId As Integer) As PocEmailTemplate

		Dim result As PocEmailTemplate = Nothing

		Dim sql As String = StringTable.GetString(-54485455)
		Dim args As New List(Of Object)
		args.Add(templateType)

		Dim poEmailTemplateDatatable As DataTable = Globals.Reporting.ExecuteQuery(sql, args, clientId)

		If poEmailTemplateDatatable.Rows.Count > 0 Then
			Dim row As DataRow = poEmailTemplateDatatable.Rows(0)
			result = New PocEmailTemplate
			result.id = CInt(row(StringTable.GetString(-54309517)))
			result.templateType = CType(CInt(row(StringTable.GetString(-54339038))), PurchaseOrderTemplateTypes)
			result.name = CStr(row(StringTable.GetString(-54309543)))
			result.subject = CStr(row(StringTable.GetString(-54373547)))
			result.header = Email.BuildMessageBody(True, False, Nothing)
			result.html = CStr(row(StringTable.GetString(-54373442)))
			result.footer = CStr(row(StringTable.GetString(-54373461)))
		End If

		Return result

	End Function

	Friend Function SaveEmailTemplate(ByVal template As PocEmailTemplate, ByVal isDefault As Boolean, ByVal clientId As Integer) As Boolean

		Dim result As Boolean = True

		Dim version As Short = 1
		Dim idColumnname As String = StringTable.GetString(-54309517)
		Dim id As Integer = template.id

		' When isDefault is set, the default template is written, matched by template type with version 0;
		' otherwise the row is matched by id with version 1.
		If isDefault Then
			version = 0
			idColumnname = StringTable.GetString(-54339038)
			id = CInt(template.templateType)
		End If

		' The id column name is placed in the SQL text itself, and the eight values are passed as
		' positional arguments in this order: type, name, subject, header, html, footer, version,
		' id.
		Dim sql As String = StringTable.GetString(-54485425) & idColumnname & StringTable.GetString(-54383294)

		Dim args As New List(Of Object)
		args.Add(template.templateType)
		args.Add(template.name)
		args.Add(template.subject)
		args.Add(template.header)
		args.Add(template.html)
		args.Add(template.footer)
		args.Add(version)
		args.Add(id)

		' Exactly one affected row counts as saved; otherwise a warning is logged and False is
		' returned.
		If Globals.Reporting.ExecuteBatch(sql, args, 0, False).GetCount() = 1 Then
			If Not isDefault Then
				' Only a saved non-default template records a live operation with the background
				' service. Both log lines use template.id, even when a default template was
				' matched by type.
				PurchaseOrderControlWebIntegration.BackgroundServiceBinding.RecordLiveOperation(StringTable.GetString(-54464736), StringTable.GetString(-54321340), Nothing, Licencing.OperationId.PURCHASE_ORDER_PROCESSING)
			End If
			EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54485303) & template.id, 52805, 27, clientId)
			Return result

		End If
		EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54485735) & template.id, 52806, 27, clientId)
		Return False

	End Function

	''' <summary>
	''' Builds a default body from fixed string-table fragments: an opening fragment, a block chosen
	''' by template type, then a closing fragment. PDF gets the long block and COVERING_EMAIL and
	''' INTERNAL_EMAIL get short ones. Any other type yields only the opening and closing fragments.
	''' </summary>
	Friend Function GetTemplateBody(ByVal templateType As PurchaseOrderTemplateTypes) As String

		Dim sb As New System.Text.StringBuilder(StringTable.GetString(-54374888))

		Select Case templateType

			Case PurchaseOrderTemplateTypes.PDF
				sb.Append(StringTable.GetString(-54485664))
				sb.Append(StringTable.GetString(-54339479))
				sb.Append(StringTable.GetString(-54339498))
				sb.Append(StringTable.GetString(-54339401))
				sb.Append(StringTable.GetString(-54339436))
				sb.Append(StringTable.GetString(-54339339))
				sb.Append(StringTable.GetString(-54485838))
				sb.Append(StringTable.GetString(-54339822))
				sb.Append(StringTable.GetString(-54339839))
				sb.Append(StringTable.GetString(-54339729))
				sb.Append(StringTable.GetString(-54339756))
				sb.Append(StringTable.GetString(-54339651))
				sb.Append(StringTable.GetString(-54339678))
				sb.Append(StringTable.GetString(-54339701))
				sb.Append(StringTable.GetString(-54485774))
				sb.Append(StringTable.GetString(-54339980))
				sb.Append(StringTable.GetString(-54340024))
				sb.Append(StringTable.GetString(-54339915))
				sb.Append(StringTable.GetString(-54339938))
				sb.Append(StringTable.GetString(-54339845))
				sb.Append(StringTable.GetString(-54339868))
				sb.Append(StringTable.GetString(-54339903))
				sb.Append(StringTable.GetString(-54340310))
				sb.Append(StringTable.GetString(-54486214))
				sb.Append(StringTable.GetString(-54340252))
				sb.Append(StringTable.GetString(-54375326))
				sb.Append(StringTable.GetString(-54486151))
				sb.Append(StringTable.GetString(-54376845))

			Case PurchaseOrderTemplateTypes.COVERING_EMAIL
				sb.Append(StringTable.GetString(-54340310))
				sb.Append(StringTable.GetString(-54340206))
				sb.Append(StringTable.GetString(-54340310))
				sb.Append(StringTable.GetString(-54486104))
				sb.Append(StringTable.GetString(-54340310))
				sb.Append(StringTable.GetString(-54376845))

			Case PurchaseOrderTemplateTypes.INTERNAL_EMAIL
				sb.Append(StringTable.GetString(-54340310))
				sb.Append(StringTable.GetString(-54340507))
				sb.Append(StringTable.GetString(-54340310))
				sb.Append(StringTable.GetString(-54486048))
		End Select

		sb.Append(StringTable.GetString(-54375326))
		Return sb.ToString

	End Function

	''' <summary>
	''' BuildPdfContent supplies the body as its primary value and optional footer content as its
	''' secondary value. A footer document is built only when secondary content exists, by wrapping
	''' it with a message body, a signature and the PDF HTML template; otherwise the footer is
	''' Nothing. Page orientation follows the pdfLandscape system setting.
	''' </summary>
	Private Function RenderPurchaseOrderPdf(ByVal po As PurchaseOrder, ByVal userRights As PurchaseOrderUserRights,
											 ByVal documentType As PurchaseOrderDocumentType, ByVal clientId As Integer) As Byte()

		Dim resources As ValueHolder = BuildPdfContent(po, userRights, documentType, clientId)
		Dim systemSettings As PocSystemSettings = GetSystemSettings()

		Dim footer As String = Nothing
		If resources.GetSecondaryValue() IsNot Nothing Then
			Dim footerHtml As New System.Text.StringBuilder
			footerHtml.Append(Email.BuildMessageBody(True, True, StringTable.GetString(-54340791)))
			footerHtml.Append(StringTable.GetString(-54340685))
			footerHtml.Append(resources.GetSecondaryValue())
			footerHtml.Append(StringTable.GetString(-54339822))
			footerHtml.Append(Email.BuildSignature())
			footerHtml.Append(ServerPdfHandler.BuildHtmlTemplate(Nothing))

			footer = footerHtml.ToString()
		End If

		Dim pdfOptions As New PdfSettings
		pdfOptions.SetLandscape(systemSettings.pdfLandscape)

		Return ServerPdfHandler.ConvertHtmlToPdf(resources.GetPrimaryValue(), footer, StringTable.GetString(-54424080), pdfOptions, clientId)


	End Function

	''' <summary>
	''' Sends the rendered order to the user in userRights, from the raiser's address. Failures are logged
	''' and reported only through the success flag, with no message set.
	''' </summary>
	Private Function EmailPurchaseOrder(ByVal po As PurchaseOrder,
											 ByVal userRights As PurchaseOrderUserRights,
											 ByVal documentType As PurchaseOrderDocumentType,
											 ByVal clientId As Integer) As ServerMessaging.Outcome

		Dim result As New ServerMessaging.Outcome
		result._succeeded = True

		Dim systemSettings As PocSystemSettings = GetSystemSettings()

		Try
			' 1. Fetch the pdf
			Dim resources As ValueHolder = BuildPdfContent(po, userRights, documentType, clientId)

			Dim messageBodyAsHtml As New System.Text.StringBuilder
			messageBodyAsHtml.Append(resources.GetPrimaryValue())
			' The email body is the built content followed by its secondary content, joined as one
			' HTML string.
			messageBodyAsHtml.Append(resources.GetSecondaryValue())

			Dim dearName As String = StringTable.GetString(-54486414) & po.raisedByName
			Dim fromAddress As String = po.raisedByEmailAddress
			Dim fromName As String = po.raisedByName

			Dim recipientAddresses As New HashSet(Of String)
			Dim bccRecipients As New List(Of String)

			Dim subject As String = StringTable.GetString(-54486449) & po.ORDER_NUMBER

			' The single recipient is the user from userRights, labelled with name and address.
			' The bcc list stays empty, and the raiser is used only as sender and in the greeting.
			Dim labelRaisedByWithEmailAddress As String = userRights.name & StringTable.GetString(-54299025) & userRights.emailAddress & StringTable.GetString(-54299034)
			recipientAddresses.Add(labelRaisedByWithEmailAddress)


			SendEmailToRecipients(dearName, fromAddress, recipientAddresses.ToList, fromName, bccRecipients, po, subject, messageBodyAsHtml.ToString, clientId, Nothing, systemSettings, True)
			' The message naming the recipient is set only after SendEmailToRecipients returns
			' without throwing.
			result._message = StringTable.GetString(-54341009) & labelRaisedByWithEmailAddress


		Catch e As Exception
			EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54486348) & e.ToString, 52807, 0, clientId)
			result._succeeded = False
		End Try

		Return result

	End Function

	''' <summary>
	''' Sends to the supplier for the user who raised the order: the rights start with the raiser's
	''' email address, are completed by LoadUserRights for currentUserId, and go to the fuller
	''' overload. That overload's outcome is reduced to its success flag.
	''' </summary>
	Friend Function SendPurchaseOrderEmail(ByVal po As PurchaseOrder, ByVal documentType As PurchaseOrderDocumentType, ByVal currentUserId As String,
											ByVal includeAttachments As Boolean, ByVal clientId As Integer) As Boolean

		Dim raiserRights As New PurchaseOrderUserRights With {.emailAddress = po.raisedByEmailAddress}
		raiserRights = LoadUserRights(raiserRights, currentUserId, clientId)

		Dim outcome As ServerMessaging.Outcome = SendPurchaseOrderEmail(po, raiserRights, EmailTarget.SUPPLIER, documentType, includeAttachments, clientId)

		Return outcome._succeeded

	End Function


End Module
