Friend Module StockUpdateFunctions
    Friend Sub WriteStockUpdate(ByRef productCodeToAdd As ProductFunctions.ProductCode, ByVal quantity As Decimal,
                                     ByVal reference As String,
                                     ByVal details As String,
                                     ByVal transactionDate As Date,
                                     ByVal transactionType As Constants.StockMovementType,
                                     ByVal unitCostPrice As Decimal,
                                     ByVal nominalCode As Integer,
                                     ByVal costCentreCode As Integer)
        Dim adsStockTransactionsDataHandle As Object

        'Get access to Stock Transactions Table.
        'open stock transactions
        Dim adsStockTransactionsHandle As Object = SageAccountsSession.GetHandle(False, False).ctaOpenTable(ctKeywords.ctSTOCKPOST)
        Dim stockHeaderHandle As Object = adsStockTransactionsHandle.Header
        Dim stockItemsHandle As Object = adsStockTransactionsHandle.Items
        'The code for the item of stock
        stockHeaderHandle(ctKeywords.ctSTOCKCODE).Value = productCodeToAdd.STOCK_CODE
        'create a record
        Dim stockItemHandle As Object = stockItemsHandle.ctCreate()
        adsStockTransactionsDataHandle = stockItemHandle.fields
        'add values to record
        'The code for the item of stock
        adsStockTransactionsDataHandle.Item(ctKeywords.ctSTOCKCODE).Value = productCodeToAdd.STOCK_CODE
        'unit cost price of the stock
        adsStockTransactionsDataHandle.Item(ctKeywords.ctCOSTPRICE).Value = unitCostPrice
        'date of transaction
        adsStockTransactionsDataHandle.Item(ctKeywords.ctDATE).Value = transactionDate
        'The type of transaction
        adsStockTransactionsDataHandle.Item(ctKeywords.ctTYPE).Value = CByte(transactionType)
        'The quantity of stock items being moved
        adsStockTransactionsDataHandle.Item(ctKeywords.ctQUANTITY).Value = quantity
        'a reference, perhaps an invoice number
        adsStockTransactionsDataHandle.Item(ctKeywords.ctREFERENCE).Value = reference
        'transaction memo text
        adsStockTransactionsDataHandle.Item(ctKeywords.ctDETAILS).Value = details
        ' The nominalCode argument is stored in the GRN number field, so readers of the record see
        ' it as GRN_NUMBER.
        adsStockTransactionsDataHandle.Item(ctKeywords.ctGRNNUMBER).Value = nominalCode
        ' The costCentreCode argument is stored in the ISP reference field and comes back as
        ' ISP_REFERENCE.
        adsStockTransactionsDataHandle.Item(ctKeywords.ctISPREFERENCE).Value = costCentreCode
        ' When the save fails this throws; the release calls in the Finally block still run.
        Try
            If Not adsStockTransactionsHandle.ctSaveRecord() Then
                Throw New AdvantageCommonCode.RecoverableException("Failed to save stock transaction of quantity " + CStr(quantity) + ", " + productCodeToAdd.STOCK_CODE + ", " + productCodeToAdd.DESCRIPTION)
            End If
        Finally
            'Close stock transactions
            SystemHelpers.ReleaseComObject(adsStockTransactionsDataHandle)
            SystemHelpers.ReleaseComObject(stockItemHandle)
            SystemHelpers.ReleaseComObject(stockItemsHandle)
            SystemHelpers.ReleaseComObject(stockHeaderHandle)
            SystemHelpers.ReleaseComObject(adsStockTransactionsHandle)
        End Try
    End Sub

    ''' <summary>
    '''  class holding details of a stock transaction, br60415
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()>
    <System.Reflection.Obfuscation(Feature:="renaming", applyToMembers:=True, Exclude:=True, stripAfterObfuscation:=False)>
    Public Class StockTransaction
        Inherits SageDataObject
        'data file structure constants
        Friend Shared DATA_FILE_NAME As String = ctSTKTRANS

        Friend Shared Property DATA_FILE_TYPE As Integer = 81

        Property ARTEFACT_TYPE As Short
        Property COST_PRICE As Decimal
        Property [DATE] As Date
        Property DETAILS As String
        Property DISCOUNT_COST_PRICE As Decimal
        Property GDN_NUMBER As Integer
        Property GRN_NUMBER As Integer
        Property ISP_REFERENCE As Integer
        Property NEXT_ITEM As Integer
        Property PREV_ITEM As Integer
        Property QTY_USED As Decimal
        Property QUANTITY As Decimal
        Property REFERENCE As String
        Property SALES_PRICE As Decimal
        Property STOCK_CODE As String
        Property [TYPE] As Byte
        Property costCodeId As Integer
        Property projectId As Integer
        Property recordNumber As Integer

        'list of stock transactions
        Shared stockTransactionLock = New Object
        Private Shared stockTransactionsLoaded As Boolean = False
        Private Shared stockTransactions As List(Of StockTransaction) = Nothing
        Private Shared stockTransactionsRecNumLookup As Dictionary(Of Integer, StockTransaction) = Nothing

        ''' <summary>
        ''' report if list has been loaded
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function isStockTransactionListLoaded() As Boolean
            ' Read without the lock, so the result may change right after it is returned.
            Return stockTransactionsLoaded
        End Function

        Friend Shared Sub setStockTransaction(ByVal newStockTransactions As List(Of StockTransaction))
            ' A Nothing argument is ignored and the existing cache is kept.
            If newStockTransactions IsNot Nothing Then
                SyncLock stockTransactionLock
                    'clear out any previous list.
                    StockTransaction.resetList()
                    stockTransactions = newStockTransactions
                    ' ToDictionary throws ArgumentException on a duplicate recordNumber; by then
                    ' resetList has run, so the list is set but the lookup is Nothing and the
                    ' loaded flag stays False.
                    stockTransactionsRecNumLookup = stockTransactions.ToDictionary(Of Integer)(Function(stockTrans As StockTransaction) stockTrans.recordNumber)
                    stockTransactionsLoaded = True
                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' Takes no lock of its own; setStockTransaction calls it while holding
        ''' stockTransactionLock.
        ''' </summary>
        Friend Shared Sub resetList()
            If stockTransactions IsNot Nothing Then
                stockTransactions.Clear()
            End If
            If stockTransactionsRecNumLookup IsNot Nothing Then
                stockTransactionsRecNumLookup.Clear()
            End If
            stockTransactions = Nothing
            stockTransactionsRecNumLookup = Nothing
            stockTransactionsLoaded = False
        End Sub

        ''' <summary>
        ''' get list of loading stock transaction.  Strategy is to load file by recordnumber when not cached in advantage.
        ''' 27 10 17 by default avoid loading from sage and go straight to direct file access
        ''' </summary>
        Friend Shared Function getStockTransactions(ByVal connectionMode As Constants.ConnectionMode, ByVal forceReload As Boolean) As List(Of StockTransaction)
            ' The loaded check runs outside the lock, so two callers may both load, and the last
            ' call to setStockTransaction wins.
            If forceReload Or stockTransactionsLoaded = False Then
                'the stock transactions are not loaded, load them from sage.
                loadStockTransactions(connectionMode)
            End If
            SyncLock stockTransactionLock
                ' Returns a copy of the shared cached list, so a later reset or reload does not
                ' clear it under the caller.
                If stockTransactions Is Nothing Then Return Nothing
                Return New List(Of StockTransaction)(stockTransactions)
            End SyncLock
        End Function

        ''' <summary>
        ''' use dao to load stock transaction in the connection mode.  RC_VERSION also provides a performance optimised routine to read strings directly from a file
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared Sub loadStockTransactions(ByVal connectionMode As Constants.ConnectionMode)
            Dim objectList As List(Of StockTransaction)

            If Not AdvantageCommonCode.Settings.getBooleanValue(AdvantageCommonCode.Settings.programSettingNames.DOWNLOAD_OBJECTS_USING_DAO) Then
                'attempt to optimise reads of stock transactions where no cache data is kept in advantage.
                Dim sageVersion As Integer = SageAccountsSession.GetProductCode()
                Select Case sageVersion
                    ' Each version in this range needs a matching case in
                    ' getStockTransactionFromDtaRecord. Any other version, or the DAO setting
                    ' being on, falls through to the Sage record set below.
                    Case 21 To 31
                        loadStockTransactionByDirectFileAccess(sageVersion)
                        Exit Sub
                End Select
            End If
            objectList = New List(Of StockTransaction)
            'obtain reference to data file.
            Dim adoSageDataHandle As Object = SageAccountsSession.GetHandle(CBool(connectionMode), False).openRecordSet(ctKeywords.ctSTOCKTRAN)

            With adoSageDataHandle
                .moveFirst()
                'If any stock transactions exist...
                If .bookmark > 0 Then
                    'for each stock transaction record in the Sage data file...
                    Do
                        'add a new entry for the stock transaction record
                        Dim objectEntry As New StockTransaction
                        'capture the details of the stock transaction from the Sage data file in the objectEntry.
                        objectEntry.ARTEFACT_TYPE = .fields.Item(ctKeywords.ctARTEFACTTYPE).Value
                        objectEntry.COST_PRICE = .fields.Item(ctKeywords.ctCOSTPRICE).Value
                        objectEntry.DATE = .fields.Item(ctKeywords.ctDATE).Value
                        objectEntry.DETAILS = .fields.Item(ctKeywords.ctDETAILS).Value
                        objectEntry.DISCOUNT_COST_PRICE = .fields.Item(ctKeywords.ctDISCOUNTCOSTPRICE).Value
                        objectEntry.GDN_NUMBER = .fields.Item(ctKeywords.ctGDNNUMBER).Value
                        objectEntry.GRN_NUMBER = .fields.Item(ctKeywords.ctGRNNUMBER).Value
                        objectEntry.ISP_REFERENCE = .fields.Item(ctKeywords.ctISPREFERENCE).Value
                        objectEntry.NEXT_ITEM = .fields.Item(ctKeywords.ctNEXTITEM).Value
                        objectEntry.PREV_ITEM = .fields.Item(ctKeywords.ctPREVITEM).Value
                        objectEntry.QTY_USED = .fields.Item(ctKeywords.ctQTYUSED).Value
                        objectEntry.QUANTITY = .fields.Item(ctKeywords.ctQUANTITY).Value
                        objectEntry.REFERENCE = .fields.Item(ctKeywords.ctREFERENCE).Value
                        objectEntry.SALES_PRICE = .fields.Item(ctKeywords.ctSALESPRICE).Value
                        objectEntry.STOCK_CODE = .fields.Item(ctKeywords.ctSTOCKCODE).Value
                        objectEntry.TYPE = .fields.Item(ctKeywords.ctTYPE).Value
                        'save record number (for find back index)
                        objectEntry.recordNumber = .bookmark
                        ' Cost code and project are optional; when absent, costCodeId and
                        ' projectId stay 0.
                        If .costCode IsNot Nothing Then objectEntry.costCodeId = .costCode.id
                        If .project IsNot Nothing Then objectEntry.projectId = .project.recordNumber

                        objectList.Add(objectEntry)
                        'move to next stock transaction record in the Sage data file
                    Loop Until Not .moveNext
                End If
            End With
            SystemHelpers.ReleaseComObject(adoSageDataHandle)
            setStockTransaction(objectList)
        End Sub

        Friend Shared Sub loadStockTransactionByDirectFileAccess(ByVal sageVersion As Integer)
            Dim objectList = New List(Of StockTransaction)
            Dim stockTransactionDataRecordNumber As Integer
            Dim objectEntry As StockTransaction

            Const status = "Reading sage files"
            Const subStatus = "Loading Transactions"
            ' Progress is logged as events 53000 to 53003 in category 53.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, status, 53000, 53, 0)
            'access data directly
            Dim stockTransRecordBufferArray = RecordFile.OpenRecords(ctSTKTRANS, Sage50FileLayout.Sage50AccountsDtaFile.STKTRANS, -1, -1)

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, subStatus, 53001, 53, 0)
            'for each record returned build a stock transaction object
            For stockTransactionDataRecordNumber = 1 To stockTransRecordBufferArray.Count
                'add a new entry for the stock transaction record
                'capture the details of the stock transaction from the Sage data file in the objectEntry.
                objectEntry = getStockTransactionFromDtaRecord(sageVersion, stockTransRecordBufferArray(stockTransactionDataRecordNumber - 1), Nothing, stockTransactionDataRecordNumber, False)
                If objectEntry IsNot Nothing Then
                    ' Records whose stock code contains Chr(255) or equals PRODUCT_SEARCH_ALL are
                    ' skipped and never reach the cache.
                    If objectEntry.STOCK_CODE.Contains(Chr(255)) Or objectEntry.STOCK_CODE.Equals(PRODUCT_SEARCH_ALL) Then
                    Else
                        ' A failed Add is logged with the record number and that record is left
                        ' out; loading carries on with the rest.
                        Try
                            objectList.Add(objectEntry)
                        Catch ex As Exception
                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "failed to load stock transactions[" +
                                             objectEntry.recordNumber.ToString + "] into object list", 53003, 53, 0)
                        End Try
                    End If
                End If
            Next
            ' An empty data file still produces an empty list that is marked as loaded.
            setStockTransaction(objectList)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Transactions loaded", 53002, 53, 0)
        End Sub

        ''' <summary>
        ''' return stock transaction object populated from the values in the stock transaction data row passed.
        ''' </summary>
        ''' <param name="stockTransactionDataRow">set of data from the sage file that make up the row to be returned</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function getStockTransactionFromDtaRecord(ByVal sageVersion As Integer, ByVal stockTransactionDataRow As Byte(),
                                               ByVal indexKey As Object, ByVal stockTransactionDataFileRecordNumber As Integer,
                                               ByVal isDataCacheLoad As Boolean) As StockTransaction
            Dim stockTransactionFromSageCode As String
            ' The first 30 bytes are read as a CP-1252 string and trimmed; the parser receives
            ' this as the stock code.
            stockTransactionFromSageCode = Sage50FileLayout.ReadCp1252String(stockTransactionDataRow, 0, 30).Trim
            Dim objectEntry As StockTransaction = Nothing

            ' indexKey and isDataCacheLoad take no part in building the object.
            Select Case sageVersion
                Case 21
                    objectEntry = SageRecordParser3.ParseStockTransaction(stockTransactionFromSageCode, stockTransactionDataRow)
                Case 22
                    objectEntry = RecordParser.ParseStockTransaction(stockTransactionFromSageCode, stockTransactionDataRow)
                Case 23
                    objectEntry = SageRecordParser4.ParseStockTransaction(stockTransactionFromSageCode, stockTransactionDataRow)
                Case 24
                    objectEntry = RecordParsers.ParseStockTransaction(stockTransactionFromSageCode, stockTransactionDataRow)
                Case 25
                    objectEntry = SageRecordParser2.ParseStockTransaction(stockTransactionFromSageCode, stockTransactionDataRow)
                Case 26
                    objectEntry = SageRecordReader.BuildStockTransaction(stockTransactionFromSageCode, stockTransactionDataRow)
                Case 27
                    objectEntry = SageRecordMapper.MapStockTransaction(stockTransactionFromSageCode, stockTransactionDataRow)
                Case 28
                    objectEntry = RecordMapper.ReadStockTransaction(stockTransactionFromSageCode, stockTransactionDataRow)
                Case 29
                    objectEntry = RecordLoader.LoadStockTransaction(stockTransactionFromSageCode, stockTransactionDataRow)
                Case 30
                    objectEntry = SageRecordMapper2.ParseStockTransaction(stockTransactionFromSageCode, stockTransactionDataRow)
                Case 31
                    objectEntry = RecordParser2.ParseStockTransaction(stockTransactionFromSageCode, stockTransactionDataRow)
            End Select
            ' Raises NullReferenceException when no case matched the version or the parser
            ' returned Nothing.
            objectEntry.recordNumber = stockTransactionDataFileRecordNumber
            Return objectEntry
        End Function

        ''' <summary>
        ''' store any updates to the stock transaction record
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub update()
            Dim adoSageDataHandle As Object
            adoSageDataHandle = SageAccountsSession.GetHandle(False, False).openRecordSetForUpdate(ctKeywords.ctSTOCKTRAN)

            Try
                With adoSageDataHandle
                    'set record pointer back to the record that was read
                    If .findRecordNumber(recordNumber) Then
                        If .setFindRecordNumber(recordNumber) Then
                            'copy record data to ADO fields
                            updateStockTransactionRecordValues(adoSageDataHandle)
                        Else
                            Throw New InvalidRecordException("failed to realign record set stock transaction record[" & recordNumber.ToString & "] ")
                        End If
                    Else
                        Throw New InvalidRecordException("failed to realign record set stock transaction record[" & recordNumber.ToString & "]")
                    End If
                End With
            Finally
                SystemHelpers.ReleaseComObject(adoSageDataHandle)
            End Try
        End Sub

        ''' <summary>
        ''' save values in this stock transaction object to the supplied ADO object
        ''' </summary>
        ''' <param name="stockTransactionDataToUpdate">Reference to the ADO object holding the values to be saved</param>
        ''' <remarks></remarks>
        Private Sub updateStockTransactionRecordValues(ByRef stockTransactionDataToUpdate As Object)
            With stockTransactionDataToUpdate
                .fields.Item(ctKeywords.ctARTEFACTTYPE).Value = ARTEFACT_TYPE
                .fields.Item(ctKeywords.ctCOSTPRICE).Value = COST_PRICE
                .fields.Item(ctKeywords.ctDATE).Value = [DATE]
                .fields.Item(ctKeywords.ctDETAILS).Value = DETAILS
                .fields.Item(ctKeywords.ctDISCOUNTCOSTPRICE).Value = DISCOUNT_COST_PRICE
                .fields.Item(ctKeywords.ctGDNNUMBER).Value = GDN_NUMBER
                .fields.Item(ctKeywords.ctGRNNUMBER).Value = GRN_NUMBER
                .fields.Item(ctKeywords.ctISPREFERENCE).Value = ISP_REFERENCE
                .fields.Item(ctKeywords.ctNEXTITEM).Value = NEXT_ITEM
                .fields.Item(ctKeywords.ctPREVITEM).Value = PREV_ITEM
                .fields.Item(ctKeywords.ctQTYUSED).Value = QTY_USED
                .fields.Item(ctKeywords.ctQUANTITY).Value = QUANTITY
                .fields.Item(ctKeywords.ctREFERENCE).Value = REFERENCE
                .fields.Item(ctKeywords.ctSALESPRICE).Value = SALES_PRICE
                .fields.Item(ctKeywords.ctSTOCKCODE).Value = STOCK_CODE
                .fields.Item(ctKeywords.ctTYPE).Value = [TYPE]
                'Save back to Sage.
                If Not .saveRecordNumber(recordNumber) Then
                    Throw New InvalidRecordException("failed to update stock transaction record")
                End If
            End With
        End Sub

        Public Overrides Function toCode() As String
            ' The Integer record number is converted implicitly to its text, for example 42
            ' becomes "42".
            Return (Me.recordNumber)
        End Function

        Friend Overrides Function getRecordNumber() As Integer
            getRecordNumber = Me.recordNumber
        End Function
        Friend Function typeAsString() As String
            typeAsString = Nothing
            ' TYPE is compared with the SageDataAccessMode values 1 to 10; any other byte returns
            ' Nothing.
            Select Case [TYPE]
                Case SageDataAccessMode.sdoAI
                    typeAsString = txtStockTransactionTypeAI
                Case SageDataAccessMode.sdoAO
                    typeAsString = txtStockTransactionTypeAO
                Case SageDataAccessMode.sdoGI
                    typeAsString = txtStockTransactionTypeGI
                Case SageDataAccessMode.sdoGO
                    typeAsString = txtStockTransactionTypeGO
                Case SageDataAccessMode.sdoMI
                    typeAsString = txtStockTransactionTypeMI
                Case SageDataAccessMode.sdoMO
                    typeAsString = txtStockTransactionTypeMO
                Case SageDataAccessMode.sdoGR
                    typeAsString = txtStockTransactionTypeGR
                Case SageDataAccessMode.sdoDI
                    typeAsString = txtStockTransactionTypeDI
                Case SageDataAccessMode.sdoDO
                    typeAsString = txtStockTransactionTypeDO
                Case SageDataAccessMode.sdoWO
                    typeAsString = txtStockTransactionTypeWO
            End Select
        End Function

        ''' <summary>
        ''' return a block of data from the data file to be loaded in subsequent batch process (and passed to this class)
        ''' </summary>
        ''' <param name="nextRecordNumberToLoad"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function loadBatchFromSageFile(ByVal nextRecordNumberToLoad As Integer) As SageDataBatch

            ' getStockTransactionFromDtaRecord is passed as the row parser, so its signature must
            ' stay compatible with what LoadBatch expects.
            Return SageDataObject.LoadBatch(nextRecordNumberToLoad, Nothing, 0, DATA_FILE_NAME, DATA_FILE_TYPE, Nothing, Nothing, Nothing, AddressOf getStockTransactionFromDtaRecord)

        End Function
    End Class

    Public Enum SageDataAccessMode As Integer
        sdoAI = 1
        sdoAO = 2
        sdoGI = 3
        sdoGO = 4
        sdoMI = 5
        sdoMO = 6
        sdoGR = 7
        sdoDI = 8
        sdoDO = 9
        sdoWO = 10
    End Enum
End Module
