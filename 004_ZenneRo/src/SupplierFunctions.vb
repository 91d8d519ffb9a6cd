''' <summary>
''' Purchase-ledger suppliers.
''' </summary>
Friend Module SupplierFunctions

    ''' <summary>
    ''' A supplier record of the purchase ledger. The shared list is filled through setSupplierCodes
    ''' and looked up by account reference.
    ''' </summary>
    <Serializable>
    <System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class SupplierCode
        Inherits SageDataObject

        ''' <summary>The key column that Database.Fetch looks suppliers up by.</summary>
        Friend Const indx_SUPP_CODE As String = "ACCOUNT_REF"

        Private Shared suppliers As List(Of SupplierCode) = Nothing
        Private Shared supplierLookup As Dictionary(Of String, SupplierCode) = Nothing
        Private Shared suppliersLoaded As Boolean = False
        Private Shared ReadOnly supplierLock As New Object

        Public Property ACCOUNT_REF As String
        Public Property ACCOUNT_ON_HOLD As Byte
        Public Property ACCOUNT_STATUS As Short
        Public Property ADDRESS_1 As String
        Public Property ADDRESS_2 As String
        Public Property ADDRESS_3 As String
        Public Property ADDRESS_4 As String
        Public Property ADDRESS_5 As String
        Public Property ANALYSIS_1 As String
        Public Property ANALYSIS_2 As String
        Public Property ANALYSIS_3 As String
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
        Public Property CURRENCY As Byte
        Public Property DEF_FUND_NUMBER As Integer
        Public Property DEF_NOM_CODE As String
        Public Property DEF_TAX_CODE As Short
        Public Property DEPT_NUMBER As Short
        Public Property DISCOUNT_RATE As Decimal
        Public Property E_MAIL As String
        Public Property E_MAIL2 As String
        Public Property E_MAIL3 As String
        Public Property INACTIVE_FLAG As Byte
        Public Property FIRST_HEADER As Integer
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
        Public Property BACS As Byte
        Public Property PAYMENT_TYPE As Short
        Public Property TRADE_CONTACT As String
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

        Friend Shared Function isSupplierListLoaded() As Boolean
            Return suppliersLoaded
        End Function

        ''' <summary>
        ''' Replaces the shared list. A Nothing list leaves it as it is; the first supplier of an
        ''' account reference is the one looked up.
        ''' </summary>
        Friend Shared Sub setSupplierCodes(newSuppliers As List(Of SupplierCode), fullyLoadedValueToSetForAll As Boolean)
            If newSuppliers Is Nothing Then Return
            SyncLock supplierLock
                suppliers = newSuppliers
                supplierLookup = New Dictionary(Of String, SupplierCode)
                For Each s As SupplierCode In newSuppliers
                    s.fullyLoaded = fullyLoadedValueToSetForAll
                    If s.ACCOUNT_REF IsNot Nothing AndAlso Not supplierLookup.ContainsKey(s.ACCOUNT_REF.Trim) Then supplierLookup.Add(s.ACCOUNT_REF.Trim, s)
                Next
                suppliersLoaded = True
            End SyncLock
        End Sub

        ''' <summary>
        ''' The loaded suppliers, active ones only unless includeInactive is set; an empty list before
        ''' setSupplierCodes has run.
        ''' </summary>
        Friend Shared Function getSupplierCodes(connectionMode As Constants.ConnectionMode, forceReload As Boolean, fullyLoad As Boolean, includeInactive As Boolean, restrict As Boolean, allowedList As List(Of String), restrictionRules As DataLoadFunctions.RestrictionRules) As List(Of SupplierCode)
            SyncLock supplierLock
                If suppliers Is Nothing Then Return New List(Of SupplierCode)
                Return suppliers.Where(Function(s) (includeInactive OrElse s.INACTIVE_FLAG = 0) AndAlso (Not restrict OrElse allowedList Is Nothing OrElse allowedList.Contains(s.ACCOUNT_REF))).ToList
            End SyncLock
        End Function

        ''' <summary>The supplier of an account reference, or Nothing.</summary>
        Friend Shared Function findByAccountRef(accountRef As String) As SupplierCode
            If accountRef Is Nothing Then Return Nothing
            SyncLock supplierLock
                Dim found As SupplierCode = Nothing
                If supplierLookup IsNot Nothing Then supplierLookup.TryGetValue(accountRef.Trim, found)
                Return found
            End SyncLock
        End Function

        Friend Shared Function getSupplierByAccountRef(accountRef As String) As SupplierCode
            Return findByAccountRef(accountRef)
        End Function

        ''' <summary>The record number of a supplier, 0 when the account reference is unknown.</summary>
        Friend Shared Function getRecordNumberFromIndexByDirectFileAccess(accountRef As String) As Integer
            Dim found As SupplierCode = findByAccountRef(accountRef)
            Return If(found Is Nothing, 0, found.RecordNumber)
        End Function

    End Class

End Module
