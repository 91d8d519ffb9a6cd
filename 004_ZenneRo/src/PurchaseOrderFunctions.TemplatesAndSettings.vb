' Defines the serializable data types for purchase orders: an email template, an invoiced-quantity
' record, a flat settings object and part of the PurchaseOrder class. The email template builds
' its message by joining fixed text fragments around its own header, body and footer fields. The
' settings give every field a default at its declaration, so a deserialized object keeps those
' defaults for any key the JSON omits. PurchaseOrder extends a ledger document with approval,
' delivery and invoice state, and maps three numeric base fields to JSON as strings. It also
' declares shared fields for a class-wide cache of orders, guarded by a lock object.
Imports System.Reflection
Imports System.Text
Imports Newtonsoft.Json


Partial Module PurchaseOrderFunctions

#Region "PO Email Templates"

    ''' <summary>
    ''' Email template record whose public fields are read and written directly by serializers;
    ''' templateType groups templates by purchase order template kind, and id stays 0 until a value
    ''' is assigned.
    ''' </summary>
    <Serializable>
    <Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class PocEmailTemplate

        Public id As Integer
        Public templateType As PurchaseOrderFunctions.PurchaseOrderTemplateTypes
        Public name As String
        Public subject As String
        Public header As String
        Public html As String
        Public footer As String


        ''' <summary>
        ''' Builds the full message in a fixed order: four fixed fragments, then header, then two
        ''' fixed fragments, then html and footer back to back, then two closing fragments. Friend
        ''' scope limits callers to this assembly.
        ''' </summary>
        Friend Function getCompleteEmailText() As String
            Dim sb As New StringBuilder(StringTable.GetString(-54365628))
            sb.Append(StringTable.GetString(-54365498))
            sb.Append(StringTable.GetString(-54365942))
            sb.Append(StringTable.GetString(-54365829))

            ' StringBuilder.Append of a Nothing string adds nothing, so a template with no header
            ' or footer still yields the fixed frame plus whatever parts are set.
            sb.Append(Me.header)
            sb.Append(StringTable.GetString(-54365783))
            sb.Append(StringTable.GetString(-54365799))
            ' html and footer are joined with no separator, so any spacing or markup between them
            ' must be inside the field values themselves.
            sb.Append(Me.html)
            sb.Append(Me.footer)
            sb.Append(StringTable.GetString(-54365802))
            sb.Append(StringTable.GetString(-54365818))

            Return sb.ToString
        End Function

        ''' <summary>
        ''' Shared and returning a plain String, not a PocEmailTemplate, so callers get text rather
        ''' than a template object. Two fragment ids recur around each distinct fragment, so editing
        ''' one of those shared table entries changes every repetition in the result.
        ''' </summary>
        Private Shared Function getDefaultPoEmailTemplate() As String
            Dim sb As New StringBuilder(StringTable.GetString(-54374888))
            sb.Append(StringTable.GetString(-54340206))
            sb.Append(StringTable.GetString(-54473500))
            sb.Append(StringTable.GetString(-54473520))
            sb.Append(StringTable.GetString(-54473964))
            sb.Append(StringTable.GetString(-54375007))
            sb.Append(StringTable.GetString(-54473981))
            sb.Append(StringTable.GetString(-54375326))
            sb.Append(StringTable.GetString(-54473500))
            sb.Append(StringTable.GetString(-54473876))
            sb.Append(StringTable.GetString(-54473964))
            sb.Append(StringTable.GetString(-54473500))
            sb.Append(StringTable.GetString(-54473734))
            sb.Append(StringTable.GetString(-54473964))
            sb.Append(StringTable.GetString(-54473500))
            sb.Append(StringTable.GetString(-54474186))
            sb.Append(StringTable.GetString(-54473964))
            sb.Append(StringTable.GetString(-54473500))
            sb.Append(StringTable.GetString(-54474137))
            sb.Append(StringTable.GetString(-54473964))
            sb.Append(StringTable.GetString(-54376845))
            sb.Append(StringTable.GetString(-54375326))

            Return sb.ToString
        End Function

    End Class

#End Region

#Region "PO Deletion"

#Region "PurchaseOrder"


#End Region

#End Region

#Region "PO Import"

#End Region

#Region "PocExternalInvoice"

    ''' <summary>
    ''' Invoiced quantity plus the moment it was recorded, stored in private backing fields.
    ''' Field-based serializers work on those fields, while Json.NET uses the public properties.
    ''' </summary>
    <Serializable>
    <Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class PocExternalInvoice

        Private _qtyInvoiced As Decimal
        Public Property qtyInvoiced As Decimal
            Get
                Return _qtyInvoiced
            End Get
            Set(ByVal value As Decimal)
                _qtyInvoiced = value
            End Set
        End Property

        Private _timestamp As Date
        Public Property timestamp As Date
            Get
                Return _timestamp
            End Get
            Set(ByVal value As Date)
                _timestamp = value
            End Set
        End Property

        ''' <summary>
        ''' qtyInvoiced is set to 0 explicitly, which matches the Decimal default. timestamp is not
        ''' set here and keeps the default Date value until assigned.
        ''' </summary>
        Public Sub New()

            MyBase.New()

            Me.qtyInvoiced = 0

        End Sub

    End Class

#End Region

#Region "PocSystemSettings"

    ''' <summary>
    ''' Flat, field-only settings object. Json.NET constructs it first and then overwrites only the
    ''' members present in the JSON, so every initializer below is the effective value for a missing
    ''' key.
    ''' </summary>
    <Serializable>
    <Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class PocSystemSettings

        Public showDetailsInLists As Boolean = False
        Public allowBudgetsToBeExceeded As Boolean = False
        Public enableDeliveryManagement As Boolean = False
        ''' <summary>
        ''' List settings default to Nothing rather than an empty list, so any code that reads them
        ''' must check for Nothing before enumerating.
        ''' </summary>
        Public notificationEmailList As List(Of String) = Nothing
        Public showSagePoNumberInEmails As Boolean = False
        Public showProductCodesInEmails As Boolean = False
        Public showNominalsInEmails As Boolean = False
        Public showDepartmentsInEmails As Boolean = False
        Public showProjectsInEmails As Boolean = False
        Public showCostCodesInEmails As Boolean = False
        Public showUnitsInEmails As Boolean = False
        Public showDueDatesInEmails As Boolean = False
        Public dueDateMandatory As Boolean = False
        Public showPopupWhenMarkedComplete As Boolean = False
        Public enableApprovalNotes As Boolean = False
        Public disableEmailNotifications As Boolean = False
        Public integratePOImporterWithPOC As Boolean = False
        Public sendOvernightSageReconciliationEmail As Boolean = False
        Public usePocIdAsSageOrderNumber As Boolean = False
        Public overwriteOrderDateWithCreationDate As Boolean = False
        Public allowNotes1And2ToBeUsable As Boolean = False
        Public pullThroughSupplierAnalysisValuesToNotes As Boolean = False
        Public lockDescriptionForDefaultSageProductCodes As Boolean = False
        Public disableTabSwitchingInDeliveryView As Boolean = False
        Public automaticallyOrderNewPOs As Boolean = False
        ''' <summary>
        ''' The three invoice-posting choices default to TODAY, ORDER_NUMBER and BLANK. They are
        ''' enum-typed, so only values from those enums can be stored.
        ''' </summary>
        Public piInvoiceDateSetFrom As PurchaseOrderFunctions.PocSystemSettingsPiDateOption = PocSystemSettingsPiDateOption.TODAY
        Public piRefSetFrom As PurchaseOrderFunctions.PocSystemSettingsRefOption = PocSystemSettingsRefOption.ORDER_NUMBER
        Public piExRefSetFrom As PurchaseOrderFunctions.PocSystemSettingsExRefOption = PocSystemSettingsExRefOption.BLANK
        Public defaultCarriageNominalCode As String = Nothing
        Public enableAdminEditing As Boolean = False
        Public requireReapprovalWhenValueIncreases As Boolean = False
        Public requireReapprovalWhenProductsChange As Boolean = False
        Public requireReapprovalWhenLinesAreAdded As Boolean = False
        Public restrictSuppliers As Boolean = False
        Public restrictSuppliersByFieldName As String = Nothing
        ''' <summary>
        ''' Supplier restriction is described by three fields together: the field name, the
        ''' comparison rule (EQUALS by default) and the value. All three are inert while
        ''' restrictSuppliers is False.
        ''' </summary>
        Public restrictSuppliersRuleType As DataLoadFunctions.RestrictionRuleType = DataLoadFunctions.RestrictionRuleType.EQUALS
        Public restrictSuppliersByFieldValue As String = Nothing
        Public restrictProjects As Boolean = False
        Public restrictProjectsByStatus As List(Of String) = Nothing
        Public unitsAsDropDown As Boolean = False
        Public unitValues As List(Of String) = Nothing
        Public projectMandatory As Boolean = False
        Public automaticallyEmailSupplierOnceApproved As Boolean = False
        Public automaticallyEmailSupplierAfterUpdates As Boolean = False
        Public combinePOsIntoOnePdfPerSupplier As Boolean = False
        Public restrictToPurchaseNominalsThroughout As Boolean = False
        Public purchaseNominals As List(Of String) = Nothing
        ''' <summary>
        ''' Label defaults come from the string table and are evaluated on each construction, so
        ''' every new instance gets the current table text.
        ''' </summary>
        Public deliverSelectedLabel As String = StringTable.GetString(-54474171)
        Public deliverAndInvoiceSelectedLabel As String = StringTable.GetString(-54474067)
        Public firstLineOfDeliveryAddressMandatory As Boolean = False
        Public comment1Label As String = StringTable.GetString(-54414847)
        Public comment2Label As String = StringTable.GetString(-54414671)
        ''' <summary>
        ''' Visibility flags such as this default to True, unlike most booleans here. Flipping the
        ''' default would change behaviour for every stored settings object that lacks the key.
        ''' </summary>
        Public supplierOrderNumberVisible As Boolean = True

        Public changeDeliveryAddressButtonLabel As String = StringTable.GetString(-54474090)
        Public changeDeliveryAddressButtonAboveAddress As Boolean = False
        Public autoEscalateIfNoApproverCanGiveFinalApproval As Boolean = False
        Public hideCarriageSection As Boolean = False
        Public hideVatAndGross As Boolean = False
        Public netAmountLabel As String = StringTable.GetString(-54474008)
        Public netTotalLabel As String = StringTable.GetString(-54474014)
        Public actualsDate As PurchaseOrderFunctions.PocSystemSettingsActualsDateOption = PocSystemSettingsActualsDateOption.ORDER_DATE
        Public orderTakenByLabel As String = StringTable.GetString(-54474018)
        Public hideNominalDropdownOnLineItems As Boolean = False
        Public hideDepartmentDropdownOnLineItems As Boolean = False
        Public hideTaxCodeDropdownOnLineItems As Boolean = False
        Public makeProjectAndCostCodeMandatoryOnHeader As Boolean = False
        Public showPrepayLineItemButton As Boolean = False
        Public useHighValueApprovalTeam As Boolean = False
        ''' <summary>
        ''' Integer, so the threshold can hold whole values only. A setting of 1000 cannot express
        ''' 999.50, because any fraction is rounded when assigned.
        ''' </summary>
        Public highValueThreshold As Integer = 1000
        ''' <summary>
        ''' The team id stays 0 until configured. It is only meaningful together with
        ''' useHighValueApprovalTeam.
        ''' </summary>
        Public highValuesApprovalTeamId As Integer = 0
        ''' <summary>
        ''' Defaults to True, one of the few approval-related flags that start switched on.
        ''' </summary>
        Public requireApprovalInOriginalTeam As Boolean = True
        Public suppressWarningsWhenBudgetsAreExceeded As Boolean = False
        Public deliverAllButtonLabel As String = StringTable.GetString(-54474043)
        ''' <summary>
        ''' Defaults to an empty string, whereas defaultCostCode defaults to Nothing, so checks on
        ''' these two fields must cope with both forms.
        ''' </summary>
        Public defaultProduct As String = String.Empty


        Public productDropdownVisible As Boolean = True
        Public lineInformationVisible As Boolean = True

        Public dueDateLabel As String = StringTable.GetString(-54474442)
        Public supplierTelephoneNumberVisible As Boolean = True
        Public supplierContactVisible As Boolean = True


        Public supplierOrderNumberLabel As String = StringTable.GetString(-54474457)
        Public supplierTelephoneNumberLabel As String = StringTable.GetString(-54474482)
        Public supplierContactLabel As String = StringTable.GetString(-54474378)
        Public notesSectionHeading As String = StringTable.GetString(-54303923)

        ''' <summary>
        ''' All three note placeholders and the notes heading share one string table id, so they
        ''' start with identical text until each is configured.
        ''' </summary>
        Public notes1Placeholder As String = StringTable.GetString(-54303923)
        Public notes2Placeholder As String = StringTable.GetString(-54303923)
        Public notes3Placeholder As String = StringTable.GetString(-54303923)

        Public includeVatColumnInNotificationEmails As Boolean = True
        Public referenceMandatory As Boolean = False
        Public useSagePONumberInPdfFilenameAndEmailSubject As Boolean = False
        Public useNetAmountForApprovalThresholds As Boolean = False

        Public pdfLandscape As Boolean = False
        Public orderTakenByMandatory As Boolean = False
        Public splitLineItemHoldQuantityOne As Boolean = False
        Public comment1MandatoryIfProjectSelected As Boolean = False
        Public comment2MandatoryIfProjectSelected As Boolean = False
        Public showSupplierAccountStatusOnChange As Boolean = False
        Public includeAttachmentsOnRequestEmails As Boolean = False
        ''' <summary>
        ''' Defaults to True, so subjects are altered for updated or cancelled orders unless the
        ''' setting is turned off.
        ''' </summary>
        Public modifyEmailSubjectForUpdatedAndCancelledPOs As Boolean = True
        Public allowBlankProjectOnHeader As Boolean = False
        Public restrictProductsByDefaultSupplier As Boolean = False
        Public hideSuppliersOnHold As Boolean = False
        Public setCarriageDepartmentFromFirstLineItem As Boolean = False
        Public setDeliveryAddressToCompanyAddress As Boolean = False
        ''' <summary>
        ''' Decimal tolerances start at 0. With a zero tolerance, any change in price or delivery
        ''' quantity exceeds the allowed margin.
        ''' </summary>
        Public priceChangeTolerance As Decimal = 0
        Public deliveryChangeTolerance As Decimal = 0


        Public groupInvoicesByNominal As Boolean = False
        Public groupInvoicesByProduct As Boolean = False
        Public groupUnderOneHeader As Boolean = False

        'Filenames
        Public pdfFilename As String = StringTable.GetString(-54474401)
        ''' <summary>
        ''' The subject default comes from the string table, like the PDF filename above it.
        ''' </summary>
        Public poEmailSubject As String = StringTable.GetString(-54474430)

        'Emails
        Public bccAllEmailsTo As String = Nothing
        ''' <summary>
        ''' bccAllEmailsTo defaults to Nothing; this flag only has an effect once a BCC address is
        ''' set.
        ''' </summary>
        Public doNotBccInternalEmails As Boolean = False
        ''' <summary>
        ''' Only the first supplier address is enabled by default. Address 2 and 3 must be switched
        ''' on to widen the recipient list.
        ''' </summary>
        Public sendSupplierEmailsToAddress1 As Boolean = True
        Public sendSupplierEmailsToAddress2 As Boolean = False
        Public sendSupplierEmailsToAddress3 As Boolean = False
        Public attachDocumentsToEmailsSentToSupplier As Boolean = False
        Public attachDocumentsToEmailsSentToUser As Boolean = False

        Public hideDiscountFields As Boolean = False
        Public hideDueDateOnHeader As Boolean = False
        Public hideDueDateOnLineItems As Boolean = False
        Public hideUnitPrice As Boolean = False
        Public hideNetOnLineItems As Boolean = False
        Public hideVatOnLineItems As Boolean = False
        Public hideUnits As Boolean = False
        Public sendEmailNotificationsForPartialDeliveries As Boolean = False
        Public sendEmailNotificationsForFinalDeliveries As Boolean = False

        Public showProjectOnPendingPoList As Boolean = False
        Public showCostCodeOnPendingPoList As Boolean = False
        Public showProjectOnMainPoList As Boolean = False
        Public showCostCodeOnMainPoList As Boolean = False
        Public showProjectOnDeliveriesList As Boolean = False
        Public showCostCodeOnDeliveriesList As Boolean = False
        Public showProjectOnGrniList As Boolean = False
        Public showCostCodeOnGrniList As Boolean = False
        ''' <summary>
        ''' Defaults to False, so orders that already have a delivery can still be edited unless
        ''' this is set.
        ''' </summary>
        Public doNotAllowEditOfPurchaseOrderWithDelivery As Boolean = False

        Public hideProjectDropdownOnHeader As Boolean = False
        Public hideProjectDropdownOnLineItems As Boolean = False
        Public hideCostCodeDropdownOnHeader As Boolean = False
        Public hideCostCodeDropdownOnLineItems As Boolean = False

        Public defaultCostCode As String = Nothing

        Public orderTakenByDefault As String = String.Empty

    End Class

#End Region

#Region "PurchaseOrder"

    <Serializable>
    <Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Partial Public Class PurchaseOrder
        Inherits LedgerDocumentFunctions.LedgerDocument

        'PO specific data file

        Friend Shared Property INDEX_FILE_NAME As String = StringTable.GetString(-54474332)
        ''' <summary>
        ''' Numeric type codes paired with the index and data file names. They are Shared, so one
        ''' value applies to every PurchaseOrder.
        ''' </summary>
        Friend Shared Property INDEX_FILE_TYPE As Integer = 55
        Friend Shared DATA_FILE_NAME As String = StringTable.GetString(-54347273)
        Friend Shared Property DATA_FILE_TYPE As Integer = 57

        ''' <summary>
        ''' Sets the document type, starts poVersion at 0 and gives lineItems an empty list so lines
        ''' can be added without a null check. It sets the carriage tax code to 1 and the order date
        ''' to Today, which is the date with no time part. setDefaultOrderTakenByText runs last,
        ''' after the base constructor and all of these assignments.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.documentType = LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER
            Me.poVersion = 0
            Me.lineItems = New List(Of LineItemFunctions.LineItem)

            Me.CARR_TAX_CODE = 1
            Me.ORDER_DATE = Today
            setDefaultOrderTakenByText()
        End Sub

        Public Property poStatus As String
        Public Property reapprovalRequired As Boolean = False
        Public Property isAdminEdit As Boolean = False
        Public Property previousPoStatus As String = Nothing
        Public Property raisedByName As String
        Public Property raisedByEmailAddress As String
        Public Property adminEditEmailAddress As String
        Public Property awaitingAuthorisationInGroup As Integer
        Public Property originalAuthorisationInGroup As Integer
        ''' <summary>
        ''' No initializer, so authorisations is Nothing on a new order; the collections below are
        ''' Nothing explicitly, and each needs a null check before use.
        ''' </summary>
        Public Property authorisations As List(Of PurchaseOrderFunctions.PurchaseOrderAuthorisation)
        Public Property approvalMessage As String = Nothing
        Public Property rejectionMessage As String = Nothing
        Public Property deliveries As List(Of PurchaseOrderFunctions.PoDelivery) = Nothing
        Public Property invoices As List(Of PurchaseOrderFunctions.PoInvoice) = Nothing
        Public Property supplierInvoices As List(Of PurchaseOrderFunctions.PiToPoLink) = Nothing
        Public Property orderComplete As Boolean = False
        Public Property isUpdate As Boolean = False
        Public Property stockOnOrderUpdateRequired As Boolean = False
        Public Property highValueEscalationDone As Boolean = False
        Public Property poGuid As String = Nothing
        Public Property isSensitiveSupplier As Boolean = False

        'Helper property
        Public Property previousVersion As PurchaseOrder = Nothing

        ''' <summary>
        ''' Serialized under the JSON key CURRENCY in place of the numeric CURRENCYID. The getter
        ''' returns its text form, or Nothing if ToString throws.
        ''' </summary>
        <JsonProperty("CURRENCY")>
        Public Property CURRENCY_AS_STRING As String
            Get

                Try

                    Return Me.CURRENCYID.ToString

                Catch ex As System.Exception

                    Return Nothing

                End Try

            End Get
            Set(ByVal value As String)
                ' A null value leaves CURRENCYID unchanged rather than resetting it.
                If value IsNot Nothing Then

                    Try

                        ' Short.Parse accepts values from -32768 to 32767. For example "3" stores
                        ' 3, while "abc" or "70000" throws, and the empty catch keeps the previous
                        ' value.
                        Me.CURRENCYID = Short.Parse(value)

                    Catch

                    End Try

                End If
            End Set
        End Property

        ''' <summary>
        ''' Same string wrapper as CURRENCY, applied to CURRENCY_USED under the JSON key
        ''' CURRENCY_USED; null and unparsable input leave the field unchanged.
        ''' </summary>
        <JsonProperty("CURRENCY_USED")>
        Public Property CURRENCY_USED_AS_STRING As String
            Get

                Try

                    Return Me.CURRENCY_USED.ToString

                Catch ex As System.Exception

                    Return Nothing

                End Try

            End Get
            Set(ByVal value As String)
                If value IsNot Nothing Then

                    Try

                        Me.CURRENCY_USED = Short.Parse(value)

                    Catch

                    End Try

                End If
            End Set
        End Property

        ''' <summary>
        ''' Same string wrapper for DISCOUNT_TYPE. The getter returns DISCOUNT_TYPE's ToString text,
        ''' and the setter only accepts text that Short.Parse can read.
        ''' </summary>
        <JsonProperty("DISCOUNT_TYPE")>
        Public Property DISCOUNT_TYPE_AS_STRING As String
            Get

                Try

                    Return Me.DISCOUNT_TYPE.ToString

                Catch ex As System.Exception

                    Return Nothing

                End Try

            End Get
            Set(ByVal value As String)
                If value IsNot Nothing Then

                    Try

                        Me.DISCOUNT_TYPE = Short.Parse(value)

                    Catch

                    End Try

                End If
            End Set
        End Property


        ''' <summary>
        ''' Flag for an order being uncancelled, False by default.
        ''' </summary>
        Public Property doingUncancelOfPO As Boolean = False


        ''' <summary>
        ''' Shared lock object: one instance for the whole class, available for coordinating access
        ''' to the shared cache fields below.
        ''' </summary>
        Private Shared purchaseOrderLock As Object = New Object()
        ''' <summary>
        ''' Shared fields belong to the class rather than an instance, so Json.NET does not write
        ''' them when an order is serialized.
        ''' </summary>
        Private Shared purchaseOrderList As List(Of PurchaseOrder) = Nothing
        ''' <summary>
        ''' Keyed by Integer; Dictionary.Add throws on a duplicate key, so each key can hold only
        ''' one order.
        ''' </summary>
        Private Shared purchaseOrderDictionary As Dictionary(Of Integer, PurchaseOrderFunctions.PurchaseOrder) = Nothing
        ''' <summary>
        ''' Starts False, marking the shared list and dictionary as not yet filled.
        ''' </summary>
        Private Shared purchaseOrderListLoaded As Boolean = False


    End Class

#End Region

#Region "Save PO"


#End Region

End Module
