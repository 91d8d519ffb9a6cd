Imports Newtonsoft.Json

''' <summary>
''' Holds the program-wide licensing data: the catalogue of operations built at start-up, the
''' current licence and user kept in Licence's Shared fields, and the helpers that download,
''' register and check them.
''' </summary>
Public Module Licencing
    ''' <summary>
    ''' Created on the first server connection in commonCodeSetupServerCommunication and reused for
    ''' every later connect and disconnect, so one instance is shared by all licence downloads that
    ''' go through the server component.
    ''' </summary>
    Private aci As AdvantageCommonCodeLibrary = Nothing
    Private _inDemoMode As Boolean = False
    Property inDemoMode() As Boolean
        Get
            Return _inDemoMode
        End Get
        Set(value As Boolean)
            _inDemoMode = value
        End Set
    End Property

    ''' <summary>
    ''' Numbered from zero in declaration order, so SAGE50ACCOUNTS is 0, ACT is 1 and SAGE50PAYROLL
    ''' is 2, while None and General share -1. LicencedModule stores the tab as a plain Integer, so
    ''' these numbers are what a serialized licence carries.
    ''' </summary>
    Public Enum ProgramTab
        SAGE50ACCOUNTS
        ACT
        SAGE50PAYROLL
        ' No particular program
        None = -1
        General = None
    End Enum

    ''' <summary>
    ''' A named group of operations. The Operations list stays Nothing until the first addOperation
    ''' call, so code reading it on a product with no operations must expect Nothing rather than an
    ''' empty list.
    ''' </summary>
    Public Class Product
        Public id As Integer
        Public name As String
        Friend Operations As List(Of Operation) = Nothing

        Public Sub New()

        End Sub

        Public Sub New(ByVal productName As String)
            name = productName
        End Sub

        ''' <summary>
        ''' Creates the list on first use. No duplicate check is made, so adding the same operation
        ''' twice stores it twice.
        ''' </summary>
        Public Sub addOperation(ByRef op As Operation)
            If Operations Is Nothing Then
                Operations = New List(Of Operation)
            End If
            Operations.Add(op)
        End Sub

    End Class

    ''' <summary>
    ''' Licensed modules carry these numbers in their id, so an existing member must keep its
    ''' number. The members are not in numeric order and several names share a number.
    ''' buildOperationList walks the values in ascending order and keeps one operation per distinct
    ''' number.
    ''' </summary>
    Public Enum OperationId
        TEST_SAGE_50_ACCOUNTS_CONNECTION = 3
        SUPPLIER_INVOICE_EX_REF_CHECKER = 1
        CHANGE_NOMINAL_CODES = 5
        MERGE_NOMINAL_CODES = 6
        CHANGE_CUSTOMER_CODES = 7
        MERGE_CUSTOMER_CODES = 8
        CHANGE_SUPPLIER_CODES = 9
        MERGE_SUPPLIER_CODES = 10
        CHANGE_PRODUCT_CODES = 11
        CHANGE_ASSET_CODES = 12
        CHANGE_DEPARTMENT_CODES = 13
        MERGE_DEPARTMENT_CODES = 14
        MONITOR_OUTSTANDING_INVOICES = 15
        MANAGE_BOMS = 16
        IMPORT_INVOICES = 17
        MERGE_DUPLICATED_CUSTOMERS = 18
        LINK_ACCOUNTS_TO_CRM = 19
        LINK_CRM_TO_ACCOUNTS = 20
        IMPORT_TRANSACTIONS = 22
        PURCHASE_ORDER_CONTROL = 23
        CREATE_FISHERIES_CSV = 25
        CREATE_EDI_INVOICES = 26
        DATA_EDITOR = 33
        CREDIT_CONTROLLER = 34
        MANAGE_SAGE_DATA_CACHE_SERVICE = 35
        IMPORT_SALES_ORDERS = 38
        CREATE_INVOICES = 39
        CREATE_SALES_ORDERS = 40
        EXPAND_SALES_ORDER_BOMS = 41
        PROJECT_COSTING = 42
        JOURNAL_ENTRY = 43
        BACK_TO_BACK_ORDERING = 44
        TRANSACTION_MATCHING = 45
        CONSOLIDATED_BILLING = 46
        INVOICERA_INTEGRATION = 47
        AUTO_BACKUP_MONITOR = 48
        PROJECT_REPORTS = 49
        ADVANTAGE_TOOLS = 50
        BULK_INVOICING = 51
        PRODUCE_COMMISSION_STATEMENTS = 52
        POC_APPROVE_AND_REJECT_VIA_WEBSITE = 53
        POC_WEBAPP = 54
        IMPORT_PURCHASE_ORDERS = 55
        AUTO_BACKUP_MONITOR_COPY_OR_MOVE_BACKUP_FILES = 72
        SALES_ASSISTANT_SALES_ORDERS = 73
        SALES_ASSISTANT_INVOICES = 74
        IXNOREX_HERALD_SAGE_INTEGRATION = 86
        POC_ATTACH_SUPPLIER_INVOICES = 88
        CATEGORY_DISCOUNT = 89
        PRODUCT_RESTRICTIONS = 91
        BOM_IMPORTER = 93
        PRIOR_YEAR_NOMINAL_CALCULATOR = 94
        PI_INTEGRATION_SERVICE = 96
        CREDIT_CONTROLLER_NO_ADVERTISING = 98
        DRALANIX_INTEGRATION = 99
        MS_SQL_SERVER_EXPORTER = 106
        EXPORT_SALES_LEDGER_TABLES = 107
        IMPORT_ADDRESSES = 108
        BULLHORN_INTEGRATION = 109
        SEND_CREDIT_LIMIT_THRESHOLD_BREACH_NOTIFICATIONS = 110
        PROJECT_COSTING_REPORTS = 114
        FILESTREAM_CUSTOMER_INTEGRATION = 116
        FILESTREAM_SUPPLIER_INTEGRATION = 117
        AUTOMATED_TRANSACTION_IMPORTER = 124
        PH_HULL_DAYBOOK_IMPORT_PROCESS = 125
        FIXED_ASSETS = 127
        BOM_STOCK_QUANTITY_ADJUSTMENT_PROCESS = 128
        YEAR_END_FUND_DEPARTMENT_FIX = 129
        MANAGING_AGENCIES = 132
        AUTOMATED_TRANSACTION_IMPORTER_ADVANCED = 138
        PAYROLL_EXPORTER = 97
        PAYSLIP_GENERATOR = 100
        TEST_ACT_CONNECTION = 4
        ADD_COMPANY_NOTE_AUTOMATION = 2
        IMPORT_SAGE_SPREADSHEET = 21
        DO_DATA_MIGRATION = 24
        CLEAR_OUT_SAGE_CRM_CONTACT_DATA = 27
        BULK_CHANGE_CRM_FIELD = 30
        TEST_SAGE_CRM_CONNECTION = 31
        CRM_TO_GEOPAL = 32
        CRM_LABEL_PRINTING = 36
        MANAGE_CRM_ACCOUNTS_PRODUCTS_INTEGRATION = 37
        ACT_SUPPORT_PORTAL_INTEGRATION = 60
        TELVEVEX_ACT_TO_WEB_INTEGRATION = 84
        SCAN_TO_SAGE_FULL_PRODUCT = 28
        FORECASTING_FULL_PRODUCT = 29
        HUB = 76
        ' The names the service and hub programs use for the operations above
        PURCHASE_ORDER_PROCESSING = PURCHASE_ORDER_CONTROL
        PurchaseOrderProcessing = PURCHASE_ORDER_CONTROL
        spreadsheetImport = IMPORT_TRANSACTIONS
        category_based_discounting = CATEGORY_DISCOUNT
        ' Operations of the service and hub programs that have no number above
        POC_Decision_Digest = 139
        PURCHASE_ORDERS_EXPRESS_PREMIUM = 140
        PRICES_AGED_XX = 141
        AUDIT_TRAIL = 142
        UNIFIED_ACCESS = 143
        UNIFIED_ACCESS_SERVICES = 144
        SupportTicket = 145
        RemoteAdmin = 147
        Settings = 148
    End Enum

    ''' <summary>
    ''' Describes one operation: its id, display name, help text and link, the tab it is shown
    ''' under, and optional allow-lists of versions and variants. Constructors that receive a list
    ''' derive the matching has...Restriction flag from whether it is non-empty. The shorter
    ''' constructors leave the lists Nothing or empty.
    ''' </summary>
    Public Class Operation

        Public id As OperationId
        Public name As String
        Public helpText As String
        Public helpLink As String
        Public tab As ProgramTab


        Public hasVersionRestriction As Boolean
        Public approvedVersions As List(Of Integer)

        Public hasVariantRestriction As Boolean
        Public approvedVariants As List(Of Integer)

        Public isHiddenFromPublicView As Boolean

        Public isHiddenFromMenu As Boolean
        ''' <summary>
        ''' Sets id to 0, which matches no OperationId member. name, tab and both allow-lists stay
        ''' unset.
        ''' </summary>
        Public Sub New()
            id = 0
        End Sub

        ''' <summary>
        ''' Only id and name are set. tab stays 0 (SAGE50ACCOUNTS) and both allow-lists stay
        ''' Nothing.
        ''' </summary>
        Public Sub New(ByVal id As Integer, ByVal name As String)
            Me.id = id
            Me.name = name
        End Sub

        ''' <summary>
        ''' Starts with an empty version list and no version restriction. approvedVariants stays
        ''' Nothing, so readers must check hasVariantRestriction before touching it.
        ''' </summary>
        Public Sub New(ByVal id As Integer, ByVal name As String, ByVal helpText As String, ByVal helpLink As String, ByVal tab As ProgramTab)
            Me.id = id
            Me.name = name
            Me.helpText = helpText
            Me.helpLink = helpLink
            Me.tab = tab
            hasVersionRestriction = False
            approvedVersions = New List(Of Integer)
        End Sub

        ''' <summary>
        ''' Same as the previous constructor but also sets both hidden flags. The variant list is
        ''' still Nothing here.
        ''' </summary>
        Public Sub New(ByVal id As Integer, ByVal name As String, ByVal helpText As String, ByVal helpLink As String, ByVal tab As ProgramTab, ByVal isHiddenFromPublicView As Boolean, ByVal isHiddenFromMenu As Boolean)
            Me.id = id
            Me.name = name
            Me.helpText = helpText
            Me.helpLink = helpLink
            Me.tab = tab
            hasVersionRestriction = False
            approvedVersions = New List(Of Integer)
            Me.isHiddenFromPublicView = isHiddenFromPublicView
            Me.isHiddenFromMenu = isHiddenFromMenu
        End Sub

        ''' <summary>
        ''' The flag follows the list: a list of {26, 27} gives hasVersionRestriction True, and an
        ''' empty list gives False. The caller's list object is stored, so later changes to it show
        ''' through. The list must not be Nothing, because Count is read on it.
        ''' </summary>
        Public Sub New(ByVal id As Integer, ByVal name As String, ByVal helpText As String, ByVal helpLink As String, ByVal tab As ProgramTab, ByVal approvedVersions As List(Of Integer))
            Me.id = id
            Me.name = name
            Me.helpText = helpText
            Me.helpLink = helpLink
            Me.tab = tab
            hasVersionRestriction = approvedVersions.Count > 0
            Me.approvedVersions = approvedVersions
        End Sub

        ''' <summary>
        ''' Derives both restriction flags independently, each from its own list, and stores the
        ''' public-view flag. isHiddenFromMenu stays False. Neither list may be Nothing.
        ''' </summary>
        Public Sub New(ByVal id As Integer, ByVal name As String, ByVal helpText As String, ByVal helpLink As String, ByVal tab As ProgramTab, ByVal approvedVersions As List(Of Integer), approvedVariants As List(Of Integer), ByVal isHiddenFromPublicView As Boolean)
            Me.id = id
            Me.name = name
            Me.helpText = helpText
            Me.helpLink = helpLink
            Me.tab = tab
            hasVersionRestriction = approvedVersions.Count > 0
            Me.approvedVersions = approvedVersions

            hasVariantRestriction = approvedVariants.Count > 0
            Me.approvedVariants = approvedVariants

            Me.isHiddenFromPublicView = isHiddenFromPublicView
        End Sub

        ''' <summary>
        ''' Same as the constructor above without the hidden flag, so isHiddenFromPublicView stays
        ''' False.
        ''' </summary>
        Public Sub New(ByVal id As Integer, ByVal name As String, ByVal helpText As String, ByVal helpLink As String, ByVal tab As ProgramTab, ByVal approvedVersions As List(Of Integer), approvedVariants As List(Of Integer))
            Me.id = id
            Me.name = name
            Me.helpText = helpText
            Me.helpLink = helpLink
            Me.tab = tab
            hasVersionRestriction = approvedVersions.Count > 0
            Me.approvedVersions = approvedVersions

            hasVariantRestriction = approvedVariants.Count > 0
            Me.approvedVariants = approvedVariants
        End Sub

        ''' <summary>
        ''' Searches the module-wide operationList in order. That list holds one entry for every
        ''' distinct OperationId number, so only a number with no member reaches the throw. For
        ''' example, CType(200, OperationId) throws, and its message ends with the number's text.
        ''' </summary>
        Public Shared Function getOperationById(ByVal opId As OperationId) As Operation
            For Each op As Operation In operationList
                If op.id = opId Then
                    Return op
                End If
            Next
            Throw New FatalException(My.Resources.UnrecognisedOperationException & opId.ToString)
        End Function

        ''' <summary>
        ''' Lets an operation go straight into list controls and show its name. For built-in
        ''' operations this is the OperationId member name.
        ''' </summary>
        Public Overrides Function toString() As String
            Return name
        End Function

    End Class
    ''' <summary>
    ''' Named references to the values on the Licence_Product table; these values themselves are held in a table as they should
    ''' not change unless a totally new product is brought out (as these product codes are used for licencing). However in order
    ''' to cope with different versions of the Main Licence Manager database, we follow a pseudo-object constant approach here
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ProductShortNames
        Public Const PRODUCTIVITY_SUITE As String = "ASPS"
        Public Const FORECASTING As String = "AF"
        Public Const SCAN_TO_SAGE As String = "S2S"
        ''' <summary>
        ''' setupDefaultLicence treats this code like PRODUCTIVITY_SUITE. The day-count and
        ''' product-name lookups in Licence have no case for it, so it falls to their defaults.
        ''' </summary>
        Public Const SERVER_COMPONENT As String = "ASSC"
    End Class

    ''' <summary>
    ''' Pairs a ProductActions number with a name. The parameterless constructor is private, so
    ''' callers must supply both. Whether a user may perform an action is decided by
    ''' User.isActionLicensed, which matches ids, not by this class.
    ''' </summary>
    Public Class ProductAction
        Private Sub New()
            ProductActionId = 0
        End Sub
        Public Sub New(id As Integer, name As String)
            ProductActionId = id
            ProductActionName = name
        End Sub
        Friend ProductActionId As Integer
        Friend ProductActionName As String

        ''' <summary>
        ''' Licences store these numbers. The gaps (9, 12, 14 and 16) belong to no member.
        ''' </summary>
        Public Enum ProductActions
            PURCHASE_ORDER_CONTROL_ADMIN = 1
            SCAN_TO_SAGE_FULL_PRODUCT = 2
            IMPORT_CREDIT_NOTES_QUOTES_AND_PROFORMAS = 3
            PURCHASE_ORDER_CONTROL_VIEW_ALL_HISTORY = 4
            PARCELRITE_IMPORT_MODE = 5
            AUTO_BACKUP_MOVE_FILES = 6
            ReceiveNotifications = 7
            POC_SUPPLIER_INVOICES = 8
            POC_GRNI = 10
            PARIM_INVOICE_IMPORTER = 11
            POC_REPORTS = 13
            BOM_EXPAND_AND_CONTRACT_COMPONENTS = 15
            BOM_GENERATE_PICKING_LISTS = 17
        End Enum
    End Class

    ''' <summary>
    ''' The shape of a licence reply, whether parsed from the web service, rebuilt from a
    ''' server-component reply, or built for the all-users request.
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False, ApplyToMembers:=True)>
    <Serializable()>
    Public Class LicenceResponseMessage
        Inherits ServerCommunication.ResponseMessage
        Public Property licence As Licence
        Public Property user As User
        Public Property allUsers As List(Of User)

        ''' <summary>
        ''' A new message reports found = False, with an empty licence and user. A reply that never
        ''' sets found is therefore handled by setupLicence as "no licence". allUsers is only filled
        ''' for the all-users request made in downloadLatestLicence.
        ''' </summary>
        Public Sub New()
            allUsers = Nothing
            licence = New Licence
            licence.found = False
            user = New User()
        End Sub

    End Class

    ''' <summary>
    ''' A downloaded licence, plus Shared fields holding the process-wide current licence and user.
    ''' setupLicence fills them from a parsed reply, setupDefaultLicence fills them with an
    ''' unregistered fallback, and checkLicence decides whether the program may run, downloading or
    ''' registering as needed. isOperationLicensed reads this instance's modules, while
    ''' isProductSectionLicensed, isActionLicensed and buildLicenceMessage read the Shared current
    ''' licence or user.
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False, ApplyToMembers:=True)>
    <Serializable()>
    Public Class Licence
        Public Const UNREGISTERED As String = "Unregistered"
        ''' <summary>
        ''' Both stay Nothing until setupLicence, setupDefaultLicence or setUser fills them.
        ''' checkLicence builds a default licence when either is still Nothing.
        ''' </summary>
        Private Shared theLicence As Licence = Nothing
        Private Shared theUser As User = Nothing
        Public found As Boolean
        Public Property id As Integer
        Public Property company As String
        Public Property numUsers As Integer

        Public Property primaryUserId As Integer

        Public Property createdDate As Date
        Public Property expiryDate As Date

        ''' <summary>
        ''' Each module's id is an OperationId number, and each module carries its own expiry. That
        ''' expiry is checked separately from the licence's overall expiryDate.
        ''' </summary>
        Public Property licencedModules As List(Of LicencedModule) = New List(Of LicencedModule)
        Public Property downloadDate As Date = Nothing
        Public Property passwordWrong As Boolean
        Public Property companies As Integer
        Public Property serverName As String

        ''' <summary>
        ''' Keyed by Sage version number. getSerialNumber and getActivationKey read these first and
        ''' fall back to built-in resource values only when the version is absent.
        ''' </summary>
        Public Property sdoSerialNumbers As Dictionary(Of Integer, String)

        Public Property sdoActivationKeys As Dictionary(Of Integer, String)

        ''' <summary>
        ''' Counted as enabled only when the value equals 1. Any other number is treated as
        ''' disabled.
        ''' </summary>
        Public Property enabledForOfflineDownload As Short = 0

        ''' <summary>
        ''' Fills the Shared current user only when none is set. Once setupLicence or
        ''' setupDefaultLicence has run, this call has no effect. It is an instance method but
        ''' writes the Shared field.
        ''' </summary>
        Public Sub setUser(newUser As Object)
            If theUser Is Nothing Then
                theUser = newUser
            End If
        End Sub

        Public Shared Function getLicence() As Licence
            Return theLicence
        End Function

        Public Shared Function getUser() As User
            Return theUser
        End Function

        ''' <summary>
        ''' Returns the serial number the current licence carries for this Sage version, if any.
        ''' Otherwise it picks a built-in resource by version. Versions 24 and 25 both use the
        ''' version 22 resource, and any version outside 16 to 25 returns String.Empty.
        ''' </summary>
        Public Shared Function getSerialNumber(sageVersion As Integer) As String
            If theLicence IsNot Nothing AndAlso theLicence.sdoSerialNumbers IsNot Nothing AndAlso theLicence.sdoSerialNumbers.ContainsKey(sageVersion) Then
                getSerialNumber = theLicence.sdoSerialNumbers(sageVersion)
            Else
                Select Case sageVersion
                    Case 16
                        getSerialNumber = My.Resources.SerialNumber_V16
                    Case 17
                        getSerialNumber = My.Resources.SerialNumber_V17
                    Case 18
                        getSerialNumber = My.Resources.SerialNumber_V18
                    Case 19
                        getSerialNumber = My.Resources.SerialNumber_V19
                    Case 20
                        getSerialNumber = My.Resources.SerialNumber_V20
                    Case 21
                        getSerialNumber = My.Resources.SerialNumber_V21
                    Case 22
                        getSerialNumber = My.Resources.SerialNumber_V22
                    Case 23
                        getSerialNumber = My.Resources.SerialNumber_V23
                    Case 24
                        getSerialNumber = My.Resources.SerialNumber_V22
                    Case 25
                        getSerialNumber = My.Resources.SerialNumber_V22
                    Case Else
                        getSerialNumber = String.Empty
                End Select
            End If
        End Function

        ''' <summary>
        ''' Uses the licence's activation key when the licence's serial-number dictionary has an
        ''' entry for the version, reading the key dictionary with that same version. The fallback
        ''' resources follow the same version cases, with 25 reusing the version 24 key. Unknown
        ''' versions return String.Empty.
        ''' </summary>
        Public Shared Function getActivationKey(sageVersion As Integer) As String
            If theLicence IsNot Nothing AndAlso theLicence.sdoSerialNumbers IsNot Nothing AndAlso theLicence.sdoSerialNumbers.ContainsKey(sageVersion) Then
                getActivationKey = theLicence.sdoActivationKeys(sageVersion)
            Else
                Select Case sageVersion
                    Case 16
                        getActivationKey = My.Resources.ActivationKey_V16
                    Case 17
                        getActivationKey = My.Resources.ActivationKey_V17
                    Case 18
                        getActivationKey = My.Resources.ActivationKey_V18
                    Case 19
                        getActivationKey = My.Resources.ActivationKey_V19
                    Case 20
                        getActivationKey = My.Resources.ActivationKey_V20
                    Case 21
                        getActivationKey = My.Resources.ActivationKey_V21
                    Case 22
                        getActivationKey = My.Resources.ActivationKey_V22
                    Case 23
                        getActivationKey = My.Resources.ActivationKey_V23
                    Case 24
                        getActivationKey = My.Resources.ActivationKey_V24
                    Case 25
                        getActivationKey = My.Resources.ActivationKey_V24
                    Case Else
                        getActivationKey = String.Empty
                End Select
            End If
        End Function

        ''' <summary>
        ''' Setup licence and licence user from licenceJsonMessage
        ''' </summary>
        ''' <param name="licenceJsonMessage"></param>
        ''' <param name="productShortName">Used to setup default licence if errors</param>
        ''' <param name="passwordToSave">The main live download password</param>
        ''' <returns>True if the licence message was sucessfully processed</returns>
        Public Shared Function setupLicence(ByVal licenceJsonMessage As String, ByVal productShortName As String, ByVal saveRequired As Boolean, Optional ByVal passwordToSave As String = Nothing, Optional isServerComponent As Boolean = False) As Boolean
            ' When the parsed reply has found False, nothing is changed and the method returns
            ' False. When found, the reply replaces both Shared objects. A later non-recoverable
            ' failure is logged and replaced by a default licence, yet the method still returns
            ' True, because the result is read from the parsed reply.
            Dim responseMessage As LicenceResponseMessage = JsonManipulation.ParseLicenceResponse(licenceJsonMessage)
            If responseMessage.licence.found Then
                Try
                    ' The support-assisted flag survives a licence refresh by being ORed into the
                    ' new user. A previous True with a new False stays True, while a previous
                    ' False takes the new value.
                    Dim wasSupportAssisted As Boolean = False
                    If theUser IsNot Nothing Then
                        wasSupportAssisted = theUser.wasSupportAssisted
                    End If
                    theLicence = responseMessage.licence
                    theUser = responseMessage.user
                    theUser.wasSupportAssisted = theUser.wasSupportAssisted Or wasSupportAssisted

                    If IsNothing(theLicence.downloadDate) Then
                        theLicence.downloadDate = New Date(Now.Year, Now.Month, Now.Day)
                    End If
                    ' An unset Date equals Nothing (Date.MinValue). A reply without a download
                    ' date therefore records today at midnight.
                    If theLicence.downloadDate = Nothing Then
                        theLicence.downloadDate = New Date(Now.Year, Now.Month, Now.Day)
                    End If
                    ' Passing Nothing keeps whatever password the reply carried.
                    ' downloadLatestLicence passes the password it sent, so later downloads and
                    ' registration steps can reuse it from the user.
                    If passwordToSave IsNot Nothing Then
                        theUser.password = passwordToSave
                    End If

                    ' Trim drops the joining space when either part is empty. For example, empty
                    ' first names give just the surname.
                    theUser.name = Trim(theUser.billingFirstnames & " " & theUser.billingSurname)

                    ' For the server component, the licence is tied to one machine. A non-empty
                    ' server name on the licence that differs from this machine's name raises a
                    ' RecoverableException. The Catch below rethrows it instead of falling back to
                    ' a default licence. If the machine name cannot be read, the check is skipped.
                    If isServerComponent Then
                        Dim licSname As String = theLicence.serverName

                        Dim machineName As Object = Nothing
                        Try
                            machineName = Environment.MachineName
                        Catch
                        End Try
                        If machineName IsNot Nothing Then
                            If Not licSname = String.Empty AndAlso licSname <> machineName Then ' >>we only do a live dl for a server component from the version check
                                Throw New RecoverableException(My.Resources.LicenceServerNameMismatchExceptionPart1 & licSname & My.Resources.LicenceServerNameMismatchExceptionPart2)
                            End If
                        End If
                    End If
                    ' Stores the encrypted serialized licence and user as a global parameter, so
                    ' later reads of the current licence message see this download.
                    Settings.setGlobalParameter(Settings.GlobalParameters.CURRENT_LICENCE_MESSAGE, StringCipher.EncryptString(theLicence.buildLicenceMessage, False, True))

                    ' Only ever switches offline activation on. A licence with the flag off leaves
                    ' an existing setting unchanged here, unlike checkLicence, which writes the
                    ' value either way.
                    If theLicence.enabledForOfflineDownload = 1 Then
                        Settings.setValue(Settings.ParameterNames.OFFLINE_ACTIVATION, theLicence.enabledForOfflineDownload = 1)
                    End If

                    If saveRequired Then
                        Settings.saveSettings()
                    End If
                Catch rex As RecoverableException
                    Throw
                Catch ex As Exception
                    ' Any other failure is logged as a warning and replaced by the unregistered
                    ' default licence for this product. That default is saved to settings by
                    ' setupDefaultLicence itself.
                    AppLogger.Log(AppLogger.LogLevel.WARNING, My.Resources.ClientFatalExceptionInLicenceResponseMessageIgnored & ex.ToString, 0, 0, 0)
                    setupDefaultLicence(productShortName)
                End Try
            End If
            Return responseMessage.licence.found
        End Function

        ''' <summary>
        ''' Builds an unregistered licence and user, valid until this time tomorrow, with found set
        ''' to True. It then applies product specifics: the suite and server component get a
        ''' one-year expiry and three modules, FORECASTING and SCAN_TO_SAGE blank the user's names,
        ''' and other codes keep the base. The result is always encrypted and saved.
        ''' </summary>
        Public Shared Sub setupDefaultLicence(productShortName As String)
            theLicence = New Licence
            theLicence.found = True
            theLicence.company = "Unregistered"
            theLicence.licencedModules = New List(Of LicencedModule)
            theLicence.createdDate = New Date(Now.Year, Now.Month, Now.Day)
            theLicence.downloadDate = New Date(Now.Year, Now.Month, Now.Day)
            ' DateAdd keeps the time of day, so the base expiry is exactly 24 hours from now
            ' rather than the end of a day.
            theLicence.expiryDate = DateAdd(DateInterval.Day, 1, Now)

            theUser = New User
            theUser.emailAddress = String.Empty
            theUser.emailAddressRegistered = False
            theUser.emailRegistrationDate = Nothing
            theUser.emailAddressValidated = False
            theUser.billingFirstnames = "Unregistered"
            theUser.billingSurname = "User"
            theUser.name = "UnregisteredUser"
            theUser.companyName = "Unregistered"
            Select Case productShortName
                Case ProductShortNames.PRODUCTIVITY_SUITE, ProductShortNames.SERVER_COMPONENT
                    setupDefaultProductivitySuiteLicence()

                Case ProductShortNames.FORECASTING
                    setupDefaultForecastingLicence()

                Case ProductShortNames.SCAN_TO_SAGE
                    setupDefaultScanToSageLicence()
            End Select

            Settings.setGlobalParameter(Settings.GlobalParameters.CURRENT_LICENCE_MESSAGE, StringCipher.EncryptString(theLicence.buildLicenceMessage, False, True))
            Settings.saveSettings()
        End Sub

        ''' <summary>
        ''' The expiry must be set before the modules are created, because the LicencedModule
        ''' constructor copies the current licence's expiryDate. Swapping the two steps would give
        ''' the modules the one-day base expiry. Each module's display name is the third argument
        ''' and is independent of its OperationId.
        ''' </summary>
        Private Shared Sub setupDefaultProductivitySuiteLicence()
            theLicence.expiryDate = DateAdd(DateInterval.Year, 1, Now)
            theLicence.licencedModules.AddRange({New LicencedModule(OperationId.TEST_SAGE_50_ACCOUNTS_CONNECTION, ProgramTab.SAGE50ACCOUNTS, "Accounts Cleanser"),
                                       New LicencedModule(OperationId.CHANGE_ASSET_CODES, ProgramTab.SAGE50ACCOUNTS, "PO Controller"),
                                            New LicencedModule(OperationId.TEST_ACT_CONNECTION, ProgramTab.ACT, "Advantage Data Importer")})
        End Sub

        ''' <summary>
        ''' Blanks the name fields that setupDefaultLicence filled, so no unregistered user name is
        ''' carried for this product.
        ''' </summary>
        Private Shared Sub setupDefaultForecastingLicence()
            theUser.name = String.Empty
            theUser.billingFirstnames = String.Empty
            theUser.billingSurname = String.Empty
        End Sub

        ''' <summary>
        ''' Same blanking as setupDefaultForecastingLicence, for the SCAN_TO_SAGE default.
        ''' </summary>
        Private Shared Sub setupDefaultScanToSageLicence()
            theUser.name = String.Empty
            theUser.billingFirstnames = String.Empty
            theUser.billingSurname = String.Empty
        End Sub

        ''' <summary>
        ''' Serializes this licence together with the Shared current user, not a user owned by this
        ''' instance. This is the text that gets encrypted into the CURRENT_LICENCE_MESSAGE global
        ''' parameter.
        ''' </summary>
        Public Function buildLicenceMessage() As String
            Return JsonManipulation.SerializeLicenceResponse(Me, theUser)
        End Function

        ''' <summary>
        ''' Reads the Shared current licence, not this instance. Returns True as soon as one
        ''' unexpired module (one expiring today still counts) has an id matching an operation on
        ''' the requested tab. Built-in operations are only on tabs 0 to 2, so ProgramTab.General
        ''' always gives False.
        ''' </summary>
        Public Function isProductSectionLicensed(productSectionTab As ProgramTab) As Boolean
            For Each lm As LicencedModule In theLicence.licencedModules
                If lm.expiryDate >= New Date(Now.Year, Now.Month, Now.Day) Then
                    For Each op As Operation In operationList
                        If op.tab = productSectionTab AndAlso lm.id = CInt(op.id) Then
                            Return True
                        End If
                    Next
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Returns True when any operation listed on the parameter is licensed, so a setting tied
        ''' to several operations applies if at least one is licensed. An empty list gives False,
        ''' and an id with no member throws from getOperationById.
        ''' </summary>
        Public Function checkLicenceForParameter(param As Settings.Parameter) As Boolean
            For Each opId As OperationId In param.showForOperations
                If isOperationLicensed(Operation.getOperationById(opId)) Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' CHANGE_ASSET_CODES is always reported as licensed. For other operations, the first
        ''' module with a matching id decides: an expiry of today or later gives True, and an
        ''' earlier one gives False. Later modules with the same id are ignored, and no match gives
        ''' False.
        ''' </summary>
        Public Function isOperationLicensed(theOperation As Operation) As Boolean
            If theOperation.id = OperationId.CHANGE_ASSET_CODES Then
                Return True
            End If
            For Each lm As LicencedModule In licencedModules
                If lm.id = theOperation.id Then
                    If lm.expiryDate < New Date(Now.Year, Now.Month, Now.Day) Then
                        Return False
                    Else
                        Return True
                    End If
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Delegates to the Shared current user, whatever licence instance this is called on.
        ''' </summary>
        Public Function isActionLicensed(theAction As ProductAction.ProductActions) As Boolean
            Return theUser.isActionLicensed(theAction)
        End Function

        ''' <summary>
        ''' Decides whether the program may run. A loaded licence with no email address is rejected.
        ''' One that expired before today triggers a fresh download and a second check, and is saved
        ''' if it now holds. Missing objects are replaced by a default licence. SCAN_TO_SAGE and
        ''' FORECASTING then override the result with their own checks, while other codes keep it.
        ''' </summary>
        Public Shared Function checkLicence(ByVal logFilePath As String, ByVal productShortName As String) As Boolean
            Dim licenceOK As Boolean = False
            If Not (getLicence() Is Nothing Or getUser() Is Nothing) Then
                AppLogger.WriteLogEntry(logFilePath, AppLogger.LogLevel.TRACE, My.Resources.LicenceCheck, False)
                ' An empty email address is rejected even if the date is still valid. For
                ' SCAN_TO_SAGE and FORECASTING, the result is recomputed further down anyway.
                If getUser.emailAddress = String.Empty Then
                    licenceOK = False
                Else
                    If getLicence.expiryDate >= New Date(Now.Year, Now.Month, Now.Day) Then
                        AppLogger.WriteLogEntry(logFilePath, AppLogger.LogLevel.TRACE, My.Resources.LicenceCheck, False)
                        licenceOK = True
                    Else
                        AppLogger.WriteLogEntry(logFilePath, AppLogger.LogLevel.TRACE, My.Resources.LicenceOutOfDate1 & getUser.emailAddress & My.Resources.LicenceOutOfDate2, False)
                        ' Downloads with the stored credentials and support flag. The return value
                        ' is ignored: the check below reads the Shared licence as it stands after
                        ' the call, which is unchanged when no licence was found.
                        downloadLatestLicence(getUser.emailAddress, getUser.password, logFilePath, productShortName, getUser.wasSupportAssisted, False)
                        'after the new licence et al are downloaded we need to review things
                        If getLicence.expiryDate >= New Date(Now.Year, Now.Month, Now.Day) Then
                            AppLogger.WriteLogEntry(logFilePath, AppLogger.LogLevel.TRACE, My.Resources.LicenceValid, False)
                            licenceOK = True
                            AppLogger.WriteLogEntry(logFilePath, AppLogger.LogLevel.TRACE, My.Resources.LicenceLoggingCurrentGlobalMessage, False)
                            Settings.setGlobalParameter(Settings.GlobalParameters.CURRENT_LICENCE_MESSAGE, StringCipher.EncryptString(getLicence.buildLicenceMessage, False, True))

                            ' Written either way, so a renewed licence that no longer allows
                            ' offline download turns the setting off.
                            Settings.setValue(Settings.ParameterNames.OFFLINE_ACTIVATION, getLicence.enabledForOfflineDownload = 1)

                            Settings.saveSettings()
                        Else
                            licenceOK = False
                            AppLogger.WriteLogEntry(logFilePath, AppLogger.LogLevel.TRACE, My.Resources.LicenceExpired & getLicence.expiryDate & My.Resources.HasExpired1, False)
                        End If
                    End If
                End If
            End If

            ' Builds a default licence when either Shared object is still missing. licenceOK is
            ' not changed here, so for the suite a freshly built default still yields False.
            If theLicence Is Nothing Or theUser Is Nothing Then
                AppLogger.WriteLogEntry(logFilePath, AppLogger.LogLevel.TRACE, My.Resources.LicenceObjectNoFound, False)
                setupDefaultLicence(productShortName)
                Settings.setGlobalParameter(Settings.GlobalParameters.CURRENT_LICENCE_MESSAGE, StringCipher.EncryptString(theLicence.buildLicenceMessage, False, True))
                Settings.saveSettings()
            End If

            'check the various types of licence here... eg trial version, registered version
            Select Case productShortName
                ' No extra check for the suite: the result computed above is returned as is.
                Case ProductShortNames.PRODUCTIVITY_SUITE

                Case ProductShortNames.SCAN_TO_SAGE
                    licenceOK = checkLicenceScanToSage(logFilePath)
                Case ProductShortNames.FORECASTING
                    licenceOK = checkLicenceForecasting(logFilePath)

            End Select

            Return licenceOK
        End Function

        ''' <summary>
        ''' First requires the full-product operation. Without it, the trial and registration flow
        ''' runs, and a normal return from it means the program may run. Only
        ''' EmailAddressNotValidatedException maps to False; any other exception reaches the caller.
        ''' </summary>
        Private Shared Function checkLicenceScanToSage(logFilePath As String) As Boolean
            Dim licenceOK As Boolean = checkFullProductLicence(logFilePath, ProductShortNames.SCAN_TO_SAGE, Operation.getOperationById(OperationId.SCAN_TO_SAGE_FULL_PRODUCT))
            If Not licenceOK Then
                Try
                    registerUser(ProductShortNames.SCAN_TO_SAGE, logFilePath)
                    licenceOK = True
                Catch ex As EmailAddressNotValidatedException
                    licenceOK = False
                End Try
            End If
            Return licenceOK
        End Function

        ''' <summary>
        ''' Same sequence as checkLicenceScanToSage, using the forecasting full-product operation
        ''' and day counts.
        ''' </summary>
        Private Shared Function checkLicenceForecasting(logFilePath As String) As Boolean
            Dim licenceOK As Boolean = checkFullProductLicence(logFilePath, ProductShortNames.FORECASTING, Operation.getOperationById(OperationId.FORECASTING_FULL_PRODUCT))

            If Not licenceOK Then
                Try
                    registerUser(ProductShortNames.FORECASTING, logFilePath)
                    licenceOK = True
                Catch ex As EmailAddressNotValidatedException
                    licenceOK = False
                End Try
            End If
            Return licenceOK
        End Function

        ''' <summary>
        ''' Retries once after downloading with ignorePassword True, so a module added on the
        ''' licence since the last download is picked up. Whether the download found a licence is
        ''' not checked; only the re-read licence counts.
        ''' </summary>
        Private Shared Function checkFullProductLicence(logFilePath As String, productShortName As String, fullProductOperation As Operation) As Boolean
            Dim licenceOK As Boolean = False
            If theLicence.isOperationLicensed(fullProductOperation) Then
                AppLogger.WriteLogEntry(logFilePath, AppLogger.LogLevel.TRACE, My.Resources.LicenceValid, False)
                licenceOK = True
            Else
                downloadLatestLicence(theUser.emailAddress, theUser.password, logFilePath, productShortName, True, False)
                If theLicence.isOperationLicensed(fullProductOperation) Then
                    AppLogger.WriteLogEntry(logFilePath, AppLogger.LogLevel.TRACE, My.Resources.LicenceValid, False)
                    licenceOK = True
                End If
            End If
            Return licenceOK
        End Function

        ''' <summary>
        ''' The real download is done via a link on the licence management server, for a package move I had to recreate the process
        ''' here in code on the client machine 
        ''' </summary>
        ''' <returns>False if user presses Cancel on the registration form</returns>
        ''' <remarks>Should be called in the background thread
        ''' only we decided not to at the moment</remarks>
        Public Shared Function downloadLatestLicence(emailAddress As String, password As String, logFilePath As String, productShortName As String, ignorePassword As Boolean, isServerComponent As Boolean) As Boolean
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
            Dim licenceMessage As String = vbNullString

            ' Clients with offline activation on ask the server component instead of the web
            ' service. A RecoverableException from that path, such as a failed connection, becomes
            ' an empty reply that is handed to setupLicence.
            If Not isServerComponent And Settings.getBooleanValue(Settings.ParameterNames.OFFLINE_ACTIVATION) Then
                'may need to user the global parameter OfflineActivation also - all licence servers must be updated to version 1.0.3 (19d) first though.
                Dim theRequestMessage As JsonManipulation.RequestMessage = JsonManipulation.BuildRequestMessage(emailAddress, password, productShortName, ignorePassword, False)
                Try
                    licenceMessage = sendServerComponentLicenceManagerMessage(theRequestMessage, productShortName)
                Catch exr As RecoverableException
                    licenceMessage = String.Empty
                End Try
            Else
                licenceMessage = WebRequestHelper.SendEncodedQuery(JsonManipulation.SerializeRequest(emailAddress, password, productShortName, ignorePassword, False))
            End If
            ' The password passed here is stored on the user. isServerComponent enables the
            ' machine-name check in setupLicence.
            Dim setUpLicenceReturnValue As Boolean = setupLicence(licenceMessage, productShortName, True, password, isServerComponent)
            ' Only the server component with offline activation makes this second web request,
            ' with the all-users flag True. When the licence is found and allows offline download,
            ' it forwards the licence and the full user list through saveFullLicenceInformation. A
            ' RecoverableException from that step is swallowed.
            If isServerComponent And setUpLicenceReturnValue And Settings.getBooleanValue(Settings.ParameterNames.OFFLINE_ACTIVATION) Then
                'transmit all user message and licence message
                Dim allUsersLicenceResponseMessage As LicenceResponseMessage = JsonConvert.DeserializeObject(Of LicenceResponseMessage)(WebRequestHelper.SendEncodedQuery(JsonManipulation.SerializeRequest(emailAddress, password, productShortName, ignorePassword, True)), DisplayDefaults.JsonSettings)
                If allUsersLicenceResponseMessage.licence.found And allUsersLicenceResponseMessage.licence.enabledForOfflineDownload = 1 Then
                    Try
                        saveFullLicenceInformation(allUsersLicenceResponseMessage, productShortName)
                    Catch exr As RecoverableException
                    End Try
                End If
            End If
            System.Windows.Forms.Cursor.Current = Cursors.Arrow
            Return setUpLicenceReturnValue
        End Function

        ''' <summary>
        ''' Connects, sends the request wrapped in a serverComponentRequestLicenceMessage command,
        ''' then disconnects. A successful reply is serialized back to JSON so setupLicence can
        ''' parse it like a web reply. A failed reply shows a message box and returns vbNullString.
        ''' A failure to connect surfaces as a RecoverableException from
        ''' commonCodeSetupServerCommunication.
        ''' </summary>
        Private Shared Function sendServerComponentLicenceManagerMessage(theWebRequest As JsonManipulation.RequestMessage, productShortName As String) As String
            commonCodeSetupServerCommunication(productShortName)

            Const serverComponentLicencePDUName As String = "serverComponentRequestLicenceMessage"
            Dim serverComponentUpdateLicenceMessage As String = vbNullString

            Dim serverComponentLicencePDU As New JsonManipulation.LicenceRequestMessage()
            serverComponentLicencePDU.command = serverComponentLicencePDUName
            serverComponentLicencePDU.webRequest = theWebRequest

            Dim srLic As New ServerCommunication.ServerMessage(Of LicenceResponseMessage)(serverComponentLicencePDU, ServerCommunication.ServerMessageVersion.ServerMessageVersion1)

            Cursor.Current = Cursors.WaitCursor
            Dim theLicenceResponse As LicenceResponseMessage = srLic.sendWithErrorHandler(True)
            Cursor.Current = Cursors.Arrow

            If theLicenceResponse.operationSucceeded Then
                serverComponentUpdateLicenceMessage = JsonConvert.SerializeObject(theLicenceResponse, DisplayDefaults.JsonSettings)
            Else
                Dim errString As String = My.Resources.ServerWasUnableToDownloadALicence
                If theLicenceResponse.message <> String.Empty Then
                    errString = errString & My.Resources.MessageSectionPart1 & theLicenceResponse.message
                End If
                errString = errString & My.Resources.MessageSectionPart2
                MessageBox.Show(errString, My.Resources.ErrorDuringLicenceDownloadTitle, MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation)
            End If

            commonCodeDisconnectServerCommunication()

            Return serverComponentUpdateLicenceMessage
        End Function

        ''' <summary>
        ''' Encrypts the licence and the user list separately before sending them. An error box is
        ''' shown when the server reports failure, or when offline download is enabled but no user
        ''' list was supplied. Always returns Nothing, so callers learn of a failure only from the
        ''' message box or an exception.
        ''' </summary>
        Private Shared Function saveFullLicenceInformation(allUsersResponseMessage As LicenceResponseMessage, productShortName As String) As String
            commonCodeSetupServerCommunication(productShortName)
            Const cmd As String = "userSubmitFullLicenceMessage"
            Dim requestLicenceMessage As JsonManipulation.LicenceRequestMessage = New JsonManipulation.LicenceRequestMessage
            requestLicenceMessage.command = cmd
            requestLicenceMessage.licenceId = allUsersResponseMessage.licence.id
            requestLicenceMessage.licence = StringCipher.EncryptString(JsonConvert.SerializeObject(allUsersResponseMessage.licence, DisplayDefaults.JsonSettings), False, True)
            requestLicenceMessage.allUsersList = StringCipher.EncryptString(JsonConvert.SerializeObject(allUsersResponseMessage.allUsers, DisplayDefaults.JsonSettings), False, True)

            Dim theServerMessage As New ServerCommunication.ServerMessage(Of LicenceResponseMessage)(requestLicenceMessage, ServerCommunication.ServerMessageVersion.ServerMessageVersion1)

            Cursor.Current = Cursors.WaitCursor
            Dim theLicenceResponseMessage As LicenceResponseMessage = theServerMessage.sendWithErrorHandler(True)
            Cursor.Current = Cursors.Arrow
            If theLicenceResponseMessage.operationSucceeded = False Or (allUsersResponseMessage.licence.enabledForOfflineDownload = 1 And allUsersResponseMessage.allUsers Is Nothing) Then
                Dim errString As String = My.Resources.ServerWasUnableToDownloadALicenceSaveFailed
                If theLicenceResponseMessage.message <> String.Empty Then
                    errString = errString & My.Resources.MessageSectionPart1 & theLicenceResponseMessage.message
                End If
                errString = errString & My.Resources.MessageSectionPart2
                MessageBox.Show(errString, My.Resources.FatalErrorDuringLicenceDownloadTitle, MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation)
            End If

            commonCodeDisconnectServerCommunication()
            Return Nothing
        End Function

        ''' <summary>
        ''' The version strings come from resources. A RecoverableException passes through
        ''' unchanged. Any other connection error is shown to the user and rethrown as a
        ''' RecoverableException, so callers need to catch only that type.
        ''' </summary>
        Private Shared Sub commonCodeSetupServerCommunication(productShortName As String)
            Dim productVersion As String = My.Resources.ServerUpdateCheckerVersion
            If aci Is Nothing Then
                aci = New AdvantageCommonCodeLibrary(My.Resources.CommonCodeAppDataFolderName)
            End If

            Try
                ServerCommunication.ConnectWithProgress(False, aci, productShortName, productVersion, 0, My.Resources.CommonCodeVersion, Nothing, Nothing, Nothing)
            Catch rex As RecoverableException
                Throw
            Catch ex As Exception
                MessageBox.Show(My.Resources.UnableToConnectToServer, My.Resources.Error_, MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
                Throw New RecoverableException()
            End Try
        End Sub

        Private Shared Sub commonCodeDisconnectServerCommunication()
            ServerCommunication.Disconnect(aci)
        End Sub

        ''' <summary>
        ''' Passes Nothing as the password to save, so the stored password is whatever the reply
        ''' carries. isServerComponent takes its default of False, so no machine-name check is made.
        ''' </summary>
        Public Shared Function downloadLatestLicenceSupportAssisted(ByVal emailAddress As String, ByVal password As String, ByVal supportUser As String, ByVal activationCode As String, ByVal logFilePath As String, ByVal productShortName As String, ByVal ignorePassword As Boolean) As Boolean
            Cursor.Current = Cursors.WaitCursor
            Dim setUpLicenceReturnValue As Boolean = setupLicence(WebRequestHelper.SendEncodedQuery(JsonManipulation.SerializeSupportRequest(emailAddress, password, supportUser, activationCode, productShortName, ignorePassword)), productShortName, True, Nothing)
            Cursor.Current = Cursors.Arrow
            Return setUpLicenceReturnValue
        End Function

        ''' <summary>
        ''' Sends this host's details for the product; the reply is not read.
        ''' </summary>
        Public Shared Sub updateServerNameOnLicence(productShortName As String)
            Cursor.Current = Cursors.WaitCursor
            WebRequestHelper.SendEncodedQuery(JsonManipulation.SerializeHostInfo(productShortName))
            Cursor.Current = Cursors.Arrow
        End Sub

        ''' <summary>
        ''' Runs the trial steps using day counts from the licence's creation date. For SCAN_TO_SAGE
        ''' created on the 1st: registration is required from the 8th (7 days), and validation from
        ''' 2 days after the registration date. From the 31st (30 days), an expired licence ends the
        ''' program with EmailAddressNotValidatedException. Cancelling a form throws that same
        ''' exception.
        ''' </summary>
        Private Shared Sub registerUser(ByVal productShortName As String, ByVal logFilePath As String)
            Dim emailRegistrationRequiredDate As Date = DateAdd(DateInterval.Day, getEmailRegistrationRequiredDays(productShortName), theLicence.createdDate)
            Dim evaluationPeriodEndDate As Date = DateAdd(DateInterval.Day, getEvaluationPeriodDays(productShortName), theLicence.createdDate)
            'registration
            If emailRegistrationRequiredDate <= New Date(Now.Year, Now.Month, Now.Day) Then
                ' Repeats until the user is registered. A RecoverableException (another machine or
                ' a wrong password) shows the form again, and a False result ends the program.
                ' After success, the licence is downloaded again and saved, using today as the
                ' registration date if the reply has none.
                Do While Not theUser.emailAddressRegistered
                    Try
                        theUser.emailAddressRegistered = registerEmailAddress(My.Resources.Debug, productShortName, logFilePath)
                    Catch ex As RecoverableException
                        Continue Do
                    End Try
                    If theUser.emailAddressRegistered Then
                        downloadLatestLicence(theUser.emailAddress, theUser.password, logFilePath, productShortName, True, False)
                        If theUser.emailRegistrationDate = Nothing Then
                            theUser.emailRegistrationDate = New Date(Now.Year, Now.Month, Now.Day)
                        End If

                        Settings.setGlobalParameter(Settings.GlobalParameters.CURRENT_LICENCE_MESSAGE, StringCipher.EncryptString(theLicence.buildLicenceMessage, False, True))
                        Settings.saveSettings()
                    Else
                        'the user has to validate their email address...
                        'End the program
                        Throw New EmailAddressNotValidatedException(My.Resources.EmailvalidationForecastTitle)
                    End If
                Loop
            End If

            'validation
            If theUser.emailAddressRegistered Then
                ' Validation is due once the product's day count has passed since registration.
                ' When validation raises RecoverableException, registration runs again and the
                ' loop then asks for validation again.
                If DateAdd(DateInterval.Day, getEmailValidationRequiredDays(productShortName), theUser.emailRegistrationDate) <= New Date(Now.Year, Now.Month, Now.Day) Then
                    Do While Not theUser.emailAddressValidated
                        Try
                            theUser.emailAddressValidated = validateEmailAddress(theUser.emailAddress, productShortName)
                        Catch ex As RecoverableException
                            'claims that this user has registered on another machine - offer to register again
                            'So... need to register on this machine as well
                            'If we try to register and fail then we get into a loop
                            theUser.emailAddressRegistered = registerEmailAddress(My.Resources.Debug, productShortName, logFilePath)
                        End Try
                        If theUser.emailAddressValidated Then
                            Settings.setGlobalParameter(Settings.GlobalParameters.CURRENT_LICENCE_MESSAGE, StringCipher.EncryptString(theLicence.buildLicenceMessage, False, True))
                            Settings.saveSettings()
                        End If
                    Loop
                End If
            End If

            'licence
            If evaluationPeriodEndDate <= New Date(Now.Year, Now.Month, Now.Day) Then
                ' Only after the evaluation period does the licence's own expiry matter. An expiry
                ' of today or earlier is reported to the user and then stops the program.
                If theLicence.expiryDate <= New Date(Now.Year, Now.Month, Now.Day) Then
                    MessageBox.Show(My.Resources.LicenceExpiredPart1 & getEvaluationPeriodDays(productShortName) & My.Resources.LicenceExpiredPart2, My.Resources.LicenceExpiredTitle, MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Exclamation)
                    Throw New EmailAddressNotValidatedException(My.Resources.LicenceExpiredPart1a & getEvaluationPeriodDays(productShortName) & My.Resources.LicenceExpiredPart2a)
                End If

            End If

        End Sub
        ''' <summary>
        ''' we add one to make it inclusive,
        ''' If day 1 validation is zero then we have to validate on day 1
        ''' if day 2 validation is zero then we have to validate on day 1 or 2
        ''' </summary>
        ''' <param name="productShortName"></param>
        ''' <returns></returns>
        Private Shared Function getEmailRegistrationRequiredDays(productShortName) As Integer
            ' Unknown codes, including the server component, get 0 days, so registration is due
            ' from the creation date itself.
            Select Case productShortName
                Case ProductShortNames.PRODUCTIVITY_SUITE
                    getEmailRegistrationRequiredDays = 365 'Enter a large number to stop further trial forecast exposure
                Case ProductShortNames.FORECASTING
                    getEmailRegistrationRequiredDays = 0
                Case ProductShortNames.SCAN_TO_SAGE
                    getEmailRegistrationRequiredDays = 7
                Case Else
                    getEmailRegistrationRequiredDays = 0
            End Select
        End Function

        ''' <summary>
        ''' A 0 here means validation is due on the registration date itself.
        ''' </summary>
        Private Shared Function getEmailValidationRequiredDays(productShortName) As Integer
            Select Case productShortName
                Case ProductShortNames.PRODUCTIVITY_SUITE
                    getEmailValidationRequiredDays = 365
                Case ProductShortNames.FORECASTING
                    getEmailValidationRequiredDays = 2
                Case ProductShortNames.SCAN_TO_SAGE
                    getEmailValidationRequiredDays = 2
                Case Else
                    getEmailValidationRequiredDays = 0
            End Select
        End Function

        ''' <summary>
        ''' With 0 days, an unknown code's evaluation has ended from the creation date on, so only
        ''' the licence expiry decides in registerUser.
        ''' </summary>
        Private Shared Function getEvaluationPeriodDays(productShortName As String) As Integer
            Select Case productShortName
                Case ProductShortNames.PRODUCTIVITY_SUITE
                    getEvaluationPeriodDays = 365
                Case ProductShortNames.FORECASTING
                    getEvaluationPeriodDays = 30
                Case ProductShortNames.SCAN_TO_SAGE
                    getEvaluationPeriodDays = 30
                Case Else
                    getEvaluationPeriodDays = 0
            End Select
        End Function

        ''' <summary>
        ''' Maps each known short name to its display text from resources. Any other code, including
        ''' the server component, gets the default resource.
        ''' </summary>
        Public Shared Function getProductName(productShortName As String) As String
            Select Case productShortName
                Case ProductShortNames.PRODUCTIVITY_SUITE
                    getProductName = My.Resources.ProductivitySuiteLong
                Case ProductShortNames.FORECASTING
                    getProductName = My.Resources.ProcessAutomation
                Case ProductShortNames.SCAN_TO_SAGE
                    getProductName = My.Resources.ACTConsultantPortal
                Case Else
                    getProductName = My.Resources.OriginalPackages
            End Select
        End Function

        ''' <summary>
        ''' Overwrites the current user's names, email and password from the form, then takes one of
        ''' two paths. A new account is registered through the web service. An existing account has
        ''' its licence downloaded, and a LicenceNotFoundException from that path shows the form
        ''' again. A RecoverableException from the new-account path is not caught here and reaches
        ''' the caller.
        ''' </summary>
        Public Shared Function registerEmailAddress(ByVal cancelButtonText As String, ByVal productShortName As String, ByVal logFilePath As String) As Boolean
            Dim frmReg As FrmRegisterApplication = FrmRegisterApplication.Create(productShortName, My.Resources.RegistrationForProduct, cancelButtonText, False)

            Do While frmReg.ShowDialog = DialogResult.OK
                theUser.billingFirstnames = frmReg.FirstNameBox.Text
                theUser.billingSurname = frmReg.SurnameBox.Text
                theUser.emailAddress = frmReg.EmailBox.Text
                theUser.password = frmReg.PasswordBox.Text
                Dim registerUserType As Boolean = frmReg.NewAccountRadio.Checked
                If registerUserType Then
                    Return registerUser(productShortName)
                Else
                    Try
                        Return registerUserWithAccount(productShortName, logFilePath)
                    Catch ex As LicenceNotFoundException
                        Continue Do
                    End Try
                End If
            Loop
            'if we get to here then the user has cancelled from the form... stop the program
            Throw New EmailAddressNotValidatedException(My.Resources.UserCancelledRegistrationProcess)
        End Function

        ''' <summary>
        ''' Returns True when the address is new, or when it is already known from this machine with
        ''' the right password; in that case the server's activation state is copied onto the user.
        ''' Another machine or a wrong password shows a warning and throws RecoverableException. Any
        ''' other failure shows a warning and returns False.
        ''' </summary>
        Private Shared Function registerUser(ByVal productShortName As String) As Boolean
            Dim registrationResponse As JsonManipulation.EmailAddressRegistrationResponse = JsonManipulation.ParseEmailRegistrationResponse(WebRequestHelper.SendEncodedQuery(JsonManipulation.SerializeUserDetailsRequest(productShortName)))
            If registrationResponse.emailAddressRegisteredNewOK Then
                Return True
            Else
                If registrationResponse.emailAddressAlreadyExisted Then
                    theUser.emailAddressValidated = registrationResponse.emailAddressActivated
                    If registrationResponse.alreadyRegisteredMachineName <> Environment.MachineName Then
                        MessageBox.Show(My.Resources.AlreadyRegisteredOnAnotherMachineMessage, My.Resources.AlreadyRegisteredOnAnotherMachineTitle, MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning)
                        Throw New RecoverableException()
                    Else
                        If registrationResponse.passwordWrong Then
                            MessageBox.Show(My.Resources.WrongPasswordMessage, My.Resources.WrongPasswordTitle, MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning)
                            Throw New RecoverableException()
                        Else
                            Return True
                        End If
                    End If
                Else
                    MessageBox.Show(My.Resources.EmailAddressRegistrationFailed, My.Resources.EmailAddressRegistrationRequiredTitle, MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning)
                    Return False
                End If
            End If
        End Function

        ''' <summary>
        ''' SCAN_TO_SAGE skips the password check. When a licence is found, the result is whether
        ''' the downloaded user is registered. When none is found, a LicenceNotFoundException is
        ''' thrown so the form is shown again.
        ''' </summary>
        Private Shared Function registerUserWithAccount(ByVal productShortName As String, ByVal logFilePath As String) As Boolean
            Dim ignorePassword As Boolean = False
            If productShortName = ProductShortNames.SCAN_TO_SAGE Then
                ignorePassword = True
            End If
            If downloadLatestLicence(theUser.emailAddress, theUser.password, logFilePath, productShortName, ignorePassword, False) Then
                Return theUser.emailAddressRegistered
            Else
                MessageBox.Show(My.Resources.NoAccountQMessage, My.Resources.LicenceNotFoundTitle, MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Information)
                Throw New LicenceNotFoundException(My.Resources.NoAccountQMessage)
            End If
        End Function

        ''' <summary>
        ''' Checks once before showing anything, so an already-validated address needs no form. OK
        ''' checks again. Cancel throws EmailAddressNotValidatedException, and Retry throws
        ''' RecoverableException, which registerUser treats as a request to register again. Any
        ''' other dialog result simply shows the form again.
        ''' </summary>
        Private Shared Function validateEmailAddress(emailAddress As String, productShortName As String) As Boolean
            Dim registerOK As Boolean = checkEmailAddressValidated(emailAddress, productShortName)
            Do While Not registerOK
                Dim frmValidateEmail As New FrmValidateEmailAddress
                If productShortName <> ProductShortNames.SCAN_TO_SAGE Then
                    frmValidateEmail.Icon = Resources2.GetIcon()

                End If
                frmValidateEmail.ShowAddress(emailAddress)
                Select Case frmValidateEmail.ShowDialog()
                    Case DialogResult.OK
                        registerOK = checkEmailAddressValidated(emailAddress, productShortName)
                    Case DialogResult.Cancel
                        Throw New EmailAddressNotValidatedException(My.Resources.UserCancelledValidationProcess)
                    Case DialogResult.Retry
                        Throw New RecoverableException(My.Resources.UserRequestedReRegistration)
                End Select
            Loop
            Return registerOK
        End Function

        ''' <summary>
        ''' Asks the service about this address's activation and uses only the emailAddressActivated
        ''' field of the reply.
        ''' </summary>
        Private Shared Function checkEmailAddressValidated(emailAddress As String, productShortName As String) As Boolean
            Dim registrationResponse As JsonManipulation.EmailAddressRegistrationResponse = JsonManipulation.ParseEmailRegistrationResponse(WebRequestHelper.SendEncodedQuery(JsonManipulation.SerializeEmailActivationRequest(emailAddress, True, String.Empty, productShortName)))
            Return registrationResponse.emailAddressActivated
        End Function

    End Class

    ''' <summary>
    ''' A licence user as sent by the licence service: personal details, registration and validation
    ''' state, and the product actions the user may perform, each with its own expiry.
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False, ApplyToMembers:=True)>
    <Serializable()>
    Public Class User

        Public Property found As Boolean
        Public Property id As Integer
        Public Property emailAddress As String
        Public Property billingFirstnames As String
        Public Property billingSurname As String
        Public Property name As String
        Public Property password As String
        Public Property companyName As String
        Public Property licenceId As Integer
        Public Property emailAddressRegistered As Boolean
        Public Property emailRegistrationDate As Date
        Public Property emailAddressValidated As Boolean
        Public Property wasSupportAssisted As Boolean = False
        Public Property hash As String = Nothing
        Public Property salt As String = Nothing
        Public Property licencedProductActions As List(Of LicencedProductAction) = New List(Of LicencedProductAction)

        ''' <summary>
        ''' An action counts only while its own expiry is today or later. An expired entry is
        ''' skipped rather than ending the search, so a later unexpired entry with the same id still
        ''' gives True.
        ''' </summary>
        Public Function isActionLicensed(theAction As ProductAction.ProductActions) As Boolean
            For Each productAction As LicencedProductAction In licencedProductActions
                If productAction.expiryDate >= New Date(Now.Year, Now.Month, Now.Day) Then
                    If productAction.id = theAction Then
                        Return True
                    End If
                End If
            Next
            Return False
        End Function
    End Class

    ''' <summary>
    ''' A licensed operation: id holds an OperationId number, tab a ProgramTab number, and
    ''' expiryDate the date through which the module stays usable.
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False, ApplyToMembers:=True)>
    <Serializable()>
    Public Class LicencedModule
        Public Overrides Function toString() As String
            Return name
        End Function

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Copies the expiry of the Shared current licence. getLicence must therefore already be
        ''' set, with its final expiryDate, before modules are created this way.
        ''' </summary>
        Public Sub New(ByVal id As Integer, ByVal tab As Integer, ByVal name As String)
            Me.id = id
            Me.tab = tab
            Me.name = name
            expiryDate = Licence.getLicence.expiryDate
        End Sub

        Public Property id As Integer
        Public Property tab As Integer
        Public Property name As String
        Public Property expiryDate As Date
    End Class

    <System.Reflection.Obfuscation(Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False, ApplyToMembers:=True)>
    <Serializable()>
    Public Class LicencedProductAction

        Public Sub New()

        End Sub

        Public Property id As Integer
        Public Property name As String
        Public Property expiryDate As Date
    End Class

    ''' <summary>
    ''' Starts as Nothing and is not filled by any code in this module; productActionList below is
    ''' the same.
    ''' </summary>
    Public productList As List(Of Product) = Nothing
    ''' <summary>
    ''' Every operation the program knows, one per OperationId and named after it, on the tab its
    ''' group in OperationId belongs to. Which of them are licensed comes from the licence's modules.
    ''' </summary>
    Public operationList As List(Of Operation) = buildOperationList()

    ''' <summary>
    ''' Enum.GetValues yields every member, aliases included, in ascending numeric order. An alias
    ''' therefore arrives with a number already present and is skipped. The name comes from
    ''' ToString, which returns one of the names when a number has several. The tab defaults to
    ''' SAGE50ACCOUNTS; only the two payroll ids and the listed ACT ids differ.
    ''' </summary>
    Private Function buildOperationList() As List(Of Operation)
        Dim operations As New List(Of Operation)
        For Each id As OperationId In [Enum].GetValues(GetType(OperationId))
            ' Without this check, an alias such as PurchaseOrderProcessing would add a second
            ' operation with id 23.
            If operations.Exists(Function(op) op.id = id) Then Continue For
            Dim tab As ProgramTab = ProgramTab.SAGE50ACCOUNTS
            Select Case id
                Case OperationId.PAYROLL_EXPORTER, OperationId.PAYSLIP_GENERATOR
                    tab = ProgramTab.SAGE50PAYROLL
                Case OperationId.TEST_ACT_CONNECTION, OperationId.ADD_COMPANY_NOTE_AUTOMATION, OperationId.IMPORT_SAGE_SPREADSHEET, OperationId.DO_DATA_MIGRATION,
                     OperationId.CLEAR_OUT_SAGE_CRM_CONTACT_DATA, OperationId.BULK_CHANGE_CRM_FIELD, OperationId.TEST_SAGE_CRM_CONNECTION, OperationId.CRM_TO_GEOPAL,
                     OperationId.CRM_LABEL_PRINTING, OperationId.MANAGE_CRM_ACCOUNTS_PRODUCTS_INTEGRATION, OperationId.ACT_SUPPORT_PORTAL_INTEGRATION, OperationId.TELVEVEX_ACT_TO_WEB_INTEGRATION
                    tab = ProgramTab.ACT
            End Select
            ' Help text and link are Nothing, the version list is empty and both hidden flags stay
            ' False, so no built-in operation carries a restriction.
            operations.Add(New Operation(id, id.ToString(), Nothing, Nothing, tab))
        Next
        Return operations
    End Function
    ''' <summary>
    ''' Starts as Nothing and is not filled by any code in this module.
    ''' </summary>
    Public productActionList As List(Of ProductAction) = Nothing
End Module
