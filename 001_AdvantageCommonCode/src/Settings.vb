' Keeps one process-wide registry of named settings, each a Parameter held by key, which a program
' registers with addParameter and then reads and writes through shared typed getters and setters.
' Values persist in an XML file in the program data folder or, after the database create method,
' as SQLite rows through Crud; loadSettings, updateSettings and saveSettings dispatch on that
' mode. The needed order is create, register every parameter, port from file in database mode,
' then load, since loading fills only registered keys and writes straight back. It also holds
' global values, per-operation server parameter lists and a refresh flag.
Option Explicit On

Imports AdvantageControls

Imports System.Windows.Forms
Imports Ookii.Dialogs
Imports SQLighter

Imports System.Xml

Imports System.Data.SQLite

''' <summary>
''' Every Shared member that touches state works on the single instance in currentSettings. The
''' constructors are private, so the only way in is createEmptySettingsInstance or
''' createEmptySettingsDatabaseInstance. Calling either again replaces all registered parameters,
''' globals and server parameter lists with empty ones.
''' </summary>
Public Class Settings

#Region "Properties"

    ''' <summary>
    ''' Nothing until a create method runs. getParameter, getValue, getBooleanValue,
    ''' getNumericValue, setValue(String) and saveSettings check for that and fall back to a default
    ''' or do nothing. The other Shared members that use it dereference it directly and raise
    ''' NullReferenceException before creation.
    ''' </summary>
    Private Shared currentSettings As Settings
    ''' <summary>
    ''' Full path of the settings file: the data folder, a backslash and the file name. It is set
    ''' only when populateFromXmlFile or populateFromDatabaseFile runs and is empty until then, so
    ''' getSettingsFilePath, updateSettings, saving to file and the backup methods all need an
    ''' earlier loadSettings.
    ''' </summary>
    Private settingsPath As String = String.Empty
    ''' <summary>
    ''' Prefix registered with the namespace manager and spliced into the XPath strings when
    ''' reading, and given to every element created when writing.
    ''' </summary>
    Private settingsNameSpace As String = String.Empty

#Region "Per Program"

    ' Set this to the name of settings file related to this program. This is done within the main routine of the program that uses this DLL 
    Friend _settingsFileName As String = String.Empty
    ''' <summary>
    ''' Returns the path built at load time. It is empty before loadSettings, and updateSettings
    ''' rereads from exactly this path.
    ''' </summary>
    Public Shared Function getSettingsFilePath()
        Return currentSettings.settingsPath
    End Function

#End Region

#Region "State"

    ''' <summary>
    ''' XMLFILE unless createEmptySettingsDatabaseInstance switches it to SQLITEDB right after
    ''' creation. Nothing in this class changes it later, so the mode is fixed for the life of the
    ''' instance.
    ''' </summary>
    Private currentStorageMode As StorageMode = StorageMode.XMLFILE

    ' This is set to true when one of the settings has changed
    Private refreshRequiredFlag As Boolean = False

    ''' <summary>
    ''' Crud connection opened lazily by connectToSettingsDatabase and cleared by
    ''' closeSettingsDatabase. Each database read or write here opens it, uses it and closes it
    ''' again. The one exception is portSettingsToDatabase, which keeps the connection
    ''' saveSettings_DB left open for one more update.
    ''' </summary>
    Private settingsDatabase As Crud = Nothing

    ''' <summary>
    ''' Only these three methods touch the flag; setValue and the load methods leave it alone. Code
    ''' that changes a setting must call refreshRequired itself for isRefreshRequired to report it,
    ''' and resetRefreshRequiredFlag once the change has been acted on.
    ''' </summary>
    Public Shared Sub refreshRequired()
        currentSettings.refreshRequiredFlag = True
    End Sub
    Public Shared Sub resetRefreshRequiredFlag()
        currentSettings.refreshRequiredFlag = False
    End Sub
    Public Shared Function isRefreshRequired() As Boolean
        Return currentSettings.refreshRequiredFlag
    End Function
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Refuses to build an instance unless ActivationModule.TryActivate accepts the password,
    ''' raising a bare ArgumentException; a wrong password therefore leaves currentSettings holding
    ''' its previous instance. It then records the data folder in DisplayDefaults.CurrentValue,
    ''' which the two populate methods later join with the file name, and creates that folder if it
    ''' is missing.
    ''' </summary>
    Private Sub New(defaultProgramDataFolder As String, settingsFileName As String, password As String)

        If Not ActivationModule.TryActivate(password) Then
            Throw New ArgumentException
        End If
        DisplayDefaults.CurrentValue = defaultProgramDataFolder
        Me._settingsFileName = settingsFileName
        ' Only an IOException from CreateDirectory is turned into a FatalException naming the
        ' folder. Other failures, such as UnauthorizedAccessException, propagate unchanged to the
        ' caller.
        If Not IO.Directory.Exists(DisplayDefaults.CurrentValue) Then
            Try
                IO.Directory.CreateDirectory(DisplayDefaults.CurrentValue)
            Catch ex As IO.IOException
                Throw New FatalException("Cannot create folder: " & DisplayDefaults.CurrentValue & ResourceStrings.GetString(853003948))
            End Try
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Registered parameters by key. Keys are case-sensitive, since the dictionary uses the default
    ''' comparer, and unique, since addParameter uses Dictionary.Add. The key string is also the XML
    ''' element name and the database key, so changing a constant's string below orphans the stored
    ''' value, and the parameter comes back with its default on the next load.
    ''' </summary>
    Private Property parameters As Dictionary(Of String, Parameter)
    Public Const MAX_NUMBER_OF_COMPANIES As Integer = 60

    ' Keep here any settings that should be accessible from a single point
    Public Const WORK_FOLDER = "workDirPath"
    ''' <summary>
    ''' The constants in this region are the keys passed to addParameter, getValue and setValue. Any
    ''' key read before it has been registered makes the getters raise FatalException.
    ''' </summary>
    Public Const SYSTEM_DATABASE_FOLDER = "systemDatabaseFolder"
    Public Const SYSTEM_ATTACHMENTS_FOLDER = "systemAttachmentsFolder"
    Public Const MAXIMUM_FILE_DOWNLOAD_ATTEMPTS = "maximumFileDownloadAttempts"

    Public Const SAGE_ACCOUNTS_CONNECTION_CONFIGURED = "serverSage50AccountsSettingsSet"
    Public Const SAGE_ACCOUNTS_DATA_PATH = "serverSage50AccountsDataFolderPath"
    Public Const SAGE_ACCOUNTS_USERNAME = "serverSage50AccountsUsername"
    Public Const SAGE_ACCOUNTS_USERNAME2 = "serverSage50AccountsUsername2"
    Public Const SAGE_ACCOUNTS_PASSWORD = "serverSage50AccountsPassword"
    Public Const SAGE_ACCOUNTS_PASSWORD2 = "serverSage50AccountsPassword2"
    Public Const SERVER_DEFAULT_PORT = "serverDefaultPort"

    Public Const CRM_DATABASE_SERVER = "crmDatabaseServer"
    Public Const CRM_DATABASE_NAME = "crmDatabaseName"
    Public Const CRM_DATABASE_USERNAME = "crmDatabaseUsername"
    Public Const CRM_DATABASE_PASSWORD = "crmDatabasePassword"
    Public Const CRM_USERNAME = "crmUsername"

    ''' <summary>
    ''' Unlike the camel-case keys above, these use their own constant name as the stored key, so
    ''' the element name in the settings file equals the constant name.
    ''' </summary>
    Public Const SERVER_COMPONENT_SERVER_NAME_OR_IP_ADDRESS = "SERVER_COMPONENT_SERVER_NAME_OR_IP_ADDRESS"
    Public Const USE_SERVER_COMPONENT_AS_LICENCE_MANAGER = "USE_SERVER_COMPONENT_AS_LICENCE_MANAGER"
    Public Const SERVER_COMPONENT_TCP_PORT = "SERVER_COMPONENT_TCP_PORT"
    Public Const SERVER_TIMEOUT_OVERRIDE = "SERVER_TIMEOUT_OVERRIDE"
    Public Const MAXIMUM_EMAIL_ATTACHMENTS = "MAXIMUM_EMAIL_ATTACHMENTS"

    Public Const USE_PROXY = "USE_PROXY"
    Public Const PROXY_USERNAME = "PROXY_USERNAME"
    Public Const PROXY_PASSWORD = "PROXY_PASSWORD"
    Public Const PROXY_DOMAIN = "PROXY_DOMAIN"

    ' Payroll Activity
    Public Const SAGE_PAYROLL_CONNECTION_CONFIGURED = "serverSage50PayrollSettingsSet"
    Public Const SAGE_PAYROLL_DATA_PATH = "serverSage50PayrollDataFolderPath"
    Public Const SAGE_PAYROLL_USERNAME = "serverSage50PayrollUsername"
    Public Const SAGE_PAYROLL_PASSWORD = "serverSage50PayrollPassword"

    Public Const SAGE_PAYROLL_CONNECTION_CONFIGURED_CLIENT = "clientSage50PayrollSettingsSet"
    Public Const SAGE_PAYROLL_DATA_PATH_CLIENT = "clientSage50PayrollDataFolderPath"
    Public Const SAGE_PAYROLL_USERNAME_CLIENT = "clientSage50PayrollUsername"
    Public Const SAGE_PAYROLL_PASSWORD_CLIENT = "clientSage50PayrollPassword"

    Public Const SAGE_PAYROLL_OUTPUT_FOLDER_CLIENT = "clientSage50PayrollOutputFolder"
    Public Const SAGE_PAYROLL_PAYSLIP_TEMPLATE_HTML = "sagePayrollPayslipTemplateHtml"

    Public Const ACT_CONNECTION_CONFIGURED = "actSettingsSet"
    Public Const ACT_DATA_PATH = "actDatabasePath"
    Public Const ACT_USERNAME = "actUser"
    Public Const ACT_PASSWORD = "actPassword"

    Public Const AUTO_PAUSE_FAILING_SAGE_JOBS = "autoPauseFailingSageJobs"
    Public Const REPORT_SCHEDULED_JOBS_INFO_TO_WEBSITE = "reportScheduledJobsInfoToWebsite"
    Public Const REPORT_SCHEDULED_JOBS_INFO_TO_WEBSITE_JOB_COUNT_THRESHOLD = "reportScheduledJobsInfoToWebsiteJobCountThreshold"

    Public Const SQL_DATABASE_SERVER = "sqlDatabaseServer"
    Public Const SQL_DATABASE_NAME = "sqlDatabaseName"
    Public Const SQL_DATABASE_USERNAME = "sqlDatabaseUsername"
    Public Const SQL_DATABASE_PASSWORD = "sqlDatabasePassword"

    Public Const IXNOREX_SQL_DATABASE_SERVER = "ixnorexSqlDatabaseServer"
    Public Const IXNOREX_SQL_DATABASE_NAME = "ixnorexSqlDatabaseName"
    Public Const IXNOREX_SQL_DATABASE_USERNAME = "ixnorexSqlDatabaseUsername"
    Public Const IXNOREX_SQL_DATABASE_PASSWORD = "ixnorexSqlDatabasePassword"

    ' ACC ALL
    Public Const DUPLICATE_SUPPLIER_INVOICES_CHECK_REF = "DUPLICATE_SUPPLIER_INVOICES_CHECK_REF"
    Public Const DUPLICATE_SUPPLIER_INVOICES_CHECK_EX_REF = "DUPLICATE_SUPPLIER_INVOICES_CHECK_EX_REF"
    Public Const DUPLICATE_SUPPLIER_INVOICES_CHECK_DETAILS = "DUPLICATE_SUPPLIER_INVOICES_CHECK_DETAILS"

    ' POA
    Public Const POA_HISTORY_NUMBER_OF_POS_PER_PAGE = "poaHistoryNumberOfPosPerPage"
    Public Const POA_HISTORY_MAXIMUM_NUMBER_TO_EXPORT = "poaHistoryMaximumNumberToExport"
    Public Const POA_DEFAULT_ORDER_TAKEN_BY_TEXT = "poaDefaultOrderTakenByText"

    ' Project Dashboard
    Public Const PROJECT_REPORTS_DEFAULT_START_DATE = "projectReportsDefaultStartDate"
    Public Const PROJECT_REPORTS_DEFAULT_END_DATE = "projectReportsDefaultEndDate"
    Public Const PROJECT_REPORTS_PROJECT_START_DEFAULT_START_DATE = "projectReportsProjectStartDefaultStartDate"
    Public Const PROJECT_REPORTS_PROJECT_START_DEFAULT_END_DATE = "projectReportsProjectStartDefaultEndDate"
    Public Const PROJECT_REPORTS_STATUS_TO_EXCLUDE = "projectReportsStatusToExclude"
    Public Const PROJECT_REPORTS_USE_ODBC = "projectReportsUseOdbc"

    ' Project Costing
    Public Const PROJECT_COSTING_REPORTS_LOADED_STATUS = "projectCostingReportsLoadedStatus"
    Public Const PROJECT_COSTING_REPORTS_LOADED_STATUS_NOT_STARTED = "Not started"
    Public Const PROJECT_COSTING_REPORTS_LOADED_STATUS_LOADING = "Loading"
    Public Const PROJECT_COSTING_REPORTS_LOADED_STATUS_LOADED = "Loaded"
    Public Const PROJECT_COSTING_REPORTS_UPLIFT_COST_CODE = "projectCostingReportsUpliftCostCode"
    Public Const PROJECT_COSTING_REPORTS_UPLIFT_PERCENTAGE = "projectCostingReportsUpliftPercentage"

    ' INVOICERA
    Public Const INVOICERA_MAX_OVERRIDE_PRODUCTS = 6
    Public Const INVOICERA_LINE_OVERRIDE_PRODUCT_PREFIX = "invoiceraOverrideProduct"
    Public Const INVOICERA_SALES_NOMINAL_PREFIX = "invoiceraNominalCode"
    Public Const INVOICERA_API_KEY = "invoiceraApiKey"
    Public Const COUNTRY_CODE_MAPPINGS = "countryCodeMappings"
    Public Const INVOICERA_TEST_MODE = "invoiceraTestMode"
    Public Const INVOICERA_STOP_CREATING_TRANSACTIONS_ON_ERROR = "invoiceraStopCreatingTransactionsOnError"

    ' Sage Loader
    Public Const DEFAULT_FROM_EMAIL_ADDRESS = "your-email@your-domain.co.uk"

    ' Sales Assistant
    Public Const SALES_ASSISTANT_SALES_ORDERS_PER_PAGE = "saSalesOrdersPerPage"

    Public Const SALES_ASSISTANT_EMAIL_FROM_NAME_SALES_ORDERS = "saEmailFromNameSO"
    Public Const SALES_ASSISTANT_EMAIL_FROM_EMAIL_ADDRESS_SALES_ORDERS = "saEmailFromEmailAddressSO"
    Public Const SALES_ASSISTANT_EMAIL_REPLY_TO_NAME_SALES_ORDERS = "saEmailReplyToNameSO"
    Public Const SALES_ASSISTANT_EMAIL_REPLY_TO_EMAIL_ADDRESS_SALES_ORDERS = "saEmailFromReplyToEmailAddressSO"
    Public Const SALES_ASSISTANT_BCC_NAME_SALES_ORDERS = "saBccNameSO"
    Public Const SALES_ASSISTANT_BCC_EMAIL_ADDRESS_SALES_ORDERS = "saBccEmailAddressSO"

    Public Const SALES_ASSISTANT_INVOICES_PER_PAGE = "saInvoicesPerPage"

    Public Const SALES_ASSISTANT_EMAIL_FROM_NAME_INVOICES = "saEmailFromNameInv"
    Public Const SALES_ASSISTANT_EMAIL_FROM_EMAIL_ADDRESS_INVOICES = "saEmailFromEmailAddressInv"
    Public Const SALES_ASSISTANT_EMAIL_REPLY_TO_NAME_INVOICES = "saEmailReplyToNameInv"
    Public Const SALES_ASSISTANT_EMAIL_REPLY_TO_EMAIL_ADDRESS_INVOICES = "saEmailFromReplyToEmailAddressInv"
    Public Const SALES_ASSISTANT_BCC_NAME_INVOICES = "saBccNameInv"
    Public Const SALES_ASSISTANT_BCC_EMAIL_ADDRESS_INVOICES = "saBccEmailAddressInv"

    ' Back-to-Back
    Public Const BACK_TO_BACK_INCLUDE_COMPLETE_SALES_ORDERS = "b2bIncludeCompleteOrders"

    ' Consolidated Billing
    Public Const CONSOLIDATED_BILLING_SORT_LINE_ITEMS = "consBillSortLineItems"
    Public Const CONSOLIDATED_BILLING_GROUP_LINE_ITEMS = "consBillGroupLineItems"
    Public Const CONSOLIDATED_BILLING_REMOVE_ZERO_VALUE_LINE_ITEMS = "consBillRemoveZeroValueLineItems"
    Public Const CONSOLIDATED_BILLING_SAVE_SO_NUMBER = "consBillSaveOrigSalesOrderNumber"
    Public Const CONSOLIDATED_BILLING_SAVE_SO_NUMBER_IN_JOB_REFERENCE = "consBillSaveOrigSalesOrderNumberInJobReference"
    Public Const CONSOLIDATED_BILLING_SAVE_SO_DATE = "consBillSaveOrigSalesOrderDate"
    Public Const CONSOLIDATED_BILLING_SAVE_INV_NUMBER = "consBillSaveOrigInvNumber"
    Public Const CONSOLIDATED_BILLING_SAVE_INV_DATE = "consBillSaveOrigInvDate"
    Public Const CONSOLIDATED_BILLING_SAVE_DELIVERY_NUMBER = "consBillSaveDeliveryNumber"
    Public Const CONSOLIDATED_BILLING_ONE_MASTER_REGARDLESS_OF_CUSTOMER_ACCOUNT = "consBillOneMasterRegardlessOfCustomerAccount"
    Public Const CONSOLIDATED_BILLING_MAX_INVOICES_IN_DGV = "consBillMaxInvoicesInDgv"
    Public Const CONSOLIDATED_BILLING_FLAG_CONSOLIDATED_INVOICES = "consBillFlagConsInvs"
    Public Const CONSOLIDATED_BILLING_SAVE_SALES_ORDER_CUSTOMER_ORDER_NUMBER = "consBillSaveSalesOrderCustOrderNum"
    Public Const CONSOLIDATED_BILLING_FLAGGED_AS_CONSOLIDATED_VALUE = "consBillFlaggedAsConsolidatedValue"
    Public Const CONSOLIDATED_BILLING_COPY_DELIVERY_ADDRESSES_AS_MESSAGE_LINES = "consBillCopyDeliveryAddressesAsMessageLines"

    ' PI Management
    Public Const USE_MYSQL_FOR_PI_DATABASE = "useMySqlForPiDatabase"
    Public Const MYSQL_SERVER = "mySqlServer"
    Public Const MYSQL_PORT = "mySqlPort"
    Public Const MYSQL_ROOT_PASSWORD = "mySqlRootPassword"

    Public Const SQL_SERVER_EXPORTER_SQL_DATABASE_SERVER = "sqlServerExporterSqlDatabaseServer"
    Public Const SQL_SERVER_EXPORTER_SQL_DATABASE_PORT = "sqlServerExporterSqlPort"
    Public Const SQL_SERVER_EXPORTER_SQL_DATABASE_NAME = "sqlServerExporterSqlDatabaseName"
    Public Const SQL_SERVER_EXPORTER_SQL_DATABASE_USERNAME = "sqlServerExporterSqlDatabaseUsername"
    Public Const SQL_SERVER_EXPORTER_SQL_DATABASE_PASSWORD = "sqlServerExporterSqlDatabasePassword"

    ' Addresses
    Public Const IMPORT_ADDRESSES_IGNORE_HEADER_ROW = "importAddressesIgnoreHeaderRow"

    ' Bullhorn Integration
    Public Const BULLHORN_INTEGRATION_MODE = "bullhornIntegrationMode"
    Public Const BULLHORN_CLIENT_ID = "bullhornClientId"
    Public Const BULLHORN_CLIENT_SECRET = "bullhornClientSecret"
    Public Const BULLHORN_ACCESS_TOKEN = "bullhornAccessToken"
    Public Const BULLHORN_REFRESH_TOKEN = "bullhornRefreshToken"
    Public Const BULLHORN_SAGE_COMPANY_NAME = "bullhornSageCompanyName"
    Public Const BULLHORN_AUTH_SUBDOMAIN = "bullhornAuthSubdomain"
    Public Const BULLHORN_REST_SUBDOMAIN = "bullhornRestSubdomain"
    Public Const BULLHORN_USERNAME = "bullhornUsername"
    Public Const BULLHORN_PASSWORD = "bullhornPassword"

    ' Credit Controller / Debt Manager
    Public Const CREDIT_LIMIT_THRESHOLD = "creditLimitThreshold"
    Public Const CREDIT_LIMIT_THRESHOLD_BREACH_NOTIFICATION_FROM_NAME = "creditLimitThresholdBreachNotificationFromName"
    Public Const CREDIT_LIMIT_THRESHOLD_BREACH_NOTIFICATION_FROM_EMAIL_ADDRESS = "creditLimitThresholdBreachNotificationFromEmailAddress"
    Public Const CREDIT_LIMIT_THRESHOLD_BREACH_NOTIFICATION_NAME = "creditLimitThresholdBreachNotificationName"
    Public Const CREDIT_LIMIT_THRESHOLD_BREACH_NOTIFICATION_EMAIL_ADDRESS = "creditLimitThresholdBreachNotificationEmailAddress"
    Public Const CREDIT_LIMIT_THRESHOLD_BREACH_NOTIFICATION_NAME_2 = "creditLimitThresholdBreachNotificationName2"
    Public Const CREDIT_LIMIT_THRESHOLD_BREACH_NOTIFICATION_EMAIL_ADDRESS_2 = "creditLimitThresholdBreachNotificationEmailAddress2"

    Public Const SALES_CONSULTANT_FIELD = "salesConsultantField"

    Public Const FILESTREAM_FSVIEW_PATH = "fsViewPath"

    ' Import Assistant
    Public Const TRANSACTION_IMPORTER_FOLDER = "tiFolder"
    Public Const TRANSACTION_IMPORTER_PROCESS_PARTIAL_FILES = "tiProcessPartialFiles"
    Public Const TRANSACTION_IMPORTER_PROCESS_WHEN_DUPLICATES = "tiProcessDuplicates"
    Public Const TRANSACTION_IMPORTER_TREAT_DUPLICATES_AS_ERROR = "tiDuplicatesAreErrors"
    Public Const TRANSACTION_IMPORTER_REPORT_EMAIL_ADDRESS = "tiReportEmailAddress"
    Public Const TRANSACTION_IMPORTER_REPORT_EMAIL_SUBJECT_WHEN_ERROR = "tiReportErrorExtension"
    Public Const TRANSACTION_IMPORTER_REPORT_IN_EMAIL_BODY = "tiReportInEmailBody"
    Public Const TRANSACTION_IMPORTER_FIELD_MAPPINGS = "tiFieldMappings"
    Public Const TRANSACTION_IMPORTER_CHARITY_FUND_REBALANCE_USE_DEFAULT_CHART_OF_ACCOUNTS = "tranImpCharityFundRebalUseDefaultCoa"
    Public Const TRANSACTION_IMPORTER_CHARITY_FUND_REBALANCE_CHART_OF_ACCOUNTS_NUMBER = "tranImperCharityFundRebalCoaNum"
    Public Const TRANSACTION_IMPORTER_REVERSE_JOURNAL_REF_SUFFIX = "tranImpRevJournalRefSuffix"
    Public Const TRANSACTION_IMPORTER_REVERSE_JOURNAL_DETAILS_PREFIX = "tranImpRevJournalDetailsPrefix"
    Public Const TRANSACTION_IMPORTER_MATCH_PAYMENTS_USING_DEPARTMENT = "tranImpMatchUsingDept"
    Public Const TRANSACTION_IMPORTER_MATCH_PAYMENTS_USING_INVOICE_NOMINAL = "tranImpMatchUsingInvNom"
    Public Const TRANSACTION_IMPORTER_DUPLICATE_REFERENCE_CHECK = "tranImpCheckForDuplicateReferences"
    Public Const TRANSACTION_IMPORTER_ALLOCATE_BY = "tranImpAllocateBy"
    Public Const TRANSACTION_IMPORTER_ALLOCATION_COLUMN_HEADING = "tranImpAllocationList"
    Public Const ALLOCATE_TRANSACTIONS_BY_REFERENCE = "Reference"
    Public Const ALLOCATE_TRANSACTIONS_BY_EX_REFERENCE = "Extra Reference"
    Public Const ALLOCATE_TRANSACTIONS_BY_REFERENCE_FROM_ALLOCATION_COLUMN = "Reference from allocation column"
    Public Const ALLOCATE_TRANSACTIONS_BY_EX_REFERENCE_FROM_ALLOCATION_COLUMN = "Extra reference from allocation column"
    Public Const TRANSACTION_IMPORTER_COMPRESS_HEADER = "tranCompressHeadertoOneSplit"
    Public Const TRANSACTION_IMPORTER_ITEMISED_SA_PR = "tranCompressSAPRtoonesplit"
    Public Const TRANSACTION_IMPORTER_DUPLICATES_ARE_ERRORS_OR_WARNINGS = "tranImpDuplicatesAreErrorsOrWarnings"

    ' PH Dayboook
    Public Const PH_HULL_DAYBOOK_EMAIL_REQUIRED = "phHullEmailRequired"
    Public Const PH_HULL_DAYBOOK_REPORT_EMAIL_ADDRESS = "phHullEmailAddressToReportTo"
    Public Const PH_HULL_DAYBOOK_IMPORTER_FOLDER = "phHullFolder"
    Public Const PH_HULL_DAYBOOK_MIN_RECORD_DATE = "phHullMinRecDate"
    Public Const PH_HULL_DAYBOOK_HAULAGE_PRODUCT_CODE = "phHullProdCode"
    Public Const PH_HULL_DAYBOOK_SURCHARGE_PRODUCT_CODE = "phHullSurCode"

    ' Fixed Assets
    Public Const FIXED_ASSETS_USER_NAME = "fixedAssetUserName"
    Public Const FIXED_ASSETS_DEPRECIATION_RATE_AS_MONTHS = "fixedAssetDepRateType"
    Public Const FIXED_ASSETS_CHECK_DEPR_TO_DATE = "fixedAssetCheckDepToDat"

    ' BOM
    Public Const BOM_NEGATIVE_STOCK_TIME_TO_RUN = "bomNegativeAdjustTimeToRun"
    Public Const BOM_NEGATIVE_STOCK_REPORT_EMAIL_ADDR = "bomNegativeAdjustEmailAddr"
    Public Const BOM_NEGATIVE_STOCK_MODE = "bomNegativeAdjustMode"
    Public Const BOM_NEGATIVE_STOCK_TIME_INTERVAL = "bomNegativeAdjustTimeInterval"

    ' Service Options
    Public Const SHOW_DIAGNOSTIC_LOG_MESSAGES = "showDiagnosticLogMessages"

    ' Debt Chaser
    Public Const DEBT_CHASER_SHOW_EXTRACT_DATE_FROM_USERNAME_OPTION = "dcShowExtractDateFromUsername"
    Public Const DEBT_CHASER_TEST_MODE = "dcTestMode"
    Public Const DEBT_CHASER_TEST_MODE_MAX_EMAILS = "dcTestModeMaxEmails"
    Public Const DEBT_CHASER_STATEMENT_PROCESSING_DAY = "monthlyStatementProcessDay"
    Public Const DEBT_CHASER_PROCESSING_TIME = "debtChaserProcessingTime"
    Public Const DEBT_CHASER_PROCESSING_TIME_MINUTE = "debtChaserProcessingTimeMinute"
    Public Const DEBT_CHASER_INTERNAL_EMAIL_NAME = "debtChaserInternalReportingName"
    Public Const DEBT_CHASER_INTERNAL_EMAIL_ADDRESS = "debtChaserInternalReportingEmailAddress"
    Public Const DEBT_CHASER_EMAIL_FROM_NAME = "debtChaserEmailsFromName"
    Public Const DEBT_CHASER_EMAIL_FROM_EMAIL_ADDRESS = "debtChaserEmailsFromEmailAddress"
    Public Const DEBT_CHASER_DO_NOT_SEND_STATEMENTS_TO_IN_CREDIT_ACCOUNTS = "debtChaserDoNotSendStatementsToInCreditAccounts"
    Public Const DEBT_CHASER_GROUP_OUTSTANDING_INVOICES_IN_LOWEST_COMMON_REMINDER_EMAIL = "debtChaserGroupOutstandingInvoicesInLowestCommonReminderEmail"
    Public Const DEBT_CHASER_GROUP_OUTSTANDING_INVOICES_TOGETHER_MAXIMUM_DAYS_IN_FUTURE = "debtChaserGroupOutstandingInvoicesUpToNumberOfDaysInFuture"
    Public Const DEBT_CHASER_IMPORT_SAGE_CONTACT_AS_DEFAULT_DC_CONTACT = "debtChaserImportSageContactAsDefaultDcContact"
    Public Const DEBT_CHASER_IMPORTED_SAGE_CONTACTS_REMOVED = "debtChaserImportedSageContactsRemoved"
    Public Const DEBT_CHASER_ATTACH_INVOICE_PDFS_TO_EMAILS = "debtChaserAttachInvoicePdfs"

    Public Const DEBT_CHASER_ATTACH_INVOICE_PDFS_TO_EMAILS_RESTRICT = "debtChaserAttachInvoicePdfsRestrict"
    Public Const DEBT_CHASER_ATTACH_INVOICE_PDFS_TO_EMAILS_STATEMENTS = "debtChaserAttachInvoicePdfsStatements"
    Public Const DEBT_CHASER_BCC_EMAILS_TO_INTERNAL_ADDRESS = "debtChaserBccEmailsToInternal"
    Public Const DEBT_CHASER_BCC_INTERNAL_EMAIL_NAME = "debtChaserBccName"
    Public Const DEBT_CHASER_BCC_INTERNAL_EMAIL_ADDRESS = "debtChaserBccEmailAddress"
    Public Const DEBT_CHASER_DO_NOT_CHASE_INVOICES_IF_ACCOUNT_NOT_OVERDUE = "debtChaseDoNotChaseInvoiceIfAccountNotOverdue"
    Public Const DEBT_CHASER_CONSIDER_PAYMENTS_ON_ACCOUNT_WHEN_CALCULATING_OVERDUE_BALANCE = "Consider payments on account when calculating overdue balance"
    Public Const DEBT_CHASER_DO_NOT_CHASE_IF_FIELD_NAME = "debtChaserDoNotChaseIfFieldName"
    Public Const DEBT_CHASER_DO_NOT_CHASE_IF_FIELD_TEST = "debtChaserDoNotChaseIfFieldTest"
    Public Const DEBT_CHASER_DO_NOT_CHASE_IF_FIELD_VALUE = "debtChaserDoNotChaseIfFieldValue"

    ' Credit Controller
    Public Const CREDIT_CONTROLLER_CREDIT_TRANSACTION_TYPES_TO_INCLUDE = "ccCreditTranTypesToInclude"

    Public Const CC_SAVE_EMAILS_AS_MEMO_FILES = "ccSaveEmailsAsMemoFiles"
    Public Const CC_INCLUDE_ATTACHMENTS_WHEN_SAVING_EMAILS_AS_MEMO_FILES = "ccIncludeAttachmentsWhenSavingEmailsAsMemoFiles"
    Public Const CC_GENERATE_COMMS_RECORD_FOR_EMAILS_SENT = "ccGenerateCommsRecordForEmailsSent"
    Public Const CREDIT_CONTROLLER_AGENCY_FIELD = "ccAgencyField"
    Public Const CREDIT_CONTROLLER_AGENCY_CODES_TO_IGNORE = "ccAgencyCodesToIgnore"
    Public Const DEFAULT_AGENCY_REMINDER_PATTERN_REMINDER_1_DAYS = "ccDefaultAgencyReminderPatternRem1Days"
    Public Const DEFAULT_AGENCY_REMINDER_PATTERN_REMINDER_2_DAYS = "ccDefaultAgencyReminderPatternRem2Days"
    Public Const DEFAULT_AGENCY_REMINDER_PATTERN_REMINDER_3_DAYS = "ccDefaultAgencyReminderPatternRem3Days"
    Public Const DEFAULT_AGENCY_REMINDER_PATTERN_INTERNAL_REMINDER_DAYS = "ccDefaultAgencyInternalReminderDays"

    Public Const CREDIT_CONTROLLER_SHOW_INVOICE_NUMBERS_OR_REFERENCES = "ccShowInvoiceNumbersOrReferences"

    ' IV Service
    Public Const EMAIL_SENDING_METHOD = "emailSendingMethod"

    ' Auto backup manager
    Public Const AUTO_BACKUP_POST_BACKUP_ACTION = "autoBackupPostBackupAction"
    Public Const AUTO_BACKUP_MOVE_BACKUPS_TO_FOLDER = "autoBackupMoveBackupsToFolder"
    Public Const AUTO_BACKUP_MAINTAIN_MAXIMUM_FOLDER_SIZE = "autoBackupMaintainMaximumFolderSize"
    Public Const AUTO_BACKUP_MAXIMUM_BACKUP_FOLDER_SIZE = "autoBackupMaximumBackupFolderSize"
    Public Const ABM_MAXIMUM_WAIT_TIME_FOR_AUTO_BACKUPS_TO_APPEAR_IN_MINUTES = "maximumWaitTimeForAutobackupsToAppearInMinutes"
    Public Const ABM_SAGE_DRIVE_DATABASE_FOLDER_OVERRIDE = "abmSageDriveDatabaseFolderOverride"
    Public Const ABM_IGNORE_WARNINGS = "abmIgnoreWarnings"

    ' Data Roller
    Public Const DATA_ROLLER_FINANCIAL_YEAR = "dataRollerFinYear"

    ' Bill of Materials
    Public Const BOM_IMPORT_HEADER_ROW = "bomImportHeaderRow"
    Public Const BOM_IMPORT_ALLOW_REPLACEMENT_OF_EXISTING_PRODUCTS = "bomAllowReplacement"
    Public Const BOM_INCLUDE_QUOTES_ON_SALES_ORDER_LIST = "bomIncludeQuotesOnSalesOrderList"
    Public Const BOM_INCLUDE_NON_BOM_LINES_ON_SALES_ORDER_LIST = "bomIncludeNonBomLinesOnsalesOrderList"
    Public Const BOM_AUTO_ALLOCATE_ON_SALES_ORDERS = "bomAutoAllocateOnSalesOrders"
    Public Const BOM_SALES_ORDER_INITIAL_SORT_COLUMN = "bomSalesOrderInitialSortColumn"
    Public Const BOM_SALES_ORDER_INITIAL_SORT_ORDER = "bomSalesOrderInitialSortOrder"
    Public Const BOM_PICKING_LIST_FONT_SIZE = "bomPickingListFontSize"
    Public Const BOM_AUTO_EXPAND_SUB_COMPONENTS = "bomAutoExpandSubComponents"
    Public Const BOM_IMPORT_ITEM_TYPE = "bomImportItemType"

    ' Back-to-Back
    Public Const BACK_TO_BACK_INCLUDE_S1_LINES = "b2bIncludeS1Lines"
    Public Const BACK_TO_BACK_INCLUDE_S2_LINES = "b2bIncludeS2Lines"
    Public Const BACK_TO_BACK_INCLUDE_SERVICE_PRODUCT_LINES = "b2bIncludeServiceLines"
    Public Const BACK_TO_BACK_REFERENCE_SOURCE = "b2bReferenceSource"
    Public Const BACK_TO_BACK_CREATE_HAULAGE_POS = "b2bCreateHaulagePOs"
    Public Const BACK_TO_BACK_PRODUCT_UNIT_PRICE_SOURCE = "b2bProductUnitPriceSource"
    Public Const BACK_TO_BACK_HAULAGE_UNIT_PRICE_SOURCE = "b2bHaulageUnitPriceSource"
    Public Const BACK_TO_BACK_HAULAGE_SUPPLIER_ACCOUNT_REF_SOURCE = "b2bHaulageSupplierAccountRefSource"
    Public Const BACK_TO_BACK_SET_PRODUCT_PO_DELIVERY_ADDRESS_TO_COLLECTION = "b2bSetProductPoDeliveryAddressToCollection"
    Public Const BACK_TO_BACK_HAULAGE_PRODUCT_CODE = "b2bHaulageProductCode"
    Public Const BACK_TO_BACK_BLANK_NOTES_ON_PRODUCT_PO = "b2bBlankNotesOnProductPo"
    Public Const BACK_TO_BACK_USE_SO_NUMBER_FOR_PO_NUMBER = "b2bUseSoNumberForPoNumber"
    Public Const BACK_TO_BACK_INCLUDE_ZERO_VALUE_LINE_ITEMS = "includeZeroValueLineItems"
    Public Const BACK_TO_BACK_GROUP_BY_PRODUCT = "b2bGroupByProduct"
    Public Const BACK_TO_BACK_RETAIN_STATUS = "b2bRetainStatus"
    Public Const BACK_TO_BACK_INCLUDE_IGNORED_SALES_ORDERS_IN_LIST = "b2bIncludeIgnoredSOsInList"
    Public Const BACK_TO_BACK_INCLUDE_PROCESSED_SALES_ORDERS_IN_LIST = "b2bIncludeProcessedSOsInList"
    Public Const BACK_TO_BACK_RETAIN_QUANTITY_ON_HAULAGE_PO = "b2bRetainQuantityOnHaulagePo"
    Public Const BACK_TO_BACK_ALLOW_ZERO_VALUE_PURCHASE_ORDERS = "b2bAllowZeroValuePos"
    Public Const BACK_TO_BACK_STORE_SO_CUSTOMER_NAME_ON_PO_LINE_ITEM = "b2bStoreSoCustNameOnPoLineItem"
    Public Const BACK_TO_BACK_STORE_SO_ACCOUNT_REF_ON_PO_LINE_ITEM = "bsbStoreSoAccRefOnPoLineItem"
    Public Const BACK_TO_BACK_STORE_SO_ORDER_NUMBER_ON_PO_LINE_ITEM = "bsbStoreSoOrdNumOnPoLineItem"
    Public Const BACK_TO_BACK_STORE_ADDITIONAL_INFORMATION_ON_PO_LINE_ITEM = "b2bStoreAddnInfoOnPoLineItem"
    Public Const BACK_TO_BACK_ADDITIONAL_INFORMATION_OPTIONS = "b2bStoreAddnInfoOptions"
    Public Const BACK_TO_BACK_DEFAULT_ADDITIONAL_INFORMATION_VALUE = "b2bDefaultAddnInfoValue"

    Public Const SAGE_ACCOUNTS_API_TIMEOUT_OVERRIDE = "sageAccountsApiTimeoutOverride"

    ' Values of BOOL parameters as stored, compared in lower case; and the prefix of a
    ' "greater or equal" dependency value, such as ">=5"
    Public Const TRUE_KEY = "true"
    ''' <summary>
    ''' getBooleanValue upper-cases the stored value and compares it with its own literal rather
    ''' than with TRUE_KEY. As a result "True", "TRUE" and "true" all read as set there.
    ''' </summary>
    Public Const FALSE_KEY = "false"
    Public Const DEPENDS_ON_GREATER_OR_EQUAL_TO_NUMBER_OPERAND = ">="

    Public Class ParameterNames
        ' The key the hub's licence setup writes the licence server's offline mode under
        Public Const OFFLINE_ACTIVATION = "Offline_Server_Mode"
    End Class

    Public Class GlobalParameters
        ' The global the service reads the stored licence message from
        Public Const CURRENT_LICENCE_MESSAGE = "LicencingServer"
    End Class

    Public Class programSettingNames
        Public Const DOWNLOAD_OBJECTS_USING_DAO = "downloadObjectsUsingDao"
    End Class

    ''' <summary>
    ''' Unlike the Const groups, these option texts are shared read-write properties: they are
    ''' evaluated at run time and can be reassigned.
    ''' </summary>
    Public Class ShowInvoicesFormat
        Public Shared Property NUMBERS As String = "Numbers"
        Public Shared Property REFS As String = "References"
        Public Shared Property BOTH As String = "Numbers with references where available"
    End Class

    Public Class ConsolidatedBillingOptions
        Public Shared Property DO_NOT_SAVE As String = "Do not save"
        Public Shared Property SAVE_IN_COMMENT_1 As String = "Save in comment 1"
        Public Shared Property SAVE_IN_COMMENT_2 As String = "Save in comment 2"
        Public Shared Property SAVE_IN_JOB_REFERENCE As String = "Save in job reference"
        Public Shared Property SAVE_IN_ANALYSIS_1 As String = "Save in analysis 1"
        Public Shared Property SAVE_IN_ANALYSIS_2 As String = "Save in analysis 2"
        Public Shared Property SAVE_IN_ANALYSIS_3 As String = "Save in analysis 3"
    End Class

    Public Class ConsolidatedBillingSortOptions
        Public Shared Property NONE As String = "None"
        Public Shared Property ASCENDING As String = "AscendingOrder"
        Public Shared Property DESCENDING As String = "DescendingOrder"
    End Class

    Public Class EmailSendingMethod
        Public Const EMAIL_SENDING_METHOD_SMTP As String = "smtp"
        Public Const EMAIL_SENDING_METHOD_POSTMARK As String = "postmark"
    End Class

    Public Class CcAttachInvoicePdfsToEmailsRestrictionOptions
        Public Const DEBT_CHASER_ATTACH_INVOICE_PDFS_TO_EMAILS_RESTRICT_ALL = "Attach to all reminder emails"
        Public Const DEBT_CHASER_ATTACH_INVOICE_PDFS_TO_EMAILS_RESTRICT_FIRST_ONLY = "First reminder email only"
    End Class

#End Region

    ''' <summary>
    ''' Installs the caller's dictionary object itself, since Dictionary is a reference type; later
    ''' changes through either reference are seen by both. getParameters likewise hands out the live
    ''' registry.
    ''' </summary>
    Public Shared Sub setParameters(_parameters As Dictionary(Of String, Parameter))
        currentSettings.parameters = _parameters
    End Sub
    Public Shared Function getParameters() As Dictionary(Of String, Parameter)
        Return currentSettings.parameters
    End Function

    ''' <summary>
    ''' Server parameter names grouped by licensed operation, with each inner dictionary keyed by
    ''' parameter name. It is created on first use by either of the two methods below.
    ''' </summary>
    Private Property serverParams As Dictionary(Of Licencing.OperationId, Dictionary(Of String, ServerParameter)) = Nothing

    ''' <summary>
    ''' Adds each name once per operation. Registering the same name again, even with a different
    ''' isPerCompanySetting, is ignored, so the flag from the first registration is the one kept.
    ''' </summary>
    Public Shared Sub registerServerParamForOperation(theOperationId As Licencing.OperationId, paramName As String, isPerCompanySetting As Boolean)
        If currentSettings.serverParams Is Nothing Then
            currentSettings.serverParams = New Dictionary(Of Licencing.OperationId, Dictionary(Of String, ServerParameter))
        End If
        If Not currentSettings.serverParams.Keys.Contains(theOperationId) Then
            currentSettings.serverParams.Add(theOperationId, New Dictionary(Of String, ServerParameter))
        End If
        If Not currentSettings.serverParams(theOperationId).Keys.Contains(paramName) Then
            currentSettings.serverParams(theOperationId).Add(paramName, New ServerParameter(paramName, isPerCompanySetting))
        End If
    End Sub

    ''' <summary>
    ''' An operation with nothing registered gets an empty dictionary, which is also stored. The
    ''' dictionary returned is the live one, so anything a caller adds to it becomes part of the
    ''' registry.
    ''' </summary>
    Public Shared Function getServerParams(theOperationId) As Dictionary(Of String, ServerParameter)
        If currentSettings.serverParams Is Nothing Then
            currentSettings.serverParams = New Dictionary(Of Licencing.OperationId, Dictionary(Of String, ServerParameter))
        End If
        If Not currentSettings.serverParams.Keys.Contains(theOperationId) Then
            currentSettings.serverParams.Add(theOperationId, New Dictionary(Of String, ServerParameter))
        End If
        Return currentSettings.serverParams(theOperationId)
    End Function

    ''' <summary>
    ''' Global values, kept apart from parameters. createEmptySettingsInstance creates it empty and
    ''' resetGlobalParameters replaces it; getGlobalParameter and setGlobalParameter assume it
    ''' exists.
    ''' </summary>
    Private Property globalParameterValues As Dictionary(Of String, String) = Nothing
    ''' <summary>
    ''' Keys of the globals that are read back from file or database. On load only these three are
    ''' copied into globalParameterValues, while saving writes every global present. A global set
    ''' under any other key is therefore saved but never reloaded.
    ''' </summary>
    Private globalParameterKeysToSynFromSettingsToLicences As New List(Of String) From {ResourceStrings.GetString(852996766), ResourceStrings.GetString(852984442), ResourceStrings.GetString(853003925)}
    ''' <summary>
    ''' A key that was never set or loaded returns String.Empty instead of raising.
    ''' </summary>
    Public Shared Function getGlobalParameter(key As String) As String
        If currentSettings.globalParameterValues.ContainsKey(key) Then
            Return currentSettings.globalParameterValues(key)
        Else
            Return String.Empty
        End If
    End Function
    ''' <summary>
    ''' Inserts the key or replaces its value, in memory only until saveSettings runs. After a
    ''' reload the value survives only for keys in globalParameterKeysToSynFromSettingsToLicences.
    ''' </summary>
    Public Shared Sub setGlobalParameter(key As String, val As String)
        If currentSettings.globalParameterValues.ContainsKey(key) Then
            currentSettings.globalParameterValues.Remove(key)
        End If
        currentSettings.globalParameterValues(key) = val
    End Sub
    ''' <summary>
    ''' Installs a new empty dictionary rather than clearing the old one. Another Settings object
    ''' that shared the old dictionary, as the temporary file reader in
    ''' ensureSettingsHaveBeenPortedFromFile does, keeps its entries.
    ''' </summary>
    Public Shared Sub resetGlobalParameters()
        currentSettings.globalParameterValues = New Dictionary(Of String, String)
    End Sub

    ''' <summary>
    ''' Returns the live Parameter, so setting its value field changes the setting in memory just as
    ''' setValue does. It returns Nothing when no instance exists, and callers that dereference the
    ''' result then fail.
    ''' </summary>
    Public Shared Function getParameter(parameterName As String) As Parameter

        If currentSettings Is Nothing Then Return Nothing

        If currentSettings.parameters.ContainsKey(parameterName) Then
            Return currentSettings.parameters(parameterName)
        Else
            ' ---- Unless we are porting between settings versions, this is a program error
            Throw New FatalException("No parameter " & parameterName & " exists. Coding error.")
        End If

    End Function

    ''' <summary>
    ''' Returns the raw text for any parameter type. Encrypted parameters are included, because they
    ''' are decrypted on load, encrypted only on save, and held as plain text in memory. Returns
    ''' String.Empty when no instance exists.
    ''' </summary>
    Public Shared Function getValue(parameterName As String) As String

        If currentSettings Is Nothing Then Return String.Empty

        If currentSettings.parameters.ContainsKey(parameterName) Then
            Return currentSettings.parameters(parameterName).value
        Else
            ' ---- Unless we are porting between settings versions, this is a program error
            Throw New FatalException("No parameter " & parameterName & " exists. Coding error.")
        End If

    End Function

    ''' <summary>
    ''' Case-insensitive match: "True" and "TRUE" give True, while "1", "yes", an empty value or
    ''' Nothing give False. With no instance the result is False.
    ''' </summary>
    Public Shared Function getBooleanValue(parameterName As String) As Boolean
        If currentSettings Is Nothing Then Return False

        If currentSettings.parameters.ContainsKey(parameterName) Then
            If UCase(currentSettings.parameters(parameterName).value) = "TRUE" Then
                Return True
            Else
                Return False
            End If
        Else
            ' ---- Unless we are porting between settings versions, this is a program error
            Throw New FatalException("No parameter " & parameterName & " exists. Coding error.")
        End If
    End Function

    ''' <summary>
    ''' Worked values: "42" gives 42; "12.6" passes IsNumeric and CInt rounds it to 13; "abc" or an
    ''' empty value gives 0, because Nothing converts to 0 for Integer. "3000000000" passes
    ''' IsNumeric but CInt raises OverflowException. No instance or no registry also gives 0, so 0
    ''' cannot tell a missing value from a stored zero.
    ''' </summary>
    Public Shared Function getNumericValue(parameterName As String) As Integer

        If currentSettings Is Nothing Then
            Return Nothing
        End If

        If currentSettings.parameters Is Nothing Then
            Return Nothing
        End If

        If currentSettings.parameters.ContainsKey(parameterName) Then
            If IsNumeric(currentSettings.parameters(parameterName).value) Then
                Return CInt(currentSettings.parameters(parameterName).value)
            Else
                Return Nothing
            End If
        Else
            ' ---- Unless we are porting between settings versions, this is a program error
            Throw New FatalException("No parameter " & parameterName & " exists. Coding error.")
        End If

    End Function

    ''' <summary>
    ''' Parses with Date.TryParse under the current culture. An unparseable or empty value returns
    ''' Nothing, which for Date is Date.MinValue. There is no check for a missing instance, so
    ''' calling this before creation raises NullReferenceException.
    ''' </summary>
    Public Shared Function getDateValue(parameterName As String) As Date
        If currentSettings.parameters.ContainsKey(parameterName) Then
            Dim _date As Date
            If Date.TryParse(currentSettings.parameters(parameterName).value, _date) Then
                Return _date
            Else
                Return Nothing
            End If
        Else
            ' ---- Unless we are porting between settings versions, this is a program error
            Throw New FatalException("No parameter " & parameterName & " exists. Coding error.")
        End If
    End Function

    ''' <summary>
    ''' Changes the value in memory only: nothing is saved, onchangeEvent is not invoked and the
    ''' refresh flag is not set. With no instance or no registry it silently does nothing, unlike
    ''' the Date overload below.
    ''' </summary>
    Public Shared Sub setValue(parameterName As String, parameterValue As String)
        If currentSettings Is Nothing OrElse currentSettings.parameters Is Nothing Then

        Else
            If currentSettings.parameters.ContainsKey(parameterName) Then
                currentSettings.parameters(parameterName).value = parameterValue
            Else
                ' ---- Unless we are porting between settings versions, this is a program error
                Throw New FatalException("No parameter " & parameterName & " exists. Coding error.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stores Date.ToString in the current culture, the same form getDateValue parses back. The
    ''' round trip therefore holds only while the culture is the same when the value is saved and
    ''' when it is read.
    ''' </summary>
    Public Shared Sub setValue(parameterName As String, parameterValue As Date)

        If currentSettings.parameters.ContainsKey(parameterName) Then
            currentSettings.parameters(parameterName).value = parameterValue.ToString
        Else
            ' ---- Unless we are porting between settings versions, this is a program error
            Throw New FatalException("No parameter " & parameterName & " exists. Coding error.")
        End If

    End Sub

#Region "Instance"


    ''' <summary>
    ''' Maps a section to its label text. Worked example: SMTP has value 32, falls in the Licencing
    ''' To FilesFolder range and returns "SMTP". NONE has value 0, matches no case and raises
    ''' NotImplementedException.
    ''' </summary>
    Public Shared Function getSettingsSectionLabel(theSettingsSection As SettingsSection) As String
        Select Case theSettingsSection
            Case SettingsSection.GLOBALS
                Return "OtherSettings"
            Case SettingsSection.SAGE50ACCOUNTS
                Return "Sage50AccountSettings"
            Case SettingsSection.ACT
                Return "The ACT!Settings"
            Case SettingsSection.SYSTEM
                Return "System"
            Case SettingsSection.CRM
                Return "CrmConnect"
            Case SettingsSection.EMAIL_CONFIG
                Return "Email"
            Case SettingsSection.SERVER_CONNECTION
                Return "ServerConnection"
            Case SettingsSection.SAGE50ACCOUNTSCONNECTION
                Return "Sage50AccountsConnect"
            Case SettingsSection.SAGE50PAYROLL
                Return "payroll"
            Case SettingsSection.SAGE50PAYROLLCONNECTION
                Return "payrollConnect"
            Case SettingsSection.DRALANIX
                Return "Dralanix"
            Case SettingsSection.SAGE50ACCOUNTSOPERATIONS
                Return "Sage50AcntsOps"
            Case SettingsSection.SYSTEM_DATABASES
                Return "FileLocationsDatabases"
            Case SettingsSection.SYSTEM_ATTACHMENTS
                Return "FileLocationsAttachments"
            ' By underlying value this range runs from 15 to 43, covering every member from
            ' Licencing to FilesFolder. A member added after FilesFolder falls outside it and hits
            ' Case Else unless the end of the range is moved.
            Case SettingsSection.Licencing To SettingsSection.FilesFolder
                Return theSettingsSection.ToString
            Case Else
                Throw New NotImplementedException(theSettingsSection.ToString & " is not yet a valid settings category")
        End Select
    End Function

    ''' <summary>
    ''' Members 1 to 14 and NONE are numbered explicitly. Licencing is 15 and each later member is
    ''' one higher, ending with FilesFolder at 43, so inserting a member in that run shifts the
    ''' value of every member after it.
    ''' </summary>
    Public Enum SettingsSection
        GLOBALS = 1
        SAGE50ACCOUNTS = 2
        ACT = 3
        SYSTEM = 4
        SERVER_CONNECTION = 5
        SAGE50ACCOUNTSCONNECTION = 6
        EMAIL_CONFIG = 7
        CRM = 8
        SAGE50PAYROLLCONNECTION = 9
        SAGE50PAYROLL = 10
        DRALANIX = 11
        SAGE50ACCOUNTSOPERATIONS = 12
        SYSTEM_DATABASES = 13
        SYSTEM_ATTACHMENTS = 14
        ' NONE stands for every section when a form is asked for.
        NONE = 0
        ' The sections of the licence form and of the service and hub programs, labelled by name.
        Licencing = 15
        ServicesGeneral
        Operations
        Package
        ApiConnections
        General
        CommonGeneral
        Ios_Service_General
        HubImport
        ServiceBusyCriteria
        AgencyHubImport
        LegacyDatabases
        Email_Settings
        Workstations
        Schedules
        iOS_Certificates
        Udf
        SMTP
        ProductVersion
        Ios_Push_Apns
        Debugging
        FolderLocations
        ExportCriteria
        Logging
        Database
        TempFilesFolder
        Path
        Ios_Push_Signature
        FilesFolder
    End Enum

    Private Enum StorageMode
        XMLFILE = 1
        SQLITEDB = 2
    End Enum

    ''' <summary>
    ''' STR to TICK take the values 0 to 7 in order, and the names after them are aliases sharing
    ''' those values. Json, EncryptedString and Button are indistinguishable from STR at run time.
    ''' Enum.ToString on such a value may return any of the equal names.
    ''' </summary>
    Public Enum ParameterType
        STR
        BOOL
        NUMBER
        FILE
        FOLDER
        [DATE]
        HTML
        TICK
        ' The names the service and hub programs register their parameters under
        [String] = STR
        [Integer] = NUMBER
        [Boolean] = BOOL
        FolderPath = FOLDER
        DateAndTime = [DATE]
        Json = STR
        EncryptedString = STR
        Button = STR
    End Enum

    ''' <summary>
    ''' A parameter name plus a per-company flag. registerServerParamForOperation creates one per
    ''' name, and getServerParameters sends a list of them in its request to the server.
    ''' </summary>
    <Serializable()> <System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class ServerParameter
        Public Sub New()

        End Sub
        Public Sub New(_paramName As String, _isPerCompanySetting As Boolean)
            paramName = _paramName
            isPerCompanySetting = _isPerCompanySetting
        End Sub
        Public Property paramName As String
        Public Property isPerCompanySetting As Boolean = False
    End Class

    ''' <summary>
    ''' One setting. value holds text whatever type says, and the typed getters convert it on each
    ''' read. addParameter fills every field except showForOperations, dependsOnParameterDictionary,
    ''' confirmationParameterName and isServerSetting, which other overloads or registerOperation
    ''' set.
    ''' </summary>
    <Serializable()> <System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class Parameter
        Public key As String
        Public displayName As String
        Public type As ParameterType = ParameterType.STR

        Public value As String
        Public description As String
        ''' <summary>
        ''' Starts as an empty list. addParameter replaces it only when given a non-null list, and
        ''' that list object is then shared with the caller rather than copied.
        ''' </summary>
        Public permittedValues As List(Of String) = New List(Of String)
        Public section As SettingsSection
        Public browseFilter As String
        ''' <summary>
        ''' Affects storage only: values are encrypted with StringCipher when written to file,
        ''' database or profile, and decrypted when read. In memory they stay plain text.
        ''' </summary>
        Public isEncrypted As Boolean = False
        Public isHiddenSetting As Boolean = False
        ''' <summary>
        ''' Operation numbers appended by registerOperation without any duplicate check, so the same
        ''' number can appear twice.
        ''' </summary>
        Public showForOperations As List(Of Integer) = New List(Of Integer)

        Public isGlobalToSection As Boolean = False

        ''' <summary>
        ''' Stays Nothing for parameters added through the shorter addParameter overloads. The two
        ''' dependency overloads always create it, even with no keys, so code reading it must allow
        ''' for both Nothing and an empty dictionary.
        ''' </summary>
        Public dependsOnParameterDictionary As Dictionary(Of String, String) = Nothing
        Public confirmationParameterName As String = Nothing
        ''' <summary>
        ''' Stored only; nothing in this class calls it, including setValue.
        ''' </summary>
        Public onchangeEvent As [Delegate]

        Friend isServerSetting As Boolean = False

        Friend Sub registerOperation(anOperation As Integer)
            showForOperations.Add(anOperation)
        End Sub
    End Class

    ''' <summary>
    ''' Builds a fresh instance and makes it current before any parameter exists, so the
    ''' addParameter calls must follow it. The instance starts in XML mode, with empty parameter and
    ''' global dictionaries and no server parameter lists.
    ''' </summary>
    Public Shared Sub createEmptySettingsInstance(_defaultProgramDataFolder As String, _settingsFileName As String, _settingsNameSpace As String, password As String)
        currentSettings = New Settings(_defaultProgramDataFolder, _settingsFileName, password)
        currentSettings.parameters = New Dictionary(Of String, Parameter)
        currentSettings.settingsNameSpace = _settingsNameSpace
        currentSettings.globalParameterValues = New Dictionary(Of String, String)
    End Sub

    ''' <summary>
    ''' The mode must be switched here, before any load or save, because loadSettings,
    ''' updateSettings and saveSettings read it on every call.
    ''' </summary>
    Public Shared Sub createEmptySettingsDatabaseInstance(_defaultProgramDataFolder As String, _settingsFileName As String, _settingsNameSpace As String, password As String)
        createEmptySettingsInstance(_defaultProgramDataFolder, _settingsFileName, _settingsNameSpace, password)
        currentSettings.currentStorageMode = StorageMode.SQLITEDB
    End Sub

    ''' <summary>
    ''' Reuses an open connection. Otherwise it opens Crud on _settingsFileName exactly as given,
    ''' not joined to the data folder as settingsPath is.
    ''' </summary>
    Private Sub connectToSettingsDatabase()
        If settingsDatabase Is Nothing Then
            settingsDatabase = New Crud(_settingsFileName, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Requires an open connection: with Nothing, the disconnectFromDatabase call raises
    ''' NullReferenceException. Clearing the field makes the next connectToSettingsDatabase open a
    ''' new connection.
    ''' </summary>
    Private Sub closeSettingsDatabase()
        settingsDatabase.disconnectFromDatabase()
        settingsDatabase = Nothing
    End Sub

    ''' <summary>
    ''' Reports whether the database's ported flag is set. It reads one column from one table and
    ''' returns CBool of it only when exactly one row exists, so zero rows or several rows mean not
    ''' ported. The connection is closed in Finally whatever happens.
    ''' </summary>
    Private Function settingsPortedToDatabase(createTablesIfMissing As Boolean) As Boolean
        Dim settingsPorted As Boolean = False
        Try
            connectToSettingsDatabase()
            Dim portedTable As DataTable = settingsDatabase.readRecords(ResourceStrings.GetString(853003338), New List(Of String) From {ResourceStrings.GetString(853003385)}, New List(Of String), New List(Of List(Of Object)), ResourceStrings.GetString(853003368))
            If portedTable.Rows.Count = 1 Then
                settingsPorted = CBool(portedTable.Rows(0)(ResourceStrings.GetString(853003385)))
            End If
        Catch ex As Exception
            ' The tables are created only when the error message matches both fragments checked
            ' here and createTablesIfMissing is set. Any other failure is logged; it is raised
            ' again when createTablesIfMissing is set, otherwise the result stays False.
            If ex.Message.StartsWith(ResourceStrings.GetString(853003322)) And ex.Message.Contains(ResourceStrings.GetString(853005264)) Then
                If createTablesIfMissing Then
                    ' Once the six statements have run, settingsPorted is still False. On a first
                    ' run the caller therefore goes on to copy the XML file into the new tables.
                    settingsDatabase.executeSql(ResourceStrings.GetString(853005252), Nothing, Nothing, ResourceStrings.GetString(853003368))
                    settingsDatabase.executeSql(ResourceStrings.GetString(853005139), Nothing, Nothing, ResourceStrings.GetString(853003368))
                    settingsDatabase.executeSql(ResourceStrings.GetString(853005154), Nothing, Nothing, ResourceStrings.GetString(853003368))
                    settingsDatabase.executeSql(ResourceStrings.GetString(853004946), Nothing, Nothing, ResourceStrings.GetString(853003368))
                    settingsDatabase.executeSql(ResourceStrings.GetString(853004890), Nothing, Nothing, ResourceStrings.GetString(853003368))
                    settingsDatabase.executeSql(ResourceStrings.GetString(853004784), Nothing, Nothing, ResourceStrings.GetString(853003368))
                End If
            Else
                ' When createTablesIfMissing is False, as in waitForSettingsToBePorted, the
                ' failure is only logged. The caller sees it as "not yet ported" and keeps
                ' polling.
                AppLogger.Log(AppLogger.LogLevel.[ERROR], ResourceStrings.GetString(853004708), 54001, 0, 0)
                If createTablesIfMissing Then Throw
            End If
        Finally
            closeSettingsDatabase()
        End Try
        Return settingsPorted
    End Function

    ''' <summary>
    ''' Copies XML-held settings into the database once. Company 0 does the work: it ensures the
    ''' tables exist and, if the ported flag is unset, reads the old XML file into the registered
    ''' parameters and globals, writes them all to the database and sets the flag. Any other company
    ''' id only waits for the flag. Errors are logged and never raised, so start-up continues either
    ''' way. It must run after the parameters are registered, because only registered keys are read
    ''' from the file.
    ''' </summary>
    Public Shared Sub ensureSettingsHaveBeenPortedFromFile(_defaultProgramDataFolder As String, _settingsFileName As String, _settingsNameSpace As String, password As String, companyId As Integer)
        If companyId = 0 Then
            Try
                If Not currentSettings.settingsPortedToDatabase(True) Then
                    ' A second instance is built only to read the file. Its constructor activates
                    ' again and points DisplayDefaults.CurrentValue at the folder given here,
                    ' which populateFromXmlFile uses to build the path.
                    Dim fileSettings As New Settings(_defaultProgramDataFolder, _settingsFileName, password)
                    ' Dictionaries are reference types, so fileSettings shares the current
                    ' instance's parameter and global dictionaries. Reading the file through
                    ' fileSettings therefore fills the current instance's values directly, and
                    ' portSettingsToDatabase then saves those.
                    fileSettings.parameters = currentSettings.parameters
                    fileSettings.settingsNameSpace = _settingsNameSpace
                    fileSettings.globalParameterValues = currentSettings.globalParameterValues
                    ' Passing False skips the write-back that loading otherwise does, so the old
                    ' file is left as it was. A missing or locked file is only logged by
                    ' populateFromXmlFile, and the registered defaults are then ported instead.
                    fileSettings.populateFromXmlFile(Nothing, False)
                    currentSettings.portSettingsToDatabase(fileSettings)
                End If
            Catch ex As Exception
                AppLogger.Log(AppLogger.LogLevel.[ERROR], ResourceStrings.GetString(853004562) & ex.ToString, 54002, 0, 0)
            End Try
        Else
            Try
                ' Other companies block here for up to about 100 seconds. A timeout surfaces as
                ' RecoverableException and is only logged.
                currentSettings.waitForSettingsToBePorted()
            Catch ex As RecoverableException
                AppLogger.Log(AppLogger.LogLevel.[ERROR], ResourceStrings.GetString(853004535), 54003, 0, 0)
            Catch ex As Exception
                AppLogger.Log(AppLogger.LogLevel.[ERROR], ResourceStrings.GetString(853004452) & ex.ToString, 54004, 0, 0)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes every parameter and global through saveSettings_DB with the connection left open,
    ''' sets the ported flag on that connection, then closes it. The flag is written only after the
    ''' values, so a failure while saving leaves it unset and the next company-0 call tries the port
    ''' again.
    ''' </summary>
    Private Sub portSettingsToDatabase(portedSettings As Settings)
        saveSettings_DB(False)
        settingsDatabase.updateRecord(ResourceStrings.GetString(853003338), New List(Of String) From {ResourceStrings.GetString(853003385)}, New List(Of Object) From {True}, New List(Of String), New List(Of Object), ResourceStrings.GetString(853003368))
        currentSettings.closeSettingsDatabase()
    End Sub

    ''' <summary>
    ''' Trace: each failed check adds one attempt and sleeps 5 seconds. After the 20th failure and
    ''' its sleep it raises RecoverableException without checking again, so it gives up after 20
    ''' checks and 100 seconds of sleeping. A check that succeeds at any point returns at once.
    ''' </summary>
    Private Sub waitForSettingsToBePorted()
        Dim attempts As Short = 0
        Do While Not currentSettings.settingsPortedToDatabase(False)
            attempts += 1S
            Threading.Thread.Sleep(5000)
            If attempts >= 20 Then
                Throw New RecoverableException
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Picks the reader by storage mode. Both readers set settingsPath and write the loaded result
    ''' straight back; the XML reader does so even after a failed read. In XML mode a first run with
    ''' no settings file therefore creates one holding the registered defaults.
    ''' </summary>
    Public Shared Sub loadSettings(Optional logFilePath As String = Nothing)
        Select Case currentSettings.currentStorageMode
            Case StorageMode.XMLFILE
                currentSettings.populateFromXmlFile(logFilePath, True)
            Case StorageMode.SQLITEDB
                currentSettings.populateFromDatabaseFile(logFilePath)
        End Select
    End Sub

    ''' <summary>
    ''' Rereads values from the path set by an earlier loadSettings, including globals, and does not
    ''' save afterwards. Unlike loadSettings, IO failures are not caught here. In database mode the
    ''' connection is opened on _settingsFileName whatever path is passed.
    ''' </summary>
    Public Shared Sub updateSettings(Optional logFilePath As String = Nothing)
        Select Case currentSettings.currentStorageMode
            Case StorageMode.XMLFILE
                currentSettings.populateMemoryFromSettingsFile(logFilePath, getSettingsFilePath(), True)
            Case StorageMode.SQLITEDB
                currentSettings.populateMemoryFromSettingsDatabase(logFilePath, getSettingsFilePath(), True)
        End Select
    End Sub

#Region "Read"

    ''' <summary>
    ''' Builds settingsPath first, so even a failed read leaves a path to save to. An IOException,
    ''' which includes FileNotFoundException for a missing file, is logged and swallowed. Other
    ''' exceptions, such as XmlException for malformed content, propagate and skip the save. When
    ''' refreshSettingsFromServer is True, the in-memory values are then written back through
    ''' saveSettings.
    ''' </summary>
    Private Sub populateFromXmlFile(logFilePath As String, refreshSettingsFromServer As Boolean)

        settingsPath = DisplayDefaults.CurrentValue & "\" & _settingsFileName

        Try
            AppLogger.WriteLogEntry(logFilePath, AppLogger.LogLevel.TRACE, "Starting to load settings from " & settingsPath & "...", False)
            populateMemoryFromSettingsFile(logFilePath, settingsPath, True)
            AppLogger.WriteLogEntry(logFilePath, AppLogger.LogLevel.TRACE, "DONE", False)
        Catch ex As IO.IOException
            AppLogger.WriteLogEntry(logFilePath, AppLogger.LogLevel.TRACE, "Failed to load parameters. " & ex.Message, False)
        End Try

        If refreshSettingsFromServer Then
            saveSettings()
        End If

    End Sub
    ''' <summary>
    ''' The save runs only if the read succeeded. An InvalidCastException, which CStr raises for a
    ''' DBNull column, or an IOException is logged as a warning. Loading then stops with whatever
    ''' values were filled so far, and the rest keep their defaults. Other exceptions propagate.
    ''' </summary>
    Private Sub populateFromDatabaseFile(logFilePath As String)
        settingsPath = DisplayDefaults.CurrentValue & "\" & _settingsFileName
        Try
            populateMemoryFromSettingsDatabase(logFilePath, settingsPath, True)
            saveSettings()
        Catch ex2 As InvalidCastException
            AppLogger.Log(AppLogger.LogLevel.WARNING, "Failed to read settings from " & " due to a change in the number of parameters. You can continue to use Advantage" & ex2.Message, 0, 0, 0)
        Catch ex1 As IO.IOException
            AppLogger.Log(AppLogger.LogLevel.WARNING, "Failed to read settings from " & " due to something being locked by the operating system. You can continue to use Advantage" & ex1.Message, 0, 0, 0)
        End Try
    End Sub
#End Region

#Region "Static"

    ''' <summary>
    ''' The overloads chain down to the twelve-argument one, passing Nothing for onchangeEvent and
    ''' permittedValues where the caller gave none.
    ''' </summary>
    Public Shared Function addParameter(key As String, displayName As String, value As String, description As String, parameterType As ParameterType, isGlobalToSection As Boolean, isHiddenSetting As Boolean, section As SettingsSection, isEncrypted As Boolean, browseFilter As String) As Parameter
        Return addParameter(key, displayName, value, description, parameterType, isGlobalToSection, isHiddenSetting, section, isEncrypted, browseFilter, Nothing, Nothing)
    End Function

    Public Shared Function addParameter(key As String, displayName As String, value As String, description As String, parameterType As ParameterType, isGlobalToSection As Boolean, isHiddenSetting As Boolean, section As SettingsSection, isEncrypted As Boolean, browseFilter As String, onchangeEvent As [Delegate]) As Parameter
        Return addParameter(key, displayName, value, description, parameterType, isGlobalToSection, isHiddenSetting, section, isEncrypted, browseFilter, onchangeEvent, Nothing)
    End Function

    ''' <summary>
    ''' Builds the Parameter and adds it to the current registry; a current instance must exist. A
    ''' key already registered makes Dictionary.Add raise ArgumentException, so each key can be
    ''' added only once per instance. The value given is the default, and it stays until a load
    ''' finds a stored value for this key.
    ''' </summary>
    Public Shared Function addParameter(key As String, displayName As String, value As String, description As String, parameterType As ParameterType, isGlobalToSection As Boolean, isHiddenSetting As Boolean, section As SettingsSection, isEncrypted As Boolean, browseFilter As String, ByRef onchangeEvent As [Delegate], permittedValues As List(Of String)) As Parameter
        Dim aParameter As New Parameter
        aParameter.key = key
        aParameter.displayName = displayName
        aParameter.value = value
        aParameter.description = description
        aParameter.type = parameterType
        aParameter.isHiddenSetting = isHiddenSetting
        aParameter.section = section
        aParameter.isEncrypted = isEncrypted
        aParameter.browseFilter = browseFilter
        aParameter.onchangeEvent = onchangeEvent
        aParameter.isGlobalToSection = isGlobalToSection
        If permittedValues IsNot Nothing Then
            aParameter.permittedValues = permittedValues
        End If

        currentSettings.parameters.Add(key, aParameter)
        Return aParameter
    End Function

    ''' <summary>
    ''' Pairs dependsOnParameterKey with dependsOnParameterValue by index, so both arrays must have
    ''' the same length. A shorter value array raises IndexOutOfRangeException, a repeated key
    ''' raises ArgumentException, and a Nothing key array raises NullReferenceException. The
    ''' parameter is registered before the loop, so any such failure still leaves it in the
    ''' registry.
    ''' </summary>
    Public Shared Function addParameter(key As String, displayName As String, value As String, description As String, parameterType As ParameterType, isGlobalToSection As Boolean, isHiddenSetting As Boolean, section As SettingsSection, isEncrypted As Boolean, browseFilter As String, ByRef onchangeEvent As [Delegate], permittedValues As List(Of String), dependsOnParameterKey() As String, dependsOnParameterValue() As String) As Parameter

        Dim aParameter As Parameter = Nothing
        aParameter = addParameter(key, displayName, value, description, parameterType, isGlobalToSection, isHiddenSetting, section, isEncrypted, browseFilter, onchangeEvent, permittedValues)
        aParameter.dependsOnParameterDictionary = New Dictionary(Of String, String)
        For i As Integer = 0 To dependsOnParameterKey.Length - 1
            aParameter.dependsOnParameterDictionary.Add(dependsOnParameterKey(i), dependsOnParameterValue(i))
        Next
        Return aParameter

    End Function

    ''' <summary>
    ''' Same as the overload above, plus confirmationParameterName. Here the key array may be
    ''' Nothing, which leaves an empty dependency dictionary.
    ''' </summary>
    Public Shared Function addParameter(key As String, displayName As String, value As String, description As String, parameterType As ParameterType, isGlobalToSection As Boolean, isHiddenSetting As Boolean, section As SettingsSection, isEncrypted As Boolean, browseFilter As String, ByRef onchangeEvent As [Delegate], permittedValues As List(Of String), dependsOnParameterKey() As String, dependsOnParameterValue() As String, confirmationParameterName As String) As Parameter

        Dim aParameter As Parameter = Nothing
        aParameter = addParameter(key, displayName, value, description, parameterType, isGlobalToSection, isHiddenSetting, section, isEncrypted, browseFilter, onchangeEvent, permittedValues)
        aParameter.confirmationParameterName = confirmationParameterName
        aParameter.dependsOnParameterDictionary = New Dictionary(Of String, String)
        If dependsOnParameterKey IsNot Nothing Then
            For i As Integer = 0 To dependsOnParameterKey.Length - 1
                aParameter.dependsOnParameterDictionary.Add(dependsOnParameterKey(i), dependsOnParameterValue(i))
            Next
        End If
        Return aParameter

    End Function

#End Region

    ''' <summary>
    ''' Appends an operation number to the named parameter. An unregistered name raises
    ''' FatalException from getParameter. With no current instance, getParameter returns Nothing and
    ''' this call raises NullReferenceException.
    ''' </summary>
    Public Shared Sub registerOperation(parameterName As String, anOperation As Integer)
        getParameter(parameterName).registerOperation(anOperation)

    End Sub

#End Region

#Region "Convert to XML (to be cleaned up in due course)"

    ''' <summary>
    ''' Carries the built document together with its root element, so saveSettings_FILE can append
    ''' the globals section under the same root after portToXmlDOM has added the parameters.
    ''' </summary>
    Private NotInheritable Class SettingsDocumentHolder
        Friend Document As XmlDocument
        Friend RootNode As XmlNode
    End Class

    ''' <summary>
    ''' Each child of the parameters element is matched by local name to a registered key. Unknown
    ''' names are skipped, and registered keys absent from the file keep their current value.
    ''' Encrypted values fall back to the trimmed raw text when decryption fails, so a value stored
    ''' in plain text still loads. Globals load only when asked, and only for the sync keys. It
    ''' fills this instance's dictionaries but builds the XPath with currentSettings's prefix.
    ''' </summary>
    Private Sub populateMemoryFromSettingsFile(logFilePath As String, filePath As String, loadGlobalParameters As Boolean)
        Dim settingsDoc As New XmlDocument
        ' With whitespace preserved, the line breaks between elements become child nodes with
        ' LocalName "#whitespace". These match no key, so the ContainsKey test skips them.
        settingsDoc.PreserveWhitespace = True
        settingsDoc.Load(filePath)
        Dim navigator As System.Xml.XPath.XPathNavigator = settingsDoc.CreateNavigator()
        ' Maps settingsNameSpace as a prefix to the schema URI. The prefixed names in the XPath
        ' then match elements by namespace URI, not by the prefix written in the file.
        Dim nsManager As New XmlNamespaceManager(navigator.NameTable)
        nsManager.AddNamespace(settingsNameSpace, "http://www.vendor.example/settingsSchema")
        ' Nothing when no element matches the path. The loop is then skipped and every parameter
        ' keeps its value.
        Dim parametersNode As XmlNode = settingsDoc.SelectSingleNode(ResourceStrings.GetString(853006085) & currentSettings.settingsNameSpace & ResourceStrings.GetString(853006095) & currentSettings.settingsNameSpace & ResourceStrings.GetString(853006122), nsManager)
        If parametersNode IsNot Nothing AndAlso parametersNode.ChildNodes IsNot Nothing Then
            For Each paramNode As XmlNode In parametersNode.ChildNodes
                Dim paramKey As String = paramNode.LocalName
                If parameters.ContainsKey(paramKey) Then
                    Dim aParameter As Parameter = parameters(paramKey)
                    ' A decrypted value is used exactly as returned, not trimmed; only the
                    ' fallback text and unencrypted values are trimmed.
                    If aParameter.isEncrypted Then
                        Try
                            aParameter.value = StringCipher.DecryptString(paramNode.InnerText, False, True)
                            Continue For
                        Catch ex As Exception
                            aParameter.value = paramNode.InnerText.Trim
                            Continue For
                        End Try
                    End If
                    aParameter.value = paramNode.InnerText.Trim
                End If
            Next
        End If
        If loadGlobalParameters Then
            Dim globalsNode As XmlNode = settingsDoc.SelectSingleNode(ResourceStrings.GetString(853006085) & currentSettings.settingsNameSpace & ResourceStrings.GetString(853006046), nsManager)
            If globalsNode IsNot Nothing AndAlso globalsNode.ChildNodes IsNot Nothing Then
                For Each globalNode As XmlNode In globalsNode.ChildNodes
                    Dim globalKey As String = globalNode.LocalName
                    ' Only the sync keys are copied: existing entries are overwritten, new ones
                    ' are added, and globals absent from the file are left untouched. InnerText is
                    ' stored untrimmed, unlike parameter values.
                    If globalParameterKeysToSynFromSettingsToLicences.Contains(globalKey) Then
                        If globalParameterValues.ContainsKey(globalKey) Then
                            globalParameterValues(globalKey) = globalNode.InnerText
                        Else
                            globalParameterValues.Add(globalKey, globalNode.InnerText)
                        End If
                    End If
                Next
            End If
        End If
        settingsDoc = Nothing
    End Sub

    ''' <summary>
    ''' Database counterpart of populateMemoryFromSettingsFile. It reads key and value columns from
    ''' the parameters table and, when asked, from the globals table, applying the same matching,
    ''' decryption fallback and sync-key rules. The database opened is the one named by
    ''' _settingsFileName, and the connection is always closed in Finally. A DBNull column makes
    ''' CStr raise InvalidCastException, which ends the whole read.
    ''' </summary>
    Private Sub populateMemoryFromSettingsDatabase(logFilePath As String, filePath As String, loadGlobalParameters As Boolean)
        connectToSettingsDatabase()
        Try
            Dim settingsTable As DataTable = settingsDatabase.readRecords(ResourceStrings.GetString(853006068), New List(Of String) From {ResourceStrings.GetString(853006051), ResourceStrings.GetString(853006059)}, New List(Of String), New List(Of List(Of Object)), ResourceStrings.GetString(853003368))
            For Each settingRow As DataRow In settingsTable.Rows
                Dim paramKey As String = CStr(settingRow(ResourceStrings.GetString(853006051)))
                Dim paramValue As String = CStr(settingRow(ResourceStrings.GetString(853006059)))
                If parameters.ContainsKey(paramKey) Then
                    Dim aParameter As Parameter = parameters(paramKey)
                    If aParameter.isEncrypted Then
                        Try
                            aParameter.value = StringCipher.DecryptString(paramValue, False, True)
                            Continue For
                        Catch ex As Exception
                            Try
                                aParameter.value = paramValue.Trim
                            Catch ex2 As Exception
                                aParameter.value = String.Empty
                            End Try
                            Continue For
                        End Try
                    End If
                    Try
                        aParameter.value = paramValue.Trim
                    Catch ex As Exception
                        aParameter.value = String.Empty
                    End Try
                End If
            Next
            If loadGlobalParameters Then
                Dim globalsTable As DataTable = settingsDatabase.readRecords(ResourceStrings.GetString(853005971), New List(Of String) From {ResourceStrings.GetString(853006051), ResourceStrings.GetString(853006059)}, New List(Of String), New List(Of List(Of Object)), ResourceStrings.GetString(853003368))
                For Each globalRow As DataRow In globalsTable.Rows
                    Dim globalKey As String = CStr(globalRow(ResourceStrings.GetString(853006051)))
                    Dim globalValue As String = CStr(globalRow(ResourceStrings.GetString(853006059)))
                    If globalParameterKeysToSynFromSettingsToLicences.Contains(globalKey) Then
                        If globalParameterValues.ContainsKey(globalKey) Then
                            globalParameterValues(globalKey) = globalValue
                        Else
                            globalParameterValues.Add(globalKey, globalValue)
                        End If
                    End If
                Next
            End If
        Finally
            closeSettingsDatabase()
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches on storage mode and does nothing before an instance exists. In XML mode it needs
    ''' settingsPath from an earlier load.
    ''' </summary>
    Public Shared Sub saveSettings()
        If currentSettings IsNot Nothing Then
            Select Case currentSettings.currentStorageMode
                Case StorageMode.XMLFILE
                    saveSettings_FILE()
                Case StorageMode.SQLITEDB
                    currentSettings.saveSettings_DB(True)
            End Select
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Writes the whole state to settingsPath. portToXmlDOM builds the parameters section, then a
    ''' globals element is appended under the same root with one child for every global present, not
    ''' just the sync keys.
    ''' </summary>
    Private Shared Sub saveSettings_FILE()
        Dim documentHolder As SettingsDocumentHolder = portToXmlDOM(Nothing)
        Dim busySaving As Integer
        Dim settingsDoc As XmlDocument = documentHolder.Document
        Dim rootNode As XmlNode = documentHolder.RootNode

        Dim xmlSection As XmlElement = Settings.AppendXmlElement(settingsDoc, rootNode, currentSettings.settingsNameSpace, "globals", "http://www.vendor.example/settingsSchema", String.Empty)
        Dim parentNode As XmlNode = xmlSection
        If currentSettings.globalParameterValues IsNot Nothing Then
            For Each globKvp As KeyValuePair(Of String, String) In currentSettings.globalParameterValues
                ' Only NullReferenceException and KeyNotFoundException are swallowed here, and
                ' they drop just that one global. Any other exception stops the save.
                Try
                    Settings.AppendXmlElement(settingsDoc, parentNode, currentSettings.settingsNameSpace, globKvp.Key, "http://www.vendor.example/settingsSchema", globKvp.Value)
                Catch ex As NullReferenceException
                Catch ex As KeyNotFoundException
                End Try
            Next
        End If

        busySaving = 0
        ' A locked file is retried up to 20 times, 100 ms apart, about 2 seconds in all. The
        ' 20th IOException is raised to the caller.
        Do While busySaving < 20
            Try
                settingsDoc.Save(currentSettings.settingsPath)
                Exit Do
            Catch ex As IO.IOException
                Threading.Thread.Sleep(100)
                busySaving += 1
                If busySaving >= 20 Then Throw
            End Try
        Loop
        settingsDoc = Nothing
    End Sub

    ''' <summary>
    ''' Builds one row per parameter, encrypting flagged values and turning Nothing into an empty
    ''' string, and one row per global. Both sets are written to their tables on one connection.
    ''' With closeDatabaseAfter False the connection stays open for the caller, as
    ''' portSettingsToDatabase needs.
    ''' </summary>
    Private Sub saveSettings_DB(closeDatabaseAfter As Boolean)
        Dim aParameter As Settings.Parameter = Nothing
        Dim aValue As String
        Dim sqlList As New List(Of List(Of Object))
        Dim sqlList1 As New List(Of List(Of Object))


        For Each paramKvp As KeyValuePair(Of String, Settings.Parameter) In parameters

            aParameter = paramKvp.Value
            aValue = aParameter.value
            If aParameter.isEncrypted Then
                aValue = StringCipher.EncryptString(aValue, False, True)
            End If
            If aValue Is Nothing Then aValue = New String(String.Empty)

            ' Each row holds the key followed by the value twice, matching in order the three
            ' SQLiteParameters that saveValuesToSettingsDatabase declares.
            sqlList.Add(New List(Of Object) From {paramKvp.Key, aValue, aValue})

        Next

        ' Global values are neither encrypted nor given the empty-string substitution that
        ' parameters get.
        If globalParameterValues IsNot Nothing AndAlso globalParameterValues.Count > 0 Then
            For Each globKvp As KeyValuePair(Of String, String) In globalParameterValues
                aValue = globKvp.Value
                sqlList1.Add(New List(Of Object) From {globKvp.Key, aValue, aValue})
            Next
        End If

        connectToSettingsDatabase()
        ' An empty registry or an empty globals dictionary skips that table entirely, so no empty
        ' batch is sent.
        If sqlList.Count > 0 Then saveValuesToSettingsDatabase(ResourceStrings.GetString(853006068), sqlList)
        If sqlList1.Count > 0 Then saveValuesToSettingsDatabase(ResourceStrings.GetString(853005971), sqlList1)
        If closeDatabaseAfter Then closeSettingsDatabase()
    End Sub

    ''' <summary>
    ''' The statement is a stored prefix, the table name and a stored suffix joined together. The
    ''' three named parameters declared here must line up with the three values in each row built by
    ''' saveSettings_DB.
    ''' </summary>
    Private Sub saveValuesToSettingsDatabase(tableName As String, values As List(Of List(Of Object)))
        Dim sqlParameters As New List(Of SQLiteParameter)
        sqlParameters.Add(New SQLiteParameter(ResourceStrings.GetString(853006051)))
        sqlParameters.Add(New SQLiteParameter(ResourceStrings.GetString(853006011)))
        sqlParameters.Add(New SQLiteParameter(ResourceStrings.GetString(853005993)))
        settingsDatabase.executeSql(ResourceStrings.GetString(853005911) & tableName & ResourceStrings.GetString(853005896), sqlParameters, values, ResourceStrings.GetString(853003368))
    End Sub

    ''' <summary>
    ''' Copies the file next to itself under a suffixed name, overwriting any earlier backup. It
    ''' needs settingsPath from a load; in database mode it copies the database file found at that
    ''' path.
    ''' </summary>
    Public Shared Sub backupSettingsFile()
        IO.File.Copy(currentSettings.settingsPath, currentSettings.settingsPath & ResourceStrings.GetString(853005831), True)
    End Sub

    ''' <summary>
    ''' Overwrites the live file with the backup but leaves memory unchanged. Call updateSettings or
    ''' loadSettings afterwards to see the restored values; otherwise the next saveSettings writes
    ''' the in-memory values over them.
    ''' </summary>
    Public Shared Sub restoreSettingsFile()
        IO.File.Copy(currentSettings.settingsPath & ResourceStrings.GetString(853005831), currentSettings.settingsPath, True)
    End Sub

    ''' <summary>
    ''' Exports only the parameters section, minus one excluded key and with no globals, straight to
    ''' the given path. Encrypted values are written encrypted, as in the settings file.
    ''' </summary>
    Public Shared Sub saveProfile(profilePath As String)
        portToXmlDOM(New List(Of String) From {ResourceStrings.GetString(852998200)}).Document.Save(profilePath)
    End Sub

    ''' <summary>
    ''' Reads a profile into the registered parameters without touching globals and without saving,
    ''' so the imported values persist only once saveSettings is called. An IOException is logged
    ''' and swallowed; other errors propagate.
    ''' </summary>
    Public Shared Sub loadProfile(profilePath As String)
        Try
            AppLogger.WriteLogEntry(AppLogger._logFilePath, AppLogger.LogLevel.TRACE, "Starting to load settings from " & profilePath & "...", False)
            currentSettings.populateMemoryFromSettingsFile(AppLogger._logFilePath, profilePath, False)
            AppLogger.WriteLogEntry(AppLogger._logFilePath, AppLogger.LogLevel.TRACE, "DONE", False)
        Catch ex As IO.IOException
            AppLogger.WriteLogEntry(AppLogger._logFilePath, AppLogger.LogLevel.TRACE, "Failed to load parameters. " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a fresh document: a processing instruction, a root element, and under it a parameters
    ''' element with one child per registered key not in excludedKeys. Each child is named after its
    ''' key and holds the value, encrypted when the parameter is flagged. Passing Nothing includes
    ''' every key.
    ''' </summary>
    Private Shared Function portToXmlDOM(excludedKeys As List(Of String)) As SettingsDocumentHolder
        Dim documentHolder As New SettingsDocumentHolder
        Dim xmlDoc As New XmlDocument
        documentHolder.Document = xmlDoc
        Dim paramValue As String
        Dim xmlDeclaration As XmlProcessingInstruction = xmlDoc.CreateProcessingInstruction(ResourceStrings.GetString(853005872), ResourceStrings.GetString(853005882))
        xmlDoc.AppendChild(xmlDeclaration)
        xmlDeclaration = Nothing
        documentHolder.RootNode = AppendXmlElement(xmlDoc, Nothing, currentSettings.settingsNameSpace, ResourceStrings.GetString(853005761), "http://www.vendor.example/settingsSchema", String.Empty)
        Dim parametersNode As XmlNode = AppendXmlElement(xmlDoc, documentHolder.RootNode, currentSettings.settingsNameSpace, ResourceStrings.GetString(853005819), "http://www.vendor.example/settingsSchema", String.Empty)
        For Each paramKvp As KeyValuePair(Of String, Parameter) In currentSettings.parameters
            If excludedKeys Is Nothing OrElse Not excludedKeys.Contains(paramKvp.Key) Then
                paramValue = paramKvp.Value.value
                If paramKvp.Value.isEncrypted Then
                    paramValue = StringCipher.EncryptString(paramValue, False, True)
                End If
                AppendXmlElement(xmlDoc, parametersNode, currentSettings.settingsNameSpace, paramKvp.Key, "http://www.vendor.example/settingsSchema", paramValue)
            End If
        Next
        Return documentHolder
    End Function

#Region "Interface (Form or UI driven)"

    ''' <summary>
    ''' Creates an element in the given namespace and appends it to parentNode or, when parentNode
    ''' is Nothing, to the document itself as its root; then it sets the text. An XmlDocument
    ''' accepts only one root element, so the Nothing case works once per document.
    ''' </summary>
    Friend Shared Function AppendXmlElement(ByRef aDoc As XmlDocument, ByRef parentNode As XmlElement, namespacePrefix As String, sectionName As String, namespaceUri As String, sectionInnerText As String) As XmlElement
        Dim xmlElmt As XmlElement = aDoc.CreateElement(namespacePrefix, sectionName, namespaceUri)
        If parentNode Is Nothing Then
            aDoc.AppendChild(xmlElmt)
        Else
            parentNode.AppendChild(xmlElmt)
        End If
        xmlElmt.InnerText = sectionInnerText
        Return xmlElmt
    End Function

    ''' <summary>
    ''' Creates an attribute and sets it on the element; SetAttributeNode replaces any existing
    ''' attribute of the same name. It reads no instance state.
    ''' </summary>
    Friend Sub AddXmlAttribute(ByRef aDoc As XmlDocument, ByRef xmlElmt As XmlElement, attName As String, attribVal As String)
        Dim xmlAttrib As XmlAttribute = aDoc.CreateAttribute(attName)
        xmlAttrib.Value = attribVal
        xmlElmt.SetAttributeNode(xmlAttrib)
        xmlAttrib = Nothing
    End Sub

    ''' <summary>
    ''' Raises FatalException unless a valid licence object is given. FrmSettings is filled for the
    ''' section, program tab and operation. When it has sections it is shown modally and the result
    ''' copies its changed and saved flags, with accountsDisconnectionRequired set True whenever the
    ''' form was shown, changes or not. Otherwise a message box appears and the result keeps its
    ''' defaults. Using disposes the form either way.
    ''' </summary>
    Friend Shared Function ShowSettingsForm(theSettingsSection As SettingsSection, theCurrentProgramTabOperation As Licencing.ProgramTab _
                                        , theOperation As Licencing.Operation, ByRef aLic As AdvantageCommonCodeLibrary) As SettingsInformation
        Dim aSettingsChangeInfo As New SettingsInformation

        If aLic Is Nothing OrElse Not aLic.isValid Then
            Throw New FatalException("Not authorised to view advantage settings")
        End If

        Using aFrmSettings As New FrmSettings
            aFrmSettings.PopulateSections(theSettingsSection, theCurrentProgramTabOperation, theOperation)
            If aFrmSettings._hasSections Then
                aFrmSettings.ShowDialog()
                aSettingsChangeInfo.accountsDisconnectionRequired = True
                aSettingsChangeInfo.settingsChanged = aFrmSettings._settingsChanged
                aSettingsChangeInfo.settingsSaved = aFrmSettings._settingsSaved
            Else
                MessageBox.Show("You have no settings to change", "Advantage Settings", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End Using

        Return aSettingsChangeInfo
    End Function

    ''' <summary>
    ''' Asks the server for the values of the listed parameters and returns the server's dictionary
    ''' as received, without merging it into the local registry. A wait cursor shows during the
    ''' round trip. A response with operationSucceeded False raises RecoverableException carrying
    ''' the server's message.
    ''' </summary>
    Public Shared Function getServerParameters(theServerParamNames As List(Of ServerParameter)) As Dictionary(Of String, Parameter)

        Dim aGeneralRequest As New TransportClasses.GeneralRequestMessage
        aGeneralRequest.command = "SERVERSENDSSETTINGS"

        aGeneralRequest.serverSettings = theServerParamNames
        Cursor.Current = Cursors.WaitCursor


        Dim aServerMessage As New ServerCommunication.ServerMessage(Of TransportClasses.GeneralResponseMessage)(aGeneralRequest)
        Dim generalResponseMessage As TransportClasses.GeneralResponseMessage = aServerMessage.sendWithErrorHandler(True)

        Cursor.Current = Cursors.Arrow
        If Not generalResponseMessage.operationSucceeded Then
            Throw New RecoverableException("Cannot retrieve server parameters for company: " & generalResponseMessage.message)
        Else
            Return generalResponseMessage.settingValues
        End If

    End Function

#End Region

End Class
