' Named constants that the business modules use and that no file holds. Log and message texts that are
' missing carry their own name as text; names of fields, files and tables carry the name they stand for.

Partial Module ProductFunctions
    ''' <summary>
    ''' The five discount table constants map in order to the single letters A to E, so
    ''' A003_DiscountTableCode holds C.
    ''' </summary>
    Friend Const A001_DiscountTableCode As String = "A"
    Friend Const A002_DiscountTableCode As String = "B"
    Friend Const A003_DiscountTableCode As String = "C"
    Friend Const A004_DiscountTableCode As String = "D"
    Friend Const A005_DiscountTableCode As String = "E"
    Friend Const Acc_record_type As String = "Acc_record_type"
    Friend Const CD001_InvalidCodeAdvised As String = "CD001_InvalidCodeAdvised"
    Friend Const Cat_Name As String = "Cat_Name"
    Friend Const Custom1 As String = "Custom1"
    Friend Const Custom2 As String = "Custom2"
    Friend Const Custom3 As String = "Custom3"
    Friend Const Disc_code_A As String = "Disc_code_A"
    Friend Const Disc_level As String = "Disc_level"
    Friend Const F990_UniqueStockCodeCouldNotBeGenerated As String = "F990_UniqueStockCodeCouldNotBeGenerated"
    Friend Const G042_StockCodeAssembleComponentOriginal As String = "G042_StockCodeAssembleComponentOriginal"
    Friend Const G043_StockCodeUpdateOriginalNew As String = "G043_StockCodeUpdateOriginalNew"
    Friend Const I032_StockCodeToUpdate As String = "I032_StockCodeToUpdate"
    ''' <summary>
    ''' INCLUDE_STOCK and L1_STOCK hold the same text, so comparing values cannot tell which of the
    ''' two a string came from.
    ''' </summary>
    Friend Const INCLUDE_STOCK As String = "STOCK"
    Friend Const Inactive_flag_custom21 As String = "Inactive_flag_custom21"
    Friend Const L1_STOCK As String = "STOCK"
    Friend Const L457_AboutToAssembleToRawComponent As String = "L457_AboutToAssembleToRawComponent"
    Friend Const L467_AboutToAssembleFromComponent As String = "L467_AboutToAssembleFromComponent"
    Friend Const L51_STKCAT As String = "STKCAT"
    Friend Const N477_FromAssemble As String = "N477_FromAssemble"
    Friend Const N478_AssemblyCodeError As String = "N478_AssemblyCodeError"
    Friend Const NI002_InvalidRecordNameForStockCodeFileLoad As String = "NI002_InvalidRecordNameForStockCodeFileLoad"
    Friend Const NI068_StockCategory As String = "NI068_StockCategory"
    Friend Const NI229_DuplicateProductCodeFoundOrod As String = "NI229_DuplicateProductCodeFoundOrod"
    Friend Const NI230_DuplicateProductCodeFoundOrod As String = "NI230_DuplicateProductCodeFoundOrod"
    Friend Const NI236_SucessfulLoadAndSetOfStockCodesAsDirectFileAccess As String = "NI236_SucessfulLoadAndSetOfStockCodesAsDirectFileAccess"
    Friend Const NI237_LoadedFileDataFromSageStockCodeDtaFile As String = "NI237_LoadedFileDataFromSageStockCodeDtaFile"
    Friend Const NI238_LoadedIndexDataFromSageStockCodeDtaFile As String = "NI238_LoadedIndexDataFromSageStockCodeDtaFile"
    Friend Const NI239_BeginningLoadOfStockCodesAsDirectFileAccess As String = "NI239_BeginningLoadOfStockCodesAsDirectFileAccess"
    Friend Const NI241_SucessfulLoadAndSetOfStockCategoriesAsDirectFileAccess As String = "NI241_SucessfulLoadAndSetOfStockCategoriesAsDirectFileAccess"
    Friend Const NI242_LoadedFileDataFromSageStockCategoryDtaFile As String = "NI242_LoadedFileDataFromSageStockCategoryDtaFile"
    Friend Const NI243_BeginningLoadOfStockCategoriesAsDirectFileAccess As String = "NI243_BeginningLoadOfStockCategoriesAsDirectFileAccess"
    Friend Const NI244_FailedToSetUpStockCategoriesList As String = "NI244_FailedToSetUpStockCategoriesList"
    Friend Const NI265_UnableToGetStockCategoryOfAProduct As String = "NI265_UnableToGetStockCategoryOfAProduct"
    Friend Const NI267_LoadedRegardless As String = "NI267_LoadedRegardless"
    Friend Const Part_of_bom As String = "Part_of_bom"
    Friend Const Part_qty As String = "Part_qty"
    Friend Const PrepayDummyProductCodeDescription As String = "PrepayDummyProductCodeDescription"
    ''' <summary>
    ''' Unlike the description constant above it, this reference holds a value other than its own
    ''' name, PREPAY.
    ''' </summary>
    Friend Const PrepayDummyProductCodeReference As String = "PREPAY"
    Friend Const Purchase_link As String = "Purchase_link"
    Friend Const S040_DefaultDescriptionForWagesCharge As String = "S040_DefaultDescriptionForWagesCharge"
    Friend Const S042_PAYEprompt As String = "S042_PAYEprompt"
    Friend Const S050_DefaultDescriptionForEmployerCharge As String = "S050_DefaultDescriptionForEmployerCharge"
    Friend Const S068_SupplierPartNumberPrefix As String = "S068_SupplierPartNumberPrefix"
    Friend Const S069_SupplierPartNumberSuffix As String = "S069_SupplierPartNumberSuffix"
    Friend Const Supplier_quant_1 As String = "Supplier_quant_1"
    Friend Const V10_DefaultPath As String = "V10_DefaultPath"
    Friend Const V136_TryingStock As String = "V136_TryingStock"
    Friend Const V160_ToNewStockCode As String = "V160_ToNewStockCode"
    Friend Const V1_Iris_SettingName As String = "V1_Iris_SettingName"
    Friend Const W217_na As String = "W217_na"
    Friend Const X034_ComputedRecord As String = "X034_ComputedRecord"
    Friend Const X035_Found As String = "X035_Found"
    Friend Const X043_CouldNotBeFoundInAccessibleList As String = "X043_CouldNotBeFoundInAccessibleList"
    Friend Const X086_ShouldBeAlphaUpperOnly As String = "X086_ShouldBeAlphaUpperOnly"
    Friend Const X088_DoesNotHaveComponents As String = "X088_DoesNotHaveComponents"
    ''' <summary>
    ''' The three activity codes are distinct upper-case words. A value compared against them must
    ''' match in case under a case-sensitive comparison.
    ''' </summary>
    Friend Const activityCodeForEmployer As String = "EMPLOYER"
    Friend Const activityCodeForPAYE As String = "PAYE"
    Friend Const activityCodeForWages As String = "WAGES"
    Friend Const ex1024_ProductListCreationFailed As String = "ex1024_ProductListCreationFailed"
    Friend Const q078_NoMatchingCodeInList As String = "q078_NoMatchingCodeInList"
    ''' <summary>
    ''' rsb holds a closing and sqb an opening square bracket. Both are one-character strings rather
    ''' than Char values.
    ''' </summary>
    Friend Const rsb As String = "]"
    Friend Const sC002_ProductCode As String = "sC002_ProductCode"
    Friend Const sX005_CannotGetDataFromSage As String = "sX005_CannotGetDataFromSage"
    Friend Const sX010_CouldNotBeFoundOnSage As String = "sX010_CouldNotBeFoundOnSage"
    Friend Const sqb As String = "["
    Friend Const w008_DralaNixMarker As String = "w008_DralaNixMarker"
    Friend Const x072_NeedsToContainAnywhereInPath As String = "x072_NeedsToContainAnywhereInPath"
End Module

Partial Module FinancialBudgetFunctions
    Friend Const FINBDG As String = "FINBDG"
    Friend Const FINBDGIX As String = "FINBDGIX"
    ''' <summary>
    ''' FS is a vertical bar and SQ a single quote, each a one-character string.
    ''' </summary>
    Friend Const FS As String = "|"
    Friend Const SQ As String = "'"
    Friend Const STATUS_BAR_ACCESSING_SAGE_DATA_FILE_OPEN_INDEX_FILE_KEY As String = "STATUS_BAR_ACCESSING_SAGE_DATA_FILE_OPEN_INDEX_FILE_KEY"
    Friend Const STATUS_BAR_ACCESSING_SAGE_DATA_START_PROCESSING_INDEX_ENTRIES_KEY As String = "STATUS_BAR_ACCESSING_SAGE_DATA_START_PROCESSING_INDEX_ENTRIES_KEY"
    Friend Const SWITCH_PERFORM_VERIFICATION_DIRECTLY As String = "SWITCH_PERFORM_VERIFICATION_DIRECTLY"
End Module

Partial Friend Module CountryFunctions
    Friend Const SETTING_KEY_ALTERNATE_TO_SAGE_COUNTRY_CODE_MAP As String = "SETTING_KEY_ALTERNATE_TO_SAGE_COUNTRY_CODE_MAP"
    Friend Const SETTING_KEY_MUST_HAVE_ODBC As String = "SETTING_KEY_MUST_HAVE_ODBC"
End Module

Partial Module LedgerDocumentFunctions
    Friend Const MESSAGE_LOCAL_ENUMERATION_NOT_HANDLED As String = "MESSAGE_LOCAL_ENUMERATION_NOT_HANDLED"
    Friend Const SAGE_API_NOT_PROCESSED_INVOICE As String = "SAGE_API_NOT_PROCESSED_INVOICE"
End Module

Partial Module PurchaseOrderFunctions
    ''' <summary>
    ''' These status texts hold readable words with spaces and mixed case, unlike their names. A
    ''' value matched against them must have the same spacing and letters.
    ''' </summary>
    Friend Const CONSTANT_PO_STATUS_AUTHORISED As String = "Authorised"
    Friend Const CONSTANT_PO_STATUS_FULLY_RECEIVED As String = "Fully Received"
    Friend Const CONSTANT_PO_STATUS_PARTIALLY_RECEIVED As String = "Partially Received"
    Friend Const CONSTANT_PO_STATUS_PAYMENT_COMPLETE As String = "Payment Complete"
    Friend Const CONSTANT_PO_STATUS_PAYMENT_IN_PROGRESS As String = "Payment In Progress"
    Friend Const CONSTANT_PREPAY_CHECKBOX_TEXT As String = "CONSTANT_PREPAY_CHECKBOX_TEXT"
    ''' <summary>
    ''' Day first, then month, then four-digit year, separated by slashes. Upper-case MM is month,
    ''' while lower-case mm would be minutes.
    ''' </summary>
    Friend Const defaultDateFormat As String = "dd/MM/yyyy"
    ''' <summary>
    ''' Two quote characters. Replacing quoteMarker with escapedQuoteMarker turns a"b into a""b, the
    ''' doubling that quoted fields use to hold a quote.
    ''' </summary>
    Friend Const escapedQuoteMarker As String = ControlChars.Quote & ControlChars.Quote
    Friend Const quoteMarker As String = ControlChars.Quote
End Module

Partial Module PurchaseOrderProcessing
    Friend Const ORDER_URGENT As String = "Urgent"
    Friend Const ORDER_STATUS_ISSUED As String = "Issued"
    ''' <summary>
    ''' The value ORDER_NUMBER differs from the constant's name, so searching for the name will not
    ''' find where the value itself is written.
    ''' </summary>
    Friend Const PURCHASE_ORDER_NUMBER_OFFSET As String = "ORDER_NUMBER"
End Module

Partial Friend Module StockUpdateFunctions
    Friend Const PRODUCT_SEARCH_ALL As String = "*"
    ''' <summary>
    ''' STKTRANS here differs from ctKeywords.ctSTOCKTRAN, which holds STOCKTRAN, so the two
    ''' constants cannot be swapped for each other.
    ''' </summary>
    Friend Const ctSTKTRANS As String = "STKTRANS"
    ''' <summary>
    ''' Two-letter upper-case transaction type codes, each value distinct from the others.
    ''' </summary>
    Friend Const txtStockTransactionTypeAI As String = "AI"
    Friend Const txtStockTransactionTypeAO As String = "AO"
    Friend Const txtStockTransactionTypeDI As String = "DI"
    Friend Const txtStockTransactionTypeDO As String = "DO"
    Friend Const txtStockTransactionTypeGI As String = "GI"
    Friend Const txtStockTransactionTypeGO As String = "GO"
    Friend Const txtStockTransactionTypeGR As String = "GR"
    Friend Const txtStockTransactionTypeMI As String = "MI"
    Friend Const txtStockTransactionTypeMO As String = "MO"
    Friend Const txtStockTransactionTypeWO As String = "WO"
End Module

Partial Module TaxFunctions
    ''' <summary>
    ''' The value has an underscore, GL_CONTROL, while the constant name runs the letters together.
    ''' </summary>
    Friend Const helperGLCONTROLEntity As String = "GL_CONTROL"
End Module

Partial Module CurrencyFunctions
    ''' <summary>
    ''' vbCrLf is always the two characters carriage return and line feed, whatever the platform.
    ''' </summary>
    Friend Const newline As String = vbCrLf
End Module

Partial Module CostCodeFunctions
    Friend Const costCodeFileName As String = "PCCOSTCD"
End Module

Partial Public NotInheritable Class DayRecordInvoice
    ''' <summary>
    ''' Private, so these constants and the enum below are visible only inside DayRecordInvoice and
    ''' its other partial parts.
    ''' </summary>
    Private Const MONTH As String = "MONTH"
    ''' <summary>
    ''' Backed by Short, with SalesInvoice numbered 1 rather than the default 0.
    ''' </summary>
    Private Enum InvoiceType As Short
        SalesInvoice = 1
    End Enum
    Private Const CLOSER_OF_THE_TWO As String = "closer_of_the_two"
    ''' <summary>
    ''' Inside DayRecordInvoice this lower-case delivery_date hides
    ''' LineItemFieldNames.DELIVERY_DATE, which holds upper-case text. Name lookup finds the class
    ''' member first, so code in the class gets this value.
    ''' </summary>
    Private Const DELIVERY_DATE As String = "delivery_date"
    ''' <summary>
    ''' A colon followed by one space, so joining a label, DLM and a value leaves a single space
    ''' after the colon.
    ''' </summary>
    Private Const DLM As String = ": "
    Private Const DONT_DO_AUTO_INVOICING As String = "DONT_DO_AUTO_INVOICING"
    Private Const End_Date_for_delivery_records_to_be_processed As String = "End_Date_for_delivery_records_to_be_processed"
    Private Const FRIDAY As String = "FRIDAY"
    Private Const FULL_MONTH As String = "FULL_MONTH"
    Private Const Haulage_to_Sage_product_code As String = "Haulage_to_Sage_product_code"
    Private Const KG As String = "KG"
    ''' <summary>
    ''' Four-digit year first, then month as MM, then 24-hour HH and minutes as lower-case mm.
    ''' Swapping the case of MM and mm would exchange months and minutes.
    ''' </summary>
    Private Const MySQL_DB_DATE_FORMAT As String = "yyyy-MM-dd HH:mm:ss"
    ''' <summary>
    ''' Lower-case no, which differs from NO or No under a case-sensitive comparison.
    ''' </summary>
    Private Const NO As String = "no"
    Private Const SATURDAY As String = "SATURDAY"
    Private Const SUNDAY As String = "SUNDAY"
    Private Const app47_Surcharge_Applied As String = "app47_Surcharge_Applied"
End Class

Partial Module LineItemFunctions
    Friend Const BLANK_SERVICE_ITEM_TEXT As String = ""
    ''' <summary>
    ''' The spaces on both sides let this text sit between two values without any added spacing.
    ''' </summary>
    Friend Const CELL_REFERENCE_ROW_PREFIX As String = " row "
    ''' <summary>
    ''' GROUPED and NOT_GROUPED differ as values, but the second contains the first. A test that
    ''' only searches a string for GROUPED would therefore match both.
    ''' </summary>
    Friend Const DOCUMENT_LINES_ARE_GROUPED As String = "GROUPED"
    Friend Const DOCUMENT_LINES_ARE_NOT_GROUPED As String = "NOT_GROUPED"
    Friend Const ERROR_INVALID_SETTLEMENT_DUE_DATE As String = "ERROR_INVALID_SETTLEMENT_DUE_DATE"
    Friend Const ERROR_NOMINAL_CODE_NOT_NUMERIC As String = "ERROR_NOMINAL_CODE_NOT_NUMERIC"
    Friend Const ERROR_NOMINAL_CODE_VALUE As String = "ERROR_NOMINAL_CODE_VALUE"
    Friend Const ERROR_SUFFIX_NOMINAL_CODE_INVALID As String = "ERROR_SUFFIX_NOMINAL_CODE_INVALID"
    Friend Const ERROR_SUFFIX_TEXT_NOT_DATE As String = "ERROR_SUFFIX_TEXT_NOT_DATE"
    Friend Const ERROR_ZERO_UNIT_PRICE_ONLY As String = "ERROR_ZERO_UNIT_PRICE_ONLY"
    Friend Const SETTING_IMPORT_ALLOW_BLANK_ITEM_DESCRIPTIONS As String = "SETTING_IMPORT_ALLOW_BLANK_ITEM_DESCRIPTIONS"
    Friend Const SETTING_IMPORT_DEFAULT_STOCK_CODE As String = "SETTING_IMPORT_DEFAULT_STOCK_CODE"
    Friend Const SETTING_IMPORT_IGNORE_BLANK_SERVICES As String = "SETTING_IMPORT_IGNORE_BLANK_SERVICES"
    Friend Const SETTING_IMPORT_INCLUDE_LINES_WITH_ZERO_FEE As String = "SETTING_IMPORT_INCLUDE_LINES_WITH_ZERO_FEE"
    Friend Const SETTING_IMPORT_NOMINAL_CODE_PROXY_STOCK_CODE As String = "SETTING_IMPORT_NOMINAL_CODE_PROXY_STOCK_CODE"
    Friend Const SETTING_IMPORT_NUM_EXTRA_LINES As String = "SETTING_IMPORT_NUM_EXTRA_LINES"
    Friend Const SETTING_IMPORT_TRANSACTION_CODE_PROXY_STOCK_CODE As String = "SETTING_IMPORT_TRANSACTION_CODE_PROXY_STOCK_CODE"
    Friend Const SETTING_TRUNCATE_PRICE As String = "SETTING_TRUNCATE_PRICE"
    Friend Const SETTING_TRUNCATE_QTY As String = "SETTING_TRUNCATE_QTY"
End Module

Partial Module ProductFunctions
    Friend Const NOMINAL_ITEM_STOCK_CODE As String = "NOMINAL_ITEM_STOCK_CODE"
    Friend Const Stock_code As String = "Stock_code"
    Friend Const X041_ProductCodeRecord As String = "X041_ProductCodeRecord"
    Friend Const X067_CouldNotBeSelectedForEdit As String = "X067_CouldNotBeSelectedForEdit"
    ''' <summary>
    ''' These constants sit in a second partial part of ProductFunctions. Partial parts merge into
    ''' one module, so each name may be declared only once across all parts.
    ''' </summary>
    Friend Const B429_FailedToSaveLevy As String = "B429_FailedToSaveLevy"
    Friend Const B341_UnableToPreUpdateLevy As String = "B341_UnableToPreUpdateLevy"
    Friend Const X040_FailedToCreateStockCodeRecord As String = "X040_FailedToCreateStockCodeRecord"
    Friend Const G052_ProductCodeRecord As String = "G052_ProductCodeRecord"
    Friend Const G053_RecordUpdateWriteBlankFailed As String = "G053_RecordUpdateWriteBlankFailed"
End Module

''' <summary>Table and field names of the stock-transaction records in the accounting data.</summary>
Friend Module ctKeywords
    ''' <summary>
    ''' The ct prefix belongs only to the constant names and is not part of the values; ctSTOCKCODE,
    ''' for example, holds STOCKCODE.
    ''' </summary>
    Friend Const ctARTEFACTTYPE As String = "ARTEFACTTYPE"
    Friend Const ctCOSTPRICE As String = "COSTPRICE"
    Friend Const ctDATE As String = "DATE"
    Friend Const ctDETAILS As String = "DETAILS"
    Friend Const ctDISCOUNTCOSTPRICE As String = "DISCOUNTCOSTPRICE"
    Friend Const ctGDNNUMBER As String = "GDNNUMBER"
    Friend Const ctGRNNUMBER As String = "GRNNUMBER"
    Friend Const ctISPREFERENCE As String = "ISPREFERENCE"
    Friend Const ctNEXTITEM As String = "NEXTITEM"
    Friend Const ctPREVITEM As String = "PREVITEM"
    Friend Const ctQTYUSED As String = "QTYUSED"
    Friend Const ctQUANTITY As String = "QUANTITY"
    Friend Const ctREFERENCE As String = "REFERENCE"
    Friend Const ctSALESPRICE As String = "SALESPRICE"
    Friend Const ctSTOCKCODE As String = "STOCKCODE"
    Friend Const ctSTOCKPOST As String = "STOCKPOST"
    Friend Const ctSTOCKTRAN As String = "STOCKTRAN"
    Friend Const ctTYPE As String = "TYPE"
End Module

''' <summary>Field names of document line records.</summary>
Friend Module LineItemFieldNames
    Friend Const BASE_FULL_NET As String = "BASE_FULL_NET"
    Friend Const BASE_NET As String = "BASE_NET"
    Friend Const BASE_TAX As String = "BASE_TAX"
    Friend Const COMMENT_1 As String = "COMMENT_1"
    Friend Const COMMENT_2 As String = "COMMENT_2"
    Friend Const DELIVERY_DATE As String = "DELIVERY_DATE"
    Friend Const DEPT_NUMBER As String = "DEPT_NUMBER"
    Friend Const DESCRIPTION As String = "DESCRIPTION"
    Friend Const FULL_NET_AMOUNT As String = "FULL_NET_AMOUNT"
    Friend Const ITEM_NUMBER As String = "ITEM_NUMBER"
    Friend Const JOB_REFERENCE As String = "JOB_REFERENCE"
    Friend Const NET_AMOUNT As String = "NET_AMOUNT"
    Friend Const NOMINAL_CODE As String = "NOMINAL_CODE"
    Friend Const QTY_ALLOCATED As String = "QTY_ALLOCATED"
    Friend Const QTY_DELIVERED As String = "QTY_DELIVERED"
    Friend Const QTY_DESPATCH As String = "QTY_DESPATCH"
    Friend Const QTY_INTRASTAT_CONFIRMED As String = "QTY_INTRASTAT_CONFIRMED"
    Friend Const QTY_INVOICED As String = "QTY_INVOICED"
    Friend Const QTY_ORDER As String = "QTY_ORDER"
    Friend Const SERVICE_FLAG As String = "SERVICE_FLAG"
    Friend Const STOCK_CODE As String = "STOCK_CODE"
    Friend Const TAX_AMOUNT As String = "TAX_AMOUNT"
    Friend Const TAX_CODE As String = "TAX_CODE"
    Friend Const TAX_RATE As String = "TAX_RATE"
    Friend Const UNIT_OF_SALE As String = "UNIT_OF_SALE"
    Friend Const UNIT_PRICE As String = "UNIT_PRICE"
End Module

''' <summary>File names of the bank records in the accounting data folder.</summary>
Friend Module Sage50FileNames
    ''' <summary>
    ''' Visual Basic strings have no backslash escapes, so this literal is two backslash characters.
    ''' </summary>
    Friend Const ACCOUNTS_PREFIX As String = "\\"
    ''' <summary>
    ''' BANK.DTA and BNKINDEX.DTA include their extension, unlike the bare names such as BNKREMDA
    ''' used elsewhere.
    ''' </summary>
    Friend Const ACCOUNTS_BANK_DTA As String = "BANK.DTA"
    Friend Const ACCOUNTS_BNKINDEX_DTA As String = "BNKINDEX.DTA"
    ''' <summary>
    ''' A function call cannot be a Const, so BANK is a ReadOnly field that gets its value when the
    ''' module's fields are first initialised.
    ''' </summary>
    Friend ReadOnly BANK As String = StringTable.GetString(-54327103) ' the layout's key of the bank record's fields
End Module

''' <summary>Error texts of the country lookups.</summary>
Friend Module ErrorStrings
    Friend Const COULD_NOT_LOOKUP_CODE_FROM_SETTINGS_TABLE As String = "COULD_NOT_LOOKUP_CODE_FROM_SETTINGS_TABLE"
    Friend Const COULD_NOT_LOOKUP_CODE_FROM_SETTINGS_TABLE_END As String = "COULD_NOT_LOOKUP_CODE_FROM_SETTINGS_TABLE_END"
    Friend Const COUNTRY_LIST_CONTAINS_DUPLICATES As String = "COUNTRY_LIST_CONTAINS_DUPLICATES"
    Friend Const TRIED_ALL_CASES_END As String = "TRIED_ALL_CASES_END"
    Friend Const TRIED_ALL_CASES_STARTER As String = "TRIED_ALL_CASES_STARTER"
End Module

''' <summary>Job names of the scheduled tasks that purchase orders hand to the cache worker.</summary>
Friend Module ACCOUNTANCY_DESTINATION
    ''' <summary>
    ''' The job names differ from the constant names: PURCHASE_ORDER_FILE holds
    ''' InsertOrUpdatePurchaseOrder and OUTSTANDING_PURCHASE_ORDER_FILE holds LinkPurchaseInvoices.
    ''' Searching for one will not find uses of the other.
    ''' </summary>
    Friend Const PURCHASE_ORDER_FILE As String = "InsertOrUpdatePurchaseOrder"
    Friend Const OUTSTANDING_PURCHASE_ORDER_FILE As String = "LinkPurchaseInvoices"
    Friend Const CONTROL_WEB_REQUEST As String = "ControlWebRequest"
End Module

''' <summary>Field names of the country records.</summary>
Friend Module Sage3DataIO
    ''' <summary>
    ''' Nested in a class inside the module, so these constants are reached as
    ''' Sage3DataIO.SageFieldNames.COUNTRYCODE and so on.
    ''' </summary>
    Friend NotInheritable Class SageFieldNames
        Friend Const COUNTRYCODE As String = "COUNTRYCODE"
        Friend Const NAME As String = "NAME"
        Friend Const EUMEMBER As String = "EUMEMBER"
        Friend Const VATFORMAT As String = "VATFORMAT"
    End Class
End Module

''' <summary>Names of the accounting data files read directly.</summary>
Friend Module AccountsFileNames
    Friend NotInheritable Class sage
        ''' <summary>
        ''' The name chartOfAccounts holds the value CATEGORY. Code that reads the file uses the
        ''' value, not the name.
        ''' </summary>
        Friend Const chartOfAccounts As String = "CATEGORY"
    End Class
End Module
