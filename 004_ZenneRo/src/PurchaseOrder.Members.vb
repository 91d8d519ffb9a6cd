Imports AdvantageCommonCode

''' <summary>
''' Members of PurchaseOrder that its callers use and that none of its pieces holds: audit and
''' delivery state of the order, its attachments, and the reads and writes of the order record in
''' the accounting data.
''' </summary>
Partial Module PurchaseOrderFunctions

    Partial Public Class PurchaseOrder

        ''' <summary>
        ''' The names of the people in the audit lines: every line, the authorisers and rejecters,
        ''' or the authorisers only. NAMES_ONLY joins the names; standard adds each one's initials.
        ''' </summary>
        Friend Function getApproverList(scope As PurchaseOrderAuthorisation.ApproverListScope, format As PurchaseOrderAuthorisation.ApproverListFormat) As String
            If authorisations Is Nothing Then Return String.Empty
            Dim lines As IEnumerable(Of PurchaseOrderAuthorisation) = authorisations
            Select Case scope
                Case PurchaseOrderAuthorisation.ApproverListScope.ALL_APPROVERS
                    lines = lines.Where(Function(a) a.status = "Authorised" OrElse a.status = "Rejected")
                Case PurchaseOrderAuthorisation.ApproverListScope.ONLY_ACCEPTED, PurchaseOrderAuthorisation.ApproverListScope.authorised
                    lines = lines.Where(Function(a) a.status = "Authorised")
            End Select
            Dim names As IEnumerable(Of String)
            If format = PurchaseOrderAuthorisation.ApproverListFormat.NAMES_ONLY Then
                names = lines.Select(Function(a) a.userFullName)
            Else
                names = lines.Select(Function(a) a.userFullName & " (" & a.initials & ")")
            End If
            Return String.Join(", ", names.Distinct())
        End Function

        ''' <summary>The local files of the attached documents that have been downloaded.</summary>
        Friend Function getLocalAttachmentFilenameList() As List(Of String)
            Dim result As New List(Of String)
            If documents IsNot Nothing Then
                For Each document As TransportClasses.AttachedDocument In documents
                    If document.fileDownloaded Then
                        Dim path As String = WebappMessageProcessing.GetDocumentPath(document)
                        If IO.File.Exists(path) Then result.Add(path)
                    End If
                Next
            End If
            Return result
        End Function

        ''' <summary>Takes the attached document with this website key off the order and returns it, or Nothing.</summary>
        Friend Function removeAttachedDocumentByWebsiteKey(websiteKey As String) As TransportClasses.AttachedDocument
            If documents Is Nothing Then Return Nothing
            Dim document As TransportClasses.AttachedDocument = documents.FirstOrDefault(Function(d) d.websiteKey = websiteKey)
            If document IsNot Nothing Then documents.Remove(document)
            Return document
        End Function

        Private Function allLinesDelivered() As Boolean
            Return lineItems IsNot Nothing AndAlso lineItems.Count > 0 AndAlso lineItems.All(Function(l) l.QTY_DELIVERED >= l.QTY_ORDER)
        End Function

        ''' <summary>
        ''' The posted code is 2 (complete) once every line is delivered, and not 2 before. Returns
        ''' whether it was already right.
        ''' </summary>
        Friend Function ensurePostedCodeIsCorrect() As Boolean
            Dim complete As Boolean = allLinesDelivered()
            If complete AndAlso POSTED_CODE <> 2 Then
                POSTED_CODE = 2
                Return False
            End If
            If Not complete AndAlso POSTED_CODE = 2 Then
                POSTED_CODE = 1
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' When every line is fully invoiced, adds the audit line of the final invoice for the user and
        ''' returns True.
        ''' </summary>
        Friend Function checkForFinalInvoiceAndAddAuditLine(user As PurchaseOrderUserRights) As Boolean
            If lineItems Is Nothing OrElse lineItems.Count = 0 OrElse Not lineItems.All(Function(l) l.QTY_INVOICED >= l.QTY_ORDER) Then Return False
            addStatusAuditLine(New PurchaseOrderAuthorisation(user.emailAddress, user.getName(), user.getInitials(), awaitingAuthorisationInGroup, Now, "Final invoice received"))
            Return True
        End Function

        ''' <summary>Adds the quantity invoiced against a delivery line to the order's line.</summary>
        Friend Sub updateWithDeliveryInformation(delivery As RelatedDelivery)
            If lineItems Is Nothing Then Return
            Dim line As LineItemFunctions.LineItem = lineItems.FirstOrDefault(Function(l) l.ITEM_NUMBER = delivery.deliveryLineNumber)
            If line IsNot Nothing Then line.QTY_INVOICED += delivery.qtyInvoiced
        End Sub

        Friend Sub markComplete()
            orderComplete = True
            POSTED_CODE = 2
        End Sub

        Friend Sub markAllDeliveriesCancelled()
            If deliveries Is Nothing Then Return
            For Each delivery As PoDelivery In deliveries
                delivery.isCancelled = True
            Next
        End Sub

        ''' <summary>Whether any line carries a project.</summary>
        Friend Function areProjectsInUseOnPurchaseOrder() As Boolean
            Return lineItems IsNot Nothing AndAlso lineItems.Any(Function(l) l.PROJECT_ID <> 0)
        End Function

        ''' <summary>
        ''' Fills the order from its record in the accounting data: every property whose name is a
        ''' field of the record. Lines are read too unless the loading mode asks for the header only.
        ''' </summary>
        Friend Sub loadPurchaseOrder(sdo As Object, loadingMode As Constants.LoadingMode, forceReload As Boolean)
            For Each prop As Reflection.PropertyInfo In GetType(LedgerDocumentFunctions.LedgerDocument).GetProperties()
                If Not prop.CanWrite OrElse prop.GetIndexParameters().Length > 0 Then Continue For
                Dim value As Object
                Try
                    value = sdo.Fields.Item(prop.Name).Value
                Catch
                    Continue For
                End Try
                If value IsNot Nothing AndAlso Not IsDBNull(value) Then prop.SetValue(Me, CTypeDynamic(value, prop.PropertyType))
            Next
            documentType = LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER
            If loadingMode <> Constants.LoadingMode.LoadIndexOnly Then
                lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(Me, Nothing)
            End If
        End Sub

        Friend Sub loadPurchaseOrder(sdo As Object, forceReload As Boolean)
            loadPurchaseOrder(sdo, Constants.LoadingMode.FULL, forceReload)
        End Sub

        Private Function openOrderRecord() As Object
            Dim dataObject As Object = SageAccountsSession.GetHandle(False, False).CreateObject("PURARCHDET")
            dataObject.Fields.Item("ORDER_NUMBER").Value = ORDER_NUMBER
            If Not dataObject.Find(False) Then Throw New PurchaseOrderException("Purchase order " & ORDER_NUMBER & " not found in the accounts.")
            Return dataObject
        End Function

        ''' <summary>
        ''' Writes the posted code to the order record and returns the record number of the order's
        ''' first line, where its line chain starts (0 when the write fails).
        ''' </summary>
        Friend Function updateStatusForPurchaseOrder(isDelivery As Boolean) As Integer
            ensurePostedCodeIsCorrect()
            Dim dataObject As Object = openOrderRecord()
            dataObject.Fields.Item("POSTED_CODE").Value = POSTED_CODE
            If Not dataObject.Update() Then Return 0
            Return FIRST_ITEM
        End Function

        ''' <summary>Records a delivery as a goods received note in the accounts and returns its number and lines.</summary>
        Friend Function createGrnForDelivery(delivery As PoDelivery) As OrderKeys
            Dim grn As Object = SageAccountsSession.GetHandle(False, False).CreateObject("GOODS_RECEIVED_NOTE")
            grn.Fields.Item("ORDER_NUMBER").Value = ORDER_NUMBER
            grn.Fields.Item("ACCOUNT_REF").Value = ACCOUNT_REF
            grn.Fields.Item("DATE").Value = delivery.deliveryDate
            grn.Fields.Item("SUPP_GRN_NUMBER").Value = delivery.supplierGrn
            Dim lineNumbers As New List(Of Integer)
            For Each deliveryLine As PoDeliveryLine In If(delivery.lines, New List(Of PoDeliveryLine))
                Dim item As Object = grn.Items.Add()
                item.Fields.Item("ITEM_NUMBER").Value = deliveryLine.line
                item.Fields.Item("QTY_RECEIVED").Value = deliveryLine.qty
                lineNumbers.Add(deliveryLine.line)
            Next
            If Not grn.Update() Then Throw New PurchaseOrderException("Goods received note for order " & ORDER_NUMBER & " was not saved.")
            Dim keys As New OrderKeys()
            keys.setGrnNumber(CInt(grn.Fields.Item("GRN_NUMBER").Value))
            keys.setAllGrnIds(lineNumbers)
            Return keys
        End Function

        ''' <summary>The scheduled job of a cancellation: its reversing delivery is applied in the accounts.</summary>
        Friend Sub cancelDeliveriesInSage()
            PurchaseOrderProcessing.ApplyDeliveryUpdate(Me, 0)
        End Sub

        ''' <summary>The scheduled job of a delivery: recorded in the accounts with its goods received note.</summary>
        Friend Sub recordDeliveryInSage()
            PurchaseOrderProcessing.ReceiveDelivery(Me, 0)
        End Sub

        ''' <summary>Deletes the order record from the accounts.</summary>
        Friend Sub delete()
            Dim dataObject As Object = openOrderRecord()
            If Not dataObject.Remove() Then Throw New PurchaseOrderException("Purchase order " & ORDER_NUMBER & " was not deleted.")
        End Sub

        ''' <summary>Saves the order with its reference as the matching field.</summary>
        Friend Function update() As Boolean
            Return update(OrderMatchField.ORDER_NUMBER)
        End Function

    End Class

End Module
