' Loads, caches and looks up the purchase orders of the current ledger, and adds per-order helpers
' for the status initial, prepayment items, the final approver and the default taken-by text.
' Orders reach the shared cache by one of two paths. One steps a PURARCHDET data object through
' its records. The other, used when the UseActProperties setting is off and the product code is 21
' to 31, reads the index and order rows straight from the file and hands each raw row to a parser
' chosen by product code. Both paths end in setPurchaseOrders, which swaps the list, rebuilds the
' order-number dictionary and raises the loaded flag under purchaseOrderLock. Lookups load on
' demand while that flag is False, and loadFullData fills in a single order that was loaded only
' in summary form.
Imports System
Imports Act
Imports AdvantageCommonCode
Imports Newtonsoft.Json
Partial Module PurchaseOrderFunctions
    Partial Class PurchaseOrder
        Inherits LedgerDocumentFunctions.LedgerDocument

        ''' <summary>
        ''' Maps POSTED_CODE 0, 1 and 2 to "U", "O" and "C". Any other value falls through to "U",
        ''' so a caller always gets one letter; for example 2 gives "C" and 7 gives "U".
        ''' </summary>
        Public Function getPostedCodeInitial()
            Dim result
            Select Case POSTED_CODE
                Case 0
                    result = "U"
                Case 1
                    result = "O"
                Case 2
                    result = "C"
                Case Else
                    result = "U"
            End Select
            Return result
        End Function

        Friend Function hasPrepayItems() As Boolean
            'Returns True if any item included on invoice is pre-payment item
            Dim result As Boolean = False
            ' A Nothing lineItems collection counts as no items and gives False rather than an
            ' error. The loop stops at the first prepayment item, since one is enough.
            If lineItems IsNot Nothing Then
                For Each lineItem In lineItems
                    If lineItem.isPrepayItem Then
                        result = True : Exit For
                    End If
                Next
            End If
            Return result
        End Function

        ''' <summary>
        ''' Integer view of ORDER_NUMBER, serialised under the JSON name ORDER_NUMBER. The getter
        ''' yields 0 when ORDER_NUMBER is Nothing or is not numeric, so callers never see a parse
        ''' exception.
        ''' </summary>
        <JsonProperty("ORDER_NUMBER")>
        Public Property ORDER_NUMBER_AS_INTEGER As Integer
            Get
                Dim result As Integer
                If ORDER_NUMBER Is Nothing Then
                    result = 0
                Else
                    Try
                        ' Integer.Parse accepts leading zeros and surrounding spaces, so "0001234"
                        ' gives 1234, while "PO12" throws and falls to 0.
                        result = Integer.Parse(ORDER_NUMBER)
                    Catch ex As Exception
                        result = 0
                        'It's not a numeric string
                    End Try
                End If
                Return result
            End Get
            Set(ByVal value As Integer)
                ' Writes the integer straight into ORDER_NUMBER; any exception during the
                ' assignment is swallowed and leaves ORDER_NUMBER as it was.
                Try
                    If IsNumeric(value) = True Then
                        ORDER_NUMBER = value
                    Else
                        ORDER_NUMBER = "0000000"
                    End If
                Catch
                End Try
            End Set
        End Property

        ''' <summary>
        ''' Scans every authorisation without stopping early, so the last entry in collection order
        ''' whose status is "Authorised" or "Rejected" wins. For entries Authorised, Pending,
        ''' Rejected, the third entry's user name is returned. Nothing comes back when no entry
        ''' matches or authorisations is Nothing.
        ''' </summary>
        Friend Function getFinalApproverOrRejecter() As String
            Dim result As String = Nothing
            If authorisations IsNot Nothing Then
                For Each authObject In authorisations
                    If authObject.status = "Authorised" Or authObject.status = "Rejected" Then
                        result = authObject.userFullName
                    End If
                Next
            End If
            Return result
        End Function

        Friend Sub setDefaultOrderTakenByText()
            ' Cleared first so that "*NONE", any unrecognised setting value and a missing setting
            ' all leave TAKEN_BY as an empty string.
            TAKEN_BY = String.Empty
            Try
                Dim orderTakenBy = Settings.getValue("orderTakenBy")
                Select Case orderTakenBy
                    Case "*NONE"
                    Case "*USER_NAME"
                        ' Takes the name of the user from the current licence.
                        TAKEN_BY = Licencing.Licence.getUser.name
                    Case "*UNKNOWN"
                        TAKEN_BY = "*UNKNOWN"
                End Select
            Catch ex As FatalException
                'Expect to get FatalException if settings value is not in database
            End Try
        End Sub

        ''' <summary>
        ''' When poPreviousVersion is Nothing, this order's authorisations, deliveries, documents
        ''' and originalAuthorisationInGroup are left as they are.
        ''' </summary>
        Friend Sub copyAuthorisationsDeliveriesAndDocumentsFromPreviousVersionOfPo(ByVal poPreviousVersion As PurchaseOrder)
            'BigBox may have purged the PO from the cache but the new version will have no authorisations or deliveries unless they are copied across
            'Also copying documents as there is no need to load the SQL Server connection or thumbprint in this case
            If poPreviousVersion IsNot Nothing Then
                authorisations = poPreviousVersion.authorisations
                deliveries = poPreviousVersion.deliveries
                documents = poPreviousVersion.documents
                originalAuthorisationInGroup = poPreviousVersion.originalAuthorisationInGroup
            End If
        End Sub

#Region "LoadPurchaseOrders"
        'This list contains all of the purchase orders for the current purchase ledger. It is set by getPurchaseOrders.
        'This dictionary contains all the purchase orders for the current purchase ledger. It is set by getPurchaseOrders.
        'This property determines whether purchaseOrderList contains the full list of purchase orders.

        Friend Shared Function isPurchaseOrderDataLoaded() As Boolean
            ' True only between a successful setPurchaseOrders and the next resetList; the
            ' on-demand lookups below use it to decide whether to load.
            Return purchaseOrderListLoaded
        End Function

        ''' <summary>
        ''' Clears the collections before dropping the references, so any caller still holding the
        ''' old list or dictionary sees it empty. With the flag False, the next lookup reloads.
        ''' </summary>
        Friend Shared Sub resetList()
            If purchaseOrderList IsNot Nothing Then
                purchaseOrderList.Clear()
            End If
            If purchaseOrderDictionary IsNot Nothing Then
                purchaseOrderDictionary.Clear()
            End If
            purchaseOrderList = Nothing
            purchaseOrderDictionary = Nothing
            purchaseOrderListLoaded = False
        End Sub

        Friend Shared Function purchaseOrderListContainsPurchaseOrderCode(ByVal purchaseOrderNumberToFind As Integer) As Boolean
            If purchaseOrderListLoaded = False Then
                ' Loads with forceReload True when nothing is cached, then tests membership by
                ' integer key in the dictionary.
                loadPurchaseOrders(Constants.ConnectionMode.DIRECTDATAACCESS, Constants.LoadingMode.STANDARD, True)
            End If
            Return purchaseOrderDictionary.ContainsKey(purchaseOrderNumberToFind)
        End Function

        ''' <summary>
        ''' Reloads when forced or when nothing is cached, then hands back the cached list itself
        ''' under the lock, so callers get the same instance the cache holds.
        ''' </summary>
        Friend Shared Function getPurchaseOrders(ByVal connectionMode As Constants.ConnectionMode, ByVal forceReload As Boolean, ByVal loadingMode As Constants.LoadingMode) As List(Of PurchaseOrder)
            'Returns any cached purchase orders and loads the list new from the data file if required
            If forceReload = True Or purchaseOrderListLoaded = False Then
                loadPurchaseOrders(connectionMode, loadingMode, forceReload)
            End If
            SyncLock purchaseOrderLock
                Return purchaseOrderList
            End SyncLock
        End Function

        ''' <summary>
        ''' A Nothing argument leaves the cache untouched. Otherwise the flag is lowered while the
        ''' list and dictionary are replaced and raised only after the dictionary is built. If
        ''' building it throws, the new list stays set but the flag stays False.
        ''' </summary>
        Friend Shared Sub setPurchaseOrders(ByVal newPurchaseOrders As List(Of PurchaseOrder), ByVal fullyLoadedValueToSetForAll As Boolean)
            'Adds purchase orders to cached list
            If newPurchaseOrders IsNot Nothing Then
                SyncLock purchaseOrderLock
                    purchaseOrderList = Nothing
                    purchaseOrderDictionary = Nothing
                    purchaseOrderListLoaded = False
                    purchaseOrderList = newPurchaseOrders
                    For Each purchaseOrderObject In purchaseOrderList
                        ' Each order gets the same fullyLoaded value, so a summary load makes
                        ' getPurchaseOrderFromList fetch full data per order later.
                        purchaseOrderObject.fullyLoaded = fullyLoadedValueToSetForAll
                    Next
                    ' Keys are ORDER_NUMBER converted to Integer, so "0000012" and "12" collide.
                    ' ToDictionary throws on such a duplicate key, as it does when a number cannot
                    ' be converted.
                    purchaseOrderDictionary = purchaseOrderList.ToDictionary(Of Integer)(Function(c) c.ORDER_NUMBER)
                    purchaseOrderListLoaded = True
                End SyncLock
            End If
        End Sub

        Friend Shared Function getPurchaseOrderByOrderNumber(ByVal purchaseOrderNumberToFind As Integer) As PurchaseOrder
            'Finds a purchase order with the specified order number. Loads data from the data file if required
            If purchaseOrderListLoaded = False Then
                ' The first load uses forceReload False; only a miss below triggers the forced
                ' reload, and only once.
                loadPurchaseOrders(Constants.ConnectionMode.DIRECTDATAACCESS, Constants.LoadingMode.STANDARD, False)
            End If
            If purchaseOrderDictionary.ContainsKey(purchaseOrderNumberToFind) Then
                Return purchaseOrderDictionary(purchaseOrderNumberToFind)
            Else
                'Try reloading the data in case it has just changed since data was last loaded
                loadPurchaseOrders(Constants.ConnectionMode.DIRECTDATAACCESS, Constants.LoadingMode.STANDARD, True)
                If purchaseOrderDictionary.ContainsKey(purchaseOrderNumberToFind) Then
                    Return purchaseOrderDictionary(purchaseOrderNumberToFind)
                Else
                    ' A number still missing after the forced reload gives Nothing rather than an
                    ' exception.
                    Return Nothing
                End If
            End If
        End Function

        ''' <summary>
        ''' Unlike getPurchaseOrderByOrderNumber, a missing number raises ReportGenerationException,
        ''' no second reload is tried, and a summary-only order is upgraded through loadFullData
        ''' before it is returned.
        ''' </summary>
        Friend Shared Function getPurchaseOrderFromList(ByVal purchaseOrderNumberToFind As Integer) As PurchaseOrder
            'Looks up the purchase order in the list by order number, after loading the purchase order list if required. Use this function for Recent Documents.

            'Make sure the purchase order list is actually loaded by either loading from the cache or loading it from the data file
            If purchaseOrderListLoaded = False Then
                loadPurchaseOrders(Constants.ConnectionMode.DIRECTDATAACCESS, Constants.LoadingMode.STANDARD, True)
            End If
            'Normally return the code from the list, use a try block in case the list has not been loaded after all
            Try
                If purchaseOrderDictionary(purchaseOrderNumberToFind).fullyLoaded = False Then
                    purchaseOrderDictionary(purchaseOrderNumberToFind).loadFullData(Constants.ConnectionMode.DIRECTDATAACCESS)
                End If
                Return purchaseOrderDictionary(purchaseOrderNumberToFind)
            Catch ex As KeyNotFoundException
                ' Only a missing key is turned into this exception; an exception from
                ' loadFullData, such as its record-not-found error, passes up unchanged.
                Throw New ReportGenerationException("Cannot find Purchase Order number: " & CStr(purchaseOrderNumberToFind) & " on data file.")
            End Try
        End Function

        ''' <summary>
        ''' Sets the key field on a fresh PURARCHDET object, and Find(False) positions it on the
        ''' matching record. The full record is then loaded onto this same instance. An
        ''' InvalidRecordException is swallowed silently and any other load error is only logged, so
        ''' the caller sees an exception only when no record is found.
        ''' </summary>
        Friend Sub loadFullData(ByVal connectionMode As Constants.ConnectionMode)
            'Loads the full record for this purchase order
            Dim dataObject As Object = SageAccountsSession.GetHandle(CBool(connectionMode), False).CreateObject("PURARCHDET")
            dataObject.Fields.Item("ORDER_NUMBER").Value = ORDER_NUMBER
            If dataObject.Find(False) Then
                Try
                    loadPurchaseOrder(dataObject, Constants.LoadingMode.FULL, True)
                Catch ex As InvalidRecordException
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Error loading purchase order data: " & ex.Message, 52501, 0, 0)
                End Try
            Else
                Throw New RecordExceptions.RecordFormatException("Cannot find purchase order record " & CStr(RecordNumber) & " on data file.")
            End If
            dataObject = Nothing
        End Sub
#End Region

        ''' <summary>
        ''' The direct-file path returns early and ignores connectionMode and loadingMode, always
        ''' marking orders fully loaded. The data-object path marks them fully loaded only in FULL
        ''' mode.
        ''' </summary>
        Private Shared Sub loadPurchaseOrders(ByVal connectionMode As Constants.ConnectionMode, ByVal loadingMode As Constants.LoadingMode, ByVal forceReload As Boolean)
            'Loads all purchase order records and assigns these to a list for possible later use.
            If Not Settings.getBooleanValue("UseActProperties") Then
                Dim sageVersion As Integer = SageAccountsSession.GetProductCode()
                Select Case sageVersion
                    Case 21 To 31
                        loadPurchaseOrderDataByDirectFileAccess(sageVersion, forceReload)
                        Return
                End Select
            End If

            Dim newPurchaseOrderList As New List(Of PurchaseOrder)
            Dim purchaseOrderToLoad As PurchaseOrder
            Dim setAllLoaded As Boolean = False
            If loadingMode = Constants.LoadingMode.FULL Then
                setAllLoaded = True
            End If
            Dim dataObject As Object = SageAccountsSession.GetHandle(CBool(connectionMode), False).CreateObject("PURARCHDET")

            'Open the Purchase Order Data File
            dataObject.Open()

            ' Do...Loop Until runs the body before the first MoveNext test, so the record current
            ' right after Open is loaded first, and the loop ends when MoveNext returns False.
            Do
                purchaseOrderToLoad = New PurchaseOrder
                purchaseOrderToLoad.loadPurchaseOrder(dataObject, loadingMode, forceReload)
                newPurchaseOrderList.Add(purchaseOrderToLoad)
            Loop Until Not dataObject.MoveNext
            'Set the new list
            setPurchaseOrders(newPurchaseOrderList, setAllLoaded)
        End Sub

        ''' <summary>
        ''' Reads every index row and every order row from PURARCHDET.BTR up front. Each index row
        ''' supplies an order number in bytes 0 to 6 and a one-based order-row position at byte 8.
        ''' For example, an index row holding "0000045" with position 3 reads purchaseOrderRows(2)
        ''' and yields order 45. Rows that fail any check are skipped, not reported to the caller.
        ''' </summary>
        Friend Shared Sub loadPurchaseOrderDataByDirectFileAccess(ByVal sageVersion As Integer, ByVal forceReload As Boolean)
            Dim recordCounter As Integer
            Dim dtaRecordNumber As Integer
            Dim purchaseOrderIndexRowBytes As Byte()

            Dim purchaseOrderList As New List(Of PurchaseOrderFunctions.PurchaseOrder)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Starting PO load.", 52502, 52, 0)
            Dim purchaseOrderIndexRows As List(Of Byte()) = RecordFile.OpenRecords("PURARCHDET.BTR", Sage50FileLayout.Sage50AccountsDtaFile.PUOINDEX, -1, -1)
            Dim purchaseOrderRows As List(Of Byte()) = RecordFile.OpenRecords("PURARCHDET.BTR", Sage50FileLayout.Sage50AccountsDtaFile.PUORDER, -1, -1)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Loaded PO data.", 52503, 52, 0)
            For recordCounter = 0 To purchaseOrderIndexRows.Count - 1
                purchaseOrderIndexRowBytes = purchaseOrderIndexRows(recordCounter)
                Dim orderNumberString As String = Sage50FileLayout.ReadCp1252String(purchaseOrderIndexRowBytes, 0, 7).Trim
                ' Same check as in getOrderNumberFromIndex, done here so that empty slots are
                ' skipped without going through an exception.
                If orderNumberString.Contains(Chr(&HFF)) = True Or orderNumberString.Equals("NOTHING") Then
                    Continue For
                End If
                Dim orderNumber As Integer = 0
                Try
                    orderNumber = getOrderNumberFromIndex(purchaseOrderIndexRowBytes)
                Catch ex As Exception
                    ' Only exceptions with a non-empty message are logged; either way the row is
                    ' skipped.
                    If ex.Message <> String.Empty Then
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], ex.Message, 52504, 47, 0)
                    End If
                    Continue For
                End Try
                dtaRecordNumber = extractPurchaseOrderRecordNumberFromIndex(purchaseOrderIndexRowBytes)
                ' Positions are one-based, so 0, negatives and anything past the last order row
                ' are skipped before the row is indexed.
                If dtaRecordNumber < 1 Or dtaRecordNumber > purchaseOrderRows.Count Then
                    'Purchase order code index value out of range
                    Continue For
                End If
                Dim purchaseOrderDataRow As Byte() = purchaseOrderRows(dtaRecordNumber - 1)
                Dim purchaseOrderToAdd As PurchaseOrderFunctions.PurchaseOrder = getPurchaseOrderFromDtaRecord(sageVersion, purchaseOrderDataRow, orderNumber, dtaRecordNumber, False)
                purchaseOrderList.Add(purchaseOrderToAdd)
            Next
            ' Passing True marks every order fully loaded, so later lookups do not call
            ' loadFullData for orders loaded this way.
            PurchaseOrderFunctions.PurchaseOrder.setPurchaseOrders(purchaseOrderList, True)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Processed PO data.", 52505, 52, 0)
        End Sub

        ''' <summary>
        ''' Forces a full reload on every call, then returns the ORDER_NUMBER of the first order
        ''' whose ANALYSIS_1 equals the given id. It returns an empty string when none matches.
        ''' </summary>
        Friend Shared Function findByAnalysis1(ByVal thirdPartyReplenishmentId As String) As String
            Dim result As String = String.Empty
            For Each purchaseOrderObject In getPurchaseOrders(Constants.ConnectionMode.SDO, True, Constants.LoadingMode.FULL)
                If purchaseOrderObject.ANALYSIS_1 = thirdPartyReplenishmentId Then
                    result = purchaseOrderObject.ORDER_NUMBER
                    Exit For
                End If
            Next
            Return result
        End Function

        Friend Shared Function getOrderNumberFromIndex(ByVal indexRow As Byte()) As Integer
            Dim orderNumberString As String = Sage50FileLayout.ReadCp1252String(indexRow, 0, 7).Trim
            Dim orderNumberInteger As Integer = 0
            ' RecoverableException is thrown without a message for these slots, which the loader
            ' uses to skip them silently.
            If orderNumberString.Contains(Chr(&HFF)) = True Or orderNumberString.Equals("NOTHING") Then
                Throw New RecoverableException()
            Else
                Try
                    ' Implicit string-to-Integer conversion, so "0000045" gives 45, while text
                    ' such as "AB12" throws and is rethrown with the offending value in the
                    ' message.
                    orderNumberInteger = orderNumberString
                Catch ex As Exception
                    Throw New RecoverableException("Purchase order number is not an integer! [" & orderNumberString & "]")
                End Try
            End If
            Return orderNumberInteger
        End Function

        Friend Shared Function extractPurchaseOrderRecordNumberFromIndex(ByVal indexRow As Byte()) As Integer
            ' Reads a 32-bit integer at byte offset 8; the loader treats it as a one-based
            ' position in the order rows.
            Return Sage50FileLayout.ReadInt32(indexRow, 8)
        End Function

        ''' <summary>
        ''' Picks the parser by product code, one for each of 21 to 31, and passes isDataCacheLoad
        ''' through unchanged. RecordNumber is then stamped on the parsed order so that later
        ''' messages and lookups can refer to its row position.
        ''' </summary>
        Friend Shared Function getPurchaseOrderFromDtaRecord(ByVal sageVersion As Integer, ByVal purchaseOrderDataRow As Byte(), ByVal orderNumber As Integer, ByVal dataFileRecordNumber As Integer, ByVal isDataCacheLoad As Boolean) As SageDataObject
            Dim result As PurchaseOrder = Nothing
            Select Case sageVersion
                Case 21
                    result = SageRecordParser3.ParsePurchaseOrder(orderNumber, purchaseOrderDataRow, isDataCacheLoad)
                Case 22
                    result = RecordParser.ParsePurchaseOrder(orderNumber, purchaseOrderDataRow, isDataCacheLoad)
                Case 23
                    result = SageRecordParser4.ParsePurchaseOrder(orderNumber, purchaseOrderDataRow, isDataCacheLoad)
                Case 24
                    result = RecordParsers.ParsePurchaseOrder(orderNumber, purchaseOrderDataRow, isDataCacheLoad)
                Case 25
                    result = SageRecordParser2.ParsePurchaseOrder(orderNumber, purchaseOrderDataRow, isDataCacheLoad)
                Case 26
                    result = SageRecordReader.BuildPurchaseOrder(orderNumber, purchaseOrderDataRow, isDataCacheLoad)
                Case 27
                    result = SageRecordMapper.MapPurchaseOrder(orderNumber, purchaseOrderDataRow, isDataCacheLoad)
                Case 28
                    result = RecordMapper.ReadPurchaseOrder(orderNumber, purchaseOrderDataRow, isDataCacheLoad)
                Case 29
                    result = RecordLoader.LoadPurchaseOrder(orderNumber, purchaseOrderDataRow, isDataCacheLoad)
                Case 30
                    result = SageRecordMapper2.ParsePurchaseOrder(orderNumber, purchaseOrderDataRow, isDataCacheLoad)
                Case 31
                    result = RecordParser2.ParsePurchaseOrder(orderNumber, purchaseOrderDataRow, isDataCacheLoad)
            End Select
            result.RecordNumber = dataFileRecordNumber
            Return result
        End Function

    End Class
End Module
