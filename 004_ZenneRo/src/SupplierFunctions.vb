Imports System.Reflection
Imports AdvantageCommonCode

''' <summary>
''' Suppliers (purchase ledger accounts), read from the accounts data files for product versions
''' 21 to 31, each version with its own record parser.
''' </summary>
Module SupplierFunctions

    ''' <summary>
    ''' One supplier record, plus a cache of all suppliers shared by every caller. The shared list
    ''' and dictionary hold the same objects and are replaced together under supplierLock by
    ''' setSupplierCodes. Whichever of getSupplierCodes or findByAccountRef runs first fills them
    ''' from the data file.
    ''' </summary>
    <Serializable()>
    <Obfuscation(Exclude:=True, Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Public Class SupplierCode
        Inherits SageDataObject

        ''' <summary>
        ''' The cache key column a supplier is fetched by.
        ''' </summary>
        Friend Const indx_SUPP_CODE As String = "ACCOUNT_REF"

        ''' <summary>
        ''' Guards supplierList and supplierDictionary: every read and every replacement of either
        ''' collection in this class happens inside SyncLock on this object.
        ''' </summary>
        Private Shared supplierLock As New Object
        ''' <summary>
        ''' The list keeps the order the suppliers were given in, for enumeration and filtering. The
        ''' dictionary below indexes the same objects by ACCOUNT_REF. Both stay Nothing until
        ''' setSupplierCodes first runs.
        ''' </summary>
        Private Shared supplierList As List(Of SupplierCode) = Nothing
        Private Shared supplierDictionary As Dictionary(Of String, SupplierCode) = Nothing
        ''' <summary>
        ''' Set to True only after both collections are fully built, so True means they are
        ''' non-Nothing. Nothing in this class sets it back to False.
        ''' </summary>
        Private Shared supplierListLoaded As Boolean = False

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
        Public Property BALANCE As Decimal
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
        Public Property CURRENCY As Byte
        Public Property DEF_FUND_NUMBER As Integer
        Public Property DEF_NOM_CODE As String
        Public Property DEF_TAX_CODE As Short
        Public Property DEPT_NUMBER As Short
        Public Property DISCOUNT_RATE As Decimal
        Public Property E_MAIL As String
        Public Property E_MAIL2 As String
        Public Property E_MAIL3 As String
        Public Property E_MAIL4 As String
        Public Property E_MAIL5 As String
        Public Property E_MAIL6 As String
        Public Property FIRST_HEADER As Integer
        ''' <summary>
        ''' getSupplierCodes treats 0 as active and any other value as inactive.
        ''' </summary>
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
        Public Property PAYMENT_DUE_FROM As UShort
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
        Public Property PAYMENT_TYPE As Byte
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
        Public Property SETTLEMENT_DISC_RATE As Decimal
        Public Property SETTLEMENT_DUE_DAYS As Short
        Public Property TELEPHONE As String
        Public Property TELEPHONE_2 As String
        Public Property TRADE_CONTACT As String
        Public Property VAT_REG_NUMBER As String
        Public Property WWW As String
        ''' <summary>
        ''' The 1-based position of the record in the data file. It is set after parsing by
        ''' readSuppliersFromDataFile or getSupplierCodeFromDtaRecord, and getRecordNumber returns
        ''' it.
        ''' </summary>
        Public Property RecordNumber As Integer
        ''' <summary>
        ''' setSupplierCodes overwrites this for every supplier it keeps, using the flag its caller
        ''' passes.
        ''' </summary>
        Friend Property fullyLoaded As Boolean
        Friend Property new_ACCOUNT_REF As String
        Friend Property new_NAME As String
        Friend Property new_INACTIVE_FLAG As Byte

        ''' <summary>
        ''' The supplier's code is its account reference, the same key the dictionary is indexed by.
        ''' </summary>
        Public Overrides Function toCode() As String
            Return ACCOUNT_REF
        End Function

        Friend Overrides Function getRecordNumber() As Integer
            Return RecordNumber
        End Function

        ''' <summary>
        ''' True once setSupplierCodes has run with a list that was not Nothing.
        ''' </summary>
        Friend Shared Function isSupplierListLoaded() As Boolean
            Return supplierListLoaded
        End Function

        ''' <summary>
        ''' Replaces the list; a later supplier with a reference already seen is dropped.
        ''' </summary>
        Friend Shared Sub setSupplierCodes(suppliers As List(Of SupplierCode), fullyLoadedValueToSetForAll As Boolean)
            ' A Nothing list leaves the existing cache and the loaded flag as they were.
            If suppliers Is Nothing Then Exit Sub
            SyncLock supplierLock
                ' New collections are built rather than the old ones cleared, so no entry from a
                ' previous load survives a replacement.
                supplierList = New List(Of SupplierCode)
                supplierDictionary = New Dictionary(Of String, SupplierCode)
                For Each s As SupplierCode In suppliers
                    ' Suppliers with no reference are skipped, and for duplicates the first one in
                    ' input order wins. With references A, B, A the list becomes A, B, and the
                    ' second A is neither flagged nor added.
                    If s.ACCOUNT_REF IsNot Nothing AndAlso Not supplierDictionary.ContainsKey(s.ACCOUNT_REF) Then
                        s.fullyLoaded = fullyLoadedValueToSetForAll
                        supplierList.Add(s)
                        supplierDictionary.Add(s.ACCOUNT_REF, s)
                    End If
                Next
                supplierListLoaded = True
            End SyncLock
        End Sub

        ''' <summary>
        ''' The suppliers, active ones only unless includeInactive; with restrict, only those in
        ''' allowedAccountRefs.
        ''' </summary>
        Friend Shared Function getSupplierCodes(connectionMode As Constants.ConnectionMode, forceReload As Boolean, includeInactive As Boolean,
                                                fullyLoaded As Boolean, restrict As Boolean, allowedAccountRefs As List(Of String),
                                                excludedAccountRefs As List(Of String)) As List(Of SupplierCode)
            ' Any load happens before this method takes the lock, because setSupplierCodes takes
            ' the lock itself. The caller's fullyLoaded value only matters when a load happens
            ' here.
            If forceReload OrElse Not supplierListLoaded Then setSupplierCodes(readSuppliersFromDataFile(), fullyLoaded)
            SyncLock supplierLock
                ' Each filter passes every supplier when its switch is off or its list is Nothing.
                ' Example: includeInactive False, restrict True, allowed {A, B}, excluded {B},
                ' over A active, B active, C inactive, gives only A. ToList copies the result, so
                ' the caller can enumerate it after the lock is released.
                Return supplierList.Where(Function(s) (includeInactive OrElse s.INACTIVE_FLAG = 0) AndAlso
                                                      (Not restrict OrElse allowedAccountRefs Is Nothing OrElse allowedAccountRefs.Contains(s.ACCOUNT_REF)) AndAlso
                                                      (excludedAccountRefs Is Nothing OrElse Not excludedAccountRefs.Contains(s.ACCOUNT_REF))).ToList()
            End SyncLock
        End Function

        Friend Shared Function findByAccountRef(accountRef As String) As SupplierCode
            ' A first use here loads with fullyLoaded True, whereas getSupplierCodes passes on its
            ' caller's flag.
            If Not supplierListLoaded Then setSupplierCodes(readSuppliersFromDataFile(), True)
            SyncLock supplierLock
                Dim found As SupplierCode = Nothing
                ' A Nothing reference returns Nothing without consulting the dictionary, which
                ' would throw on a null key. The lookup uses the dictionary's default comparer, so
                ' it is case-sensitive.
                If accountRef IsNot Nothing Then supplierDictionary.TryGetValue(accountRef, found)
                Return found
            End SyncLock
        End Function

        ''' <summary>
        ''' The supplier's record number in the data file, 0 when there is no such supplier.
        ''' </summary>
        Friend Shared Function getRecordNumberFromIndexByDirectFileAccess(accountRef As String) As Integer
            ' Reads and parses the whole file again, bypassing the cache, so the number reflects
            ' the file as it is now. It throws RecoverableException for the same unsupported
            ' versions that readSuppliersFromDataFile rejects.
            Dim found As SupplierCode = readSuppliersFromDataFile().FirstOrDefault(Function(s) s.ACCOUNT_REF = accountRef)
            Return If(found Is Nothing, 0, found.RecordNumber)
        End Function

        ''' <summary>
        ''' LoadBatch is given this file name and layout. readSuppliersFromDataFile uses the literal
        ''' PURCHASE.DTA with the same layout value instead.
        ''' </summary>
        Friend Shared Property DATA_FILE_NAME As String = "PURCHASE"

        Friend Shared Property DATA_FILE_TYPE As Integer = Sage50FileLayout.Sage50AccountsDtaFile.PURCHASE

        ''' <summary>
        ''' Up to 999 records from the given record number on. The account reference is read from the record.
        ''' </summary>
        Friend Shared Function loadBatchFromSageFile(nextRecordNumberToLoad As Integer) As SageDataBatch
            ' getAccountRefFromRecord extracts the key from a raw row, and
            ' getSupplierCodeFromDtaRecord turns a row into a supplier.
            Return LoadBatch(nextRecordNumberToLoad, Nothing, 0, DATA_FILE_NAME, DATA_FILE_TYPE, Nothing, Nothing, AddressOf getAccountRefFromRecord, AddressOf getSupplierCodeFromDtaRecord)
        End Function

        ''' <summary>
''' The account reference, the first 8 bytes of an account record as in the customer file.
''' </summary>
Friend Shared Function getAccountRefFromRecord(dataFileRow As Byte()) As Object
    ' Decodes 8 bytes from offset 0 as Windows-1252 text and trims them, so a reference shorter
    ' than 8 characters comes back without its padding.
    Return Sage50FileLayout.ReadCp1252String(dataFileRow, 0, 8).Trim
End Function

        ''' <summary>
        ''' Reads one record with the parser of the data version; a deleted record gives Nothing.
        ''' </summary>
        Friend Shared Function getSupplierCodeFromDtaRecord(ByVal sageVersion As Integer, dataFileRow As Byte(), ByVal indexKey As Object, ByVal dataFileRecordNumber As Integer, ByVal isDataCacheLoad As Boolean) As SageDataObject
            ' Stays Nothing when no case matches. Versions outside 21 to 31 therefore give Nothing
            ' here, not the exception readSuppliersFromDataFile throws.
            Dim result As SupplierCode = Nothing
            Try
                Select Case sageVersion
                    ' CStr of a Nothing key gives Nothing, which is then passed to the parser.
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
                ' Only InvalidRecordException is turned into Nothing; any other parser exception
                ' reaches the caller.
                Return Nothing
            End Try
            ' The record number comes from the caller rather than from the row.
            If result IsNot Nothing Then result.RecordNumber = dataFileRecordNumber
            Return result
        End Function

        Private Shared Function readSuppliersFromDataFile() As List(Of SupplierCode)
            ' The version is checked before the file is opened, so an unsupported version fails
            ' without reading anything.
            Dim sageVersion As Integer = SageAccountsSession.GetProductCode()
            If sageVersion < 21 OrElse sageVersion > 31 Then
                Throw New RecoverableException("Suppliers cannot be read from accounts version " & sageVersion & ".")
            End If
            Dim suppliers As New List(Of SupplierCode)
            Dim rows As List(Of Byte()) = RecordFile.OpenRecords("PURCHASE.DTA", Sage50FileLayout.Sage50AccountsDtaFile.PURCHASE, -1, -1)
            ' i starts at 1, so RecordNumber is the 1-based file position. With rows r1, deleted,
            ' r3, the suppliers get 1 and 3, and the rejected row leaves a gap.
            For i As Integer = 1 To rows.Count
                ' The same 8-byte extraction as getAccountRefFromRecord, written out here rather
                ' than called.
                Dim accountRef As String = Sage50FileLayout.ReadCp1252String(rows(i - 1), 0, 8).Trim
                Try
                    Dim supplier As SupplierCode = parseSupplier(sageVersion, rows(i - 1), accountRef)
                    supplier.RecordNumber = i
                    suppliers.Add(supplier)
                Catch ex As InvalidRecordException
                    ' A deleted or blank record keeps its record number but is not a supplier.
                End Try
            Next
            Return suppliers
        End Function

        ''' <summary>
        ''' Unlike getSupplierCodeFromDtaRecord, Case Else sends every unlisted version, including
        ''' 31, to the version-31 parser. readSuppliersFromDataFile only calls this method with 21
        ''' to 31.
        ''' </summary>
        Private Shared Function parseSupplier(sageVersion As Integer, row As Byte(), accountRef As String) As SupplierCode
            Select Case sageVersion
                Case 21 : Return SageRecordParser3.ParseSupplier(row, accountRef)
                Case 22 : Return RecordParser.ParseSupplier(row, accountRef)
                Case 23 : Return SageRecordParser4.ParseSupplierCode(row, accountRef)
                Case 24 : Return RecordParsers.ParseSupplierCode(row, accountRef)
                Case 25 : Return SageRecordParser2.ParseSupplier(row, accountRef)
                Case 26 : Return SageRecordReader.BuildSupplier(row, accountRef)
                Case 27 : Return SageRecordMapper.MapSupplier(row, accountRef)
                Case 28 : Return RecordMapper.ReadSupplier(row, accountRef)
                Case 29 : Return RecordLoader.LoadSupplier(row, accountRef)
                Case 30 : Return SageRecordMapper2.ParseSupplier(row, accountRef)
                Case Else : Return RecordParser2.ParseSupplier(row, accountRef)
            End Select
        End Function

    End Class

End Module
