Imports Microsoft.Office.Interop.Excel

'''<summary>
'''Represents each field that can be imported from a spreadsheet
'''</summary>
Public Enum SpreadsheetImportFields

    TRANSACTION_TYPE = 1
    ACCOUNT_REF = 2
    NOMINAL_ACCOUNT_REF = 3
    DEPARTMENT_CODE = 4
    TRANSACTION_DATE = 5
    REF = 6
    DETAILS = 7
    NET_AMOUNT = 8
    TAX_CODE = 9
    TAX_AMOUNT = 10
    EXCHANGE_RATE = 11
    EXTRA_REFERENCE = 12
    USERNAME = 13
    PROJECT_REFN = 14
    COST_CODE_REFN = 15
    CHARITY_FUND_ID = 16

    ' 20/06/2007 - Integration changes V5.7 start
    CUSTOMER_ACCOUNT_REF = 17
    PRODUCT_CODE = 18
    DESCRIPTION = 19
    UNIT_PRICE = 20
    QUANTITY = 21
    CUSTOMER_PO_NUMBER = 22
    COMMENT_1 = 23
    POSTCODE = 24
    DOCUMENT_DATE = 25
    INVOICE_NUMBER = 26
    CARRIAGE_NET = 27
    CARRIAGE_TAX_CODE = 28
    CARRIAGE_NOMINAL_ACCOUNT_REF = 29
    DEPARTMENT = 30
    NAME = 31
    ADDRESS_1 = 32
    ADDRESS_2 = 33
    ADDRESS_3 = 34
    ADDRESS_4 = 35
    COMMENT_2 = 36
    ' 29/08/2007 - Integration changes V5.9.2 start
    'TO HAVE A DOCUMENT_TYPE AND A COMMENT_2 COLUMN BOTH MAPPED TO
    'COMMENT_2 WAS NOT ALLOWED IN VALIDATION AS ONLY ONE SAVED
    'SHOULD BE ALLOWED 
    'UNFORTUNATELY, COMMENT_2 MUST BE RETAINED AS IS 'FOR BACKWARDS COMPATIBILITY
    ' THEREFORE, THE NEXT NUMBER AVAILABLE IS 38
    DOCUMENT_TYPE = 38
    ' 29/08/2007 - Integration changes V5.9.2 end

    ' 25/02/2010 - Payroll import start
    MIDDLE_NAME = 39
    SURNAME = 40
    ' 25/02/2010 - Payroll import end

    ' 25/02/2010 - Po old Order and Invoice taffic up-date start
    TOTAL_PRICE = 41
    TRANSACTION_REVERSAL_FLAG = 42
    TRANSACTION_REVERSAL_DATE = 43
    NET_AMOUNT_DEBIT = 44
    NET_AMOUNT_CREDIT = 45
    PROJECT_ONLY_TRANSACTION_TYPE = 46
    TELEPHONE_NUMBER = 47
    TRANSACTION_ID = 48
    ' 25/02/2010 - Po old Order and Invoice taffic up-date end

    ' 08/05/2012 - Order and Returns import start
    TEXT = 49
    ' 08/05/2012 - Order and Returns import end

    ' 08/05/2012 - Delivery Address_1 - 5 import start
    DEL_NAME = 50
    DEL_ADDRESS_1 = 51
    DEL_ADDRESS_2 = 52
    DEL_ADDRESS_3 = 53
    DEL_ADDRESS_4 = 54
    DEL_ADDRESS_5 = 55
    ' 08/05/2012 - Delivery Address_1 - 5 import end

    ' 12/03/2013 - Order imports start
    SALES_ORDER_NUMBER = 56
    PROJECT_REF = 57
    DAY_1 = 58
    DAY_2 = 59
    DAY_3 = 60
    DAY_4 = 61
    DAY_5 = 62
    DAY_6 = 63
    DAY_7 = 64
    DAY_8 = 65
    DAY_9 = 66
    DAY_10 = 67
    DAY_11 = 68
    DAY_12 = 69
    DAY_13 = 70
    DAY_14 = 71
    DAY_15 = 72
    DAY_16 = 73
    DAY_17 = 74
    DAY_18 = 75
    DAY_19 = 76
    DAY_20 = 77
    DAY_21 = 78
    DAY_22 = 79
    DAY_23 = 80
    DAY_24 = 81
    DAY_25 = 82
    DAY_26 = 83
    DAY_27 = 84
    DAY_28 = 85
    DAY_29 = 86
    DAY_30 = 87
    DAY_31 = 88
    ACTUAL_BINS_COLLECTED = 89
    ACTUAL_WEIGHT_COLLECTED = 90
    STATUS = 91
    ROUTE = 92
    RUN_DATE = 93
    CONTRACTED_BINS = 94
    CONTRACTED_WEIGHT = 95
    ' 12/03/2013 - Order imports end

    ' 09/06/2014
    BOM_PRODUCT_CODE = 96

    ' 03/07/2014
    SUPPLIER_ACCOUNT_REF = 97

    ' 09/07/2014
    SUPPLIER_ORDER_NUMBER = 98

    ' 27/08/2014
    COST_CODE = 99
    DUE_DATE = 100
    CONTACT_NAME = 101
    LINE_INFORMATION = 102
    NOTES_1 = 103
    NOTES_2 = 104
    NOTES_3 = 105
    ORDER_TAKEN_BY = 106

    ' 10/10/2014
    GROUPING_COLUMN = 107
    ORDER_NUMBER = 108
    ANALYSIS_1 = 109
    ANALYSIS_2 = 110
    ANALYSIS_3 = 111
    ' 11/02/19 Waste End
    ANY = 112
    '07/06/19 - Additional fields
    INVOICE_NOMINAL_TO_MATCH = 113
    COURIER = 114
    EXT_ORDER_REF = 115
    EXT_ORDER_LINE_REF = 116
    CARRIAGE_DEPARTMENT = 117
    ALLOCATION_COLUMN = 118
    BANK_CODE = 119
    PAYMENT_TAX_CODE = 120
    AMOUNT_PREPAID = 121
    ' The names the service's importers use
    Type = TRANSACTION_TYPE
    AccountReference = ACCOUNT_REF
    NominalCode = NOMINAL_ACCOUNT_REF
    DateSheet = TRANSACTION_DATE
    DueDateSheet = DUE_DATE
    netAmount = NET_AMOUNT
    taxCode = TAX_CODE
    taxAmount = TAX_AMOUNT
    exchangeRate = EXCHANGE_RATE
    ExtraRef = EXTRA_REFERENCE
    projectRef = PROJECT_REFN
    projectReference = PROJECT_REF
    CostCodeRef = COST_CODE_REFN
    FundNumber = CHARITY_FUND_ID
    nomFundNumber = CHARITY_FUND_ID
    ReversalDate = TRANSACTION_REVERSAL_DATE
    InvoiceSearchNominalCode = INVOICE_NOMINAL_TO_MATCH
    AllocationRefs = ALLOCATION_COLUMN
    productCostCode = COST_CODE
    settlementDueDate = DUE_DATE
    salesOrderJobRef = 124
    PAYMENT_TYPE = 122
    PAYMENT_REF = 123
End Enum

Public Delegate Function ReportWorksheet(ByRef reportFile As ExcelDocument, ByVal theReportSettings As Dictionary(Of String, Object)) As List(Of SpreadsheetRow)
