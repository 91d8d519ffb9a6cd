Module SalesOrderFunctions

    ''' <summary>
    ''' Read from the ledger-document data file by the per-version parsers; the shared header
    ''' fields live in LedgerDocument.
    ''' </summary>
    <Serializable()>
    Public Class SalesOrder
        Inherits LedgerDocumentFunctions.LedgerDocument

        Friend Shared Property DATA_FILE_NAME As String = "SAORDER"
        Friend Shared Property DATA_FILE_TYPE As Integer = Sage50FileLayout.Sage50AccountsDtaFile.SAORDER

        Private Shared salesOrdersLock As New Object
        Private Shared salesOrders As List(Of SalesOrder) = Nothing

        ''' <summary>
        ''' The records of the data file, read once and kept; forceReload reads the file again.
        ''' </summary>
        Friend Shared Function getSalesOrders(ByVal connectionMode As Constants.ConnectionMode, ByVal forceReload As Boolean, ByVal loadingMode As Constants.LoadingMode) As List(Of SalesOrder)
            SyncLock salesOrdersLock
                If forceReload OrElse salesOrders Is Nothing Then
                    salesOrders = LoadAllBatches(AddressOf loadBatchFromSageFile).Cast(Of SalesOrder).ToList()
                End If
                Return salesOrders
            End SyncLock
        End Function

        ''' <summary>
        ''' Up to 999 records from the given record number on. The order number is read from the record.
        ''' </summary>
        Friend Shared Function loadBatchFromSageFile(nextRecordNumberToLoad As Integer) As SageDataBatch
            Return LoadBatch(nextRecordNumberToLoad, Nothing, 0, DATA_FILE_NAME, DATA_FILE_TYPE, Nothing, Nothing, AddressOf getDocumentNumberFromRecord, AddressOf getSalesOrderFromDtaRecord)
        End Function

        ''' <summary>
''' The document number, the Int32 in front of the account reference at byte 4.
''' </summary>
Friend Shared Function getDocumentNumberFromRecord(dataFileRow As Byte()) As Object
    Return Sage50FileLayout.ReadInt32(dataFileRow, 0)
End Function

        ''' <summary>
        ''' Reads one record with the parser of the data version; a deleted record gives Nothing.
        ''' </summary>
        Friend Shared Function getSalesOrderFromDtaRecord(ByVal sageVersion As Integer, dataFileRow As Byte(), ByVal indexKey As Object, ByVal dataFileRecordNumber As Integer, ByVal isDataCacheLoad As Boolean) As SageDataObject
            Dim result As SalesOrder = Nothing
            Try
                Select Case sageVersion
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
                Return Nothing
            End Try
            If result IsNot Nothing Then result.RecordNumber = dataFileRecordNumber
            Return result
        End Function

        Public Overrides Function toCode() As String
            Return CStr(ORDER_NUMBER)
        End Function

        Friend Overrides Function getRecordNumber() As Integer
            Return RecordNumber
        End Function

        Public Overrides Function Clone() As Object
            Dim clonedObject As New SalesOrder
            clonedObject.cloneSharedProperties(Me)
            Return clonedObject
        End Function

    End Class

End Module
