''' <summary>
''' Sales-ledger customers and the sales-assistant types their callers use.
''' </summary>
Friend Module CustomerFunctions

    Public Enum WhereClauseComparisonOperator
        UNSPECIFIED
        EQUALS
        NOT_EQUALS
        [LIKE]
        [IN]
        GREATER_THAN
        GREATER_THAN_OR_EQUAL_TO
        GREATER_THAN_OTHER_COLUMN
        LESS_THAN
        LESS_THAN_OR_EQUAL_TO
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

    ''' <summary>
    ''' A customer record of the sales ledger. The shared list is filled through setCustomers (from the
    ''' data cache or a load) and looked up by account reference.
    ''' </summary>
    <Serializable>
    <System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class Customer
        Inherits SageDataObject

        ''' <summary>The key column that Database.Fetch looks customers up by.</summary>
        Friend Const indx_CUSTOMER_CODE As String = "ACCOUNT_REF"

        Private Shared customers As List(Of Customer) = Nothing
        Private Shared customerLookup As Dictionary(Of String, Customer) = Nothing
        Private Shared customersLoaded As Boolean = False
        Private Shared ReadOnly customerLock As New Object

        Public Property ACCOUNT_REF As String
        Public Property ACCOUNT_ON_HOLD As Byte
        Public Property ACCOUNT_STATUS As Short
        Public Property ADDRESS_1 As String
        Public Property ADDRESS_2 As String
        Public Property ADDRESS_3 As String
        Public Property ADDRESS_4 As String
        Public Property ADDRESS_5 As String
        Public Property BALANCE As Decimal
        Public Property ANALYSIS_1 As String
        Public Property ANALYSIS_2 As String
        Public Property ANALYSIS_3 As String
        Public Property CONTACT_NAME As String
        Public Property COUNTRY_CODE As String
        Public Property CURRENCY As Byte
        Public Property DEF_NOM_CODE As String
        Public Property DEF_TAX_CODE As Short
        Public Property DEL_NAME As String
        Public Property DEL_ADDRESS_1 As String
        Public Property DEL_ADDRESS_2 As String
        Public Property DEL_ADDRESS_3 As String
        Public Property DEL_ADDRESS_4 As String
        Public Property DEL_ADDRESS_5 As String
        Public Property DEPT_NUMBER As Short
        Public Property DISCOUNT_RATE As Decimal
        Public Property DISCOUNT_TYPE As Byte
        Public Property E_MAIL As String
        Public Property E_MAIL2 As String
        Public Property E_MAIL3 As String
        Public Property FIRST_HEADER As Integer
        Public Property INACTIVE_FLAG As Byte
        Public Property LAST_HEADER As Integer
        Public Property LAST_INV_DATE As Date
        Public Property LAST_PAY_DATE As Date
        Public Property NAME As String
        Public Property NO_OF_HEADER As Integer
        Public Property OVERRIDE_PRODUCT_NOMINAL As Byte
        Public Property OVERRIDE_PRODUCT_TAX As Byte
        Public Property PRICE_LIST_REF As String
        Public Property SETTLEMENT_DISC_RATE As Decimal
        Public Property SETTLEMENT_DUE_DAYS As Short
        Public Property TELEPHONE As String
        Public Property TELEPHONE_2 As String
        Public Property TRADER_FOREIGN_BALANCE As Decimal
        Public Property VAT_REG_NUMBER As String
        Public Property WWW As String
        Public Property ACCOUNT_MANAGER As String
        Public Property CREDIT_LIMIT As Decimal
        Public Property CREDIT_MTH1 As Decimal
        Public Property CREDIT_MTH2 As Decimal
        Public Property CREDIT_MTH3 As Decimal
        Public Property CREDIT_MTH4 As Decimal
        Public Property CREDIT_MTH5 As Decimal
        Public Property CREDIT_MTH6 As Decimal
        Public Property CREDIT_MTH7 As Decimal
        Public Property CREDIT_MTH8 As Decimal
        Public Property CREDIT_MTH9 As Decimal
        Public Property CREDIT_MTH10 As Decimal
        Public Property CREDIT_MTH11 As Decimal
        Public Property CREDIT_MTH12 As Decimal
        Public Property CREDIT_POSITION As Short
        Public Property INVOICE_MTH1 As Decimal
        Public Property INVOICE_MTH2 As Decimal
        Public Property INVOICE_MTH3 As Decimal
        Public Property INVOICE_MTH4 As Decimal
        Public Property INVOICE_MTH5 As Decimal
        Public Property INVOICE_MTH6 As Decimal
        Public Property INVOICE_MTH7 As Decimal
        Public Property INVOICE_MTH8 As Decimal
        Public Property INVOICE_MTH9 As Decimal
        Public Property INVOICE_MTH10 As Decimal
        Public Property INVOICE_MTH11 As Decimal
        Public Property INVOICE_MTH12 As Decimal
        Public Property PAYMENT_CF As Decimal
        Public Property PAYMENT_DUE_DAYS As Short
        Public Property PAYMENT_DUE_FROM As Short
        Public Property PAYMENT_MTH1 As Decimal
        Public Property PAYMENT_MTH2 As Decimal
        Public Property PAYMENT_MTH3 As Decimal
        Public Property PAYMENT_MTH4 As Decimal
        Public Property PAYMENT_MTH5 As Decimal
        Public Property PAYMENT_MTH6 As Decimal
        Public Property PAYMENT_MTH7 As Decimal
        Public Property PAYMENT_MTH8 As Decimal
        Public Property PAYMENT_MTH9 As Decimal
        Public Property PAYMENT_MTH10 As Decimal
        Public Property PAYMENT_MTH11 As Decimal
        Public Property PAYMENT_MTH12 As Decimal
        Public Property RECEIPT_MTH1 As Decimal
        Public Property RECEIPT_MTH2 As Decimal
        Public Property RECEIPT_MTH3 As Decimal
        Public Property RECEIPT_MTH4 As Decimal
        Public Property RECEIPT_MTH5 As Decimal
        Public Property RECEIPT_MTH6 As Decimal
        Public Property RECEIPT_MTH7 As Decimal
        Public Property RECEIPT_MTH8 As Decimal
        Public Property RECEIPT_MTH9 As Decimal
        Public Property RECEIPT_MTH10 As Decimal
        Public Property RECEIPT_MTH11 As Decimal
        Public Property RECEIPT_MTH12 As Decimal
        Public Property SALES_REP As String
        Public Property RECORD_CREATE_DATE As Date
        Public Property RECORD_MODIFY_DATE As Date
        Public Property ANALYSIS_4 As String
        Public Property ANALYSIS_5 As String
        Public Property ANALYSIS_6 As String
        Public Property E_MAIL4 As String
        Public Property E_MAIL5 As String
        Public Property E_MAIL6 As String
        Public Property RecordNumber As Integer
        Friend Property fullyLoaded As Boolean

        Public Overrides Function toCode() As String
            Return ACCOUNT_REF
        End Function

        Friend Overrides Function getRecordNumber() As Integer
            Return RecordNumber
        End Function

        Friend Shared Function isCustomerListLoaded() As Boolean
            Return customersLoaded
        End Function

        ''' <summary>
        ''' Replaces the shared list. A Nothing list leaves it as it is; the first customer of an
        ''' account reference is the one looked up.
        ''' </summary>
        Friend Shared Sub setCustomers(newCustomers As List(Of Customer), fullyLoadedValueToSetForAll As Boolean, markAsLoaded As Boolean)
            If newCustomers Is Nothing Then Return
            SyncLock customerLock
                customers = newCustomers
                customerLookup = New Dictionary(Of String, Customer)
                For Each c As Customer In newCustomers
                    c.fullyLoaded = fullyLoadedValueToSetForAll
                    If c.ACCOUNT_REF IsNot Nothing AndAlso Not customerLookup.ContainsKey(c.ACCOUNT_REF.Trim) Then customerLookup.Add(c.ACCOUNT_REF.Trim, c)
                Next
                customersLoaded = markAsLoaded
            End SyncLock
        End Sub

        ''' <summary>
        ''' The loaded customers, active ones only unless includeInactive is set; an empty list before
        ''' setCustomers has run.
        ''' </summary>
        Friend Shared Function getCustomers(connectionMode As Constants.ConnectionMode, forceReload As Boolean, includeInactive As Boolean, loadingMode As Constants.LoadingMode, allowedList As List(Of String)) As List(Of Customer)
            SyncLock customerLock
                If customers Is Nothing Then Return New List(Of Customer)
                Return customers.Where(Function(c) (includeInactive OrElse c.INACTIVE_FLAG = 0) AndAlso (allowedList Is Nothing OrElse allowedList.Contains(c.ACCOUNT_REF))).ToList
            End SyncLock
        End Function

        ''' <summary>The customer of an account reference, or Nothing.</summary>
        Friend Shared Function findByAccountRef(accountRef As String) As Customer
            If accountRef Is Nothing Then Return Nothing
            SyncLock customerLock
                Dim found As Customer = Nothing
                If customerLookup IsNot Nothing Then customerLookup.TryGetValue(accountRef.Trim, found)
                Return found
            End SyncLock
        End Function

        Friend Shared Function customerCodeListContainsAccountRef(accountRef As String) As Boolean
            Return findByAccountRef(accountRef) IsNot Nothing
        End Function

    End Class

    Public Class CustomerMessage
        Public Property operationSucceeded As Boolean
        Public Property errorMessage As String
    End Class

    Public Class SalesConsultant
        Public Property name As String
        Public Property emailAddress As String
    End Class

End Module
