''' <summary>
''' A transaction header (audit trail header) of 004, read from the header data file; its splits
''' are 004's own SplitData.
''' </summary>
<Serializable()>
Public Class HeaderData
    Inherits SageDataObject

    Public Property ACCOUNT_REF As String
    Public Property AMOUNT_PAID As Decimal
    Public Property BANK_CODE As String
    Public Property [DATE] As Date
    Public Property DATE_DUE As Date
    Public Property DELETED_FLAG As Short
    Public Property DETAILS As String
    Public Property EURO_GROSS As Decimal
    Public Property FIRST_SPLIT As Integer
    Public Property FOREIGN_AMOUNT_PAID As Decimal
    Public Property FOREIGN_GROSS As Decimal
    Public Property FOREIGN_NET_AMOUNT As Decimal
    Public Property FOREIGN_RATE As Decimal
    Public Property FOREIGN_TAX_AMOUNT As Decimal
    Public Property INV_REF As String
    Public Property ISP_REFERENCE As String
    Public Property LAST_SPLIT As Integer
    Public Property NET_AMOUNT As Decimal
    Public Property NEXT_ACCOUNT As Integer
    Public Property NEXT_BANK As Integer
    Public Property NO_OF_SPLIT As Integer
    Public Property PAID_FLAG As Short
    Public Property POSTED_DATE As Date
    Public Property PREV_ACCOUNT As Integer
    Public Property PREV_BANK As Integer
    Public Property RECORD_MODIFY_DATE As Date
    Public Property TAX_AMOUNT As Decimal
    Public Property UNIQUE_REF As Integer
    Public Property numberOfDaysOutstanding As Integer
    Public Property outstandingAmount As Decimal
    Public Property outstandingAmountForeign As Decimal
    Public Property type As String
    Public Property typeAsSdoInteger As Integer
    Public Property typeName As String
    Public Property username As String
    Public Property RecordNumber As Integer
    Friend Property fullyLoaded As Boolean

    ''' <summary>
    ''' Maps each of the 18 transaction types to its description. sdoIntegerToType also uses these
    ''' keys as the set of recognised types, so a type that is missing here gets empty labels.
    ''' </summary>
    Private Shared ReadOnly typeNames As New Dictionary(Of TransactionFunctions.TransactionTypes, String) From {
        {TransactionFunctions.TransactionTypes.sdoSI, "Sales Invoice"}, {TransactionFunctions.TransactionTypes.sdoSC, "Sales Credit"},
        {TransactionFunctions.TransactionTypes.sdoSR, "Sales Receipt"}, {TransactionFunctions.TransactionTypes.sdoSA, "Sales Receipt on Account"},
        {TransactionFunctions.TransactionTypes.sdoSD, "Sales Discount"}, {TransactionFunctions.TransactionTypes.sdoPI, "Purchase Invoice"},
        {TransactionFunctions.TransactionTypes.sdoPC, "Purchase Credit"}, {TransactionFunctions.TransactionTypes.sdoPP, "Purchase Payment"},
        {TransactionFunctions.TransactionTypes.sdoPA, "Purchase Payment on Account"}, {TransactionFunctions.TransactionTypes.sdoPD, "Purchase Discount"},
        {TransactionFunctions.TransactionTypes.sdoBP, "Bank Payment"}, {TransactionFunctions.TransactionTypes.sdoBR, "Bank Receipt"},
        {TransactionFunctions.TransactionTypes.sdoCP, "Cash Payment"}, {TransactionFunctions.TransactionTypes.sdoCR, "Cash Receipt"},
        {TransactionFunctions.TransactionTypes.sdoJD, "Journal Debit"}, {TransactionFunctions.TransactionTypes.sdoJC, "Journal Credit"},
        {TransactionFunctions.TransactionTypes.sdoVP, "Credit Card Payment"}, {TransactionFunctions.TransactionTypes.sdoVR, "Credit Card Receipt"}}

    ''' <summary>
    ''' The short code (the TransactionTypes name without "sdo") and description of a stored type
    ''' number; a number with no type gives empty texts.
    ''' </summary>
    Friend Shared Function sdoIntegerToType(typeAsSdoInteger As Integer) As TransactionFunctions.TransactionTypeLabel
        ' Casting an Integer to the enum always succeeds, even for a number that matches no
        ' member. That is why the ContainsKey check below is what filters out unknown numbers.
        Dim transactionType As TransactionFunctions.TransactionTypes = CType(typeAsSdoInteger, TransactionFunctions.TransactionTypes)
        If Not typeNames.ContainsKey(transactionType) Then
            Return New TransactionFunctions.TransactionTypeLabel(String.Empty, String.Empty)
        End If
        ' The code is the enum member name minus its first three characters. For example, sdoSI
        ' gives the code "SI" with the description "Sales Invoice".
        Return New TransactionFunctions.TransactionTypeLabel(transactionType.ToString().Substring(3), typeNames(transactionType))
    End Function

    ''' <summary>
    ''' loadBatchFromSageFile reads these shared settings on every batch. Changing them redirects
    ''' every later header load.
    ''' </summary>
    Friend Shared Property DATA_FILE_NAME As String = "HEADER"
    Friend Shared Property DATA_FILE_TYPE As Integer = Sage50FileLayout.Sage50AccountsDtaFile.HEADER

    ''' <summary>
    ''' getHeaders and setHeaderData hold this lock while they replace the cached list.
    ''' isHeaderListLoaded reads the field without taking it.
    ''' </summary>
    Private Shared headersLock As New Object
    Private Shared headers As List(Of HeaderData) = Nothing

    ''' <summary>
    ''' The records of the data file, read once and kept; forceReload reads the file again.
    ''' </summary>
    Friend Shared Function getHeaders(ByVal connectionMode As Constants.ConnectionMode, ByVal forceReload As Boolean) As List(Of HeaderData)
        SyncLock headersLock
            ' The first call, or any call with forceReload, reads the whole file by calling
            ' loadBatchFromSageFile batch after batch. Cast requires every loaded object to be a
            ' HeaderData. A reload assigns a new list, so callers still holding the old list keep
            ' the old records.
            If forceReload OrElse headers Is Nothing Then
                headers = LoadAllBatches(AddressOf loadBatchFromSageFile).Cast(Of HeaderData).ToList()
            End If
            ' The shared list itself is returned, not a copy. Changes a caller makes to it are
            ' seen by every later caller.
            Return headers
        End SyncLock
    End Function

    Friend Shared Function isHeaderListLoaded() As Boolean
        ' This only reports whether some list has been set, by a load or by setHeaderData. It says
        ' nothing about whether that list matches the file.
        Return headers IsNot Nothing
    End Function

    ''' <summary>
    ''' The headers read back from the data cache; Nothing keeps the list held.
    ''' </summary>
    Friend Shared Sub setHeaderData(newHeaders As List(Of HeaderData))
        ' A Nothing argument is ignored, so an earlier loaded list stays in place instead of being
        ' cleared.
        If newHeaders IsNot Nothing Then
            SyncLock headersLock
                headers = newHeaders
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' The transactions of a request, with their splits, as 004's own headers.
    ''' </summary>
    Friend Shared Function fromTransportHeaderDataList(transportHeaders As List(Of TransportClasses.HeaderData)) As List(Of HeaderData)
        ' The transport objects are converted by a JSON round trip, so properties are matched by
        ' name. Transport properties with no match are dropped, and unmatched HeaderData
        ' properties keep their defaults. fullyLoaded is not public, so it is not serialized and
        ' stays False.
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of HeaderData))(Newtonsoft.Json.JsonConvert.SerializeObject(transportHeaders))
    End Function

    Friend Function linkPurchaseInvoicesToPurchaseOrders() As Boolean
        ' The work is passed to PurchaseOrderProcessing with this header. The Boolean it returns
        ' is handed back unchanged.
        Return PurchaseOrderProcessing.LinkSplitsToPurchaseOrders(Me)
    End Function

    ''' <summary>
    ''' Up to 999 records from the given record number on. The account reference is read from the record.
    ''' </summary>
    Friend Shared Function loadBatchFromSageFile(nextRecordNumberToLoad As Integer) As SageDataBatch
        ' Two callbacks are passed. getAccountRefFromHeader supplies the index key for each
        ' record, and getHeaderDataFromDtaRecord builds the object from that key and the record
        ' bytes.
        Return LoadBatch(nextRecordNumberToLoad, Nothing, 0, DATA_FILE_NAME, DATA_FILE_TYPE, Nothing, Nothing, AddressOf getAccountRefFromHeader, AddressOf getHeaderDataFromDtaRecord)
    End Function

    ''' <summary>
''' The account reference, the 8 bytes after the type byte.
''' </summary>
Friend Shared Function getAccountRefFromHeader(dataFileRow As Byte()) As Object
    ' Trim removes the padding of the fixed 8-byte field. For example, "ABC01   " becomes "ABC01",
    ' so keys compare without trailing blanks.
    Return Sage50FileLayout.ReadCp1252String(dataFileRow, 1, 8).Trim
End Function

    ''' <summary>
    ''' Reads one record with the parser of the data version; a deleted record gives Nothing.
    ''' </summary>
    Friend Shared Function getHeaderDataFromDtaRecord(ByVal sageVersion As Integer, dataFileRow As Byte(), ByVal indexKey As Object, ByVal dataFileRecordNumber As Integer, ByVal isDataCacheLoad As Boolean) As SageDataObject
        ' For any data version outside 21 to 31, no case matches and result stays Nothing. The
        ' caller then sees the same result as for a skipped record.
        Dim result As HeaderData = Nothing
        Try
            Select Case sageVersion
                ' indexKey is the account reference produced by getAccountRefFromHeader for this
                ' same row.
                Case 21 : result = SageRecordParser3.ParseHeader(CStr(indexKey), dataFileRow)
                Case 22 : result = RecordParser.ParseHeaderData(CStr(indexKey), dataFileRow)
                Case 23 : result = SageRecordParser4.ParseHeaderData(CStr(indexKey), dataFileRow)
                Case 24 : result = RecordParsers.ParseHeaderData(CStr(indexKey), dataFileRow)
                Case 25 : result = SageRecordParser2.ParseHeader(CStr(indexKey), dataFileRow)
                Case 26 : result = SageRecordReader.BuildHeader(CStr(indexKey), dataFileRow)
                Case 27 : result = SageRecordMapper.MapHeader(CStr(indexKey), dataFileRow)
                Case 28 : result = RecordMapper.ReadHeader(CStr(indexKey), dataFileRow)
                Case 29 : result = RecordLoader.LoadHeader(CStr(indexKey), dataFileRow)
                Case 30 : result = SageRecordMapper2.ParseHeaderData(CStr(indexKey), dataFileRow)
                Case 31 : result = RecordParser2.ParseHeaderData(CStr(indexKey), dataFileRow)
            End Select
        Catch ex As InvalidRecordException
            Return Nothing
        End Try
        ' The file position is stamped on after parsing, because the parsers receive only the key
        ' and the bytes. getRecordNumber then returns this position.
        If result IsNot Nothing Then result.RecordNumber = dataFileRecordNumber
        Return result
    End Function

    Public Overrides Function toCode() As String
        ' A header's code is its UNIQUE_REF as text. For example, 1234 gives "1234".
        Return CStr(UNIQUE_REF)
    End Function

    Friend Overrides Function getRecordNumber() As Integer
        Return RecordNumber
    End Function

End Class
