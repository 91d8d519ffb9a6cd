' Declares the pricing enumerations and the constructor of PriceCalculation. The constructor
' stores the mode, product, account reference and quantity, then runs its setup steps in a fixed
' order: list price and customer discount first, then the unit price and the two discount
' overrides. Last, it applies the new account price only when a licence exists and licenses the
' aged-prices operation.
Imports AdvantageCommonCode.Licencing

Partial Public Module PriceFunctions
#Region "Enumerations"

    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)> _
    <Serializable()> _
    Public Enum CustomerDiscountType

        NO_DISCOUNT = 0
        INVOICE_VALUE_DISCOUNT = 1
        QUANTITY_DISCOUNT_A = 2
        QUANTITY_DISCOUNT_B = 3
        QUANTITY_DISCOUNT_C = 4
        QUANTITY_DISCOUNT_D = 5
        QUANTITY_DISCOUNT_E = 6

    End Enum

    ''' <summary>
    ''' Each value is a character code: PriceList turns it into a character with Chr to prefix a
    ''' price list's reference in its lookup keys and codes, so changing a value changes every such
    ''' key.
    ''' </summary>
    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)> _
    <Serializable()> _
    Public Enum PriceListType
        CUSTOMER = 80
        SPECIAL = 83
        SUPPLIER = 85
    End Enum

    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)> _
    <Serializable()> _
    Public Enum RounderDirection
        UP
        DOWN
        NEAREST
    End Enum

    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)> _
    <Serializable()> _
    Public Enum RounderMethod
        ROUND_TO
        MULTIPLES_OF
    End Enum

#End Region

    Partial Public NotInheritable Class PriceCalculation

#Region "Price Class Specific Fields"

        ''' <summary>
        ''' The account reference is kept as given; the constructor also passes it straight to the
        ''' list-price setup.
        ''' </summary>
        Private _accountRef As String
        Private _mode As Constants.AccountType
        Friend Product As ProductFunctions.ProductCode
        Private _quantity As Decimal
        Private _discountFirst As Decimal
        Private _discountSecond As Decimal
        Private _discountThird As Decimal

#End Region

#Region "Common Class Properties and Fields"

        Protected ListPrice As Decimal

        Private _calculated As Boolean
        Private _account As CustomerFunctions.Customer = Nothing

        Private _supplier As SupplierFunctions.SupplierCode = Nothing


#End Region


#Region "Constructors"

        ''' <summary>
        ''' The override setters run only after setListPriceAndCustomerDiscount. The new account
        ''' price is dropped when there is no licence or the aged-prices operation is not licensed.
        ''' </summary>
        Friend Sub New(ByVal priceMode As Constants.AccountType, ByVal pricedProduct As ProductFunctions.ProductCode, ByVal accountRef As String, ByVal quantity As Decimal, ByVal unitPriceOverride As Decimal?, ByVal productDiscountOverride As Decimal?, ByVal categoryDiscountOverride As Decimal?, newAccountPrice As Decimal?)

            _mode = priceMode
            Product = pricedProduct
            _accountRef = accountRef
            _quantity = quantity

            setListPriceAndCustomerDiscount(priceMode, accountRef)

            setUnitPriceOverride(unitPriceOverride)
            setDiscountSecond(productDiscountOverride)
            setDiscountThird(categoryDiscountOverride)

            ' getLicence is checked for Nothing first, so isOperationLicensed is never called on a
            ' missing licence.
            If Not Licence.getLicence() Is Nothing Then
                If Licence.getLicence().isOperationLicensed(Operation.getOperationById(OperationId.PRICES_AGED_XX)) Then setNewPrice(newAccountPrice)
            End If

        End Sub

#End Region

    End Class

End Module
