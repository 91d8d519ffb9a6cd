' Defines the serializable data objects that carry accounting records, document attachments and
' command messages between client, server and COM callers. Request messages such as
' CustomerRequestMessage and GeneralRequestMessage carry a command plus the records it acts on,
' and CustomerMessage and GeneralResponseMessage carry results back. Records nest: an Invoice
' holds LineItem rows, a HeaderData holds SplitData rows, a Customer holds SageAddress entries,
' and a discount schedule holds its levels. Every class in the module is marked Serializable.
' Apart from a few constructor defaults the types hold data only and do no validation, so limits
' and consistency are the job of the code that fills and reads them.
Imports System.Reflection
Imports System.Runtime.InteropServices
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
Public Module TransportClasses
    ''' <summary>
    ''' An address row linked to a customer, supplier or company. The existing comments beside the
    ''' properties give a column name with a type and width, but nothing here trims or checks
    ''' lengths, so a name longer than the 35 noted for it passes through unchanged and any limit
    ''' must be applied where the record is written.
    ''' </summary>
    <ComVisible(True)>
    <Serializable()>
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming")>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    Public Class SageAddress
        ''' <summary>
        ''' sageAddressType and addressType are independent properties; setting one does not update
        ''' the other, so code that relies on both must set both.
        ''' </summary>
        Public Property sageAddressType As SageAddressTypes
        Public Property addressLine1 As String
        Public Property addressLine2 As String
        Public Property addressLine3 As String
        Public Property addressLine4 As String
        Public Property addressLine5 As String
        ' ADDRESS_NUMBER As L (4)
        Public Property addressNumber As Integer
        ' AD_ADD_TYPE As L (4)
        Public Property addressType As Integer
        ' AD_CONTACT As C (35)
        Public Property contact As String
        ' AD_COUNTRY As C (3)
        Public Property country As String
        ' AD_CUSTOMER As C (7)
        Public Property customer As String
        ' AD_DESCR As C (35)
        Public Property description As String
        ' AD_EMAIL As M (10)
        Public Property email As String
        ' AD_FAX As C (21)
        Public Property fax As String
        ' AD_NAME As C (35)
        Public Property name As String
        ' AD_NOTES As M (10)
        Public Property notes As String
        ' AD_ROLE As C (35)
        Public Property role As String
        ' AD_SUPPLIER As C (7)
        Public Property supplier As String
        ' AD_TAX_CODE As C (3)
        Public Property taxCode As String
        ' AD_TEL As C (21)
        Public Property telephone As String
        ' AD_TEL2 As C (21)
        Public Property telephone2 As String
        ' AD_VAT_REG_NO As C (20)
        Public Property vatNumber As String

    End Class

    ''' <summary>
    ''' Members are numbered from zero in declaration order (COMPANY = 0, CUSTOMER = 1, SUPPLIER =
    ''' 2), so inserting a member earlier would shift the numbers of those after it in any stored or
    ''' COM-passed value.
    ''' </summary>
    Public Enum SageAddressTypes
        COMPANY
        CUSTOMER
        SUPPLIER
    End Enum
    ''' <summary>
    ''' Invoice header whose property names follow upper-case column names. Several amounts appear
    ''' twice, once plain and once with a BASE_ prefix, alongside FOREIGN_RATE and EURO_RATE, and
    ''' nothing here derives one from another, so callers must keep them consistent themselves.
    ''' </summary>
    <ComVisible(True)>
    <Serializable()>
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming")>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    Public Class Invoice
        Public Property ACCOUNT_REF As String
        Public Property ADDRESS_1 As String
        Public Property ADDRESS_2 As String
        Public Property ADDRESS_3 As String
        Public Property ADDRESS_4 As String
        Public Property ADDRESS_5 As String
        Public Property AMOUNT_PREPAID As Double
        Public Property BANK_CODE As String
        Public Property BASE_AMOUNT_PAID As Double
        Public Property BASE_CARR_NET As Double
        Public Property BASE_CARR_TAX As Double
        Public Property BASE_NETVALUE_DISCOUNT As Double
        Public Property BASE_SETT_DISC_RATE As Double
        Public Property BASE_TOT_NET As Double
        Public Property BASE_TOT_TAX As Double
        Public Property CARR_DEPT_NUMBER As Integer
        Public Property CARR_NET As Double
        Public Property CARR_NOM_CODE As String
        Public Property CARR_TAX As Double
        Public Property CARR_TAX_CODE As Integer
        Public Property CONSIGNMENT_REF As String
        Public Property CONTACT_NAME As String
        Public Property COURIER As Integer
        ''' <summary>
        ''' CURRENCY and CURRENCY_USED are Byte, so they hold 0 to 255 only; assigning a larger
        ''' Integer raises an overflow exception at conversion.
        ''' </summary>
        Public Property CURRENCY As Byte
        Public Property CURRENCY_USED As Byte
        Public Property CUST_DISC_RATE As Double
        Public Property CUST_ORDER_NUMBER As String
        Public Property CUST_TEL_NUMBER As String
        Public Property DEF_TAX_CODE As Integer
        Public Property DEL_ADDRESS_1 As String
        Public Property DEL_ADDRESS_2 As String
        Public Property DEL_ADDRESS_3 As String
        Public Property DEL_ADDRESS_4 As String
        Public Property DEL_ADDRESS_5 As String
        Public Property DELETED_FLAG As Integer
        Public Property DELIVERY_NAME As String
        Public Property DISCOUNT_COMMENT1 As String
        Public Property DISCOUNT_COMMENT2 As String
        Public Property DISCOUNT_TYPE As Byte
        Public Property DUNS_NUMBER As String
        Public Property EURO_GROSS As Double
        Public Property EURO_RATE As Double
        Public Property EXTERNAL_USAGE As Integer
        Public Property FIRST_ITEM As Integer
        Public Property FOREIGN_GROSS As Double
        Public Property FOREIGN_RATE As Double
        Public Property GLOBAL_DEPT_NUMBER As Integer
        Public Property GLOBAL_DETAILS As String
        Public Property GLOBAL_NOM_CODE As String
        Public Property GLOBAL_TAX_CODE As Integer
        ''' <summary>
        ''' Date properties left unset keep Date's default value (Date.MinValue) rather than
        ''' Nothing, because Date is a value type.
        ''' </summary>
        Public Property INVOICE_DATE As Date
        Public Property INVOICE_NUMBER As Integer
        Public Property INVOICE_TYPE_CODE As Integer
        Public Property ITEMS_NET As Double
        Public Property ITEMS_TAX As Double
        Public Property LAST_NETVALUE_DISCOUNT As Double
        Public Property LAST_UPDATED As Date
        Public Property NAME As String
        Public Property NETVALUE_DESCRIPTION As String
        Public Property NETVALUE_DISCOUNT As Double
        Public Property NETVALUE_DISCOUNT_PERCENT As Double
        Public Property NOTES_1 As String
        Public Property NOTES_2 As String
        Public Property NOTES_3 As String
        Public Property ORDER_NUMBER As String
        Public Property PAYMENT_REF As String
        Public Property PAYMENT_TAX_CODE As Integer
        Public Property PAYMENT_TYPE As Integer
        Public Property POSTED_CODE As Byte
        Public Property PRACTICE_SOLUTIONS_REFN As String
        Public Property PRINTED_CODE As Byte
        Public Property QUOTE_EXPIRY As Date
        Public Property QUOTE_STATUS As Integer
        Public Property RECORD_CREATE_DATE As Date
        Public Property RECORD_DELETED As Integer
        Public Property RECORD_MODIFY_DATE As Date
        Public Property RECURRING_REFERENCE As String
        Public Property SEND_VIA_EMAIL As Byte
        Public Property SETTLEMENT_DISC_RATE As Double
        Public Property SETTLEMENT_DUE_DAYS As Integer
        Public Property STATUS As Byte
        Public Property TAKEN_BY As String
        Public Property TOTAL_BYTES As Integer
        Public Property UNALLOCATED_NETVALUE_DISCOUNT As Double
        ''' <summary>
        ''' invoiceLines has no initialiser, so it is Nothing on a new Invoice; code adding lines
        ''' must create the list first, and readers must allow for Nothing as well as an empty list.
        ''' </summary>
        Public Property invoiceLines As List(Of LineItem)

    End Class
    ''' <summary>
    ''' One line of an invoice, the element type of Invoice.invoiceLines.
    ''' </summary>
    <ComVisible(True)>
    <Serializable()>
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming")>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    Public Class LineItem
        Public Property ADD_DISC_RATE As Double
        Public Property BASE_FULL_NET As Double
        Public Property BASE_NET As Double
        Public Property BASE_NETVALUE_DISCOUNT As Double
        Public Property BASE_TAX As Double
        Public Property COMMENT_1 As String
        Public Property COMMENT_2 As String
        Public Property COST_CODE_ID As Integer
        Public Property DELIVERY_DATE As Date
        ''' <summary>
        ''' DEPT_NUMBER, ITEM_NUMBER and TAX_CODE are Short, unlike Integer counterparts on Invoice
        ''' such as CARR_DEPT_NUMBER, so copying an Invoice value above 32767 into them overflows.
        ''' </summary>
        Public Property DEPT_NUMBER As Short
        Public Property DESCRIPTION As String
        Public Property DISCOUNT_AMOUNT As Double
        Public Property DISCOUNT_RATE As Double
        Public Property DUE_DATE As Date
        Public Property EXT_ORDER_LINE_REF As Integer
        Public Property EXT_ORDER_REF As String
        Public Property FULL_NET_AMOUNT As Double
        Public Property FUND_NUMBER As Integer
        Public Property INVOICE_NUMBER As Integer
        Public Property ITEM_NUMBER As Short
        Public Property ITEMID As Integer
        Public Property JOB_REFERENCE As String
        Public Property NET_AMOUNT As Double
        Public Property NETVALUE_DISCOUNT As Double
        Public Property NETVALUE_DISCOUNT_ALLOCATED As Double
        Public Property NEXT_ITEM As Integer
        Public Property NOMINAL_CODE As String
        Public Property OFFSET As Integer
        Public Property PREV_ITEM As Integer
        Public Property PROJECT_ID As Integer
        Public Property QTY_ALLOCATED As Double
        Public Property QTY_DELIVERED As Double
        Public Property QTY_DESPATCH As Double
        Public Property QTY_INTRASTAT_CONFIRMED As Double
        Public Property QTY_INVOICED As Double
        Public Property QTY_ORDER As Double
        Public Property SERVICE_FILE As String
        Public Property SERVICE_FILE_SIZE As Integer
        Public Property SERVICE_FLAG As Byte
        Public Property SERVICE_ITEM_LINES As Integer
        Public Property STOCK_CODE As String
        Public Property TAX_AMOUNT As Double
        Public Property TAX_CODE As Short
        Public Property TAX_FLAG As Byte
        Public Property TAX_RATE As Double
        Public Property TEXT As String
        Public Property UNIT_OF_SALE As String
        Public Property UNIT_PRICE As Double
        Public Property serviceItemText As String
        ''' <summary>
        ''' Only three properties get non-default starting values; the rest keep type defaults
        ''' (Nothing for strings, zero for numbers, Date.MinValue for dates). A new LineItem
        ''' therefore reads UNIT_OF_SALE as an empty string rather than Nothing, TAX_CODE as 1
        ''' rather than 0, and DUE_DATE as the construction time.
        ''' </summary>
        Public Sub New()
            UNIT_OF_SALE = String.Empty
            TAX_CODE = 1
            ' Now() returns local time including the time of day, so DUE_DATE carries a time
            ' component and lines created at different moments get different values.
            DUE_DATE = Now()
        End Sub
    End Class
    ''' <summary>
    ''' Transaction header whose split lines live in splits. Its amounts are Decimal while SplitData
    ''' amounts are Double, so moving values between the two converts type and a Double can change
    ''' the last digits of a Decimal value.
    ''' </summary>
    <Serializable()>
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming")>
    <ComVisible(True)>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    Public Class HeaderData

        ''' <summary>
        ''' type, typeAsSdoInteger and typeName each describe the transaction type, and this class
        ''' does not keep them in step.
        ''' </summary>
        Public Property type As String
        Public Property typeAsSdoInteger As Integer
        Public Property typeName As String
        Public Property ACCOUNT_REF As String
        Public Property AMOUNT_PAID As Decimal
        ''' <summary>
        ''' The brackets are needed because Date is a Visual Basic keyword; callers and serializers
        ''' still see the property as DATE.
        ''' </summary>
        Public Property [DATE] As Date
        Public Property DATE_DUE As Date
        Public Property DELETED_FLAG As Short
        Public Property DETAILS As String
        Public Property FIRST_SPLIT As Integer
        Public Property INV_REF As String
        Public Property ISP_REFERENCE As String
        Public Property currencyCode As String
        Public Property currencyId As Integer
        Public Property exchangeRate As Double
        Public Property NET_AMOUNT As Decimal
        Public Property NEXT_ACCOUNT As Integer
        Public Property PREV_ACCOUNT As Integer
        Public Property ref As String
        Public Property TAX_AMOUNT As Decimal
        Public Property username As String

        Public Property headerRecordNumber As Integer
        Public Property INVOICE_TYPE_CODE As Integer
        ' PPY-545 Next few used only to supply additional legacy fields in webCreateBalance call
        Friend Property outstandingAmount As Decimal
        Friend Property numberOfDaysOutstanding As Integer
        ' This is used to hold the original row number that the record was in the
        ' spreadsheet when being imported.  This is needed so that when returning feedback
        ' to the user, the exact same cells can be left with the same values as when
        ' imported.
        Friend Property spreadsheetRowNumber As Integer = -1

        ''' <summary>
        ''' splits starts as an empty list on every new HeaderData, so code can add to it at once;
        ''' it becomes Nothing only if a caller assigns Nothing.
        ''' </summary>
        Public Property splits As New List(Of SplitData)
        ''' <summary>
        ''' The three truncation flags are Friend, like spreadsheetRowNumber and the
        ''' outstanding-amount fields, so code outside this assembly cannot read or set them; an XML
        ''' serializer, which handles only public members, would leave them out, while binary
        ''' serialisation of a Serializable class copies their backing fields.
        ''' </summary>
        Friend Property detailsTruncated As Boolean
        Friend Property extraRefTruncated As Boolean
        Friend Property refTruncated As Boolean
    End Class

    ''' <summary>
    ''' One split belonging to HeaderData.splits. It holds foreign and plain figures for net, tax
    ''' and paid amounts, and nothing here derives one from the other or from the parent header's
    ''' exchangeRate.
    ''' </summary>
    <Serializable()>
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming")>
    Public Class SplitData
        ' PPY-545 SPLIT FIELDS NEEDED AS WELL
        Public Property type As Integer

        Public Property nominalCode As String
        ''' <summary>
        ''' taxCode is Short, matching LineItem.TAX_CODE but not Invoice.DEF_TAX_CODE, which is
        ''' Integer.
        ''' </summary>
        Public Property taxCode As Short
        Public Property foreignNetAmount As Double
        Public Property foreignTaxAmount As Double
        Public Property foreignAmountPaid As Double
        Public Property netAmount As Double
        Public Property taxAmount As Double
        Public Property amountPaid As Double
        Public Property transactionDate As DateTime
        Public Property details As String
        Public Property departmentCode As String
        Public Property projectRef As String
        Public Property costCodeRef As String
        Public Property fundNumber As Integer
        Public Property extraRef As String

        Public Property outstandingAmount As Double
        ' SPECIFIC SPLIT FIELDS
        Public Property poId As Integer
        Public Property poItemId As Integer
        ''' <summary>
        ''' qtyInvoiced is Decimal while the amounts above are Double; arithmetic mixing them yields
        ''' a Double and loses Decimal's exact base-10 representation.
        ''' </summary>
        Public Property qtyInvoiced As Decimal
        Public Property recordNumber As Integer
    End Class

    ''' <summary>
    ''' Customer account record, with optional linked addresses in associatedAddresses and
    ''' row-tracking fields used during spreadsheet import.
    ''' </summary>
    <ComVisible(True)>
    <Serializable()>
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming")>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    Public Class Customer
        <ComVisible(True)>
        Public Property ACCOUNT_REF As String
        <ComVisible(True)>
        Public Property ADDRESS_1 As String
        <ComVisible(True)>
        Public Property ADDRESS_2 As String
        <ComVisible(True)>
        Public Property ADDRESS_3 As String
        <ComVisible(True)>
        Public Property ADDRESS_4 As String
        <ComVisible(True)>
        Public Property ADDRESS_5 As String
        ''' <summary>
        ''' BALANCE is Double, so accumulated sums can show binary rounding; for example 0.1 + 0.2
        ''' gives 0.30000000000000004 rather than 0.3.
        ''' </summary>
        <ComVisibleAttribute(True)>
        Public Property BALANCE As Double
        Public Property ANALYSIS_1 As String
        Public Property ANALYSIS_2 As String
        Public Property ANALYSIS_3 As String
        Public Property CONTACT_NAME As String
        Public Property COUNTRY_CODE As String
        ''' <summary>
        ''' CURRENCY is Integer here but Byte on Invoice, so copying a value above 255 into an
        ''' Invoice raises an overflow exception.
        ''' </summary>
        Public Property CURRENCY As Integer
        Public Property DEF_TAX_CODE As Short
        Public Property DEF_NOM_CODE As String
        Public Property DEL_NAME As String
        Public Property DEL_ADDRESS_1 As String
        Public Property DEL_ADDRESS_2 As String
        Public Property DEL_ADDRESS_3 As String
        Public Property DEL_ADDRESS_4 As String
        Public Property DEL_ADDRESS_5 As String
        Public Property DISCOUNT_RATE As Double
        Public Property DISCOUNT_TYPE As Short
        Public Property E_MAIL As String
        Public Property E_MAIL2 As String
        Public Property E_MAIL3 As String
        Public Property NAME As String
        Public Property PRICE_LIST_REF As String
        Public Property RECORD_CREATE_DATE As Date
        Public Property SETTLEMENT_DISC_RATE As Double
        Public Property SETTLEMENT_DUE_DAYS As Short
        Public Property TELEPHONE As String
        Public Property TELEPHONE_2 As String
        Public Property VAT_REG_NUMBER As String
        Public Property WWW As String

        Public Property RecordNumber As Integer
        ''' <summary>
        ''' associatedAddresses has no initialiser and is Nothing until assigned; each SageAddress
        ''' in it carries its own sageAddressType, and nothing here checks that type against this
        ''' record.
        ''' </summary>
        Public Property associatedAddresses As List(Of SageAddress)
        ' Used to hold the original row number that the spreadsheet had the record in
        ' when it was imported.  This is used so that if the user doesn't amend the
        ' spreadsheet, the rows will be left exactly as they were.
        Friend Property codeGridRowNumber As Integer
        ' In some cases these get set to new values
        Friend Property new_ACCOUNT_REF As String
        ''' <summary>
        ''' new_ACCOUNT_REF and new_NAME sit beside ACCOUNT_REF and NAME without replacing them, so
        ''' the current and replacement values can be held at the same time; being Friend, only this
        ''' assembly sees them.
        ''' </summary>
        Friend Property new_NAME As String
        ' I think only relevant for SAGE
        Friend Property selected As Boolean
    End Class

    ''' <summary>
    ''' Request carrying a command string plus the fields that command needs; which fields matter
    ''' depends on the command, and the rest stay at their defaults.
    ''' </summary>
    <Serializable()>
    <ComVisible(True)>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming")>
    Public Class CustomerRequestMessage
        ''' <summary>
        ''' _version starts at 2, so every new request reports version 2 unless a caller or
        ''' deserializer assigns another value through the version property.
        ''' </summary>
        Private _version As Integer = 2

        <ComVisible(True)>
        Public command As String
        Public licence As Licencing.Licence
        Public user As Licencing.User
        Public accountRef As String
        Public companyName As String
        Public partialMatchesAllowed As Boolean
        Public punctuationAllowed As Boolean
        Public customer As Customer
        Public transactionType As String ' Will be one of INV, PAY, sent with getTransactions command 
        Public onlyUnpaid As Boolean
        Public invoice As Invoice
        ''' <summary>
        ''' isAdvantageRequest defaults to True, so a request reads as False only when a sender
        ''' clears it explicitly.
        ''' </summary>
        Public isAdvantageRequest As Boolean = True

        ' PPY-929 Used to allow for the fact that version 1 had extra fields that are no longer used in version 2
        Public Property version() As Integer
            Get
                Return _version
            End Get
            Set
                ' The setter stores any Integer unchecked, including zero or negative values.
                _version = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Result message for customer queries. Every field starts as Nothing or False, so a fresh
    ''' instance reads as a failure with no data until a responder fills it; readers need to test
    ''' operationSucceeded and check each list for Nothing before use.
    ''' </summary>
    <Serializable()>
    <ComVisible(True)>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming")>
    Public Class CustomerMessage
        Public accountInformation As Customer = Nothing
        ''' <summary>
        ''' accountActivity reuses HeaderData, so each activity entry can bring its own list of
        ''' splits.
        ''' </summary>
        Public accountActivity As List(Of HeaderData) = Nothing
        Public companies As List(Of Customer) = Nothing
        Public operationSucceeded As Boolean = False
        Public errorMessage As String = Nothing
    End Class
    ''' <summary>
    ''' Metadata for a file attached to a record; the file bytes are not held here, and
    ''' GeneralRequestMessage and GeneralResponseMessage carry content separately in fileContent.
    ''' </summary>
    <Serializable()>
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming")>
    Public Class AttachedDocument
        Public userEmailAddress As String
        Public userFullName As String
        Public initials As String
        Public attachDate As Date
        Public category As String
        Public comments As String
        Public name As String
        Public filename As String
        Public fileUploaded As Boolean
        Public websiteKey As String
        Public fileDownloaded As Boolean
        ''' <summary>
        ''' downloadAttempts starts at 0 and maxDownloadsExceeded at False; nothing in this class
        ''' increments the counter or sets the flag, so any limit lives in the code that updates
        ''' them.
        ''' </summary>
        Public downloadAttempts As Integer = 0
        Public hubStoreSubFolder As String = Nothing
        Public maxDownloadsExceeded As Boolean = False
        ''' <summary>
        ''' po is Friend and typed Object, so only this assembly sees it and it can hold any object;
        ''' an XML serializer would skip it, and binary serialisation fails at run time if the held
        ''' object is not itself serializable.
        ''' </summary>
        Friend po As Object = Nothing
        Public Sub New()
            ' Empty constructor for (at least) XML serialisation
        End Sub
        ''' <summary>
        ''' This constructor leaves comments, websiteKey, fileDownloaded and the download counters
        ''' at their field defaults, so those must be set afterwards; fileUploaded is set to False,
        ''' the same as its default.
        ''' </summary>
        Public Sub New(userEmailAddress As String, userFullName As String, initials As String, attachDate As Date, category As String, name As String, filename As String, hubStoreSubFolder As String)
            Me.userEmailAddress = userEmailAddress
            Me.userFullName = userFullName
            Me.initials = initials
            Me.attachDate = attachDate
            Me.category = category
            Me.name = name
            Me.filename = filename
            Me.fileUploaded = False
            Me.hubStoreSubFolder = hubStoreSubFolder
        End Sub
    End Class
    ''' <summary>
    ''' Upload and download flags for one file name, both False on creation.
    ''' </summary>
    <Serializable()>
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming")>
    Public Class SaveFileInformation
        Public Property filename As String
        Public Property fileUploaded As Boolean = False
        Public Property fileDownloaded As Boolean = False
    End Class
    ''' <summary>
    ''' Pairs an AttachedDocument with a filename that is stored separately from the document's own
    ''' filename field. Only a two-argument constructor is declared, so Visual Basic generates no
    ''' parameterless one and every instance must be built with both values.
    ''' </summary>
    <Serializable()>
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming")>
    Public Class DocumentWrapper
        Public document As TransportClasses.AttachedDocument
        Public filename As String
        Public Sub New(document As TransportClasses.AttachedDocument, filename As String)
            Me.document = document
            Me.filename = filename
        End Sub
    End Class

    ''' <summary>
    ''' Message to attach a document to the record identified by poId, carrying emailAddress
    ''' alongside it.
    ''' </summary>
    <Serializable()>
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming")>
    Public Class PurchaseOrderWebAttachDocumentMessage
        Public Property attachedDocument As AttachedDocument
        Public Property emailAddress As String
        Public Property poId As Integer
    End Class
    ''' <summary>
    ''' Identifies the document to remove only by a website key string, not by its name or filename,
    ''' together with poId and emailAddress.
    ''' </summary>
    <Serializable()>
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming")>
    Public Class PurchaseOrderWebRemoveDocumentMessage
        Public Property emailAddress As String
        Public Property poId As Integer
        Public Property documentToDeleteWebsiteKey As String
    End Class


    ''' <summary>
    ''' Groups discount levels under one productCategoryId. The constructor stores the caller's list
    ''' reference, not a copy, so later changes to that list show here, and a Nothing argument
    ''' leaves levels as Nothing.
    ''' </summary>
    <Serializable()>
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming")>
    Public Class TransportCategoryDiscountSchedule
        Public Property productCategoryId As Integer
        Public Property levels As List(Of TransportCategoryDiscountLevel)
        Public Sub New(productCategoryIdArg As Integer, levelsArg As List(Of TransportCategoryDiscountLevel))
            productCategoryId = productCategoryIdArg
            levels = levelsArg
        End Sub
    End Class
    ''' <summary>
    ''' One discount level; nothing here orders levels by quantity or checks ranges, so a
    ''' discountPerc of 150 or a negative quantity is accepted as given.
    ''' </summary>
    <Serializable()>
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming")>
    Public Class TransportCategoryDiscountLevel
        Public Property levelId As Integer
        Public Property quantity As Decimal
        Public Property discountPerc As Decimal
        Public Sub New(levelIdArg As Integer, quantityArg As Decimal, discountPercArg As Decimal)
            levelId = levelIdArg
            quantity = quantityArg
            discountPerc = discountPercArg
        End Sub
    End Class
    <Serializable()>
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming")>
    Public Class TransportStockCategoryDiscounts
        ''' <summary>
        ''' discounts starts as an empty list, so schedules can be added without creating it first.
        ''' </summary>
        Public Property discounts As New List(Of TransportCategoryDiscountSchedule)
    End Class
    <Serializable()>
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming")>
    Public Class TransportProductRestrictions
        ''' <summary>
        ''' restrictions has no initialiser and is Nothing until assigned; reading a missing key
        ''' through the indexer throws KeyNotFoundException, so lookups need ContainsKey or
        ''' TryGetValue.
        ''' </summary>
        Public Property restrictions As Dictionary(Of String, List(Of String))
    End Class

    <Serializable()> <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming")>
    Public Class GeneralRequestMessage
        Inherits ServerCommunication.BasicRequestMessage

        Public Property document As AttachedDocument = Nothing
        Public Property fileContent As Byte() = Nothing
        Public Property serverSettings As List(Of Settings.ServerParameter) = Nothing
        Public Property serverSettingsToUpdate As Dictionary(Of String, Settings.Parameter) = Nothing
        ''' <summary>
        ''' Assigning Nothing to a value-type property gives that type's default; for
        ''' relatedObjectId this is 0, so an id of 0 cannot be told apart from one never set.
        ''' </summary>
        Public Property relatedModule As Licencing.OperationId = Nothing
        Public Property relatedObjectId As Integer = Nothing
        Public Property transactions As List(Of HeaderData) = Nothing
        Public Property linkToPoc As Boolean = False
        Public Property emailAddress As String = Nothing

        ''' <summary>
        ''' The base constructor runs first, then messageType is set to GENERAL, so every
        ''' GeneralRequestMessage is tagged GENERAL whatever value the base class assigns.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            MyBase.messageType = ServerCommunication.MessageTypes.GENERAL
        End Sub
    End Class

    ''' <summary>
    ''' Reply to a general request; fileFound and fileUploaded start False and fileContent and
    ''' serverFilename start Nothing, so a receiver can test fileFound before reading the file
    ''' fields.
    ''' </summary>
    <Serializable()> <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming")>
    Public Class GeneralResponseMessage
        Inherits ServerCommunication.BasicResponseMessage

        Public Property fileFound As Boolean = False
        Public Property fileContent As Byte() = Nothing
        Public Property serverFilename As String = Nothing
        Public Property fileUploaded As Boolean = False
        Public Property settingValues As Dictionary(Of String, Settings.Parameter) = Nothing
    End Class

End Module
