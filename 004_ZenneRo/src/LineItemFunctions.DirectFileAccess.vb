' Reads invoice, sales order and purchase order line items directly from their item data files and
' builds a LineItem from each raw row. There are three ways in: search rows by a set of parent
' numbers, fetch rows by record number, or load a whole file into a shared lookup for that
' document type. loadLineItemsByDirectFileAccess uses that lookup to follow a document's items
' from its first item number through each item's next-item number. Each way lets the document type
' choose the file and layout, drops rows whose first byte is 0 or 255, and lets a product version
' number choose the parser that builds the item. Each shared lookup is loaded once per document
' type and is loaded again only when forced, which happens when a chain names a record the lookup
' lacks.
Partial Module LineItemFunctions
    Partial Public Class LineItem
        Inherits SageDataObject

        ''' <summary>
        ''' The documentType argument, not the method name, decides which item file is searched.
        ''' Invoices, sales orders and purchase orders all take the same path through this method.
        ''' </summary>
        Friend Shared Function searchPurchaseOrderLineItems(ByVal documentType As LedgerDocumentFunctions.SageDocumentType, _
                                                              ByVal offset As Integer, _
                                                              ByVal fieldLength As Integer, _
                                                              ByVal shouldTrim As Boolean, _
                                                              ByVal parentOrderNumbers As HashSet(Of Integer)) As List(Of LineItemFunctions.LineItem)

            ' Collects only the rows that survive the first-byte check, so the result can hold
            ' fewer items than FindRecords returned.
            Dim lineItems As New List(Of LineItem)


            Dim newLineItem As LineItem
            ' The version is read from the session on each call, whereas
            ' loadLineItemsByDirectFileAccess and the loaders below have it passed in.
            Dim sageVersion As Integer = SageAccountsSession.GetProductCode()


            Dim documentFileKey As String = Nothing
            Dim lineItemFileDefinition As Sage50FileLayout.Sage50AccountsDtaFile = -1

            ' The document type sets two values together: the string-table key that GetDataPath
            ' turns into a file path, and the file layout whose record size the reader needs. The
            ' three methods in this document that choose a file use the same three pairs.
            Select Case documentType
                Case LedgerDocumentFunctions.SageDocumentType.INVOICE
                    documentFileKey = StringTable.GetString(-54349711)
                    lineItemFileDefinition = Sage50FileLayout.Sage50AccountsDtaFile.INVITEM
                Case LedgerDocumentFunctions.SageDocumentType.SALES_ORDER
                    documentFileKey = StringTable.GetString(-54358224)
                    lineItemFileDefinition = Sage50FileLayout.Sage50AccountsDtaFile.SAOITEM
                Case LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER
                    documentFileKey = StringTable.GetString(-54347303)
                    lineItemFileDefinition = Sage50FileLayout.Sage50AccountsDtaFile.PUOITEM
            End Select
            ' RecordFile is given the record size of the chosen layout, so the path and the layout
            ' must name the same item file.
            Dim recordSize As Integer = Sage50FileLayout.GetRecordSize(lineItemFileDefinition)
            Dim fullDataFilePath = DocumentFileSync.GetDataPath(documentFileKey)

            Dim LineItemFileReader As New RecordFile(fullDataFilePath, recordSize)

            Dim foundRecordNumbers As New List(Of Integer)
            ' The parent numbers and field offset go to FindRecords, which returns the matching
            ' row bytes and fills foundRecordNumbers. The loop below reads both lists with the
            ' same index, so they have to stay in step.
            Dim batchLineItemData As List(Of Byte()) = LineItemFileReader.FindRecords(parentOrderNumbers, offset, foundRecordNumbers)

            For recordIndex As Integer = 0 To batchLineItemData.Count - 1

                Dim dataRow As Byte() = batchLineItemData(recordIndex)

                ' Rows whose first byte is 255 or 0 are never parsed. This is the same test
                ' getLineItemObjectFromDtaRecord makes before it returns Nothing.
                If dataRow(0) <> 255 AndAlso dataRow(0) <> 0 Then

                    newLineItem = Nothing
                    ' Each version number from 19 to 31 selects its own parser for the row bytes.
                    ' The document type is passed on so the parser knows which item layout it is
                    ' reading.
                    Select Case sageVersion
                        Case 19 : newLineItem = LedgerRecordReader.BuildLineItem(dataRow, documentType)
                        Case 20 : newLineItem = SageRecordParser.ReadLineItem(dataRow, documentType)
                        Case 21 : newLineItem = SageRecordParser3.ParseLineItem(dataRow, documentType)
                        Case 22 : newLineItem = RecordParser.ParseLineItem(dataRow, documentType)
                        Case 23 : newLineItem = SageRecordParser4.ParseLineItem(dataRow, documentType)
                        Case 24 : newLineItem = RecordParsers.ParseLineItem(dataRow, documentType)
                        Case 25 : newLineItem = SageRecordParser2.ParseLineItem(dataRow, documentType)
                        Case 26 : newLineItem = SageRecordReader.BuildLineItem(dataRow, documentType)
                        Case 27 : newLineItem = SageRecordMapper.MapLineItem(dataRow, documentType)
                        Case 28 : newLineItem = RecordMapper.ReadLineItem(dataRow, documentType)
                        Case 29 : newLineItem = RecordLoader.LoadLineItem(dataRow, documentType)
                        Case 30 : newLineItem = SageRecordMapper2.ParseLineItem(dataRow, documentType)
                        Case 31 : newLineItem = RecordParser2.ParseLineItem(dataRow, documentType)
                    End Select

                    ' The record number is the row's own place in the item file, as FindRecords
                    ' found it.
                    newLineItem.RecordNumber = CUInt(foundRecordNumbers(recordIndex))
                    ' Items are appended in the order FindRecords returned them, and that order
                    ' carries no link between items.
                    lineItems.Add(newLineItem)
                End If
            Next


            ' The returned items have no parentDocument or previousLineItem set. Only
            ' loadLineItemsByDirectFileAccess fills those.
            Return lineItems


        End Function

        ''' <summary>
        ''' The caller names the rows by record number, so this method reads just those rows and
        ''' does no search.
        ''' </summary>
        Friend Shared Function getLineItemsByRecordNumber(ByVal documentType As LedgerDocumentFunctions.SageDocumentType, _
                                                              ByVal recordNumbers As List(Of Integer)) As List(Of LineItemFunctions.LineItem)

            Dim lineItems As New List(Of LineItem)


            Dim newLineItem As LineItem
            ' As in the search method, the version comes from the session rather than from a
            ' parameter.
            Dim sageVersion As Integer = SageAccountsSession.GetProductCode()


            Dim documentFileKey As String = Nothing
            Dim lineItemFileDefinition As Sage50FileLayout.Sage50AccountsDtaFile = -1

            Select Case documentType
                Case LedgerDocumentFunctions.SageDocumentType.INVOICE
                    documentFileKey = StringTable.GetString(-54349711)
                    lineItemFileDefinition = Sage50FileLayout.Sage50AccountsDtaFile.INVITEM
                Case LedgerDocumentFunctions.SageDocumentType.SALES_ORDER
                    documentFileKey = StringTable.GetString(-54358224)
                    lineItemFileDefinition = Sage50FileLayout.Sage50AccountsDtaFile.SAOITEM
                Case LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER
                    documentFileKey = StringTable.GetString(-54347303)
                    lineItemFileDefinition = Sage50FileLayout.Sage50AccountsDtaFile.PUOITEM
            End Select
            ' This uses the same file and layout choice as searchPurchaseOrderLineItems, so a
            ' given document type reads the same item file through either method.
            Dim recordSize As Integer = Sage50FileLayout.GetRecordSize(lineItemFileDefinition)
            Dim fullDataFilePath = DocumentFileSync.GetDataPath(documentFileKey)

            Dim LineItemFileReader As New RecordFile(fullDataFilePath, recordSize)

            ' The loop pairs each returned row with recordNumbers at the same index. That relies
            ' on TryReadRecords returning rows in the order and number of the list it was given.
            Dim batchLineItemData As List(Of Byte()) = LineItemFileReader.TryReadRecords(recordNumbers)

            For recordIndex As Integer = 0 To batchLineItemData.Count - 1

                Dim dataRow As Byte() = batchLineItemData(recordIndex)

                ' A requested record whose first byte is 0 or 255 is left out, so the result can
                ' be shorter than recordNumbers.
                If dataRow(0) <> 255 AndAlso dataRow(0) <> 0 Then

                    newLineItem = Nothing
                    Select Case sageVersion
                        Case 19 : newLineItem = LedgerRecordReader.BuildLineItem(dataRow, documentType)
                        Case 20 : newLineItem = SageRecordParser.ReadLineItem(dataRow, documentType)
                        Case 21 : newLineItem = SageRecordParser3.ParseLineItem(dataRow, documentType)
                        Case 22 : newLineItem = RecordParser.ParseLineItem(dataRow, documentType)
                        Case 23 : newLineItem = SageRecordParser4.ParseLineItem(dataRow, documentType)
                        Case 24 : newLineItem = RecordParsers.ParseLineItem(dataRow, documentType)
                        Case 25 : newLineItem = SageRecordParser2.ParseLineItem(dataRow, documentType)
                        Case 26 : newLineItem = SageRecordReader.BuildLineItem(dataRow, documentType)
                        Case 27 : newLineItem = SageRecordMapper.MapLineItem(dataRow, documentType)
                        Case 28 : newLineItem = RecordMapper.ReadLineItem(dataRow, documentType)
                        Case 29 : newLineItem = RecordLoader.LoadLineItem(dataRow, documentType)
                        Case 30 : newLineItem = SageRecordMapper2.ParseLineItem(dataRow, documentType)
                        Case 31 : newLineItem = RecordParser2.ParseLineItem(dataRow, documentType)
                    End Select

                    ' For example, if recordNumbers is {12, 40} and both rows pass the check, the
                    ' items get RecordNumber 12 and 40 in that order.
                    newLineItem.RecordNumber = CUInt(recordNumbers(recordIndex))
                    lineItems.Add(newLineItem)
                End If
            Next


            Return lineItems


        End Function

        ''' <summary>
        ''' Parses every row of one document type's item file and hands the whole list to
        ''' setLineItems. loadLineItemFileByDirectAccess calls this on the first load of a type and
        ''' again whenever a reload is forced.
        ''' </summary>
        Private Shared Sub loadAllLineItemsByDirectFileAccess(ByVal documentType As LedgerDocumentFunctions.SageDocumentType, ByVal sageVersion As Integer)
            Dim lineItemObject As LineItem

            Dim lineItems As New List(Of LineItemFunctions.LineItem)

            'throw trace event for line item collection started.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54413868), 48000, 48, 0)

            'declare variables needed to load line items
            Dim lineItemDtaFilePath As String = Nothing
            ' The key below is passed straight to OpenRecords together with the layout, and is not
            ' resolved through GetDataPath as in the two methods above.
            Dim lineItemFileDefinition As Sage50FileLayout.Sage50AccountsDtaFile = -1

            'set the file objects based on the document type.
            Select Case documentType
                Case LedgerDocumentFunctions.SageDocumentType.INVOICE
                    lineItemDtaFilePath = StringTable.GetString(-54349711)
                    lineItemFileDefinition = Sage50FileLayout.Sage50AccountsDtaFile.INVITEM
                Case LedgerDocumentFunctions.SageDocumentType.SALES_ORDER
                    lineItemDtaFilePath = StringTable.GetString(-54358224)
                    lineItemFileDefinition = Sage50FileLayout.Sage50AccountsDtaFile.SAOITEM
                Case LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER
                    lineItemDtaFilePath = StringTable.GetString(-54347303)
                    lineItemFileDefinition = Sage50FileLayout.Sage50AccountsDtaFile.PUOITEM
            End Select


            ' Reads the whole item file into memory as one byte array per row, in file order.
            Dim allLineItemData As List(Of Byte()) = RecordFile.OpenRecords( _
                lineItemDtaFilePath, _
                lineItemFileDefinition, _
                -1, _
                -1 _
            )

            'throw trace event for line item collection creation started.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54414293), 48001, 48, 0)

            'read the line item file and load the line item objects
            For recordNumber As Integer = 1 To allLineItemData.Count
                ' Record numbers count from 1, while the list counts from 0. So the third row
                ' read, at list index 2, becomes record number 3. This is the number that
                ' FIRST_ITEM and NEXT_ITEM chains look up.
                Dim dataRow As Byte() = allLineItemData(recordNumber - 1)
                ' No key field is supplied. Rows whose first byte is 0 or 255 come back as
                ' Nothing.
                lineItemObject = getLineItemObjectFromDtaRecord(sageVersion, dataRow, Nothing, recordNumber, documentType)
                ' Skipped rows leave gaps in the record numbers but do not shift them, because
                ' each number comes from the row's position and not from the list count.
                If lineItemObject IsNot Nothing Then lineItems.Add(lineItemObject)
            Next

            ' The full list is handed over only after every row has been parsed, and the
            ' completion event is written after that.
            setLineItems(documentType, lineItems)

            'throw trace event for line item collection creation completed
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54414326), 48002, 48, 0)
        End Sub

        ''' <summary>
        ''' Wrapper method to interface with base class function.
        ''' </summary>
        Friend Shared Function getLineItemObjectFromDtaRecordInvoice(ByVal sageVersion As Integer, _
                                                                     ByVal addressRow As Byte(), _
                                                                     ByVal notProvidedKeyField As Object, _
                                                                     ByVal dataFileRecordNumber As Integer, _
                                                                     ByVal isDataCacheLoad As Boolean _
                                                                     ) As SageDataObject
            ' The three wrappers differ only in the document type they fix. They share one
            ' parameter list and return the base SageDataObject type. The key field and the
            ' Boolean are accepted but not passed on.
            Return getLineItemObjectFromDtaRecord(sageVersion, addressRow, notProvidedKeyField, dataFileRecordNumber, LedgerDocumentFunctions.SageDocumentType.INVOICE)
        End Function

        ''' <summary>
        ''' Wrapper method to interface with base class function.
        ''' </summary>
        Friend Shared Function getLineItemObjectFromDtaRecordSalesOrder(ByVal sageVersion As Integer, _
                                                                     ByVal addressRow As Byte(), _
                                                                     ByVal notProvidedKeyField As Object, _
                                                                     ByVal dataFileRecordNumber As Integer, _
                                                                     ByVal isDataCacheLoad As Boolean _
                                                                     ) As SageDataObject
            Return getLineItemObjectFromDtaRecord(sageVersion, addressRow, notProvidedKeyField, dataFileRecordNumber, LedgerDocumentFunctions.SageDocumentType.SALES_ORDER)
        End Function

        ''' <summary>
        ''' Wrapper method to interface with base class function.
        ''' </summary>
        Friend Shared Function getLineItemObjectFromDtaRecordPurchaseOrder(ByVal sageVersion As Integer, _
                                                                     ByVal addressRow As Byte(), _
                                                                     ByVal notProvidedKeyField As Object, _
                                                                     ByVal dataFileRecordNumber As Integer, _
                                                                     ByVal isDataCacheLoad As Boolean _
                                                                     ) As SageDataObject
            Return getLineItemObjectFromDtaRecord(sageVersion, addressRow, notProvidedKeyField, dataFileRecordNumber, LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER)
        End Function

        ''' <summary>
        ''' static function to create a line item object from a Sage 50 dta row.
        ''' </summary>
        Friend Shared Function getLineItemObjectFromDtaRecord(ByVal sageVersion As Integer, _
                                                              ByVal dataRow As Byte(), _
                                                              ByVal notProvidedKeyField As Object, _
                                                              ByVal dataFileRecordNumber As Integer, _
                                                              ByVal documentType As LedgerDocumentFunctions.SageDocumentType _
                                                              ) As LineItem
            ' Every caller in this document passes the row's record number, and that number is
            ' stored on the item.
            Dim newLineItem As LineItem = Nothing
            ' A row whose first byte is 255 or 0 yields Nothing instead of an item. Callers such
            ' as loadAllLineItemsByDirectFileAccess must check for Nothing.
            If dataRow(0) = 255 Or dataRow(0) = 0 Then Return Nothing

            ' This is the same version-to-parser table used inline by the two record-reading
            ' methods above.
            Select Case sageVersion
                Case 19 : newLineItem = LedgerRecordReader.BuildLineItem(dataRow, documentType)
                Case 20 : newLineItem = SageRecordParser.ReadLineItem(dataRow, documentType)
                Case 21 : newLineItem = SageRecordParser3.ParseLineItem(dataRow, documentType)
                Case 22 : newLineItem = RecordParser.ParseLineItem(dataRow, documentType)
                Case 23 : newLineItem = SageRecordParser4.ParseLineItem(dataRow, documentType)
                Case 24 : newLineItem = RecordParsers.ParseLineItem(dataRow, documentType)
                Case 25 : newLineItem = SageRecordParser2.ParseLineItem(dataRow, documentType)
                Case 26 : newLineItem = SageRecordReader.BuildLineItem(dataRow, documentType)
                Case 27 : newLineItem = SageRecordMapper.MapLineItem(dataRow, documentType)
                Case 28 : newLineItem = RecordMapper.ReadLineItem(dataRow, documentType)
                Case 29 : newLineItem = RecordLoader.LoadLineItem(dataRow, documentType)
                Case 30 : newLineItem = SageRecordMapper2.ParseLineItem(dataRow, documentType)
                Case 31 : newLineItem = RecordParser2.ParseLineItem(dataRow, documentType)
            End Select

            ' The record number is stored as an unsigned value, so it should be 1 or more as the
            ' loader supplies it.
            newLineItem.RecordNumber = CUInt(dataFileRecordNumber)

            Return newLineItem
        End Function

        ''' <summary>
        ''' Builds a document's item list by following a chain. It starts at
        ''' parentDocument.FIRST_ITEM and moves on through each item's NEXT_ITEM until it reaches 0.
        ''' The items are looked up in the shared per-type lookup rather than read from the file one
        ''' by one.
        ''' </summary>
        Friend Shared Function loadLineItemsByDirectFileAccess(ByRef parentDocument As LedgerDocumentFunctions.LedgerDocument, ByVal sageVersion As Integer) As List(Of LineItemFunctions.LineItem)
            Dim nextItem As Integer
            Dim lineItems As New List(Of LineItem)
            Dim currentLineItem As LineItemFunctions.LineItem
            ' On the first call for a document type, this loads and parses the whole item file.
            ' Later calls reuse the lookup.
            Dim recordLookup As Dictionary(Of Integer, LineItem) = loadLineItemFileByDirectAccess(parentDocument.documentType, sageVersion, False)

            ' A FIRST_ITEM of 0 means the loop never runs, and an empty list is returned.
            nextItem = parentDocument.FIRST_ITEM
            Dim lastNotFoundItem As Integer = -1
            While nextItem <> 0
                Try
                    ' The lookup returns the shared cached object. The assignments below therefore
                    ' change the same LineItem instance that later lookups for this record will
                    ' return.
                    currentLineItem = recordLookup(nextItem)
                    currentLineItem.parentDocument = parentDocument

                    ' The first item in the chain keeps whatever previousLineItem it already had.
                    ' Each later item is linked back to the one added just before it.
                    If lineItems.Count > 0 Then
                        currentLineItem.previousLineItem = lineItems.Last
                    End If

                    lineItems.Add(currentLineItem)
                    ' For example, a chain 5 -> 9 -> 0 adds items 5 and 9, then stops because item
                    ' 9's NEXT_ITEM is 0.
                    nextItem = currentLineItem.NEXT_ITEM
                Catch ex As KeyNotFoundException
                    ' A missing record number triggers one forced reload, in case the file has
                    ' gained rows since the lookup was built. If the same number is still missing
                    ' after the reload, this test fails and the error path below runs.
                    If nextItem <> lastNotFoundItem Then
                        ' Only the most recent missing number is remembered. A different missing
                        ' number later in the chain gets its own reload.
                        lastNotFoundItem = nextItem
                        'reload the file and try again.
                        recordLookup = loadLineItemFileByDirectAccess(parentDocument.documentType, sageVersion, True)
                        Continue While
                    End If
                    ' The error is logged with the record number that could not be found. The walk
                    ' then stops and returns the items collected so far, so the list can be
                    ' shorter than the full chain.
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54414233) & nextItem & StringTable.GetString(-54414167), 0, 0, 0)
                    Exit While
                End Try

            End While

            ' The returned items follow chain order from FIRST_ITEM, which need not match
            ' record-number order.
            Return lineItems
        End Function

        ''' <summary>
        ''' Returns the shared lookup for the document type and loads it first if it has not been
        ''' loaded or if forceReload is True. The loaded flags and the three lookups are shared
        ''' state used across calls.
        ''' </summary>
        Private Shared Function loadLineItemFileByDirectAccess(ByVal documentType As LedgerDocumentFunctions.SageDocumentType, ByVal sageVersion As Integer, ByVal forceReload As Boolean) As Dictionary(Of Integer, LineItem)
            Dim recordLookup As Dictionary(Of Integer, LineItem) = Nothing
            'if we have not loaded the items, run through and do it.
            Select Case documentType
                Case LedgerDocumentFunctions.SageDocumentType.INVOICE
                    ' The load step is expected to fill invoiceLineItemLookup, which is read on
                    ' the next line.
                    If invoiceLineItemsLoaded = False Or forceReload = True Then
                        loadAllLineItemsByDirectFileAccess(LedgerDocumentFunctions.SageDocumentType.INVOICE, sageVersion)
                    End If
                    recordLookup = invoiceLineItemLookup
                Case LedgerDocumentFunctions.SageDocumentType.SALES_ORDER
                    If salesOrderLineItemsLoaded = False Or forceReload = True Then
                        loadAllLineItemsByDirectFileAccess(LedgerDocumentFunctions.SageDocumentType.SALES_ORDER, sageVersion)
                    End If
                    recordLookup = salesOrderLineItemLookup
                ' Any document type other than invoice or sales order is treated as a purchase
                ' order here. This differs from the other methods, which set no file for such a
                ' type.
                Case Else
                    If purchaseOrderLineItemsLoaded = False Or forceReload = True Then
                        loadAllLineItemsByDirectFileAccess(LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER, sageVersion)
                    End If
                    recordLookup = purchaseOrderLineItemLookup
            End Select

            ' The value returned is the shared lookup itself, so any changes callers make to its
            ' items remain until the next forced reload.
            Return recordLookup
        End Function

    End Class
End Module
