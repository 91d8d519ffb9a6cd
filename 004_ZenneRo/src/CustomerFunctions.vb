Imports System.Reflection
Imports AdvantageCommonCode

''' <summary>
''' Customers (sales ledger accounts) and the customer request messages. The list is read from the
''' accounts data files for product versions 21 to 31, each version with its own record parser.
''' </summary>
Module CustomerFunctions

    Friend Enum WhereClauseComparisonOperator
        ''' <summary>
        ''' As the first member this is 0, the value any unset field of this enum type holds, such
        ''' as CustomerRequestMessage.comparisonOperator when a request leaves it out.
        ''' </summary>
        UNSPECIFIED
        EQUALS
        NOT_EQUALS
        GREATER_THAN
        GREATER_THAN_OR_EQUAL_TO
        LESS_THAN
        LESS_THAN_OR_EQUAL_TO
        [LIKE]
        [IN]
        GREATER_THAN_OTHER_COLUMN
        LESS_THAN_OTHER_COLUMN
    End Enum

    Public Enum SalesAssistantTemplateTypes
        SALES_ORDER_PDF
        INVOICE_PDF
        COVERING_EMAIL_SALES_ORDER
        COVERING_EMAIL_INVOICE
        INTERNAL_EMAIL_SALES_ORDER
        INTERNAL_EMAIL_INVOICE
    End Enum

    <Serializable()>
    Public Class SalesAssistantEmailTemplate
        Public Property id As Integer
        Public Property templateType As SalesAssistantTemplateTypes
        Public Property name As String
        Public Property subject As String
        Public Property header As String
        Public Property html As String
        Public Property footer As String
    End Class

    <Serializable()>
    Public Class SalesConsultant
        Public Property name As String
        Public Property initials As String
        Public Property emailAddress As String
    End Class

    ''' <summary>
    ''' A customer request (message types 5 and 6/1); the field names are the JSON keys of the
    ''' client's CustomerRequestMessage.
    ''' </summary>
    <Serializable()>
    Public Class CustomerRequestMessage
        ''' <summary>
        ''' Holds 2 whenever nothing sets it, for example when an incoming request carries no
        ''' version.
        ''' </summary>
        Public Property version As Integer = 2
        Public Property command As String
        Public Property licence As Licencing.Licence
        Public Property user As Licencing.User
        Public Property accountRef As String
        Public Property companyName As String
        Public Property partialMatchesAllowed As Boolean
        Public Property punctuationAllowed As Boolean
        Public Property customer As Customer
        Public Property transactionType As Object
        ''' <summary>
        ''' Unlike the properties around it, this one is Friend rather than Public.
        ''' </summary>
        Friend Property comparisonOperator As WhereClauseComparisonOperator
        Public Property onlyUnpaid As Boolean
        Public Property invoice As SalesInvoiceFunctions.Invoice
        Public Property salesOrder As SalesOrderFunctions.SalesOrder
        Public Property templateType As SalesAssistantTemplateTypes
        Public Property theEmailTemplate As SalesAssistantEmailTemplate
        Public Property salesConsultants As List(Of SalesConsultant)
        ''' <summary>
        ''' Stays True unless the sender sets it to False.
        ''' </summary>
        Public Property isAdvantageRequest As Boolean = True
    End Class

    <Serializable()>
    Public Class CustomerMessage
        Public Property accountInformation As Customer
        Public Property accountActivity As List(Of HeaderData)
        Public Property companies As List(Of Customer)
        Public Property nominals As List(Of NominalFunctions.NominalCode)
        Public Property taxCodes As List(Of TaxFunctions.TaxCode)
        Public Property currencies As List(Of CurrencyFunctions.Currency)
        Public Property projects As List(Of ProjectFunctions.Project)
        Public Property theEmailTemplate As SalesAssistantEmailTemplate
        Public Property salesConsultants As List(Of SalesConsultant)
        Public Property pdfContent As Byte()
        ''' <summary>
        ''' A response counts as failed until the code answering it sets this to True.
        ''' </summary>
        Public Property operationSucceeded As Boolean = False
        Public Property errorMessage As String
    End Class

    ''' <summary>
    ''' One sales ledger account with the fields of its data record, plus a shared cache of all
    ''' accounts that every finder below reads and that setCustomers replaces as a whole.
    ''' </summary>
    <Serializable()>
    <Obfuscation(Exclude:=True, Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Public Class Customer
        Inherits SageDataObject

        ''' <summary>
        ''' The cache key column a customer is fetched by.
        ''' </summary>
        Friend Const indx_CUSTOMER_CODE As String = "ACCOUNT_REF"

        ''' <summary>
        ''' Every read and change of customerList and customerDictionary happens under this lock, so
        ''' the two always hold the same customer objects.
        ''' </summary>
        Private Shared customerLock As New Object
        ''' <summary>
        ''' The cached customers in data-file order; getCustomers and findByAnalysis1 scan it.
        ''' </summary>
        Private Shared customerList As List(Of Customer) = Nothing
        ''' <summary>
        ''' The same customers keyed by ACCOUNT_REF, for the exact lookups of findByAccountRef.
        ''' </summary>
        Private Shared customerDictionary As Dictionary(Of String, Customer) = Nothing
        ''' <summary>
        ''' Set to True only by setCustomers and never set back to False here; until then each
        ''' finder triggers loadCustomers.
        ''' </summary>
        Private Shared customerListLoaded As Boolean = False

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
        ''' <summary>
        ''' GetCcCustomers treats a value above zero as an outstanding balance; zero or a credit
        ''' balance counts as none.
        ''' </summary>
        Public Property BALANCE As Decimal
        Public Property CONTACT_NAME As String
        Public Property COUNTRY_CODE As String
        ''' <summary>
        ''' CalculateAgingTotals reports this as the credit limit on a reminder.
        ''' </summary>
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
        Public Property CUSTOMER_CODE As String
        Public Property DEF_NOM_CODE As String
        Public Property DEF_TAX_CODE As Short
        Public Property DEL_ADDRESS_1 As String
        Public Property DEL_ADDRESS_2 As String
        Public Property DEL_ADDRESS_3 As String
        Public Property DEL_ADDRESS_4 As String
        Public Property DEL_ADDRESS_5 As String
        Public Property DEL_NAME As String
        Public Property DEPT_NUMBER As Short
        Public Property DISCOUNT_RATE As Decimal
        Public Property DISCOUNT_TYPE As Byte
        ''' <summary>
        ''' E_MAIL, E_MAIL2 and E_MAIL3 are the fields a contact's linked value of 1, 2 or 3 selects
        ''' in ProcessCcCustomer; E_MAIL4 to E_MAIL6 cannot be linked that way.
        ''' </summary>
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
        Public Property RECORD_CREATE_DATE As Date
        Public Property RECORD_MODIFY_DATE As Date
        Public Property SALES_REP As String
        Public Property SETTLEMENT_DISC_RATE As Decimal
        Public Property SETTLEMENT_DUE_DAYS As Short
        Public Property TELEPHONE As String
        Public Property TELEPHONE_2 As String
        Public Property TRADER_FOREIGN_BALANCE As Decimal
        Public Property VAT_REG_NUMBER As String
        Public Property WWW As String
        ''' <summary>
        ''' The 1-based position of the record in the data file; a customer can also be selected for
        ''' reminders by this number.
        ''' </summary>
        Public Property RecordNumber As Integer
        ''' <summary>
        ''' setCustomers gives every customer it keeps the same value; a full load from the data
        ''' file sets True.
        ''' </summary>
        Friend Property fullyLoaded As Boolean
        Friend Property new_ACCOUNT_REF As String
        Friend Property new_NAME As String
        Friend Property new_INACTIVE_FLAG As Byte

        Public Sub New()
        End Sub

        ''' <summary>
        ''' A customer of the order system: its id is kept in ANALYSIS_1, where findByAnalysis1
        ''' looks for it.
        ''' </summary>
        Friend Sub New(source As IxnorexCustomerTO)
            ' If this is Nothing, setCustomers passes the customer over, and findByAccountRef
            ' cannot return it.
            ACCOUNT_REF = source.sageAccNo
            NAME = source.company
            ADDRESS_1 = source.addressOne
            ADDRESS_2 = source.addressTwo
            ADDRESS_3 = source.addressThree
            ADDRESS_4 = source.addressFour
            ADDRESS_5 = source.addressFive
            E_MAIL = source.email
            ' Trim drops the space left by a missing part: an empty first name and "Smith" give "
            ' Smith", stored as "Smith".
            CONTACT_NAME = Trim(source.contactFirstName & " " & source.contactLastName)
            ' The same applies here: a dial code with no number keeps just the dial code.
            TELEPHONE = Trim(source.dialCode & " " & source.telephoneNumber)
            ' The Boolean becomes the 1 or 0 byte the field holds.
            ACCOUNT_ON_HOLD = CByte(If(source.onCreditHold, 1, 0))
            ' Stored as text, so findByAnalysis1 must be given the same text form of the id.
            ANALYSIS_1 = CStr(source.ipaCustId)
        End Sub

        ''' <summary>
        ''' The code of a customer is its account reference, the same key the cache dictionary uses.
        ''' </summary>
        Public Overrides Function toCode() As String
            Return ACCOUNT_REF
        End Function

        ''' <summary>
        ''' Returns the 1-based data-file position set when the record was read.
        ''' </summary>
        Friend Overrides Function getRecordNumber() As Integer
            Return RecordNumber
        End Function

        ''' <summary>
        ''' Gives the due days as text, so 30 gives "30".
        ''' </summary>
        Friend Function getPaymentDueFromText() As String
            Return CStr(PAYMENT_DUE_DAYS)
        End Function

        ''' <summary>
        ''' Reports the state without loading, unlike the finders, which load on first use.
        ''' </summary>
        Friend Shared Function isCustomerListLoaded() As Boolean
            Return customerListLoaded
        End Function

        ''' <summary>
        ''' Replaces the list; a later customer with a reference already seen is dropped.
        ''' </summary>
        Friend Shared Sub setCustomers(customers As List(Of Customer), fullyLoadedValueToSetForAll As Boolean, isDataCacheLoad As Boolean)
            ' Nothing leaves the current cache and its loaded flag exactly as they were.
            If customers Is Nothing Then Exit Sub
            SyncLock customerLock
                ' Fresh collections are built, so no customer from the previous cache survives
                ' unless it is in the new list.
                customerList = New List(Of Customer)
                customerDictionary = New Dictionary(Of String, Customer)
                For Each c As Customer In customers
                    ' A customer with no reference is skipped, and a repeated reference keeps its
                    ' first customer: references A, B and A leave the list A, B.
                    If c.ACCOUNT_REF IsNot Nothing AndAlso Not customerDictionary.ContainsKey(c.ACCOUNT_REF) Then
                        c.fullyLoaded = fullyLoadedValueToSetForAll
                        customerList.Add(c)
                        customerDictionary.Add(c.ACCOUNT_REF, c)
                    End If
                Next
                ' Set even when the list is empty, so an empty data file does not cause a reload
                ' on every call.
                customerListLoaded = True
            End SyncLock
        End Sub

        Friend Shared Function getCustomers(connectionMode As Constants.ConnectionMode, forceReload As Boolean, includeInactive As Boolean,
                                            loadingMode As Constants.LoadingMode, allowedAccountRefs As List(Of String)) As List(Of Customer)
            ' Loading happens before the lock is taken; forceReload re-reads the data file even
            ' when a cache exists.
            If forceReload OrElse Not customerListLoaded Then loadCustomers()
            SyncLock customerLock
                ' Inactive means any non-zero INACTIVE_FLAG. A Nothing allowedAccountRefs applies
                ' no filter, while an empty list returns no customers. ToList gives the caller its
                ' own list, but the customer objects are the cached ones.
                Return customerList.Where(Function(c) (includeInactive OrElse c.INACTIVE_FLAG = 0) AndAlso
                                                      (allowedAccountRefs Is Nothing OrElse allowedAccountRefs.Contains(c.ACCOUNT_REF))).ToList()
            End SyncLock
        End Function

        Friend Shared Function findByAccountRef(accountRef As String) As Customer
            If Not customerListLoaded Then loadCustomers()
            SyncLock customerLock
                Dim found As Customer = Nothing
                ' The guard matters because TryGetValue throws on a Nothing key. The match is
                ' exact and case-sensitive, so "abc01" does not find "ABC01".
                If accountRef IsNot Nothing Then customerDictionary.TryGetValue(accountRef, found)
                Return found
            End SyncLock
        End Function

        Friend Shared Function findByAnalysis1(value As String) As Customer
            If Not customerListLoaded Then loadCustomers()
            SyncLock customerLock
                ' A linear scan that returns the first match in file order. Visual Basic's string
                ' equality treats Nothing and "" as equal, so a search for "" finds the first
                ' customer whose ANALYSIS_1 is empty or Nothing.
                Return customerList.FirstOrDefault(Function(c) c.ANALYSIS_1 = value)
            End SyncLock
        End Function

        ''' <summary>
        ''' Customers whose name equals the given one, ignoring case; with partial matches, whose name
        ''' contains it; without punctuation, compared with punctuation removed from both.
        ''' </summary>
        Friend Shared Function findByCompanyName(companyName As String, partialMatchesAllowed As Boolean, punctuationAllowed As Boolean) As List(Of Customer)
            If Not customerListLoaded Then loadCustomers()
            ' Both sides go through comparable. For example, "a.c.m.e." and "ACME" both become
            ' "ACME" when punctuation is not allowed.
            Dim wanted As String = comparable(companyName, punctuationAllowed)
            SyncLock customerLock
                Return customerList.Where(Function(c)
                                              Dim name As String = comparable(c.NAME, punctuationAllowed)
                                              ' With partial matches an empty search text matches
                                              ' every customer, since every name contains "".
                                              Return If(partialMatchesAllowed, name.Contains(wanted), name = wanted)
                                          End Function).ToList()
            End SyncLock
        End Function

        Private Shared Function comparable(text As String, punctuationAllowed As Boolean) As String
            ' A Nothing text becomes "", and case is removed by upper-casing both sides.
            Dim result As String = If(text, String.Empty).Trim().ToUpperInvariant()
            ' Only characters that Char.IsPunctuation reports are removed, such as "." and "&";
            ' spaces and symbols like "+" stay.
            If Not punctuationAllowed Then result = New String(result.Where(Function(ch) Not Char.IsPunctuation(ch)).ToArray())
            Return result
        End Function

        ''' <summary>
        ''' An unused 8-character reference made from the letters and digits of the name: the first
        ''' eight, or the first six and a two-digit number, counting up from 01.
        ''' </summary>
        Friend Shared Function generateUniqueAccountRefFromName(name As String) As String
            ' Only letters and digits remain, upper-cased: "Acme Trading Ltd." becomes
            ' "ACMETRADINGLTD".
            Dim letters As String = New String(If(name, String.Empty).ToUpperInvariant().Where(Function(ch) Char.IsLetterOrDigit(ch)).ToArray())
            Dim candidate As String = Left(letters, 8)
            Dim counter As Integer = 1
            ' The first candidate is "ACMETRAD". If it is taken, the loop tries "ACMETR01", then
            ' "ACMETR02", and so on. A name with no letters or digits starts the loop with an
            ' empty candidate, which gives "01", "02" and so on.
            Do While candidate = String.Empty OrElse customerCodeListContainsAccountRef(candidate)
                candidate = Left(letters, 6) & counter.ToString("00")
                counter += 1
            Loop
            Return candidate
        End Function

        Friend Shared Function customerCodeListContainsAccountRef(accountRef As String) As Boolean
            ' Goes through findByAccountRef, so it loads the cache if needed and compares
            ' case-sensitively.
            Return findByAccountRef(accountRef) IsNot Nothing
        End Function

        Friend Sub ensureCustomerIsInList()
            If Not customerListLoaded Then loadCustomers()
            SyncLock customerLock
                ' A customer already cached under this reference is kept; this object does not
                ' replace it.
                If Not customerDictionary.ContainsKey(ACCOUNT_REF) Then
                    customerList.Add(Me)
                    customerDictionary.Add(ACCOUNT_REF, Me)
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Writing a customer goes through the accounts package's own interface, which is not part
        ''' of this build; the call fails as a refused write does.
        ''' </summary>
        Friend Sub createSalesRecord()
            Throw New RecoverableException("The accounts package did not accept the new customer " & ACCOUNT_REF & ".")
        End Sub

        ''' <summary>
        ''' Fails the same way as createSalesRecord, whatever createIfMissing is.
        ''' </summary>
        Friend Sub updateSalesRecord(createIfMissing As Boolean)
            Throw New RecoverableException("The accounts package did not accept the changes to customer " & ACCOUNT_REF & ".")
        End Sub

        ''' <summary>
        ''' loadBatchFromSageFile passes this name and DATA_FILE_TYPE on to LoadBatch.
        ''' </summary>
        Friend Shared Property DATA_FILE_NAME As String = "SALES"

        Friend Shared Property DATA_FILE_TYPE As Integer = Sage50FileLayout.Sage50AccountsDtaFile.SALES

        ''' <summary>
        ''' Up to 999 customers from the given record number on. Each record carries its own
        ''' account reference.
        ''' </summary>
        Friend Shared Function loadBatchFromSageFile(nextRecordNumberToLoad As Integer) As SageDataBatch
            ' getCustomerFromDtaRecord is handed over as the reader LoadBatch applies to each
            ' record.
            Return LoadBatch(nextRecordNumberToLoad, Nothing, 0, DATA_FILE_NAME, DATA_FILE_TYPE, Nothing, Nothing, Nothing, AddressOf getCustomerFromDtaRecord)
        End Function

        ''' <summary>
        ''' Reads one record with the parser of the data version; a deleted record gives Nothing.
        ''' </summary>
        Friend Shared Function getCustomerFromDtaRecord(ByVal sageVersion As Integer, dataFileRow As Byte(), ByVal indexKey As Object, ByVal dataFileRecordNumber As Integer, ByVal isDataCacheLoad As Boolean) As SageDataObject
            Dim result As Customer = Nothing
            Try
                ' A version outside 21 to 31 matches no case, leaves result as Nothing, and so is
                ' treated like a deleted record.
                Select Case sageVersion
                    Case 21 : result = SageRecordParser3.ParseCustomer(dataFileRow)
                    Case 22 : result = RecordParser.ParseCustomer(dataFileRow)
                    Case 23 : result = SageRecordParser4.ParseCustomer(dataFileRow)
                    Case 24 : result = RecordParsers.ParseCustomer(dataFileRow)
                    Case 25 : result = SageRecordParser2.ParseCustomer(dataFileRow)
                    Case 26 : result = SageRecordReader.BuildCustomer(dataFileRow)
                    Case 27 : result = SageRecordMapper.MapCustomer(dataFileRow)
                    Case 28 : result = RecordMapper.ReadCustomer(dataFileRow)
                    Case 29 : result = RecordLoader.LoadCustomer(dataFileRow)
                    Case 30 : result = SageRecordMapper2.ParseCustomer(dataFileRow)
                    Case 31 : result = RecordParser2.ParseCustomer(dataFileRow)
                End Select
            Catch ex As InvalidRecordException
                Return Nothing
            End Try
            ' The number comes from the batch reader, so the customer keeps its place in the file.
            If result IsNot Nothing Then result.RecordNumber = dataFileRecordNumber
            Return result
        End Function

        Private Shared Sub loadCustomers()
            ' A full read replaces the whole cache and marks every customer fullyLoaded.
            setCustomers(readCustomersFromDataFile(), True, False)
        End Sub

        Private Shared Function readCustomersFromDataFile() As List(Of Customer)
            Dim sageVersion As Integer = SageAccountsSession.GetProductCode()
            ' The version is checked before the file is opened, which is what lets parseCustomer
            ' use Case Else for 31.
            If sageVersion < 21 OrElse sageVersion > 31 Then
                Throw New RecoverableException("Customers cannot be read from accounts version " & sageVersion & ".")
            End If
            Dim customers As New List(Of Customer)
            Dim rows As List(Of Byte()) = RecordFile.OpenRecords("SALES.DTA", Sage50FileLayout.Sage50AccountsDtaFile.SALES, -1, -1)
            ' i is the 1-based record number for rows(i - 1). A skipped invalid row leaves a gap:
            ' if row 2 is invalid, row 3 still gets RecordNumber 3.
            For i As Integer = 1 To rows.Count
                Try
                    Dim row As Customer = parseCustomer(sageVersion, rows(i - 1))
                    row.RecordNumber = i
                    customers.Add(row)
                Catch ex As InvalidRecordException
                    ' A deleted or blank record keeps its record number but is not a customer.
                End Try
            Next
            Return customers
        End Function

        ''' <summary>
        ''' Picks the parser of the data version, as getCustomerFromDtaRecord does. Here every
        ''' version not listed, 31 included, goes to the last parser, since the caller has already
        ''' limited the range.
        ''' </summary>
        Private Shared Function parseCustomer(sageVersion As Integer, row As Byte()) As Customer
            Select Case sageVersion
                Case 21 : Return SageRecordParser3.ParseCustomer(row)
                Case 22 : Return RecordParser.ParseCustomer(row)
                Case 23 : Return SageRecordParser4.ParseCustomer(row)
                Case 24 : Return RecordParsers.ParseCustomer(row)
                Case 25 : Return SageRecordParser2.ParseCustomer(row)
                Case 26 : Return SageRecordReader.BuildCustomer(row)
                Case 27 : Return SageRecordMapper.MapCustomer(row)
                Case 28 : Return RecordMapper.ReadCustomer(row)
                Case 29 : Return RecordLoader.LoadCustomer(row)
                Case 30 : Return SageRecordMapper2.ParseCustomer(row)
                ' Reached only for 31, because readCustomersFromDataFile rejects anything outside
                ' 21 to 31.
                Case Else : Return RecordParser2.ParseCustomer(row)
            End Select
        End Function

    End Class

End Module
