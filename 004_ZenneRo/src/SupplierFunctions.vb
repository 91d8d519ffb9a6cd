Module SupplierFunctions

    ''' <summary>
    ''' A purchase-ledger account, read from the supplier data file by the per-version parsers.
    ''' </summary>
    <Serializable()>
    Public Class SupplierCode
        Inherits SageDataObject

        Public Property ACCOUNT_MANAGER As String
        Public Property ACCOUNT_ON_HOLD As Byte
        Public Property ACCOUNT_REF As String
        Public Property ACCOUNT_STATUS As Short
        Public Property ADDRESS_1 As String
        Public Property ADDRESS_2 As String
        Public Property ADDRESS_3 As String
        Public Property ADDRESS_4 As String
        Public Property ADDRESS_5 As String
        Public Property ANALYSIS_1 As String
        Public Property ANALYSIS_2 As String
        Public Property ANALYSIS_3 As String
        Public Property ANALYSIS_4 As String
        Public Property ANALYSIS_5 As String
        Public Property ANALYSIS_6 As String
        Public Property BACS As Byte
        Public Property BALANCE As Double
        Public Property BANK_ACCOUNT_NAME As String
        Public Property BANK_ACCOUNT_NUMBER As String
        Public Property BANK_ADDITIONAL_REF1 As String
        Public Property BANK_ADDITIONAL_REF2 As String
        Public Property BANK_ADDITIONAL_REF3 As String
        Public Property BANK_ADDRESS_1 As String
        Public Property BANK_ADDRESS_2 As String
        Public Property BANK_ADDRESS_3 As String
        Public Property BANK_ADDRESS_4 As String
        Public Property BANK_ADDRESS_5 As String
        Public Property BANK_BICSWIFT As String
        Public Property BANK_IBAN As String
        Public Property BANK_NAME As String
        Public Property BANK_ROLL_NUMBER As String
        Public Property BANK_SORT_CODE As String
        Public Property BUILD_SOCIETY_REF As String
        Public Property CONTACT_NAME As String
        Public Property COUNTRY_CODE As String
        Public Property CREDIT_LIMIT As Decimal
        Public Property CREDIT_MTH1 As Decimal
        Public Property CREDIT_MTH10 As Decimal
        Public Property CREDIT_MTH11 As Decimal
        Public Property CREDIT_MTH12 As Decimal
        Public Property CREDIT_MTH2 As Decimal
        Public Property CREDIT_MTH3 As Decimal
        Public Property CREDIT_MTH4 As Decimal
        Public Property CREDIT_MTH5 As Decimal
        Public Property CREDIT_MTH6 As Decimal
        Public Property CREDIT_MTH7 As Decimal
        Public Property CREDIT_MTH8 As Decimal
        Public Property CREDIT_MTH9 As Decimal
        Public Property CREDIT_POSITION As Short
        Public Property CURRENCY As Integer
        Public Property DEF_FUND_NUMBER As Integer
        Public Property DEF_NOM_CODE As String
        Public Property DEF_TAX_CODE As Short
        Public Property DEPT_NUMBER As Short
        Public Property DISCOUNT_RATE As Double
        Public Property E_MAIL As String
        Public Property E_MAIL2 As String
        Public Property E_MAIL3 As String
        Public Property E_MAIL4 As String
        Public Property E_MAIL5 As String
        Public Property E_MAIL6 As String
        Public Property FIRST_HEADER As Integer
        Public Property INACTIVE_FLAG As Byte
        Public Property INVOICE_MTH1 As Decimal
        Public Property INVOICE_MTH10 As Decimal
        Public Property INVOICE_MTH11 As Decimal
        Public Property INVOICE_MTH12 As Decimal
        Public Property INVOICE_MTH2 As Decimal
        Public Property INVOICE_MTH3 As Decimal
        Public Property INVOICE_MTH4 As Decimal
        Public Property INVOICE_MTH5 As Decimal
        Public Property INVOICE_MTH6 As Decimal
        Public Property INVOICE_MTH7 As Decimal
        Public Property INVOICE_MTH8 As Decimal
        Public Property INVOICE_MTH9 As Decimal
        Public Property LAST_HEADER As Integer
        Public Property LAST_INV_DATE As Date
        Public Property LAST_PAY_DATE As Date
        Public Property NAME As String
        Public Property NO_OF_HEADER As Integer
        Public Property OVERRIDE_PRODUCT_NOMINAL As Byte
        Public Property OVERRIDE_PRODUCT_TAX As Byte
        Public Property PAYMENT_CF As Decimal
        Public Property PAYMENT_DUE_DAYS As Short
        Public Property PAYMENT_DUE_FROM As Integer
        Public Property PAYMENT_MTH1 As Decimal
        Public Property PAYMENT_MTH10 As Decimal
        Public Property PAYMENT_MTH11 As Decimal
        Public Property PAYMENT_MTH12 As Decimal
        Public Property PAYMENT_MTH2 As Decimal
        Public Property PAYMENT_MTH3 As Decimal
        Public Property PAYMENT_MTH4 As Decimal
        Public Property PAYMENT_MTH5 As Decimal
        Public Property PAYMENT_MTH6 As Decimal
        Public Property PAYMENT_MTH7 As Decimal
        Public Property PAYMENT_MTH8 As Decimal
        Public Property PAYMENT_MTH9 As Decimal
        Public Property PAYMENT_TYPE As Integer
        Public Property PRICE_LIST_REF As String
        Public Property RECEIPT_MTH1 As Decimal
        Public Property RECEIPT_MTH10 As Decimal
        Public Property RECEIPT_MTH11 As Decimal
        Public Property RECEIPT_MTH12 As Decimal
        Public Property RECEIPT_MTH2 As Decimal
        Public Property RECEIPT_MTH3 As Decimal
        Public Property RECEIPT_MTH4 As Decimal
        Public Property RECEIPT_MTH5 As Decimal
        Public Property RECEIPT_MTH6 As Decimal
        Public Property RECEIPT_MTH7 As Decimal
        Public Property RECEIPT_MTH8 As Decimal
        Public Property RECEIPT_MTH9 As Decimal
        Public Property SALES_REP As String
        Public Property SETTLEMENT_DISC_RATE As Double
        Public Property SETTLEMENT_DUE_DAYS As Short
        Public Property TELEPHONE As String
        Public Property TELEPHONE_2 As String
        Public Property TRADE_CONTACT As String
        Public Property VAT_REG_NUMBER As String
        Public Property WWW As String
        Public Property new_ACCOUNT_REF As String
        Public Property new_INACTIVE_FLAG As Byte
        Public Property new_NAME As String
        Public Property RecordNumber As Integer
        Friend Property fullyLoaded As Boolean

        Friend Shared Property DATA_FILE_NAME As String = "PURCHASE"
        Friend Shared Property DATA_FILE_TYPE As Integer = Sage50FileLayout.Sage50AccountsDtaFile.PURCHASE

        Private Shared supplierCodesLock As New Object
        Private Shared supplierCodes As List(Of SupplierCode) = Nothing

        ''' <summary>
        ''' The records of the data file, read once and kept; forceReload reads the file again.
        ''' </summary>
        Friend Shared Function getSupplierCodes(ByVal connectionMode As Constants.ConnectionMode, ByVal forceReload As Boolean, ByVal restrict As Boolean, ByVal includeInactive As Boolean, ByVal onlyWithEmail As Boolean, ByVal allowedList As List(Of String), ByVal dataRestrictionRules As Object) As List(Of SupplierCode)
            SyncLock supplierCodesLock
                If forceReload OrElse supplierCodes Is Nothing Then
                    supplierCodes = LoadAllBatches(AddressOf loadBatchFromSageFile).Cast(Of SupplierCode).ToList()
                End If
                Return supplierCodes
            End SyncLock
        End Function

        ''' <summary>
        ''' Up to 999 records from the given record number on. The account reference is read from the record.
        ''' </summary>
        Friend Shared Function loadBatchFromSageFile(nextRecordNumberToLoad As Integer) As SageDataBatch
            Return LoadBatch(nextRecordNumberToLoad, Nothing, 0, DATA_FILE_NAME, DATA_FILE_TYPE, Nothing, Nothing, AddressOf getAccountRefFromRecord, AddressOf getSupplierCodeFromDtaRecord)
        End Function

        ''' <summary>
''' The account reference, the first 8 bytes of an account record as in the customer file.
''' </summary>
Friend Shared Function getAccountRefFromRecord(dataFileRow As Byte()) As Object
    Return Sage50FileLayout.ReadCp1252String(dataFileRow, 0, 8).Trim
End Function

        ''' <summary>
        ''' Reads one record with the parser of the data version; a deleted record gives Nothing.
        ''' </summary>
        Friend Shared Function getSupplierCodeFromDtaRecord(ByVal sageVersion As Integer, dataFileRow As Byte(), ByVal indexKey As Object, ByVal dataFileRecordNumber As Integer, ByVal isDataCacheLoad As Boolean) As SageDataObject
            Dim result As SupplierCode = Nothing
            Try
                Select Case sageVersion
                    Case 21 : result = SageRecordParser3.ParseSupplier(dataFileRow, CStr(indexKey))
                    Case 22 : result = RecordParser.ParseSupplier(dataFileRow, CStr(indexKey))
                    Case 23 : result = SageRecordParser4.ParseSupplierCode(dataFileRow, CStr(indexKey))
                    Case 24 : result = RecordParsers.ParseSupplierCode(dataFileRow, CStr(indexKey))
                    Case 25 : result = SageRecordParser2.ParseSupplier(dataFileRow, CStr(indexKey))
                    Case 26 : result = SageRecordReader.BuildSupplier(dataFileRow, CStr(indexKey))
                    Case 27 : result = SageRecordMapper.MapSupplier(dataFileRow, CStr(indexKey))
                    Case 28 : result = RecordMapper.ReadSupplier(dataFileRow, CStr(indexKey))
                    Case 29 : result = RecordLoader.LoadSupplier(dataFileRow, CStr(indexKey))
                    Case 30 : result = SageRecordMapper2.ParseSupplier(dataFileRow, CStr(indexKey))
                    Case 31 : result = RecordParser2.ParseSupplier(dataFileRow, CStr(indexKey))
                End Select
            Catch ex As InvalidRecordException
                Return Nothing
            End Try
            If result IsNot Nothing Then result.RecordNumber = dataFileRecordNumber
            Return result
        End Function

        Public Overrides Function toCode() As String
            Return ACCOUNT_REF
        End Function

        Friend Overrides Function getRecordNumber() As Integer
            Return RecordNumber
        End Function

    End Class

End Module
