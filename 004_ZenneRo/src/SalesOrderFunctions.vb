Imports System.Reflection
Imports AdvantageCommonCode

''' <summary>
''' Sales orders, read from the accounts sales order file for product versions 19 to 31, each
''' version with its own record parser; the record number is the order number.
''' </summary>
Module SalesOrderFunctions

    ''' <summary>
    ''' A document header taken from an order line of the order system; NOTES_1 keeps the order's
    ''' URN, which findByNotes1 looks for.
    ''' </summary>
    Friend Sub setHeaderFromOrderLine(document As LedgerDocumentFunctions.LedgerDocument, orderLine As LineItemFunctions.IxnorexOrderLineTO, accountRef As String)
        ' Only the ten fields below are overwritten; every other field of the document keeps its
        ' current value.
        document.ACCOUNT_REF = accountRef
        document.NAME = orderLine.company
        document.ADDRESS_1 = orderLine.addressOne
        document.ADDRESS_2 = orderLine.addressTwo
        document.ADDRESS_3 = orderLine.addressThree
        document.ADDRESS_4 = orderLine.addressFour
        document.ADDRESS_5 = orderLine.addressFive
        document.CUST_ORDER_NUMBER = orderLine.poNumber
        ' CStr turns the URN into text. findByNotes1 compares against this exact string, so a
        ' lookup must pass the URN in the same textual form.
        document.NOTES_1 = CStr(orderLine.urn)
        document.TAKEN_BY = orderLine.salesRep
    End Sub

    ''' <summary>
    ''' A sales order document. The shared members hold one process-wide list of order headers, read
    ''' from the sales order file on first use or on a forced reload.
    ''' </summary>
    <Serializable()>
    <Obfuscation(Exclude:=True, Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Public Class SalesOrder
        Inherits LedgerDocumentFunctions.LedgerDocument

        ''' <summary>
        ''' Guards orderList: setSalesOrders replaces the list and getSalesOrders copies it, both
        ''' while holding this lock.
        ''' </summary>
        Private Shared orderLock As New Object
        Private Shared orderList As List(Of SalesOrder) = Nothing
        ''' <summary>
        ''' Once True, getSalesOrders serves the held list until forceReload is passed.
        ''' </summary>
        Private Shared orderListLoaded As Boolean = False

        Public Sub New()
            ' The order-line constructor chains here first, so it also gets the SALES_ORDER type.
            documentType = LedgerDocumentFunctions.SageDocumentType.SALES_ORDER
        End Sub

        ''' <summary>
        ''' An order for the order system's line: its header and that first line; later lines of the
        ''' same order are added by the caller.
        ''' </summary>
        Friend Sub New(orderLine As LineItemFunctions.IxnorexOrderLineTO, accountRef As String)
            Me.New()
            setHeaderFromOrderLine(Me, orderLine, accountRef)
            ' The order takes the order line's insert date as ORDER_DATE.
            ORDER_DATE = orderLine.dateOfInsert
            ' Unlike the Invoice constructor, this one adds the order line itself as the first
            ' line item, and passes Me so the line knows its order.
            lineItems.Add(New LineItemFunctions.LineItem(orderLine, Me))
        End Sub

        Public Overrides Function Clone() As Object
            ' A new lineItems list is made so that adding or removing lines on the copy doesn't
            ' change the original. The LineItem objects stay shared between the two.
            Dim copy As SalesOrder = DirectCast(MemberwiseClone(), SalesOrder)
            copy.lineItems = New List(Of LineItemFunctions.LineItem)(lineItems)
            Return copy
        End Function

        Public Overrides Function toCode() As String
            Return CStr(ORDER_NUMBER)
        End Function

        Friend Shared Function isSalesOrderDataLoaded() As Boolean
            Return orderListLoaded
        End Function

        Friend Shared Sub setSalesOrders(orders As List(Of SalesOrder), fullyLoadedValueToSetForAll As Boolean)
            ' A Nothing argument changes nothing: the held list, the flag and every fullyLoaded
            ' value stay as they were.
            If orders Is Nothing Then Exit Sub
            SyncLock orderLock
                ' The list is copied, but it holds the same SalesOrder objects, so the loop below
                ' also changes fullyLoaded on the orders the caller still holds.
                orderList = New List(Of SalesOrder)(orders)
                For Each order In orderList
                    order.fullyLoaded = fullyLoadedValueToSetForAll
                Next
                ' The flag is set inside the lock, after the list and every fullyLoaded value are
                ' in place.
                orderListLoaded = True
            End SyncLock
        End Sub

        Friend Shared Function getSalesOrders(connectionMode As Constants.ConnectionMode, forceReload As Boolean, loadingMode As Constants.LoadingMode) As List(Of SalesOrder)
            ' Orders read from the file are headers only, because parseOrder passes True, so every
            ' one of them is marked as not fully loaded.
            If forceReload OrElse Not orderListLoaded Then setSalesOrders(readOrdersFromDataFile(), False)
            SyncLock orderLock
                ' The caller gets a copy of the list: adding or removing orders leaves the cache
                ' alone, but changes made to an order object are seen through the cache.
                Return New List(Of SalesOrder)(orderList)
            End SyncLock
        End Function

        Friend Shared Function getSalesOrderByOrderNumber(orderNumber As Integer) As SalesOrder
            ' Loads the cache on first use and returns Nothing when no order matches. With
            ' duplicate numbers, the first in file order is returned.
            Return getSalesOrders(Constants.ConnectionMode.Direct, False, Constants.LoadingMode.STANDARD).FirstOrDefault(Function(o) o.getOrderNumberAsInteger() = orderNumber)
        End Function

        Friend Shared Function findByNotes1(notes As String) As SalesOrder
            ' Finds the order created for an order-system URN. setHeaderFromOrderLine stored that
            ' URN in NOTES_1, and the first order whose NOTES_1 equals the string passed in is
            ' returned.
            Return getSalesOrders(Constants.ConnectionMode.Direct, False, Constants.LoadingMode.STANDARD).FirstOrDefault(Function(o) o.NOTES_1 = notes)
        End Function

        Friend Shared Property DATA_FILE_NAME As String = "SAORDER"

        Friend Shared Property DATA_FILE_TYPE As Integer = Sage50FileLayout.Sage50AccountsDtaFile.SAORDER

        ''' <summary>
        ''' Up to 999 records from the given record number on. The order number is read from the record.
        ''' </summary>
        Friend Shared Function loadBatchFromSageFile(nextRecordNumberToLoad As Integer) As SageDataBatch
            ' Passes two callbacks: getDocumentNumberFromRecord gives the key of each record and
            ' getSalesOrderFromDtaRecord turns the record into an order.
            Return LoadBatch(nextRecordNumberToLoad, Nothing, 0, DATA_FILE_NAME, DATA_FILE_TYPE, Nothing, Nothing, AddressOf getDocumentNumberFromRecord, AddressOf getSalesOrderFromDtaRecord)
        End Function

        ''' <summary>
''' The document number, the Int32 in front of the account reference at byte 4.
''' </summary>
Friend Shared Function getDocumentNumberFromRecord(dataFileRow As Byte()) As Object
    ' Reads bytes 0 to 3 of the record.
    Return Sage50FileLayout.ReadInt32(dataFileRow, 0)
End Function

        ''' <summary>
        ''' Reads one record with the parser of the data version; a deleted record gives Nothing.
        ''' </summary>
        Friend Shared Function getSalesOrderFromDtaRecord(ByVal sageVersion As Integer, dataFileRow As Byte(), ByVal indexKey As Object, ByVal dataFileRecordNumber As Integer, ByVal isDataCacheLoad As Boolean) As SageDataObject
            Dim result As SalesOrder = Nothing
            Try
                ' Only versions 21 to 31 have a case. For any other version, result stays Nothing
                ' and the record comes back as Nothing.
                Select Case sageVersion
                    ' CInt converts the key object to the order number. An unconvertible key
                    ' throws InvalidCastException, which the Catch below does not handle.
                    Case 21 : result = SageRecordParser3.ParseSalesOrder(CInt(indexKey), dataFileRow, isDataCacheLoad)
                    Case 22 : result = RecordParser.ParseSalesOrder(CInt(indexKey), dataFileRow, isDataCacheLoad)
                    Case 23 : result = SageRecordParser4.ParseSalesOrder(CInt(indexKey), dataFileRow, isDataCacheLoad)
                    Case 24 : result = RecordParsers.ParseSalesOrder(CInt(indexKey), dataFileRow, isDataCacheLoad)
                    Case 25 : result = SageRecordParser2.ParseSalesOrder(CInt(indexKey), dataFileRow, isDataCacheLoad)
                    Case 26 : result = SageRecordReader.BuildSalesOrder(CInt(indexKey), dataFileRow, isDataCacheLoad)
                    Case 27 : result = SageRecordMapper.MapSalesOrder(CInt(indexKey), dataFileRow, isDataCacheLoad)
                    Case 28 : result = RecordMapper.ReadSalesOrder(CInt(indexKey), dataFileRow, isDataCacheLoad)
                    Case 29 : result = RecordLoader.LoadSalesOrder(CInt(indexKey), dataFileRow, isDataCacheLoad)
                    Case 30 : result = SageRecordMapper2.ParseSalesOrder(CInt(indexKey), dataFileRow, isDataCacheLoad)
                    Case 31 : result = RecordParser2.ParseSalesOrder(CInt(indexKey), dataFileRow, isDataCacheLoad)
                End Select
            Catch ex As InvalidRecordException
                ' Only InvalidRecordException, which a parser throws for a deleted record, is
                ' swallowed here; other exceptions reach the caller.
                Return Nothing
            End Try
            ' RecordNumber is the record's position in the file, as given by the caller, and can
            ' differ from the order number in the key.
            If result IsNot Nothing Then result.RecordNumber = dataFileRecordNumber
            Return result
        End Function

        Private Shared Function readOrdersFromDataFile() As List(Of SalesOrder)
            Dim sageVersion As Integer = SageAccountsSession.GetProductCode()
            ' Only 19 to 31 have parsers in parseOrder. For example, version 32 throws
            ' RecoverableException here and the cache is left unchanged.
            If sageVersion < 19 OrElse sageVersion > 31 Then
                Throw New RecoverableException("Sales orders cannot be read from accounts version " & sageVersion & ".")
            End If
            Dim orders As New List(Of SalesOrder)
            Dim rows As List(Of Byte()) = RecordFile.OpenRecords("SAORDER.DTA", Sage50FileLayout.Sage50AccountsDtaFile.SAORDER, -1, -1)
            ' i counts from 1 and is used as both order number and RecordNumber, so the first row
            ' becomes order 1.
            For i As Integer = 1 To rows.Count
                Try
                    ' A deleted row throws InvalidRecordException and is skipped. i still
                    ' advances, so the orders after it keep their own numbers.
                    Dim order As SalesOrder = parseOrder(sageVersion, i, rows(i - 1))
                    order.RecordNumber = i
                    orders.Add(order)
                Catch ex As InvalidRecordException
                    ' A deleted record keeps its number but is not an order.
                End Try
            Next
            Return orders
        End Function

        ''' <summary>
        ''' The header only: each parser's flag is set to leave the line items out.
        ''' </summary>
        Private Shared Function parseOrder(sageVersion As Integer, orderNumber As Integer, row As Byte()) As SalesOrder
            ' Case Else covers only version 31, because readOrdersFromDataFile has already
            ' rejected every code outside 19 to 31.
            Select Case sageVersion
                Case 19 : Return LedgerRecordReader.BuildSalesOrder(orderNumber, row, True)
                Case 20 : Return SageRecordParser.ReadSalesOrder(orderNumber, row, True)
                Case 21 : Return SageRecordParser3.ParseSalesOrder(orderNumber, row, True)
                Case 22 : Return RecordParser.ParseSalesOrder(orderNumber, row, True)
                Case 23 : Return SageRecordParser4.ParseSalesOrder(orderNumber, row, True)
                Case 24 : Return RecordParsers.ParseSalesOrder(orderNumber, row, True)
                Case 25 : Return SageRecordParser2.ParseSalesOrder(orderNumber, row, True)
                Case 26 : Return SageRecordReader.BuildSalesOrder(orderNumber, row, True)
                Case 27 : Return SageRecordMapper.MapSalesOrder(orderNumber, row, True)
                Case 28 : Return RecordMapper.ReadSalesOrder(orderNumber, row, True)
                Case 29 : Return RecordLoader.LoadSalesOrder(orderNumber, row, True)
                Case 30 : Return SageRecordMapper2.ParseSalesOrder(orderNumber, row, True)
                Case Else : Return RecordParser2.ParseSalesOrder(orderNumber, row, True)
            End Select
        End Function

    End Class

End Module
