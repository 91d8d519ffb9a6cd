''' <summary>
''' The cache tables the data load requests read, under the names the data cache stores them by,
''' and the Gateway table that keeps the stock category discount objects.
''' </summary>
Friend Module agConstants
    Friend ReadOnly CUSTOMER_VIEW As String = StringTable.GetString(-54300867)
    Friend ReadOnly SUPPLIER_VIEW As String = StringTable.GetString(-54300881)
    Friend ReadOnly NOMINAL_VIEW As String = StringTable.GetString(-54300910)
    Friend ReadOnly DEPARTMENT_VIEW As String = StringTable.GetString(-54300823)
    Friend ReadOnly PROJECT_VIEW As String = StringTable.GetString(-54300763)
    Friend ReadOnly COST_CODE_VIEW As String = StringTable.GetString(-54352354)
    Friend ReadOnly CHARITY_FUND_VIEW As String = StringTable.GetString(-54300836)
    Friend ReadOnly ASH_SETUP_DATA_VIEW As String = StringTable.GetString(-54338476)
    Friend ReadOnly SAGE_PRICE_LIST_VIEW As String = StringTable.GetString(-54352312)
    Friend ReadOnly CURRENCY_VIEW As String = StringTable.GetString(-54300850)
    Friend ReadOnly PRODUCT_VIEW As String = StringTable.GetString(-54300749)
    Friend ReadOnly SAGE_TAX_RATE_VIEW As String = StringTable.GetString(-54338538)
    Friend ReadOnly CUSTOMER_ADDRESSES_VIEW As String = StringTable.GetString(-54352583)
    Friend ReadOnly SUPPLIER_ADDRESSES_VIEW As String = StringTable.GetString(-54352166)

    ' LIKE matches any ending after the padded account reference.
    Friend Const VARIABLE_INDICATOR As String = "%"
    ' A line item holds its document's number, and lines keep their order by item number.
    Friend Const CONST_ASHLINEITEMPARENTSAGETRANSACTIONNUMBER As String = "INVOICE_NUMBER"
    Friend Const FIXED_LINE_ITEM_SORT_ORDER As String = "ITEM_NUMBER"

    Friend Const STOCK_CATEGORY_DISCOUNT_VIEW As String = "stock_category_discount"
    Friend Const STOCK_CATEGORY_DISCOUNT_QUERY_WHERE_CLAUSE As String = "objectName = ?"
    Friend Const STOCK_CATEGORY_DISCOUNT_QUERY As String = "SELECT objectValue FROM " & STOCK_CATEGORY_DISCOUNT_VIEW & " WHERE " & STOCK_CATEGORY_DISCOUNT_QUERY_WHERE_CLAUSE
    Friend Const STOCK_CATEGORY_DISCOUNT_INSERT_CLAUSE As String = "INSERT INTO " & STOCK_CATEGORY_DISCOUNT_VIEW & " (objectName, objectValue) VALUES (?, ?)"
End Module
