' Defines the message shapes exchanged for loading and saving data. Each request class extends a
' shared base request and stamps its own messageType in the constructor: 5 for a load and 7 for a
' save. DataLoadResponseMessage returns each kind of record list a load can produce, alongside
' success, error and more-data flags. RestrictionRules and RestrictionRuleType let a load request
' carry one field filter. Members are plain fields or properties with defaults, so an option the
' caller never sets goes out with its default value.
Imports System.Reflection
Imports Newtonsoft.Json
Imports System.Collections.Generic
Imports Newtonsoft.Json.Serialization

Friend Module DataLoadFunctions


    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    <Serializable()>
    Public Class DataLoadRequestMessage
        Inherits ServerJsonManipulation.BasicRequestMessage
        Public Sub New()
            ' Set in the constructor so every load request carries type 5 however it is built;
            ' DataSaveRequestMessage uses 7 instead.
            messageType = 5
        End Sub

        ''' <summary>
        ''' This is separate from messageType, and a new request reports version 5 unless the caller
        ''' overwrites it.
        ''' </summary>
        Public Property version As Integer = 5

        Public accountRef As String

        ' pagination details
        Public listSize As Integer = 0
        ''' <summary>
        ''' Along with listSize, this is zero by default, while the sort fields below stay Nothing
        ''' unless set.
        ''' </summary>
        Public listOffset As Integer = 0
        Public listSortBy As String = Nothing
        Public listOrderByDirection As String = Nothing
        Public includeLineItems As Boolean = False
        ''' <summary>
        ''' These two have no initializer, so they start False like the other include options.
        ''' </summary>
        Public includeCustomersWithOutstandingInvoices As Boolean
        Public includeCustomersWithNoOutstandingInvoices As Boolean
        Public includeSpecialProducts As Boolean = False
        Public includeDummyProject As Boolean = False
        Public includeDummyCostCode As Boolean = False
        Public includeDummyCharityFund As Boolean = False
        Public objectName As String = Nothing
        ''' <summary>
        ''' Holds a single RestrictionRules instance rather than a list, so one request carries at
        ''' most one field rule.
        ''' </summary>
        Public dataRestrictionRules As RestrictionRules = Nothing
        ''' <summary>
        ''' Assigning Nothing to an Integer gives 0, so an unset record number cannot be told apart
        ''' from record 0.
        ''' </summary>
        Public recordNumber As Integer = Nothing
    End Class

    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    <Serializable()>
    Public Class RestrictionRules
        Public Property fieldName As String
        Public Property ruleType As RestrictionRuleType
        ''' <summary>
        ''' Defaults to Nothing, so code reading the rule must handle a missing list.
        ''' </summary>
        Public Property fieldValues As List(Of String) = Nothing
    End Class

    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    <Serializable()>
    Public Class DataLoadResponseMessage
        ''' <summary>
        ''' Every list defaults to Nothing, so a category the response does not fill arrives as
        ''' Nothing rather than as an empty list.
        ''' </summary>
        Public Property customers As List(Of CustomerFunctions.Customer) = Nothing
        Public Property ccCustomers As List(Of CreditControllerFunctions.CcCustomer) = Nothing
        Public Property products As List(Of ProductFunctions.ProductCode) = Nothing
        Public Property stockCategories As List(Of ProductFunctions.StockCategory) = Nothing
        Public Property nominalCodes As List(Of NominalFunctions.NominalCode) = Nothing
        Public Property supplierCodes As List(Of SupplierFunctions.SupplierCode) = Nothing
        Public Property departmentCodes As List(Of DepartmentFunctions.DepartmentCode) = Nothing
        Public Property projectCodes As List(Of ProjectFunctions.Project) = Nothing
        Public Property costCodes As List(Of CostCodeFunctions.CostCode) = Nothing
        Public Property charityFunds As List(Of CharityFundFunctions.CharityFund) = Nothing
        Public Property theSetupData As SetupDataFunctions.SetupData = Nothing

        Public Property priceLists As List(Of PriceList) = Nothing
        Public Property prices As List(Of Price) = Nothing
        Public Property currencies As List(Of CurrencyFunctions.Currency) = Nothing
        Public Property taxCodes As List(Of TaxFunctions.TaxCode) = Nothing
        Public Property companyAddresses As List(Of AddressFunctions.SageAddress) = Nothing
        Public Property customerAddresses As List(Of AddressFunctions.SageAddress) = Nothing
        Public Property goodsReceivedNotes As List(Of GoodsNoteFunctions.GoodsReceivedNote) = Nothing
        Public Property supplierAddresses As List(Of AddressFunctions.SageAddress) = Nothing
        ''' <summary>
        ''' These four are fields rather than properties, and Json.NET serializes public fields too,
        ''' so they still travel in the message.
        ''' </summary>
        Public invoices As List(Of SalesInvoiceFunctions.Invoice) = Nothing
        Public invoiceItems As List(Of LineItemFunctions.LineItem) = Nothing
        Public salesOrders As List(Of SalesOrderFunctions.SalesOrder) = Nothing
        Public salesOrderItems As List(Of LineItemFunctions.LineItem) = Nothing
        Public Property projectStatuses As List(Of ProjectStatus) = Nothing
        Public aSplitData As SplitData = Nothing
        Public objectValue As Object = Nothing
        ''' <summary>
        ''' The status members default to False and Nothing, so a response that is created but never
        ''' filled in reports no success.
        ''' </summary>
        Public moreDataAvailable As Boolean = False
        Public operationSucceeded As Boolean = False
        Public errorMessage As String = Nothing
    End Class

    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    <Serializable()>
    Public Enum RestrictionRuleType
        ''' <summary>
        ''' Explicit numbers fix the integer that each rule type serializes as.
        ''' </summary>
        EQUALS = 0
        NOT_EQUAL_TO = 1
        CONTAINED_IN = 2
    End Enum

    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    <Serializable()>
    Public Class DataSaveRequestMessage
        Inherits ServerJsonManipulation.BasicRequestMessage
        Public Sub New()
            messageType = 7
        End Sub
        ''' <summary>
        ''' Declared as Integer, unlike the String objectName on load requests, so Nothing here
        ''' gives 0.
        ''' </summary>
        Public objectName As Integer = Nothing
        Public objectValue As Object = Nothing
    End Class

    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    <Serializable()>
    Public Class DataSaveResponseMessage
        Inherits AdvantageCommonCode.ServerCommunication.BasicResponseMessage
        ''' <summary>
        ''' Extends a different base from the request classes, while DataLoadResponseMessage has no
        ''' base at all; the payload travels untyped as Object.
        ''' </summary>
        Public objectValue As Object = Nothing
    End Class

End Module
