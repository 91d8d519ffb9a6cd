''' <summary>
''' Purchase-order users' rights, authorisation groups and the purchase-order enumerations.
''' </summary>
Partial Module PurchaseOrderFunctions

    ''' <summary>
    ''' Says which kind of order document is being produced; PurchaseOrderMessage carries it as
    ''' poDocType.
    ''' </summary>
    Public Enum PurchaseOrderDocumentType
        NEW_PO
        UPDATED
        CANCELLED
    End Enum

    ''' <summary>
    ''' Selects which template a request concerns; PurchaseOrderMessage carries it as templateType
    ''' alongside theEmailTemplate.
    ''' </summary>
    Public Enum PurchaseOrderTemplateTypes
        PDF
        COVERING_EMAIL
        INTERNAL_EMAIL
    End Enum

    ''' <summary>
    ''' Each PurchaseOrderEmail pairs one order with one of these values. No member sets a number,
    ''' so the values run from 0 for REQUEST_EMAIL to 12 for UNABLE_TO_APPROVE_PO_VIA_WEBAPP_EMAIL.
    ''' </summary>
    Public Enum PurchaseOrderEmailType
        REQUEST_EMAIL
        APPROVE_EMAIL
        REJECT_EMAIL
        CANCEL_EMAIL
        URGENT_EMAIL
        PO_MARKED_COMPLETE_EMAIL
        MARKED_COMPLETE_EXTERNALLY_EMAIL
        PARTIAL_DELIVERY_RECEIVED_EMAIL
        DELIVERY_NOT_SAVED
        DOCUMENT_ATTACHED_NOTIFICATION
        PDF_NOT_SENT
        SAGE_RECONCILIATION
        UNABLE_TO_APPROVE_PO_VIA_WEBAPP_EMAIL
    End Enum

    ''' <summary>
    ''' The four sources for a reference setting, numbered from 0 for ORDER_NUMBER.
    ''' </summary>
    Public Enum PocSystemSettingsRefOption
        ORDER_NUMBER
        ORDER_REFERENCE
        SUPPLIER_ORDER_NUMBER
        SUPPLIER_GRN_OR_INVOICE_NUMBER
    End Enum

    ''' <summary>
    ''' Same choices as PocSystemSettingsRefOption but with BLANK first. Every shared name is
    ''' therefore one higher here: ORDER_NUMBER is 0 in the other enum and 1 in this one. A
    ''' conversion between the two must go by name, not by number.
    ''' </summary>
    Public Enum PocSystemSettingsExRefOption
        BLANK
        ORDER_NUMBER
        ORDER_REFERENCE
        SUPPLIER_ORDER_NUMBER
        SUPPLIER_GRN_OR_INVOICE_NUMBER
    End Enum

    ''' <summary>
    ''' TODAY is 0, so an unset setting of this type means today's date.
    ''' </summary>
    Public Enum PocSystemSettingsPiDateOption
        TODAY
        ORDER_DATE
        DELIVERY_DATE
    End Enum

    ''' <summary>
    ''' ORDER_DATE is 0 and is the default for an unset setting; PAYMENT_DUE_DATE is 4.
    ''' </summary>
    Public Enum PocSystemSettingsActualsDateOption
        ORDER_DATE
        DELIVERY_DATE
        LINE_ITEM_DUE_DATE
        OVERALL_PO_DUE_DATE
        PAYMENT_DUE_DATE
    End Enum

    Public Enum PoInvoiceStatus
        NONE
    End Enum

    ''' <summary>
    ''' Standard is 0, so an order kind that is never set reads as Standard.
    ''' </summary>
    Public Enum OrderKind
        Standard
        Blanket
    End Enum

    ''' <summary>Which orders a user may see.</summary>
    Public Enum PurchaseOrderAccessLevel
        ''' <summary>
        ''' OWN is the only member, so it is also the value that every new PurchaseOrderUserRights
        ''' starts with.
        ''' </summary>
        OWN
    End Enum

    Public Enum PurchaseOrderFileType
        purchaseOrdersList
        mapPurchaseOrdersList
        mapDeliveryNotesList
    End Enum

    Partial Public Class PurchaseOrder
        ''' <summary>
        ''' The ledger code of a purchase order is its order number, returned as stored.
        ''' </summary>
        Public Overrides Function toCode() As String
            Return ORDER_NUMBER
        End Function
    End Class

    ''' <summary>
    ''' A purchase-order user's rights, stored as JSON. Users sort by name.
    ''' </summary>
    <Serializable>
    <System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class PurchaseOrderUserRights
        Implements IComparable(Of PurchaseOrderUserRights)

        Public Property id As Integer
        Public Property name As String
        Public Property emailAddress As String
        Public Property authorisationGroup As Integer
        Public Property authorisationGroupName As String
        Public Property authorisationGroupParentId As Integer
        Public Property groupPolicyId As Integer
        Public Property maxUnauthorisedPurchaseOrderValue As Decimal
        ''' <summary>
        ''' False marks rights that were never loaded, as in the object from
        ''' getDummyUserRightsObject.
        ''' </summary>
        Public Property userRightsSet As Boolean
        Public Property poAccess As PurchaseOrderAccessLevel

        ''' <summary>Rights of no one in particular: own orders only and no authorisation limit.</summary>
        Friend Shared Function getDummyUserRightsObject() As PurchaseOrderUserRights
            ' Every property not named here keeps its default: ids and group ids are 0, the limit
            ' is 0 and the strings are Nothing.
            Return New PurchaseOrderUserRights With {.poAccess = PurchaseOrderAccessLevel.OWN, .userRightsSet = False}
        End Function

        Friend Function getName() As String
            ' Falls back in order: the name if it has text, then the email address, then an empty
            ' string, so the result is never Nothing. With a null name and a null email it gives
            ' "".
            Return If(Not String.IsNullOrEmpty(name), name, If(emailAddress, String.Empty))
        End Function

        ''' <summary>The first letter of each word of the name, in capitals: "Jane Mary Smith" gives "JMS".</summary>
        Friend Function getInitials() As String
            ' RemoveEmptyEntries drops the empty pieces that double or leading spaces would make,
            ' so w(0) always exists. With no name the email address is used, and an address
            ' without spaces gives a single capital letter. An empty result from getName gives "".
            Return String.Concat(getName().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(w) Char.ToUpper(w(0))))
        End Function

        ''' <summary>Takes the group policy's authorisation settings.</summary>
        Friend Sub applyGroupPolicySettings(policy As PurchaseOrderUserRights)
            maxUnauthorisedPurchaseOrderValue = policy.maxUnauthorisedPurchaseOrderValue
            authorisationGroup = policy.authorisationGroup
            authorisationGroupName = policy.authorisationGroupName
            authorisationGroupParentId = policy.authorisationGroupParentId
        End Sub

        Public Function CompareTo(other As PurchaseOrderUserRights) As Integer Implements IComparable(Of PurchaseOrderUserRights).CompareTo
            ' Compares with an ordinal, case-insensitive match on getName, so a user without a
            ' name sorts by email address and "alice" ties with "ALICE".
            Return String.Compare(getName(), other.getName(), StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    ''' <summary>A group of authorisers; a parentGroupId of -1 marks the top of the chain.</summary>
    <Serializable>
    <System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class PurchaseOrderAuthorisationGroup
        Public Property id As Integer
        Public Property name As String
        Public Property parentGroupId As Integer
        ''' <summary>
        ''' Holds the authorisers of this group. The parameterless constructor leaves it Nothing.
        ''' </summary>
        Public Property authorisers As List(Of PurchaseOrderAuthoriser)

        Public Sub New()
        End Sub

        Public Sub New(id As Integer, name As String, parentGroupId As Integer, authorisers As List(Of PurchaseOrderAuthoriser))
            Me.id = id
            Me.name = name
            Me.parentGroupId = parentGroupId
            ' Keeps the caller's list object itself, so later changes to that list show up in the
            ' group.
            Me.authorisers = authorisers
        End Sub

        Friend Shared Function getGroupById(groups As List(Of PurchaseOrderAuthorisationGroup), groupId As Integer) As PurchaseOrderAuthorisationGroup
            ' Returns the first group in list order whose id matches, or Nothing when none does.
            ' When ids repeat, only the first is found.
            Return groups.FirstOrDefault(Function(g) g.id = groupId)
        End Function
    End Class

    <Serializable>
    <System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class PurchaseOrderAuthoriser
        Public Property userEmailAddress As String
        Public Property groupId As Integer
        ''' <summary>
        ''' The four-argument constructor never sets this, so it stays 0 unless assigned directly.
        ''' </summary>
        Public Property parentGroupId As Integer
        ''' <summary>
        ''' Compared against order values elsewhere in the program; 0 is the default for a new
        ''' authoriser.
        ''' </summary>
        Public Property authorisationLimit As Decimal
        Public Property active As Boolean

        Public Sub New()
        End Sub

        Public Sub New(userEmailAddress As String, groupId As Integer, authorisationLimit As Decimal, active As Boolean)
            Me.userEmailAddress = userEmailAddress
            Me.groupId = groupId
            Me.authorisationLimit = authorisationLimit
            Me.active = active
        End Sub
    End Class

    ''' <summary>One line of a purchase order's authorisation audit: who did what, in which group, when.</summary>
    <Serializable>
    <System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class PurchaseOrderAuthorisation
        ''' <summary>
        ''' Numbered 0 to 3 in the order shown, with authorised last at 3.
        ''' </summary>
        Public Enum ApproverListScope
            ALL_ROLES
            ALL_APPROVERS
            ONLY_ACCEPTED
            authorised
        End Enum

        ''' <summary>
        ''' standard is 0 and is the default format.
        ''' </summary>
        Public Enum ApproverListFormat
            standard
            NAMES_ONLY
        End Enum

        Public Property userEmailAddress As String
        Public Property userFullName As String
        ''' <summary>
        ''' Stored as given; nothing here derives it from userFullName.
        ''' </summary>
        Public Property initials As String
        Public Property groupId As Integer
        Public Property authorisationDate As Date
        ''' <summary>
        ''' A free string, not PurchaseOrderStatuses, so any text is accepted.
        ''' </summary>
        Public Property status As String

        Public Sub New()
        End Sub

        Public Sub New(userEmailAddress As String, userFullName As String, initials As String, groupId As Integer, authorisationDate As Date, status As String)
            Me.userEmailAddress = userEmailAddress
            Me.userFullName = userFullName
            Me.initials = initials
            Me.groupId = groupId
            Me.authorisationDate = authorisationDate
            Me.status = status
        End Sub
    End Class

    <Serializable>
    Public Class PurchaseOrderList
        ''' <summary>
        ''' Starts as an empty list, so a new object never has a Nothing poList.
        ''' </summary>
        Public Property poList As New List(Of PurchaseOrder)
        ''' <summary>
        ''' Set by whoever fills poList, to report that rows remain beyond those returned.
        ''' </summary>
        Public Property moreDataAvailable As Boolean
    End Class

    ''' <summary>A purchase-order request or answer between the web app, the hub and the service.</summary>
    <Serializable>
    <System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class PurchaseOrderMessage
        Public Property command As String
        Public Property message As String
        ''' <summary>
        ''' Starts False, so a message reports success only when this is explicitly set.
        ''' </summary>
        Public Property operationSucceeded As Boolean
        ''' <summary>
        ''' Starts True, unlike every other Boolean in the message.
        ''' </summary>
        Public Property logJsonString As Boolean = True
        Public Property emailAddress As String
        Public Property userRights As PurchaseOrderUserRights
        Public Property userRightsList As List(Of PurchaseOrderUserRights)
        Public Property po As PurchaseOrder
        Public Property purchaseOrders As PurchaseOrderList
        Public Property poaGroup As PurchaseOrderAuthorisationGroup
        Public Property poaGroups As List(Of PurchaseOrderAuthorisationGroup)
        Public Property poaObject As String
        Public Property poaObjectName As String
        Public Property actionToTake As String
        Public Property delivery As PoDelivery
        Public Property templateType As PurchaseOrderTemplateTypes
        Public Property theEmailTemplate As PocEmailTemplate
        Public Property poDocType As PurchaseOrderDocumentType
        ''' <summary>
        ''' Raw PDF bytes sent with the message; Nothing when no document is attached.
        ''' </summary>
        Public Property pdfContent As Byte()
        Public Property includeClosedProjects As Boolean
        Public Property projectCostAnalysisList As List(Of ProjectFunctions.ProjectCostAnalysis)
        Public Property responseFlag As Boolean
        Public Property raisedInTeam As Integer
        Public Property raisedInTeamString As String
        ''' <summary>
        ''' Together with purchaseOrderListOffset, this picks which part of the order list a request
        ''' asks for. The order-by column and direction travel as plain strings.
        ''' </summary>
        Public Property purchaseOrderListSize As Integer
        Public Property purchaseOrderListOffset As Integer
        Public Property purchaseOrderListOrderByColumn As String
        Public Property purchaseOrderListOrderByDirection As String
        Public Property filterText As String
        Public Property filterby As String
        ''' <summary>
        ''' Starts False, so a receiver treats the user list as not current unless told otherwise.
        ''' </summary>
        Public Property userListIsUpToDate As Boolean
        ''' <summary>
        ''' The lookup lists from here down are all Nothing until filled.
        ''' </summary>
        Public Property supplierCodes As List(Of SupplierFunctions.SupplierCode)
        Public Property customers As List(Of CustomerFunctions.Customer)
        Public Property nominalCodes As List(Of NominalFunctions.NominalCode)
        Public Property departmentCodes As List(Of DepartmentFunctions.DepartmentCode)
        Public Property productCodes As List(Of ProductFunctions.ProductCode)
        Public Property projectCodes As List(Of ProjectFunctions.Project)
        Public Property costCodes As List(Of CostCodeFunctions.CostCode)
        Public Property charityFunds As List(Of CharityFundFunctions.CharityFund)
        Public Property priceLists As List(Of PriceList)
        Public Property prices As List(Of Price)
        Public Property taxCodes As List(Of TaxFunctions.TaxCode)
        Public Property theSetupData As SetupDataFunctions.SetupData
        Public Property companyAddresses As List(Of AddressFunctions.SageAddress)
        Public Property customerAddresses As List(Of AddressFunctions.SageAddress)
        Public Property supplierAddresses As List(Of AddressFunctions.SageAddress)
        Public Property currencies As List(Of CurrencyFunctions.Currency)
    End Class

End Module
