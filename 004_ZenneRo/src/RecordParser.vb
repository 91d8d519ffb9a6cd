' Turns raw fixed-layout byte records into the program's domain objects. Each Parse function takes
' one record's bytes, reads fields at fixed offsets through the Sage50FileLayout helpers (text,
' 16-bit and 32-bit integers, doubles and dates) and fills a new object, sometimes adding derived
' values such as outstanding amounts, gross totals or a composed reference. Parsers that are keyed
' by an account, price or stock reference first reject a key holding character 255 or equal to a
' fixed StringTable entry by throwing InvalidRecordException. LoadSetupData and LoadTaxCodes open
' a file themselves and publish shared data through SetupData.setSetupData,
' ControlData.setControlData and TaxCode.setTaxCodes. Other parsers read shared lookups, such as
' TaxCode.getTaxCodeFromList and ProjectStatus.getProjectStatusById, and the document parsers can
' pull line items through LineItem.loadLineItemsForLedgerDocument.
Imports AdvantageCommonCode

''' <summary>
''' The module holds no fields, so each Parse call depends only on its arguments and on the shared
''' lookups it calls. All members are Friend, so they are reachable only from inside this assembly.
''' </summary>
Module RecordParser

#Region "Address"
    ''' <summary>
    ''' Builds an address from one address record. The common contact fields are read for every
    ''' address type. The 8-character account link at 143, the tax code byte at 806 and the
    ''' 20-character VAT number at 811 are read only for CUSTOMER and SUPPLIER addresses. Text
    ''' fields are trimmed, so a blank field comes back as an empty string.
    ''' </summary>
    Friend Function ParseSageAddress(addressType As AddressFunctions.SageAddressTypes, data As Byte()) As AddressFunctions.SageAddress
        Dim result As New AddressFunctions.SageAddress

        result.sageAddressType = addressType
        ' The 12-character key occupies bytes 0 to 11, and the 32-bit address number read below
        ' starts at 13. The two fields do not overlap, so keep that spacing if either offset
        ' changes.
        result.addressKey = Sage50FileLayout.ReadCp1252String(data, 0, 12).Trim
        result.addressLine1 = Sage50FileLayout.ReadCp1252String(data, 152, 60).Trim
        result.addressLine2 = Sage50FileLayout.ReadCp1252String(data, 213, 60).Trim
        result.addressLine3 = Sage50FileLayout.ReadCp1252String(data, 274, 60).Trim
        result.addressLine4 = Sage50FileLayout.ReadCp1252String(data, 335, 60).Trim
        result.addressLine5 = Sage50FileLayout.ReadCp1252String(data, 396, 60).Trim
        result.addressNumber = Sage50FileLayout.ReadInt32(data, 13)
        ' The raw byte at 832 is stored as it is. It is kept apart from the sageAddressType
        ' argument that the caller passed in.
        result.addressType = data(832)
        result.contact = Sage50FileLayout.ReadCp1252String(data, 519, 30).Trim
        result.country = Sage50FileLayout.ReadCp1252String(data, 808, 2).Trim
        result.description = Sage50FileLayout.ReadCp1252String(data, 82, 30).Trim
        ' The email field is the widest text here at 255 characters (550 to 804). It ends just
        ' before the tax code byte at 806 that customer and supplier addresses read.
        result.email = Sage50FileLayout.ReadCp1252String(data, 550, 255).Trim
        result.fax = Sage50FileLayout.ReadCp1252String(data, 488, 30).Trim
        result.name = Sage50FileLayout.ReadCp1252String(data, 21, 60).Trim
        result.notes = Sage50FileLayout.ReadCp1252String(data, 864, 200).Trim
        result.role = Sage50FileLayout.ReadCp1252String(data, 833, 30).Trim
        result.telephone = Sage50FileLayout.ReadCp1252String(data, 457, 30).Trim
        result.telephone2 = Sage50FileLayout.ReadCp1252String(data, 1065, 30).Trim

        ' Customer and supplier records share one layout for these fields. Only the property that
        ' receives the 8-character link differs: customer in one branch, supplier in the other.
        Select Case result.sageAddressType
            Case AddressFunctions.SageAddressTypes.CUSTOMER
                result.customer = Sage50FileLayout.ReadCp1252String(data, 143, 8).Trim
                result.taxCodeNumber = data(806)
                ' The description is looked up with the tax byte turned into text, so byte 1
                ' becomes the key "1". LoadTaxCodes in this module is where the 100 tax codes,
                ' numbered 0 to 99, are passed to TaxCode.setTaxCodes.
                result.taxCodeName = TaxFunctions.TaxCode.getTaxCodeFromList(CStr(result.taxCodeNumber)).DESCRIPTION
                result.vatNumber = Sage50FileLayout.ReadCp1252String(data, 811, 20).Trim
            Case AddressFunctions.SageAddressTypes.SUPPLIER
                result.supplier = Sage50FileLayout.ReadCp1252String(data, 143, 8).Trim
                result.taxCodeNumber = data(806)
                result.taxCodeName = TaxFunctions.TaxCode.getTaxCodeFromList(CStr(result.taxCodeNumber)).DESCRIPTION
                result.vatNumber = Sage50FileLayout.ReadCp1252String(data, 811, 20).Trim
            ' COMPANY addresses get no account link, tax code, tax name or VAT number from this
            ' parser. Those properties keep the defaults of a new SageAddress.
            Case AddressFunctions.SageAddressTypes.COMPANY
        End Select

        ' This flag is set only after every read has returned. If any read throws, the function
        ' exits before this line and no object reaches the caller.
        result.fullyLoaded = True

        Return result
    End Function
#End Region

#Region "Bank Code"
    ''' <summary>
    ''' Builds a bank code from a record whose key is passed in as accountRef rather than read from
    ''' data. Only the name, the account type byte and the currency byte are read, so every other
    ''' BankCode property keeps its default.
    ''' </summary>
    Friend Function ParseBankCode(data As Byte(), accountRef As String) As BankFunctions.BankCode
        Dim result As New BankFunctions.BankCode

        result.ACCOUNT_REF = accountRef
        ' A key that holds character 255, or that equals one fixed StringTable entry, is rejected
        ' with InvalidRecordException before any byte is read. The plain Or evaluates both tests.
        ' A Nothing key throws NullReferenceException at Contains before either test can decide.
        If result.ACCOUNT_REF.Contains(Chr(255)) Or result.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        ' ACCOUNT_TYPE at 534 and CURRENCY at 497 are stored as raw bytes. They are not mapped or
        ' range-checked here.
        result.ACCOUNT_TYPE = data(534)
        result.CURRENCY = data(497)
        ' The name is a 60-character field starting at 9, after the 8-character reference area. It
        ' is trimmed like the other text in this module.
        result.NAME = Sage50FileLayout.ReadCp1252String(data, 9, 60).Trim

        Return result
    End Function
#End Region

#Region "Bank Remittance"
    ''' <summary>
    ''' Maps one remittance record to a BankRemittanceData in a single object initializer and
    ''' returns it directly. Unlike most parsers here, no text field is trimmed. Values therefore
    ''' keep whatever padding ReadCp1252String returns, so trim them before comparing them with
    ''' trimmed references from other parsers.
    ''' </summary>
    Friend Function ParseBankRemittance(data As Byte()) As BankRemittanceData
        ' Date fields here sit two bytes before the next field: PAYMENT_DATE at 67 is followed by
        ' PAYMENT_NO at 69, and DATE at 76 by INV_REF at 78. The amounts are doubles 8 bytes
        ' apart: GROSS 174, PAYMENT 182, NET 190, VAT 198 and FOREIGN_RATE 206. The three 16-bit
        ' flags at 214, 216 and 218 follow them.
        Return New BankRemittanceData With {
            .ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 27, 8),
            .ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 283, 60),
            .ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 344, 60),
            .ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 405, 60),
            .ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 466, 60),
            .ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 527, 60),
            .BANK = Sage50FileLayout.ReadCp1252String(data, 18, 8),
            .CHEQUE_NO = Sage50FileLayout.ReadCp1252String(data, 36, 30),
            .DATE = Sage50FileLayout.ReadDate(data, 76),
            .DETAILS = Sage50FileLayout.ReadCp1252String(data, 109, 60),
            .FAX = Sage50FileLayout.ReadCp1252String(data, 619, 30),
            .FOREIGN_RATE = Sage50FileLayout.ReadDouble(data, 206),
            .GROSS_AMOUNT = Sage50FileLayout.ReadDouble(data, 174),
            .INDEX = Sage50FileLayout.ReadCp1252String(data, 9, 8),
            .INV_REF = Sage50FileLayout.ReadCp1252String(data, 78, 30),
            .LASTLINE_FLAG = Sage50FileLayout.ReadInt16(data, 218),
            .NAME = Sage50FileLayout.ReadCp1252String(data, 222, 60),
            .NET_AMOUNT = Sage50FileLayout.ReadDouble(data, 190),
            .PAYMENT_AMOUNT = Sage50FileLayout.ReadDouble(data, 182),
            .PAYMENT_DATE = Sage50FileLayout.ReadDate(data, 67),
            .PAYMENT_FLAG = Sage50FileLayout.ReadInt16(data, 216),
            .PAYMENT_NO = Sage50FileLayout.ReadInt32(data, 69),
            .PRINTED_FLAG = Sage50FileLayout.ReadInt16(data, 214),
            .TAX_CODE = Sage50FileLayout.ReadCp1252String(data, 170, 3),
            .TELEPHONE = Sage50FileLayout.ReadCp1252String(data, 588, 30),
            .TRAN_TYPE = Sage50FileLayout.ReadCp1252String(data, 73, 2),
            .URN = Sage50FileLayout.ReadCp1252String(data, 0, 8),
            .VAT_AMOUNT = Sage50FileLayout.ReadDouble(data, 198)
        }
    End Function
#End Region

#Region "Category"
    ''' <summary>
    ''' Reads a category's 60-character name and its LOW and HIGH bounds. Both bounds are stored as
    ''' 8-character text and converted to integers here.
    ''' </summary>
    Friend Function ParseCategory(data As Byte()) As CategoryFunctions.Category
        Dim result As New CategoryFunctions.Category

        ' A blank HIGH field means 0. Otherwise Convert.ToInt32 parses the trimmed text, so "
        ' 4000  " gives 4000. Text that is not a number, such as "40A0", throws FormatException
        ' and aborts the whole parse.
        Dim highStr = Sage50FileLayout.ReadCp1252String(data, 70, 8).Trim
        If highStr = String.Empty Then
            result.HIGH = 0
        Else
            result.HIGH = Convert.ToInt32(highStr)
        End If

        ' LOW follows the same rule, from the field at 61. That field ends at 68, one byte before
        ' HIGH's field starts at 70.
        Dim lowStr = Sage50FileLayout.ReadCp1252String(data, 61, 8).Trim
        If lowStr = String.Empty Then
            result.LOW = 0
        Else
            result.LOW = Convert.ToInt32(lowStr)
        End If

        result.NAME = Sage50FileLayout.ReadCp1252String(data, 0, 60).Trim  ' DESC
        Return result
    End Function
#End Region

#Region "Charity Fund"
    ''' <summary>
    ''' The fund id comes from the caller, not from data. An id of -1 is rejected with
    ''' InvalidRecordException before any byte is read. The description is a 63-character field
    ''' starting at 8.
    ''' </summary>
    Friend Function ParseCharityFund(data As Byte(), fundId As Integer) As CharityFundFunctions.CharityFund
        Dim result As New CharityFundFunctions.CharityFund With {.FUNDID = fundId}

        If result.FUNDID = -1 Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        result.DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 8, 63).Trim

        Return result
    End Function
#End Region

#Region "Chart Of Accounts"
    ''' <summary>
    ''' Reads a chart's name, ten section names with nine index bytes, and the record's create date,
    ''' modify date and deleted flag. Section names are trimmed. Index bytes are stored as they are.
    ''' </summary>
    Friend Function ParseChartOfAccounts(data As Byte()) As ChartOfAccountsFunctions.ChartData
        Dim result As New ChartOfAccountsFunctions.ChartData

        result.CHART_NAME = Sage50FileLayout.ReadCp1252String(data, 0, 60).Trim

        ' Section names are 60-character fields spaced 96 bytes apart, starting at 61: sales 61,
        ' purchase 157, expense 253, overheads 349, fixed assets 445, current assets 541, current
        ' liabilities 637, long-term liabilities 733, capital reserves 829 and taxation 925.
        result.NAME_CAPITAL_RESERVES = Sage50FileLayout.ReadCp1252String(data, 829, 60).Trim
        result.NAME_CURRENT_ASSETS = Sage50FileLayout.ReadCp1252String(data, 541, 60).Trim
        result.NAME_CURRENT_LIABILITIES = Sage50FileLayout.ReadCp1252String(data, 637, 60).Trim
        result.NAME_EXPENSE = Sage50FileLayout.ReadCp1252String(data, 253, 60).Trim
        result.NAME_FIXED_ASSETS = Sage50FileLayout.ReadCp1252String(data, 445, 60).Trim
        result.NAME_LONG_TERM_LIABILITIES = Sage50FileLayout.ReadCp1252String(data, 733, 60).Trim
        result.NAME_OVERHEADS = Sage50FileLayout.ReadCp1252String(data, 349, 60).Trim
        result.NAME_PURCHASE = Sage50FileLayout.ReadCp1252String(data, 157, 60).Trim
        result.NAME_SALES = Sage50FileLayout.ReadCp1252String(data, 61, 60).Trim
        result.NAME_TAXATION = Sage50FileLayout.ReadCp1252String(data, 925, 60).Trim

        ' Each index byte sits 61 bytes after the start of its section's name, just past the 60
        ' characters plus one byte. The sales name at 61 gives the index at 122, and the purchase
        ' name at 157 gives 218. The taxation section has no index byte read here.
        result.SALES_INDEX = data(122)
        result.CAPITAL_RESERVES_INDEX = data(890)
        result.CURRENT_ASSETS_INDEX = data(602)
        result.CURRENT_LIABILITIES_INDEX = data(698)
        result.EXPENSE_INDEX = data(314)
        result.FIXED_ASSETS_INDEX = data(506)
        result.LONG_TERM_LIABILITIES_INDEX = data(794)
        result.OVERHEADS_INDEX = data(410)
        result.PURCHASE_INDEX = data(218)

        ' If the create date cannot be read, it falls back to 30 Dec 1899, the date
        ' DateTime.FromOADate(0) gives. Callers get that fixed value instead of an exception. The
        ' bare Catch swallows every exception type.
        Try
            result.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 1021)
        Catch
            result.RECORD_CREATE_DATE = #12/30/1899#
        End Try

        ' The deleted flag is a 16-bit value at 1037, directly after the modify date's 8 bytes at
        ' 1029. It is stored as read, not converted to Boolean.
        result.RECORD_DELETED = Sage50FileLayout.ReadInt16(data, 1037)

        ' The modify date uses the same fallback as the create date. The two dates are 8 bytes
        ' apart, at 1021 and 1029.
        Try
            result.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 1029)
        Catch
            result.RECORD_MODIFY_DATE = #12/30/1899#
        End Try

        Return result
    End Function
#End Region

#Region "Cost Code data"
    ''' <summary>
    ''' Reads a cost code: a 32-bit id at 0, an 8-character reference at 4 and a 60-character
    ''' description at 13. No key check is made here, so any record produces a CostCode.
    ''' </summary>
    Friend Function ParseCostCode(data As Byte()) As CostCodeFunctions.CostCode
        Dim result As New CostCodeFunctions.CostCode

        result.Reference = Sage50FileLayout.ReadCp1252String(data, 4, 8).Trim
        result.Description = Sage50FileLayout.ReadCp1252String(data, 13, 60).Trim
        result.CostCodeID = Sage50FileLayout.ReadInt32(data, 0)

        Return result
    End Function
#End Region

#Region "Country"
    ''' <summary>
    ''' Reads a country's 30-character name at 0, 2-character code at 31, 100-character VAT format
    ''' at 34 and a 16-bit EU membership value at 135. The membership value is stored as a number,
    ''' not mapped to Boolean.
    ''' </summary>
    Friend Function ParseCountry(data() As Byte) As CountryFunctions.Country
        Dim result As New CountryFunctions.Country

        result.COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(data, 31, 2).Trim ' ISO_CODE
        result.COUNTRY_NAME = Sage50FileLayout.ReadCp1252String(data, 0, 30).Trim ' NAME
        result.EU_MEMBER = Sage50FileLayout.ReadInt16(data, 135) ' EC_MEMBER
        result.VAT_FORMAT = Sage50FileLayout.ReadCp1252String(data, 34, 100).Trim ' VAT_FORMAT

        Return result
    End Function
#End Region

#Region "Currency"
    ''' <summary>
    ''' Reads a currency's 30-character name, 3-character code and 3-character symbol. The exchange
    ''' rate is an 8-byte double at 39, stored as read with no rounding.
    ''' </summary>
    Friend Function ParseCurrency(data As Byte()) As CurrencyFunctions.Currency
        Dim result As New CurrencyFunctions.Currency

        result.CODE = Sage50FileLayout.ReadCp1252String(data, 31, 3).Trim  ' ISO_CODE
        result.EXCHANGE_RATE = Sage50FileLayout.ReadDouble(data, 39)  ' (decimal)
        result.NAME = Sage50FileLayout.ReadCp1252String(data, 0, 30).Trim  ' DESCRIPTION
        result.SYMBOL = Sage50FileLayout.ReadCp1252String(data, 35, 3).Trim  ' SYMBOL

        Return result
    End Function
#End Region

#Region "Customer"
    ''' <summary>
    ''' Builds a customer from one account record, reading its own key from bytes 0 to 7.
    ''' ParseSupplier and ParseNominalCode instead take the key from the caller. The new_ copies and
    ''' fullyLoaded are set last, so an exception at any read returns nothing.
    ''' </summary>
    Friend Function ParseCustomer(data As Byte()) As CustomerFunctions.Customer
        Dim result As New CustomerFunctions.Customer

        result.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 0, 8).Trim  ' ACCOUNT_REF
        ' This is the same key rejection as ParseBankCode, applied to the key just read from the
        ' record. A key of eight spaces trims to an empty string before the test.
        If result.ACCOUNT_REF.Contains(Chr(255)) Or result.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        ' ACCOUNT_ON_HOLD, CURRENCY and DISCOUNT_TYPE are single raw bytes at 1118, 1116 and 1117.
        ' ACCOUNT_STATUS is a 16-bit value at 1687.
        result.ACCOUNT_ON_HOLD = data(1118) ' ACCOUNT_ON_HOLD
        result.ACCOUNT_STATUS = Sage50FileLayout.ReadInt16(data, 1687) ' ACCOUNT_STATUS
        ' Address lines use the same 61-byte stride as the address parser: 70, 131, 192, 253 and
        ' 314. Line n starts at 70 + 61*(n-1).
        result.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 70, 60).Trim  ' ADDRESS_1
        result.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 131, 60).Trim  ' ADDRESS_2
        result.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 192, 60).Trim  ' ADDRESS_3
        result.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 253, 60).Trim  ' ADDRESS_4
        result.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 314, 60).Trim  ' ADDRESS_5
        ' Fields marked (decimal) are stored here as the doubles ReadDouble returns. No rounding
        ' or conversion to Decimal happens in this parser.
        result.BALANCE = Sage50FileLayout.ReadDouble(data, 3893)  ' (decimal) BALANCE
        result.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(data, 927, 30).Trim  ' EXTRA_REF_1
        result.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(data, 958, 30).Trim  ' EXTRA_REF_2
        result.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(data, 989, 30).Trim  ' EXTRA_REF_3
        result.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 375, 30).Trim  ' CONTACT_NAME
        result.COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(data, 2622, 2).Trim  ' COUNTRY
        result.CREDIT_LIMIT = Sage50FileLayout.ReadDouble(data, 1627)  ' (decimal) CREDIT_LIMIT
        result.CURRENCY = data(1116) ' CURRENCY
        result.DEF_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1051, 8).Trim  ' DEF_NOM_CODE
        result.DEF_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1673)  ' DEF_TAX_CODE
        ' The delivery name at 468 and the delivery lines at 529, 590, 651, 712 and 773 follow the
        ' same 61-byte stride. The delivery block ends at 832.
        result.DEL_NAME = Sage50FileLayout.ReadCp1252String(data, 468, 60).Trim  ' DEL_NAME
        result.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 529, 60).Trim  ' DEL_ADDRESS_1
        result.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 590, 60).Trim  ' DEL_ADDRESS_2
        result.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 651, 60).Trim  ' DEL_ADDRESS_3
        result.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 712, 60).Trim  ' DEL_ADDRESS_4
        result.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 773, 60).Trim  ' DEL_ADDRESS_5
        result.DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1671)  ' DEPT_NUMBER
        result.DISCOUNT_RATE = Sage50FileLayout.ReadDouble(data, 1659)  ' (decimal) DISCOUNT_RATE
        result.DISCOUNT_TYPE = data(1117) ' DISCOUNT_TYPE
        ' The three email fields are 255 characters each. The first is at 1693, and the other two
        ' sit 256 bytes apart at 3162 and 3418.
        result.E_MAIL = Sage50FileLayout.ReadCp1252String(data, 1693, 255).Trim  ' E_MAIL
        result.E_MAIL2 = Sage50FileLayout.ReadCp1252String(data, 3162, 255).Trim  ' E_MAIL2
        result.E_MAIL3 = Sage50FileLayout.ReadCp1252String(data, 3418, 255).Trim  ' E_MAIL3
        ' FIRST_HEADER and LAST_HEADER are 32-bit values at 4249 and 4253. They are stored without
        ' being followed or checked here.
        result.FIRST_HEADER = Sage50FileLayout.ReadInt32(data, 4249)  ' FIRST_HEADER
        result.INACTIVE_FLAG = data(3751) ' INACTIVE_FLAG
        result.LAST_HEADER = Sage50FileLayout.ReadInt32(data, 4253)  ' LAST_HEADER
        result.NAME = Sage50FileLayout.ReadCp1252String(data, 9, 60).Trim  ' NAME
        result.OVERRIDE_PRODUCT_NOMINAL = data(2641) ' OVERRIDE_PRODUCT_NOMINAL
        result.OVERRIDE_PRODUCT_TAX = data(1119) ' OVERRIDE_PRODUCT_TAX
        result.PAYMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1667)  ' PAYMENT_DUE_DAYS
        result.PRICE_LIST_REF = Sage50FileLayout.ReadCp1252String(data, 2598, 8).Trim  ' PRICE_LIST_REF
        ' The create and modify dates fall back to 30 Dec 1899 when ReadOADate throws, as in
        ' ParseChartOfAccounts.
        Try
            result.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 4246)  ' RECORD_CREATE_DATE
        Catch
            result.RECORD_CREATE_DATE = #12/30/1899#
        End Try
        Try
            result.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 4254)  ' RECORD_MODIFY_DATE
        Catch
            result.RECORD_MODIFY_DATE = #12/30/1899#
        End Try
        result.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1619)  ' (decimal) SETTLEMENT_DISC_RATE
        result.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1669)  ' SETTLEMENT_DUE_DAYS
        result.TELEPHONE = Sage50FileLayout.ReadCp1252String(data, 406, 30).Trim  ' TELE_1
        result.TELEPHONE_2 = Sage50FileLayout.ReadCp1252String(data, 2205, 30).Trim  ' TELE_2
        result.VAT_REG_NUMBER = Sage50FileLayout.ReadCp1252String(data, 1060, 20).Trim  ' VAT_REG_NO
        result.WWW = Sage50FileLayout.ReadCp1252String(data, 1949, 255).Trim  ' WEB_ADDRESS
        result.ACCOUNT_MANAGER = Sage50FileLayout.ReadCp1252String(data, 2500, 60).Trim  ' ACCOUNT_MGR
        result.CREDIT_LIMIT = Sage50FileLayout.ReadDouble(data, 1627)  ' (decimal) CREDIT_LIMIT
        ' The monthly totals come in blocks of twelve doubles, 8 bytes apart. Credit month n is at
        ' 4025 + 8*(n-1), so month 12 is at 4025 + 88 = 4113.
        result.CREDIT_MTH1 = Sage50FileLayout.ReadDouble(data, 4025)  ' (decimal) CREDIT_MTH1
        result.CREDIT_MTH2 = Sage50FileLayout.ReadDouble(data, 4033)  ' (decimal) CREDIT_MTH2
        result.CREDIT_MTH3 = Sage50FileLayout.ReadDouble(data, 4041)  ' (decimal) CREDIT_MTH3
        result.CREDIT_MTH4 = Sage50FileLayout.ReadDouble(data, 4049)  ' (decimal) CREDIT_MTH4
        result.CREDIT_MTH5 = Sage50FileLayout.ReadDouble(data, 4057)  ' (decimal) CREDIT_MTH5
        result.CREDIT_MTH6 = Sage50FileLayout.ReadDouble(data, 4065)  ' (decimal) CREDIT_MTH6
        result.CREDIT_MTH7 = Sage50FileLayout.ReadDouble(data, 4073)  ' (decimal) CREDIT_MTH7
        result.CREDIT_MTH8 = Sage50FileLayout.ReadDouble(data, 4081)  ' (decimal) CREDIT_MTH8
        result.CREDIT_MTH9 = Sage50FileLayout.ReadDouble(data, 4089)  ' (decimal) CREDIT_MTH9
        result.CREDIT_MTH10 = Sage50FileLayout.ReadDouble(data, 4097)  ' (decimal) CREDIT_MTH10
        result.CREDIT_MTH11 = Sage50FileLayout.ReadDouble(data, 4105)  ' (decimal) CREDIT_MTH11
        result.CREDIT_MTH12 = Sage50FileLayout.ReadDouble(data, 4113)  ' (decimal) CREDIT_MTH12
        result.CREDIT_POSITION = Sage50FileLayout.ReadInt16(data, 2625)  ' CREDIT_POSITION
        ' Invoice months start at 3913 and end at 4001 for month 12, just before the credit block
        ' at 4025.
        result.INVOICE_MTH1 = Sage50FileLayout.ReadDouble(data, 3913)  ' (decimal) INVOICE_MTH1
        result.INVOICE_MTH2 = Sage50FileLayout.ReadDouble(data, 3921)  ' (decimal) INVOICE_MTH2
        result.INVOICE_MTH3 = Sage50FileLayout.ReadDouble(data, 3929)  ' (decimal) INVOICE_MTH3
        result.INVOICE_MTH4 = Sage50FileLayout.ReadDouble(data, 3937)  ' (decimal) INVOICE_MTH4
        result.INVOICE_MTH5 = Sage50FileLayout.ReadDouble(data, 3945)  ' (decimal) INVOICE_MTH5
        result.INVOICE_MTH6 = Sage50FileLayout.ReadDouble(data, 3953)  ' (decimal) INVOICE_MTH6
        result.INVOICE_MTH7 = Sage50FileLayout.ReadDouble(data, 3961)  ' (decimal) INVOICE_MTH7
        result.INVOICE_MTH8 = Sage50FileLayout.ReadDouble(data, 3969)  ' (decimal) INVOICE_MTH8
        result.INVOICE_MTH9 = Sage50FileLayout.ReadDouble(data, 3977)  ' (decimal) INVOICE_MTH9
        result.INVOICE_MTH10 = Sage50FileLayout.ReadDouble(data, 3985)  ' (decimal) INVOICE_MTH10
        result.INVOICE_MTH11 = Sage50FileLayout.ReadDouble(data, 3993)  ' (decimal) INVOICE_MTH11
        result.INVOICE_MTH12 = Sage50FileLayout.ReadDouble(data, 4001)  ' (decimal) INVOICE_MTH12
        result.PAYMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1667)  ' PAYMENT_DUE_DAYS
        ' Payment months run from 4137 to 4225, on the same 8-byte stride as the credit and
        ' invoice blocks.
        result.PAYMENT_MTH1 = Sage50FileLayout.ReadDouble(data, 4137)  ' (decimal) PAYMENT_MTH1
        result.PAYMENT_MTH2 = Sage50FileLayout.ReadDouble(data, 4145)  ' (decimal) PAYMENT_MTH2
        result.PAYMENT_MTH3 = Sage50FileLayout.ReadDouble(data, 4153)  ' (decimal) PAYMENT_MTH3
        result.PAYMENT_MTH4 = Sage50FileLayout.ReadDouble(data, 4161)  ' (decimal) PAYMENT_MTH4
        result.PAYMENT_MTH5 = Sage50FileLayout.ReadDouble(data, 4169)  ' (decimal) PAYMENT_MTH5
        result.PAYMENT_MTH6 = Sage50FileLayout.ReadDouble(data, 4177)  ' (decimal) PAYMENT_MTH6
        result.PAYMENT_MTH7 = Sage50FileLayout.ReadDouble(data, 4185)  ' (decimal) PAYMENT_MTH7
        result.PAYMENT_MTH8 = Sage50FileLayout.ReadDouble(data, 4193)  ' (decimal) PAYMENT_MTH8
        result.PAYMENT_MTH9 = Sage50FileLayout.ReadDouble(data, 4201)  ' (decimal) PAYMENT_MTH9
        result.PAYMENT_MTH10 = Sage50FileLayout.ReadDouble(data, 4209)  ' (decimal) PAYMENT_MTH10
        result.PAYMENT_MTH11 = Sage50FileLayout.ReadDouble(data, 4217)  ' (decimal) PAYMENT_MTH11
        result.PAYMENT_MTH12 = Sage50FileLayout.ReadDouble(data, 4225)  ' (decimal) PAYMENT_MTH12
        ' Receipt months run from 4265 to 4353. Month 6, for example, is at 4265 + 40 = 4305.
        result.RECEIPT_MTH1 = Sage50FileLayout.ReadDouble(data, 4265)  ' (decimal) RECEIPT_MTH1
        result.RECEIPT_MTH2 = Sage50FileLayout.ReadDouble(data, 4273)  ' (decimal) RECEIPT_MTH2
        result.RECEIPT_MTH3 = Sage50FileLayout.ReadDouble(data, 4281)  ' (decimal) RECEIPT_MTH3
        result.RECEIPT_MTH4 = Sage50FileLayout.ReadDouble(data, 4289)  ' (decimal) RECEIPT_MTH4
        result.RECEIPT_MTH5 = Sage50FileLayout.ReadDouble(data, 4297)  ' (decimal) RECEIPT_MTH5
        result.RECEIPT_MTH6 = Sage50FileLayout.ReadDouble(data, 4305)  ' (decimal) RECEIPT_MTH6
        result.RECEIPT_MTH7 = Sage50FileLayout.ReadDouble(data, 4313)  ' (decimal) RECEIPT_MTH7
        result.RECEIPT_MTH8 = Sage50FileLayout.ReadDouble(data, 4321)  ' (decimal) RECEIPT_MTH8
        result.RECEIPT_MTH9 = Sage50FileLayout.ReadDouble(data, 4329)  ' (decimal) RECEIPT_MTH9
        result.RECEIPT_MTH10 = Sage50FileLayout.ReadDouble(data, 4337)  ' (decimal) RECEIPT_MTH10
        result.RECEIPT_MTH11 = Sage50FileLayout.ReadDouble(data, 4345)  ' (decimal) RECEIPT_MTH11
        result.RECEIPT_MTH12 = Sage50FileLayout.ReadDouble(data, 4353)  ' (decimal) RECEIPT_MTH12
        result.SALES_REP = Sage50FileLayout.ReadCp1252String(data, 2439, 60).Trim  ' SALESREP
        result.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1669)  ' SETTLEMENT_DUE_DAYS

        ' The new_ properties start equal to the values just read. Until something assigns them,
        ' the old and new values match.
        result.new_ACCOUNT_REF = result.ACCOUNT_REF
        result.new_NAME = result.NAME
        result.new_INACTIVE_FLAG = result.INACTIVE_FLAG

        ' This flag is set only after every field and copy is in place, so an object marked fully
        ' loaded has all of its sections read.
        result.fullyLoaded = True

        Return result
    End Function
#End Region

#Region "Department Code"
    ''' <summary>
    ''' Reads a department's 60-character name at 4 and 8-character reference at 65. The reference
    ''' is copied into new_DEPT_REF so the two start equal.
    ''' </summary>
    Friend Function ParseDepartment(data As Byte()) As DepartmentFunctions.DepartmentCode
        Dim result As New DepartmentFunctions.DepartmentCode
        result.NAME = Sage50FileLayout.ReadCp1252String(data, 4, 60).Trim  ' DESCRIPTION
        result.DEPT_REF = Sage50FileLayout.ReadCp1252String(data, 65, 8).Trim  ' REFERENCE
        result.new_DEPT_REF = result.DEPT_REF
        Return result
    End Function
#End Region

#Region "FinancialBudget"
    ''' <summary>
    ''' Builds one budget row. The nominal reference comes from the caller, and the department,
    ''' year, period and category come from the record. Both the raw stored amounts and cleaned-up
    ''' amounts are kept.
    ''' </summary>
    Friend Function ParseFinancialBudget(data As Byte(), cReference As String) As FinancialBudgetFunctions.FinancialBudget
        Dim result As New FinancialBudgetFunctions.FinancialBudget

        ' ACTUAL and BUDGET are doubles at 25 and 15. The 16-bit YEAR at 13 and PERIOD at 23 sit
        ' just before each of them.
        result.PersistedActual = Sage50FileLayout.ReadDouble(data, 25) ' ACTUAL (decimal)
        result.PersistedBudget = Sage50FileLayout.ReadDouble(data, 15) ' BUDGET (decimal)
        result.DepartmentID = Sage50FileLayout.ReadInt32(data, 9) ' DEPARTMENT
        result.NomCategory = data(41) ' NCATEGORY
        result.NominalRefn = cReference
        result.Period = Sage50FileLayout.ReadInt16(data, 23) ' PERIOD
        result.Year = Sage50FileLayout.ReadInt16(data, 13) ' YEAR

        ' Actual and Budget are the stored values made positive and then rounded to 2 places.
        ' PersistedActual and PersistedBudget keep the raw signed values. A stored actual of
        ' -123.456 gives Actual 123.46, while PersistedActual stays -123.456. Math.Round here
        ' rounds exact midpoints to even.
        result.Actual = Math.Abs(result.PersistedActual)
        result.Budget = Math.Abs(result.PersistedBudget)
        result.Actual = Math.Round(result.Actual, 2)
        result.Budget = Math.Round(result.Budget, 2)

        Return result
    End Function
#End Region

#Region "GoodReceivedNote"
    ''' <summary>
    ''' Reads one goods received note line: order, note and item numbers, the five quantities, stock
    ''' code and description, the supplier's note reference, and the GRN_NEXT and GRN_PREV values.
    ''' At the end it builds a composed REFERENCE key.
    ''' </summary>
    Friend Function ParseGoodsReceivedNote(cReference As String, data As Byte(), setReference As Boolean) As GoodsNoteFunctions.GoodsReceivedNote
        Dim result As New GoodsNoteFunctions.GoodsReceivedNote

        result.REFERENCE = cReference
        result.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 12, 8).Trim  ' ACCOUNT_REF 
        ' ORDER_NO at 0, GOODS_NO at 4 and ITEM_NO at 8 are consecutive 32-bit values. They feed
        ' the composed reference built at the end.
        result.GOODS_NO = Sage50FileLayout.ReadInt32(data, 4)  ' GOODS_NO (integer)
        result.GRN_NEXT = Sage50FileLayout.ReadInt32(data, 178)  ' GRN_NEXT (integer)
        result.GRN_PREV = Sage50FileLayout.ReadInt32(data, 182)  ' GRN_PREV (integer)
        result.ITEM_NO = Sage50FileLayout.ReadInt32(data, 8)  ' ITEM_NO (integer)
        result.ORDER_NO = Sage50FileLayout.ReadInt32(data, 0)  ' ORDER_NO (integer)
        result.POP_ITEM_NO = Sage50FileLayout.ReadUInt16(data, 21)  'POP_ITEM
        ' A posted date that ReadDate cannot read becomes 30 Dec 1899 rather than aborting the
        ' parse. This matches the fallback used for the create and modify dates below.
        Try
            result.POSTED_DATE = Sage50FileLayout.ReadDate(data, 136)  ' POSTED_DATE 
        Catch
            result.POSTED_DATE = #12/30/1899#
        End Try
        ' The five quantities are doubles 8 bytes apart: amount 138, ordered 146, to deliver 154,
        ' received 162 and balance 170. They are stored as read, with no check that they agree
        ' with each other.
        result.QTY_AMOUNT = Sage50FileLayout.ReadDouble(data, 138)  ' (decimal) QTY_AMOUNT 
        result.QTY_BALANCE = Sage50FileLayout.ReadDouble(data, 170)  ' (decimal) QTY_BALANCE 
        result.QTY_ORDERED = Sage50FileLayout.ReadDouble(data, 146)  ' (decimal) QTY_ORDERED 
        result.QTY_RECEIVED = Sage50FileLayout.ReadDouble(data, 162)  ' (decimal) QTY_RECEIVED 
        result.QTY_TO_DELIVER = Sage50FileLayout.ReadDouble(data, 154)  ' (decimal) QTY_TO_DELIVER 
        result.STOCK_CODE = Sage50FileLayout.ReadCp1252String(data, 23, 30).Trim  ' STOCK_CODE 
        result.STOCK_DESC = Sage50FileLayout.ReadCp1252String(data, 54, 60).Trim  ' STOCK_DESC 
        result.SUPPLIER_GRN = Sage50FileLayout.ReadCp1252String(data, 115, 20).Trim  ' SUPPLIER_GRN 
        Try
            result.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 206)  ' RECORD_CREATE_DATE 
        Catch
            result.RECORD_CREATE_DATE = #12/30/1899#
        End Try
        Try
            result.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 214)  ' RECORD_MODIFY_DATE 
        Catch
            result.RECORD_MODIFY_DATE = #12/30/1899#
        End Try

        ' The returned REFERENCE is a composed key that replaces the cReference assigned above. It
        ' is the order number padded to 7 digits, the note number padded to 8, and the item number
        ' minus 1 padded to 8. ORDER_NO 42, GOODS_NO 3 and ITEM_NO 1 give "0000042" + "00000003" +
        ' "00000000". PadLeft never truncates, and a negative value pads before its sign, so
        ' ITEM_NO 0 gives "000000-1".
        result.REFERENCE = result.ORDER_NO.ToString.PadLeft(7, "0"c) + result.GOODS_NO.ToString.PadLeft(8, "0"c) + (result.ITEM_NO - 1).ToString.PadLeft(8, "0"c)

        Return result
    End Function
#End Region

#Region "HeaderData"
    ''' <summary>
    ''' Builds a transaction header from one record plus the caller's account reference. It then
    ''' derives the type label, the outstanding amounts in base and foreign currency, and the age in
    ''' days.
    ''' </summary>
    Friend Function ParseHeaderData(accountRef As String, data As Byte()) As HeaderData
        Dim result As New HeaderData

        result.ACCOUNT_REF = accountRef
        ' The money fields are doubles: NET 152, TAX 160, AMOUNT_PAID 168, FOREIGN_NET 176,
        ' FOREIGN_TAX 184 and FOREIGN_AMOUNT_PAID 192. The outstanding amounts below are computed
        ' from these six values.
        result.AMOUNT_PAID = Sage50FileLayout.ReadDouble(data, 168)   '(decimal)
        result.BANK_CODE = Sage50FileLayout.ReadCp1252String(data, 10, 8).Trim '(string)
        result.DATE = Sage50FileLayout.ReadDate(data, 148)  'D
        result.DATE_DUE = Sage50FileLayout.ReadDate(data, 241)  'D
        result.DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 236)
        result.DETAILS = Sage50FileLayout.ReadCp1252String(data, 50, 60).Trim '(string)
        ' FIRST_SPLIT and UNIQUE_REF are 32-bit values at 204 and 200. The NEXT and PREV account
        ' and bank values at 216 to 231 are stored as read, without being followed here.
        result.FIRST_SPLIT = Sage50FileLayout.ReadInt32(data, 204)   '(integer)
        result.FOREIGN_AMOUNT_PAID = Sage50FileLayout.ReadDouble(data, 192)  '(decimal)
        result.FOREIGN_NET_AMOUNT = Sage50FileLayout.ReadDouble(data, 176)   '(decimal)
        result.FOREIGN_RATE = Sage50FileLayout.ReadDouble(data, 345)   '(decimal)
        result.FOREIGN_TAX_AMOUNT = Sage50FileLayout.ReadDouble(data, 184)   '(decimal)
        result.INV_REF = Sage50FileLayout.ReadCp1252String(data, 19, 30).Trim   '(string)
        result.ISP_REFERENCE = Sage50FileLayout.ReadInt32(data, 665)   '(integer)
        result.NET_AMOUNT = Sage50FileLayout.ReadDouble(data, 152)   '(decimal)
        result.NEXT_ACCOUNT = Sage50FileLayout.ReadInt32(data, 216)   '(integer)
        result.NEXT_BANK = Sage50FileLayout.ReadInt32(data, 224)   '(integer)
        result.PREV_ACCOUNT = Sage50FileLayout.ReadInt32(data, 220)   '(integer)
        result.PREV_BANK = Sage50FileLayout.ReadInt32(data, 228)   '(integer)
        ' The modify date is read without the Try/Catch that some other parsers use. A failing
        ' ReadOADate therefore propagates out of this function.
        result.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 759)
        result.TAX_AMOUNT = Sage50FileLayout.ReadDouble(data, 160)   '(decimal)
        result.UNIQUE_REF = Sage50FileLayout.ReadInt32(data, 200)   '(integer)
        result.username = Sage50FileLayout.ReadCp1252String(data, 115, 32).Trim '(string)

        ' Byte 0 holds the transaction type as a number. HeaderData.sdoIntegerToType turns it into
        ' the type value and display name, which are kept next to the raw number.
        result.typeAsSdoInteger = data(0)
        Dim typeLabel = HeaderData.sdoIntegerToType(result.typeAsSdoInteger)
        result.type = typeLabel.type
        result.typeName = typeLabel.name

        ' The outstanding amount is net plus tax minus paid, so 100 + 20 - 50 = 70. The foreign
        ' version uses the three foreign fields the same way. Both come from doubles, so results
        ' can carry tiny binary rounding differences.
        result.outstandingAmount = result.NET_AMOUNT + result.TAX_AMOUNT - result.AMOUNT_PAID
        result.outstandingAmountForeign = result.FOREIGN_NET_AMOUNT + result.FOREIGN_TAX_AMOUNT - result.FOREIGN_AMOUNT_PAID
        ' The age is the number of whole days from the header date to the local current time. CInt
        ' rounds halves to even, so 10.5 days gives 10 and 11.5 gives 12. A future date gives a
        ' negative count. The value is fixed when the header is parsed and does not grow as time
        ' passes.
        result.numberOfDaysOutstanding = CInt((Date.Now - result.DATE).TotalDays)

        Return result
    End Function
#End Region

#Region "Invoice"
    ''' <summary>
    ''' Builds a sales invoice from its number and one header record. The number is kept both as
    ''' text and as an integer. When setLineItems is False, the invoice's line items are also
    ''' loaded.
    ''' </summary>
    Friend Function ParseSalesInvoice(invoiceNo As Integer, data As Byte(), setLineItems As Boolean) As SalesInvoiceFunctions.Invoice
        Dim result As New SalesInvoiceFunctions.Invoice

        result.INVOICE_NUMBER = invoiceNo.ToString
        result.INVOICE_NUMBER_FOR_INVOICES = invoiceNo

        result.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 4, 8).Trim   ' ACCOUNT_REF 
        result.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 74, 60).Trim   ' ADDRESS_1 
        result.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 135, 60).Trim   ' ADDRESS_2 
        result.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 196, 60).Trim   ' ADDRESS_3 
        result.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 257, 60).Trim   ' ADDRESS_4 
        result.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 318, 60).Trim   ' ADDRESS_5 
        ' The totals area near 1253 to 1357 holds doubles 8 bytes apart: ITEMS_NET 1253, ITEMS_TAX
        ' 1261, SETTLEMENT_DISC_RATE 1269, AMOUNT_PREPAID 1277, CARR_NET 1285, CARR_TAX 1293 and
        ' CUST_DISC_RATE 1301. The base-currency totals follow from 1309.
        result.AMOUNT_PREPAID = Sage50FileLayout.ReadDouble(data, 1277)   '(decimal) AMOUNT_PREPAID 
        result.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(data, 1943, 30).Trim   ' ANALYSIS_1 
        result.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(data, 1974, 30).Trim   ' ANALYSIS_2 
        result.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(data, 2005, 30).Trim   ' ANALYSIS_3 
        result.BANK_CODE = Sage50FileLayout.ReadCp1252String(data, 1171, 8).Trim   ' BANK_CODE 
        result.BASE_AMOUNT_PAID = Sage50FileLayout.ReadDouble(data, 1333)   '(decimal) BASE_AMOUNT_PAID 
        result.BASE_CARR_NET = Sage50FileLayout.ReadDouble(data, 1341)   '(decimal) BASE_CARR_NET 
        result.BASE_CARR_TAX = Sage50FileLayout.ReadDouble(data, 1349)   '(decimal) BASE_CARR_TAX 
        result.BASE_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1785)   '(decimal) BASE_NETVALUE_DISCOUNT 
        result.BASE_SETT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1325)   '(decimal) BASE_SETT_DISC_RATE 
        result.BASE_TOT_NET = Sage50FileLayout.ReadDouble(data, 1309)   '(decimal) BASE_TOT_NET 
        result.BASE_TOT_TAX = Sage50FileLayout.ReadDouble(data, 1317)   '(decimal) BASE_TOT_TAX 
        result.CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1373)   ' CARR_DEPT_NUMBER 
        result.CARR_NET = Sage50FileLayout.ReadDouble(data, 1285)   '(decimal) CARR_NET 
        result.CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1162, 8).Trim   ' CARR_NOM_CODE 
        result.CARR_TAX = Sage50FileLayout.ReadDouble(data, 1293)   '(decimal) CARR_TAX 
        result.CARR_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1371)   ' CARR_TAX_CODE 
        result.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 745, 30).Trim   ' CONTACT_NAME 
        ' CURRENCYID, DISCOUNT_TYPE, INVOICE_TYPE_CODE, PAYMENT_TYPE, POSTED_CODE, PRINTED_CODE,
        ' SEND_VIA_EMAIL and STATUS are raw single bytes. None of them is mapped to an enum here.
        result.CURRENCYID = data(1420) ' CURRENCYID 
        result.CUST_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1301)   '(decimal) CUST_DISC_RATE 
        result.CUST_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(data, 856, 60).Trim   ' CUST_ORDER_NUMBER 
        result.CUST_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(data, 917, 30).Trim   ' CUST_TEL_NUMBER 
        ' Delivery lines start at 440 and follow the 61-byte stride to 684. The delivery name sits
        ' just before them at 379.
        result.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 440, 60).Trim   ' DEL_ADDRESS_1 
        result.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 501, 60).Trim   ' DEL_ADDRESS_2 
        result.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 562, 60).Trim   ' DEL_ADDRESS_3 
        result.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 623, 60).Trim   ' DEL_ADDRESS_4 
        result.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 684, 60).Trim   ' DEL_ADDRESS_5 
        result.DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 1458)   ' DELETED_FLAG (boolean)
        result.DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(data, 379, 60).Trim   ' DELIVERY_NAME 
        result.DISCOUNT_COMMENT1 = Sage50FileLayout.ReadCp1252String(data, 1663, 60).Trim   ' DISCOUNT_COMMENT1 
        result.DISCOUNT_COMMENT2 = Sage50FileLayout.ReadCp1252String(data, 1724, 60).Trim   ' DISCOUNT_COMMENT2 
        result.DISCOUNT_TYPE = data(1251) ' DISCOUNT_TYPE 
        result.EURO_GROSS = Sage50FileLayout.ReadDouble(data, 1422)   '(decimal) EURO_GROSS 
        result.EURO_RATE = Sage50FileLayout.ReadDouble(data, 1430)   '(decimal) EURO_RATE 
        result.EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(data, 1454)   ' EXTERNAL_USAGE 
        result.FIRST_ITEM = Sage50FileLayout.ReadInt32(data, 1383)   ' FIRST_ITEM 
        result.FOREIGN_GROSS = Sage50FileLayout.ReadDouble(data, 1438)   '(decimal) FOREIGN_GROSS 
        result.FOREIGN_RATE = Sage50FileLayout.ReadDouble(data, 1446)   '(decimal) FOREIGN_RATE 
        result.GDN_NUMBER = Sage50FileLayout.ReadInt32(data, 1939)   ' GDN_NUMBER 
        result.GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1377)   ' GLOBAL_DEPT_NUMBER 
        ' INVOICE_DATE at 1365 is followed two bytes later by the 16-bit SETTLEMENT_DUE_DAYS at
        ' 1367. The same date width appears across these layouts.
        result.INVOICE_DATE = Sage50FileLayout.ReadDate(data, 1365)  ' D
        result.INVOICE_TYPE_CODE = data(1250) ' INVOICE_TYPE_CODE 
        result.ITEMS_NET = Sage50FileLayout.ReadDouble(data, 1253)   '(decimal) ITEMS_NET 
        result.ITEMS_TAX = Sage50FileLayout.ReadDouble(data, 1261)   '(decimal) ITEMS_TAX 
        result.LAST_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1538)   '(decimal) LAST_NETVALUE_DISCOUNT 
        result.NAME = Sage50FileLayout.ReadCp1252String(data, 13, 60).Trim   ' NAME 
        result.NETVALUE_DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 1602, 60).Trim   ' NETVALUE_DESCRIPTION 
        result.NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1586)   '(decimal) NETVALUE_DISCOUNT 
        result.NETVALUE_DISCOUNT_PERCENT = Sage50FileLayout.ReadDouble(data, 1594)   '(decimal) NETVALUE_DISCOUNT_PERCENT 
        result.NOTES_1 = Sage50FileLayout.ReadCp1252String(data, 948, 60).Trim   ' NOTES_1 
        result.NOTES_2 = Sage50FileLayout.ReadCp1252String(data, 1009, 60).Trim   ' NOTES_2 
        result.NOTES_3 = Sage50FileLayout.ReadCp1252String(data, 1070, 60).Trim   ' NOTES_3 
        result.ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(data, 787, 7).Trim   ' ORDER_NUMBER 
        result.PAYMENT_REF = Sage50FileLayout.ReadCp1252String(data, 1131, 30).Trim   ' PAYMENT_REF 
        result.PAYMENT_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1526)   ' PAYMENT_TAX_CODE 
        result.PAYMENT_TYPE = data(1252) ' PAYMENT_TYPE 
        result.POSTED_CODE = data(2037) ' POSTED_CODE 
        result.PRINTED_CODE = data(2036) ' PRINTED_CODE 
        ' The create and modify dates fall back to 30 Dec 1899 when ReadOADate throws, so one
        ' unreadable date does not lose the invoice.
        Try
            result.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 2057)  ' RECORD_CREATE_DATE 
        Catch
            result.RECORD_CREATE_DATE = #12/30/1899#
        End Try
        Try
            result.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 2065)  ' RECORD_MODIFY_DATE 
        Catch
            result.RECORD_MODIFY_DATE = #12/30/1899#
        End Try
        result.SEND_VIA_EMAIL = data(1574) ' SEND_VIA_EMAIL 
        result.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1269)   '(decimal) SETTLEMENT_DISC_RATE 
        result.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1367)   ' SETTLEMENT_DUE_DAYS 
        result.STATUS = data(2038) ' STATUS 
        result.TAKEN_BY = Sage50FileLayout.ReadCp1252String(data, 795, 60).Trim   ' TAKEN_BY 
        ' The unallocated discount at 1530 and LAST_NETVALUE_DISCOUNT at 1538 are adjacent
        ' doubles.
        result.UNALLOCATED_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1530)

        ' Line items are loaded here only when setLineItems is False. The invoice is passed, with
        ' every header field already filled, together with Nothing to
        ' loadLineItemsForLedgerDocument. When setLineItems is True, lineItems is left as the new
        ' Invoice has it.
        If Not setLineItems Then
            result.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(result, Nothing)
        End If

        Return result
    End Function
#End Region

#Region "Line Item"
    ''' <summary>
    ''' Reads one line of a ledger document. The documentType passed in is stored on the line and
    ''' also decides whether QTY_INVOICED is read. Derived values (service text, gross amount and
    ''' the existsInAccounts mark) are set after all raw fields.
    ''' </summary>
    Friend Function ParseLineItem(data As Byte(), documentType As LedgerDocumentFunctions.SageDocumentType) As LineItemFunctions.LineItem
        Dim result As New LineItemFunctions.LineItem

        result.documentType = documentType

        ' The money fields from 316 to 379 are doubles 8 bytes apart: TAX_RATE 316, FULL_NET 324,
        ' NET 332, TAX 340, ADD_DISC_RATE 348, BASE_FULL_NET 356, BASE_NET 364 and BASE_TAX 372.
        result.ADD_DISC_RATE = Sage50FileLayout.ReadDouble(data, 348)   '(decimal) ADD_DISC_RATE 
        result.BASE_FULL_NET = Sage50FileLayout.ReadDouble(data, 356)   '(decimal) BASE_FULL_NET 
        result.BASE_NET = Sage50FileLayout.ReadDouble(data, 364)   '(decimal) BASE_NET 
        result.BASE_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 556)   '(decimal) BASE_NETVALUE_DISCOUNT 
        result.BASE_TAX = Sage50FileLayout.ReadDouble(data, 372)   '(decimal) BASE_TAX 
        result.COMMENT_1 = Sage50FileLayout.ReadCp1252String(data, 92, 60).Trim   ' COMMENT_1 
        result.COMMENT_2 = Sage50FileLayout.ReadCp1252String(data, 153, 60).Trim   ' COMMENT_2 
        result.COST_CODE_ID = Sage50FileLayout.ReadInt32(data, 510)   ' COST_CODE_ID 
        result.DELIVERY_DATE = Sage50FileLayout.ReadDate(data, 287)  ' D
        ' DEPT_NUMBER at 390 and TAX_CODE at 392 are adjacent 16-bit values. TAX_FLAG is the
        ' single byte at 389 just before them.
        result.DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 390)   ' DEPT_NUMBER 
        result.DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 31, 60).Trim   ' DESCRIPTION 
        result.DISCOUNT_AMOUNT = Sage50FileLayout.ReadDouble(data, 279)   '(decimal) DISCOUNT_AMOUNT 
        result.DISCOUNT_RATE = Sage50FileLayout.ReadDouble(data, 271)   '(decimal) DISCOUNT_RATE 
        result.DUE_DATE = Sage50FileLayout.ReadDate(data, 538)  ' D
        result.EXT_ORDER_LINE_REF = Sage50FileLayout.ReadInt32(data, 502)   ' EXT_ORDER_LINE_REF 
        result.EXT_ORDER_REF = Sage50FileLayout.ReadCp1252String(data, 471, 30).Trim   ' EXT_ORDER_REF 
        result.FULL_NET_AMOUNT = Sage50FileLayout.ReadDouble(data, 324)   '(decimal) FULL_NET_AMOUNT 
        result.FUND_NUMBER = Sage50FileLayout.ReadInt32(data, 534)   ' FUND_NUMBER
        result.INVOICE_NUMBER = Sage50FileLayout.ReadInt32(data, 305)   ' INVOICE_NUMBER 
        result.ITEM_NUMBER = Sage50FileLayout.ReadInt16(data, 309)   ' ITEM_NUMBER 
        result.ITEMID = Sage50FileLayout.ReadInt32(data, 540)   ' ITEM_ID
        result.JOB_REFERENCE = Sage50FileLayout.ReadCp1252String(data, 402, 60).Trim   ' JOB_REFERENCE 
        result.NET_AMOUNT = Sage50FileLayout.ReadDouble(data, 332)   '(decimal) NET_AMOUNT 
        result.NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 544)   '(decimal) NETVALUE_DISCOUNT 
        ' NEXT_ITEM at 398 and PREV_ITEM at 394 are stored as read. This parser reads one line and
        ' does not follow them.
        result.NEXT_ITEM = Sage50FileLayout.ReadInt32(data, 398)   ' NEXT_ITEM 
        result.NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(data, 380, 8).Trim   ' NOMINAL_CODE 
        result.OFFSET = Sage50FileLayout.ReadInt32(data, 312)   ' OFFSET 
        result.PREV_ITEM = Sage50FileLayout.ReadInt32(data, 394)   ' PREV_ITEM 
        result.PROJECT_ID = Sage50FileLayout.ReadInt32(data, 506)
        result.QTY_ALLOCATED = Sage50FileLayout.ReadDouble(data, 231)   '(decimal) QTY_ALLOCATED 
        result.QTY_DELIVERED = Sage50FileLayout.ReadDouble(data, 239)   '(decimal) QTY_DELIVERED 
        result.QTY_DESPATCH = Sage50FileLayout.ReadDouble(data, 247)   '(decimal) QTY_DESPATCH 
        result.QTY_INTRASTAT_CONFIRMED = Sage50FileLayout.ReadDouble(data, 289)   '(decimal) QTY_INTRASTAT_CONFIRMED 
        ' QTY_INVOICED is read only for purchase order lines. For every other document type it
        ' keeps the default of a new LineItem.
        If documentType = LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER Then
            result.QTY_INVOICED = Sage50FileLayout.ReadDouble(data, 463)   '(decimal) QTY_INVOICED 
        End If
        result.QTY_ORDER = Sage50FileLayout.ReadDouble(data, 223)   '(decimal) QTY_ORDER 
        result.SERVICE_FLAG = data(311) ' SERVICE_FLAG 
        result.SERVICE_ITEM_LINES = Sage50FileLayout.ReadInt32(data, 287)   ' SERVICE_ITEM_LINES 
        result.STOCK_CODE = Sage50FileLayout.ReadCp1252String(data, 0, 30).Trim   ' STOCK_CODE 
        result.TAX_AMOUNT = Sage50FileLayout.ReadDouble(data, 340)   '(decimal) TAX_AMOUNT 
        result.TAX_CODE = Sage50FileLayout.ReadInt16(data, 392)   ' TAX_CODE 
        result.TAX_FLAG = data(389) ' TAX_FLAG 
        result.TAX_RATE = Sage50FileLayout.ReadDouble(data, 316)   '(decimal) TAX_RATE 
        result.UNIT_OF_SALE = Sage50FileLayout.ReadCp1252String(data, 214, 8).Trim   ' UNIT_OF_SALE
        result.UNIT_PRICE = Sage50FileLayout.ReadDouble(data, 255)   '(decimal) UNIT_PRICE 

        ' Only a positive OFFSET triggers getServiceItemText. An OFFSET of 0 or a negative value
        ' leaves serviceItemText unset.
        If result.OFFSET > 0 Then
            result.serviceItemText = LineItemFunctions.LineItem.getServiceItemText(result.OFFSET)
        End If

        ' The gross amount is net plus tax rounded to 2 places. For example, 99.99 + 20.004 =
        ' 119.994 gives 119.99.
        result.grossAmount = Math.Round(result.NET_AMOUNT + result.TAX_AMOUNT, 2)

        ' This mark is set on every line built here, because each one comes from a stored record.
        result.existsInAccounts = True

        Return result
    End Function
#End Region

#Region "Nominal Code"
    ''' <summary>
    ''' Builds a nominal account from one record, with the key supplied by the caller. coAddressMode
    ''' is used only for the bank lookup on bank-type accounts.
    ''' </summary>
    Friend Function ParseNominalCode(data() As Byte, accountRef As String, coAddressMode As ZenneRo.Constants.ConnectionMode) As NominalFunctions.NominalCode
        Dim result As New NominalFunctions.NominalCode

        result.ACCOUNT_REF = accountRef
        ' This is the same key rejection as ParseBankCode. It runs before any byte of data is
        ' read.
        If result.ACCOUNT_REF.Contains(Chr(255)) Or result.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        ' The type byte is cast straight to NominalAccountType. CType on an enum does not reject
        ' numbers that have no named member, so an unknown byte yields an unnamed enum value.
        result.ACCOUNT_TYPE = CType(data(91), NominalFunctions.NominalAccountType) ' ACCOUNT_TYPE
        ' The balances are doubles 8 bytes apart: BALANCE 679, BALANCE_BF 687, months 1 to 12 from
        ' 695, and BALANCE_FUTURE 791. Credit and debit repeat the pattern from 799 and 911, so
        ' debit month n is at 919 + 8*(n-1).
        result.BALANCE = Sage50FileLayout.ReadDouble(data, 679)  ' (decimal) BALANCE
        result.BALANCE_BF = Sage50FileLayout.ReadDouble(data, 687)  ' (decimal) BALANCE_BF
        result.BALANCE_MTH1 = Sage50FileLayout.ReadDouble(data, 695)  ' (decimal) BALANCE_MTH1
        result.BALANCE_MTH2 = Sage50FileLayout.ReadDouble(data, 703)  ' (decimal) BALANCE_MTH2
        result.BALANCE_MTH3 = Sage50FileLayout.ReadDouble(data, 711)  ' (decimal) BALANCE_MTH3
        result.BALANCE_MTH4 = Sage50FileLayout.ReadDouble(data, 719)  ' (decimal) BALANCE_MTH4
        result.BALANCE_MTH5 = Sage50FileLayout.ReadDouble(data, 727)  ' (decimal) BALANCE_MTH5
        result.BALANCE_MTH6 = Sage50FileLayout.ReadDouble(data, 735)  ' (decimal) BALANCE_MTH6
        result.BALANCE_MTH7 = Sage50FileLayout.ReadDouble(data, 743)  ' (decimal) BALANCE_MTH7
        result.BALANCE_MTH8 = Sage50FileLayout.ReadDouble(data, 751)  ' (decimal) BALANCE_MTH8
        result.BALANCE_MTH9 = Sage50FileLayout.ReadDouble(data, 759)  ' (decimal) BALANCE_MTH9
        result.BALANCE_MTH10 = Sage50FileLayout.ReadDouble(data, 767)  ' (decimal) BALANCE_MTH10
        result.BALANCE_MTH11 = Sage50FileLayout.ReadDouble(data, 775)  ' (decimal) BALANCE_MTH11
        result.BALANCE_MTH12 = Sage50FileLayout.ReadDouble(data, 783)  ' (decimal) BALANCE_MTH12
        result.BALANCE_FUTURE = Sage50FileLayout.ReadDouble(data, 791)  ' (decimal) BALANCE_FUTURE
        result.CREDIT_BF = Sage50FileLayout.ReadDouble(data, 799)  ' (decimal) CREDIT_BF
        result.CREDIT_MTH1 = Sage50FileLayout.ReadDouble(data, 807)  ' (decimal) CREDIT_MTH1
        result.CREDIT_MTH2 = Sage50FileLayout.ReadDouble(data, 815)  ' (decimal) CREDIT_MTH2
        result.CREDIT_MTH3 = Sage50FileLayout.ReadDouble(data, 823)  ' (decimal) CREDIT_MTH3
        result.CREDIT_MTH4 = Sage50FileLayout.ReadDouble(data, 831)  ' (decimal) CREDIT_MTH4
        result.CREDIT_MTH5 = Sage50FileLayout.ReadDouble(data, 839)  ' (decimal) CREDIT_MTH5
        result.CREDIT_MTH6 = Sage50FileLayout.ReadDouble(data, 847)  ' (decimal) CREDIT_MTH6
        result.CREDIT_MTH7 = Sage50FileLayout.ReadDouble(data, 855)  ' (decimal) CREDIT_MTH7
        result.CREDIT_MTH8 = Sage50FileLayout.ReadDouble(data, 863)  ' (decimal) CREDIT_MTH8
        result.CREDIT_MTH9 = Sage50FileLayout.ReadDouble(data, 871)  ' (decimal) CREDIT_MTH9
        result.CREDIT_MTH10 = Sage50FileLayout.ReadDouble(data, 879)  ' (decimal) CREDIT_MTH10
        result.CREDIT_MTH11 = Sage50FileLayout.ReadDouble(data, 887)  ' (decimal) CREDIT_MTH11
        result.CREDIT_MTH12 = Sage50FileLayout.ReadDouble(data, 895)  ' (decimal) CREDIT_MTH12
        result.CREDIT_FUTURE = Sage50FileLayout.ReadDouble(data, 903)  ' (decimal) CREDIT_FUTURE
        result.DEBIT_BF = Sage50FileLayout.ReadDouble(data, 911)  ' (decimal) DEBIT_BF
        result.DEBIT_MTH1 = Sage50FileLayout.ReadDouble(data, 919)  ' (decimal) DEBIT_MTH1
        result.DEBIT_MTH2 = Sage50FileLayout.ReadDouble(data, 927)  ' (decimal) DEBIT_MTH2
        result.DEBIT_MTH3 = Sage50FileLayout.ReadDouble(data, 935)  ' (decimal) DEBIT_MTH3
        result.DEBIT_MTH4 = Sage50FileLayout.ReadDouble(data, 943)  ' (decimal) DEBIT_MTH4
        result.DEBIT_MTH5 = Sage50FileLayout.ReadDouble(data, 951)  ' (decimal) DEBIT_MTH5
        result.DEBIT_MTH6 = Sage50FileLayout.ReadDouble(data, 959)  ' (decimal) DEBIT_MTH6
        result.DEBIT_MTH7 = Sage50FileLayout.ReadDouble(data, 967)  ' (decimal) DEBIT_MTH7
        result.DEBIT_MTH8 = Sage50FileLayout.ReadDouble(data, 975)  ' (decimal) DEBIT_MTH8
        result.DEBIT_MTH9 = Sage50FileLayout.ReadDouble(data, 983)  ' (decimal) DEBIT_MTH9
        result.DEBIT_MTH10 = Sage50FileLayout.ReadDouble(data, 991)  ' (decimal) DEBIT_MTH10
        result.DEBIT_MTH11 = Sage50FileLayout.ReadDouble(data, 999)  ' (decimal) DEBIT_MTH11
        result.DEBIT_MTH12 = Sage50FileLayout.ReadDouble(data, 1007)  ' (decimal) DEBIT_MTH12
        result.DEBIT_FUTURE = Sage50FileLayout.ReadDouble(data, 1015)  ' (decimal) DEBIT_FUTURE
        ' Prior-year history is five blocks of twelve monthly doubles, 96 bytes per block,
        ' starting at 93, 189, 285, 381 and 477. Month n of year y is at 93 + 96*(y-1) + 8*(n-1),
        ' so year 3 month 4 is at 93 + 192 + 24 = 309.
        result.PRIOR_YR_MTH1 = Sage50FileLayout.ReadDouble(data, 93)  ' (decimal) PRIOR_YR_MTH1
        result.PRIOR_YR_MTH2 = Sage50FileLayout.ReadDouble(data, 101)  ' (decimal) PRIOR_YR_MTH2
        result.PRIOR_YR_MTH3 = Sage50FileLayout.ReadDouble(data, 109)  ' (decimal) PRIOR_YR_MTH3
        result.PRIOR_YR_MTH4 = Sage50FileLayout.ReadDouble(data, 117)  ' (decimal) PRIOR_YR_MTH4
        result.PRIOR_YR_MTH5 = Sage50FileLayout.ReadDouble(data, 125)  ' (decimal) PRIOR_YR_MTH5
        result.PRIOR_YR_MTH6 = Sage50FileLayout.ReadDouble(data, 133)  ' (decimal) PRIOR_YR_MTH6
        result.PRIOR_YR_MTH7 = Sage50FileLayout.ReadDouble(data, 141)  ' (decimal) MTH_ACTUAL_PRIOR7
        result.PRIOR_YR_MTH8 = Sage50FileLayout.ReadDouble(data, 149)  ' (decimal) PRIOR_YR_MTH8
        result.PRIOR_YR_MTH9 = Sage50FileLayout.ReadDouble(data, 157)  ' (decimal) PRIOR_YR_MTH9
        result.PRIOR_YR_MTH10 = Sage50FileLayout.ReadDouble(data, 165)  ' (decimal) PRIOR_YR_MTH10
        result.PRIOR_YR_MTH11 = Sage50FileLayout.ReadDouble(data, 173)  ' (decimal) PRIOR_YR_MTH11
        result.PRIOR_YR_MTH12 = Sage50FileLayout.ReadDouble(data, 181)  ' (decimal) PRIOR_YR_MTH12
        result.PRIOR_YR2_MTH1 = Sage50FileLayout.ReadDouble(data, 189)  ' (decimal) PRIOR_YR2_MTH1
        result.PRIOR_YR2_MTH2 = Sage50FileLayout.ReadDouble(data, 197)  ' (decimal) PRIOR_YR2_MTH2
        result.PRIOR_YR2_MTH3 = Sage50FileLayout.ReadDouble(data, 205)  ' (decimal) PRIOR_YR2_MTH3
        result.PRIOR_YR2_MTH4 = Sage50FileLayout.ReadDouble(data, 213)  ' (decimal) PRIOR_YR2_MTH4
        result.PRIOR_YR2_MTH5 = Sage50FileLayout.ReadDouble(data, 221)  ' (decimal) PRIOR_YR2_MTH5
        result.PRIOR_YR2_MTH6 = Sage50FileLayout.ReadDouble(data, 229)  ' (decimal) PRIOR_YR2_MTH6
        result.PRIOR_YR2_MTH7 = Sage50FileLayout.ReadDouble(data, 237)  ' (decimal) PRIOR_YR2_MTH7
        result.PRIOR_YR2_MTH8 = Sage50FileLayout.ReadDouble(data, 245)  ' (decimal) PRIOR_YR2_MTH8
        result.PRIOR_YR2_MTH9 = Sage50FileLayout.ReadDouble(data, 253)  ' (decimal) PRIOR_YR2_MTH9
        result.PRIOR_YR2_MTH10 = Sage50FileLayout.ReadDouble(data, 261)  ' (decimal) PRIOR_YR2_MTH10
        result.PRIOR_YR2_MTH11 = Sage50FileLayout.ReadDouble(data, 269)  ' (decimal) PRIOR_YR2_MTH11
        result.PRIOR_YR2_MTH12 = Sage50FileLayout.ReadDouble(data, 277)  ' (decimal) PRIOR_YR2_MTH12
        result.PRIOR_YR3_MTH1 = Sage50FileLayout.ReadDouble(data, 285)  ' (decimal) PRIOR_YR3_MTH1
        result.PRIOR_YR3_MTH2 = Sage50FileLayout.ReadDouble(data, 293)  ' (decimal) PRIOR_YR3_MTH2
        result.PRIOR_YR3_MTH3 = Sage50FileLayout.ReadDouble(data, 301)  ' (decimal) PRIOR_YR3_MTH3
        result.PRIOR_YR3_MTH4 = Sage50FileLayout.ReadDouble(data, 309)  ' (decimal) PRIOR_YR3_MTH4
        result.PRIOR_YR3_MTH5 = Sage50FileLayout.ReadDouble(data, 317)  ' (decimal) PRIOR_YR3_MTH5
        result.PRIOR_YR3_MTH6 = Sage50FileLayout.ReadDouble(data, 325)  ' (decimal) PRIOR_YR3_MTH6
        result.PRIOR_YR3_MTH7 = Sage50FileLayout.ReadDouble(data, 333)  ' (decimal) PRIOR_YR3_MTH7
        result.PRIOR_YR3_MTH8 = Sage50FileLayout.ReadDouble(data, 341)  ' (decimal) PRIOR_YR3_MTH8
        result.PRIOR_YR3_MTH9 = Sage50FileLayout.ReadDouble(data, 349)  ' (decimal) PRIOR_YR3_MTH9
        result.PRIOR_YR3_MTH10 = Sage50FileLayout.ReadDouble(data, 357)  ' (decimal) PRIOR_YR3_MTH10
        result.PRIOR_YR3_MTH11 = Sage50FileLayout.ReadDouble(data, 365)  ' (decimal) PRIOR_YR3_MTH11
        result.PRIOR_YR3_MTH12 = Sage50FileLayout.ReadDouble(data, 373)  ' (decimal) PRIOR_YR3_MTH12
        result.PRIOR_YR4_MTH1 = Sage50FileLayout.ReadDouble(data, 381)  ' (decimal) PRIOR_YR4_MTH1
        result.PRIOR_YR4_MTH2 = Sage50FileLayout.ReadDouble(data, 389)  ' (decimal) PRIOR_YR4_MTH2
        result.PRIOR_YR4_MTH3 = Sage50FileLayout.ReadDouble(data, 397)  ' (decimal) PRIOR_YR4_MTH3
        result.PRIOR_YR4_MTH4 = Sage50FileLayout.ReadDouble(data, 405)  ' (decimal) PRIOR_YR4_MTH4
        result.PRIOR_YR4_MTH5 = Sage50FileLayout.ReadDouble(data, 413)  ' (decimal) PRIOR_YR4_MTH5
        result.PRIOR_YR4_MTH6 = Sage50FileLayout.ReadDouble(data, 421)  ' (decimal) PRIOR_YR4_MTH6
        result.PRIOR_YR4_MTH7 = Sage50FileLayout.ReadDouble(data, 429)  ' (decimal) PRIOR_YR4_MTH7
        result.PRIOR_YR4_MTH8 = Sage50FileLayout.ReadDouble(data, 437)  ' (decimal) PRIOR_YR4_MTH8
        result.PRIOR_YR4_MTH9 = Sage50FileLayout.ReadDouble(data, 445)  ' (decimal) PRIOR_YR4_MTH9
        result.PRIOR_YR4_MTH10 = Sage50FileLayout.ReadDouble(data, 453)  ' (decimal) PRIOR_YR4_MTH10
        result.PRIOR_YR4_MTH11 = Sage50FileLayout.ReadDouble(data, 461)  ' (decimal) PRIOR_YR4_MTH11
        result.PRIOR_YR4_MTH12 = Sage50FileLayout.ReadDouble(data, 469)  ' (decimal) PRIOR_YR4_MTH12
        result.PRIOR_YR5_MTH1 = Sage50FileLayout.ReadDouble(data, 477)  ' (decimal) PRIOR_YR5_MTH1
        result.PRIOR_YR5_MTH2 = Sage50FileLayout.ReadDouble(data, 485)  ' (decimal) PRIOR_YR5_MTH2
        result.PRIOR_YR5_MTH3 = Sage50FileLayout.ReadDouble(data, 493)  ' (decimal) PRIOR_YR5_MTH3
        result.PRIOR_YR5_MTH4 = Sage50FileLayout.ReadDouble(data, 501)  ' (decimal) PRIOR_YR5_MTH4
        result.PRIOR_YR5_MTH5 = Sage50FileLayout.ReadDouble(data, 509)  ' (decimal) PRIOR_YR5_MTH5
        result.PRIOR_YR5_MTH6 = Sage50FileLayout.ReadDouble(data, 517)  ' (decimal) PRIOR_YR5_MTH6
        result.PRIOR_YR5_MTH7 = Sage50FileLayout.ReadDouble(data, 525)  ' (decimal) PRIOR_YR5_MTH7
        result.PRIOR_YR5_MTH8 = Sage50FileLayout.ReadDouble(data, 533)  ' (decimal) PRIOR_YR5_MTH8
        result.PRIOR_YR5_MTH9 = Sage50FileLayout.ReadDouble(data, 541)  ' (decimal) PRIOR_YR5_MTH9
        result.PRIOR_YR5_MTH10 = Sage50FileLayout.ReadDouble(data, 549)  ' (decimal) PRIOR_YR5_MTH10
        result.PRIOR_YR5_MTH11 = Sage50FileLayout.ReadDouble(data, 557)  ' (decimal) PRIOR_YR5_MTH11
        result.PRIOR_YR5_MTH12 = Sage50FileLayout.ReadDouble(data, 565)  ' (decimal) PRIOR_YR5_MTH12
        ' Budgets continue the same 8-byte stride straight after year 5, with month 1 at 573 and
        ' month 12 at 661.
        result.BUDGET_MTH1 = Sage50FileLayout.ReadDouble(data, 573)  ' (decimal) BUDGET_MTH1
        result.BUDGET_MTH2 = Sage50FileLayout.ReadDouble(data, 581)  ' (decimal) BUDGET_MTH2
        result.BUDGET_MTH3 = Sage50FileLayout.ReadDouble(data, 589)  ' (decimal) BUDGET_MTH3
        result.BUDGET_MTH4 = Sage50FileLayout.ReadDouble(data, 597)  ' (decimal) BUDGET_MTH4
        result.BUDGET_MTH5 = Sage50FileLayout.ReadDouble(data, 605)  ' (decimal) BUDGET_MTH5
        result.BUDGET_MTH6 = Sage50FileLayout.ReadDouble(data, 613)  ' (decimal) BUDGET_MTH6
        result.BUDGET_MTH7 = Sage50FileLayout.ReadDouble(data, 621)  ' (decimal) BUDGET_MTH7
        result.BUDGET_MTH8 = Sage50FileLayout.ReadDouble(data, 629)  ' (decimal) BUDGET_MTH8
        result.BUDGET_MTH9 = Sage50FileLayout.ReadDouble(data, 637)  ' (decimal) BUDGET_MTH9
        result.BUDGET_MTH10 = Sage50FileLayout.ReadDouble(data, 645)  ' (decimal) BUDGET_MTH10
        result.BUDGET_MTH11 = Sage50FileLayout.ReadDouble(data, 653)  ' (decimal) BUDGET_MTH11
        result.BUDGET_MTH12 = Sage50FileLayout.ReadDouble(data, 661)  ' (decimal) BUDGET_MTH12
        ' FIRST_SPLIT and LAST_SPLIT are 32-bit values at 1027 and 1031, just after DEBIT_FUTURE's
        ' 8 bytes at 1015.
        result.FIRST_SPLIT = Sage50FileLayout.ReadInt32(data, 1027)
        result.LAST_SPLIT = Sage50FileLayout.ReadInt32(data, 1031)
        result.NAME = Sage50FileLayout.ReadCp1252String(data, 9, 60).Trim   ' DESCRIPTION
        result.INACTIVE_FLAG = 0 ' HIDE_IN_APPS - no longer in use

        ' Get the bank record
        If result.ACCOUNT_TYPE = NominalFunctions.NominalAccountType.sdoTypeBank Then
            ' Only bank-type nominals get a bankRecord, found through BankCode.findByAccountRef
            ' with the same reference, coAddressMode and True. Other types leave bankRecord unset.
            ' The lookup runs before the new_ copies, so an exception from it stops the parse.
            result.bankRecord = BankFunctions.BankCode.findByAccountRef(result.ACCOUNT_REF, coAddressMode, True)
        End If

        'FOR WRITES
        result.new_ACCOUNT_REF = result.ACCOUNT_REF
        ' new_INACTIVE_FLAG therefore always starts at 0, since INACTIVE_FLAG was set to 0 just
        ' above.
        result.new_NAME = result.NAME
        result.new_INACTIVE_FLAG = result.INACTIVE_FLAG

        Return result
    End Function
#End Region

#Region "Price"
    ''' <summary>
    ''' Builds one price entry keyed by the caller's reference, with the same key rejection as the
    ''' account parsers. Four bytes are cast directly to enums (discount type, rounding direction,
    ''' rounding method and list type), so unnamed numbers pass through as unnamed enum values.
    ''' </summary>
    Friend Function ParsePrice(data As Byte(), reference As String) As Price
        Dim result As New Price

        result.reference = reference
        If result.reference.Contains(Chr(255)) Or result.reference.Equals(StringTable.GetString(-54304482)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        result.discountType = CType(data(81), Price.DiscountAppType)
        result.extRef = Sage50FileLayout.ReadCp1252String(data, 41, 8).Trim
        result.rounderAdjustment = Sage50FileLayout.ReadDouble(data, 111)
        result.rounderDirection = CType(data(102), PriceFunctions.RounderDirection)
        result.rounderMethod = CType(data(101), PriceFunctions.RounderMethod)
        ' The rounding settings are the method byte at 101, the direction byte at 102, a
        ' multiple-of double at 103 and an adjustment double at 111. The value double at 85 and
        ' the stored price at 93 sit just before them.
        result.rounderMultipleOf = Sage50FileLayout.ReadDouble(data, 103)
        result.stockCode = Sage50FileLayout.ReadCp1252String(data, 50, 30).Trim
        result.storedPrice = Sage50FileLayout.ReadDouble(data, 93)
        result.type = CType(data(40), PriceFunctions.PriceListType)
        result.value = Sage50FileLayout.ReadDouble(data, 85)

        Return result
    End Function

    ''' <summary>
    ''' Reads a price list header keyed by the caller's reference: currency byte, static-price flag,
    ''' 60-character name and list type. Keys are rejected with the same rule as ParsePrice.
    ''' </summary>
    Friend Function ParsePriceList(data As Byte(), reference As String) As PriceList
        Dim result As New PriceList

        result.reference = reference
        If result.reference.Contains(Chr(255)) Or result.reference.Equals(StringTable.GetString(-54304482)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        result.currency = data(71)
        ' Only a byte of exactly 1 means static prices. A byte of 0, 2 or any other value gives
        ' False.
        result.hasStaticPrices = data(72) = 1
        result.name = Sage50FileLayout.ReadCp1252String(data, 10, 60).Trim
        result.type = CType(data(0), PriceFunctions.PriceListType)

        Return result
    End Function
#End Region

#Region "Stock Code"
    ''' <summary>
    ''' Builds a product from its record, with the stock code taken from the caller. It reads up to
    ''' 50 component names and five discount tables of ten breaks each, and sets the new_ copies and
    ''' fullyLoaded last.
    ''' </summary>
    Friend Function ParseProductCode(data() As Byte, stockCode As String) As ProductFunctions.ProductCode
        Dim result As New ProductFunctions.ProductCode

        result.STOCK_CODE = stockCode

        ' This test has the same shape as the account-key rejection but compares against a
        ' different StringTable entry.
        If result.STOCK_CODE.Contains(Chr(255)) Or result.STOCK_CODE.Equals(StringTable.GetString(-54524460)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If

        result.ASSEMBLY_LEVEL = Sage50FileLayout.ReadInt16(data, 3875) ' BOM
        ' AVERAGE_COST_PRICE and LAST_PURCHASE_PRICE below both read the double at 5448.
        ' Quantities in stock, on order and allocated follow at 5464, 5472 and 5480.
        result.AVERAGE_COST_PRICE = Sage50FileLayout.ReadDouble(data, 5448) ' (decimal) LAST_PURCH_PRICE
        result.CUSTOM_1 = Sage50FileLayout.ReadCp1252String(data, 3954, 60).Trim ' TEXT1
        result.CUSTOM_2 = Sage50FileLayout.ReadCp1252String(data, 4015, 60).Trim ' TEXT2
        result.CUSTOM_3 = Sage50FileLayout.ReadCp1252String(data, 4076, 60).Trim ' TEXT3
        result.DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 3871) ' DEPARTMENT
        result.DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 31, 60).Trim ' DESCRIPTION
        result.INACTIVE_FLAG = data(5319) ' INACTIVE
        ' ITEM_TYPE is the byte's number as text, so byte 3 gives "3", not the character with code
        ' 3.
        result.ITEM_TYPE = CStr(data(3870)) ' ITEM_TYPE
        result.LINK_LEVEL = Sage50FileLayout.ReadInt16(data, 3877) ' LINK_LEV
        result.LAST_PURCHASE_PRICE = Sage50FileLayout.ReadDouble(data, 5448) ' (decimal) LAST_PURCH_PRICE
        result.LOCATION = Sage50FileLayout.ReadCp1252String(data, 136, 16).Trim ' LOCATION
        result.NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(data, 101, 8).Trim  ' SALESNOM
        result.PURCHASE_NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(data, 5231, 8).Trim ' PURCHNOM
        result.PURCHASE_REF = Sage50FileLayout.ReadCp1252String(data, 110, 8).Trim ' CREDITOR
        result.QTY_ALLOCATED = Sage50FileLayout.ReadDouble(data, 5480) ' (decimal) QTY_ALLOC
        result.QTY_IN_STOCK = Sage50FileLayout.ReadDouble(data, 5464) ' (decimal) QTY_INSTOCK
        result.QTY_ON_ORDER = Sage50FileLayout.ReadDouble(data, 5472) ' (decimal) QTY_ONORDER
        result.SALES_PRICE = Sage50FileLayout.ReadDouble(data, 1734) ' (decimal) SALESPRICE
        result.STOCK_CAT = Sage50FileLayout.ReadInt16(data, 3879) ' CATEGORY
        result.SUPPLIER_PART_NUMBER = Sage50FileLayout.ReadCp1252String(data, 119, 16).Trim ' SUPN
        result.TAX_CODE = Sage50FileLayout.ReadInt16(data, 3873) ' TAXCODE
        result.UNIT_OF_SALE = Sage50FileLayout.ReadCp1252String(data, 92, 8).Trim ' UNITSALE

        ' The dictionary is created only when the new ProductCode left components as Nothing. A
        ' dictionary that already exists is kept and added to.
        If result.components Is Nothing Then
            result.components = New Dictionary(Of Integer, ProductFunctions.BomComponent)
        End If

        result.isBom = False

        ' Component slots are 30-character names on a 31-byte stride from 153, and quantities are
        ' doubles on an 8-byte stride from 2550. Slot 1 is at 153 and 2550, slot 2 at 184 and
        ' 2558, and slot 50 at 1672 and 2942. The loop stops at the first blank name, so a blank
        ' slot hides every later one.
        For i = 1 To 50
            Dim componentName = Sage50FileLayout.ReadCp1252String(data, 153 + ((i - 1) * 31), 30).Trim ' COMPONENT_0X
            If componentName = String.Empty Then
                Exit For
            End If

            Dim componentQuantity As Decimal = CDec(Sage50FileLayout.ReadDouble(data, 2550 + ((i - 1) * 8))) ' (decimal) COMP_QTY0X   ' This is not used - for components, they show the availability rather than quantity itself
            ' Keys are the slot numbers from 1 upward, which are unique within one parse. The
            ' quantity is converted to Decimal with CDec before being stored.
            result.components.Add(i, New ProductFunctions.BomComponent(componentName, componentQuantity))
            ' isBom becomes True as soon as one component is added. It therefore ends True exactly
            ' when slot 1 holds a name.
            If Not result.isBom AndAlso componentName <> String.Empty Then
                result.isBom = True
            End If
        Next

        ' There are five tables named A to E by Chr(64 + n), since 65 is "A", each with ten
        ' breaks. Break b of table n uses index 10*(n-1) + b - 1 into two 50-double arrays. For
        ' table B, break 3, the index is 12, so the break is at 1750 + 96 = 1846 and the percent
        ' at 2150 + 96 = 2246.
        For discountIndex = 1 To 5
            Dim discountLetter As String = Chr(64 + discountIndex)
            ' addDiscountTable runs for a letter before the ten setDiscountBreak calls that
            ' address that table by the same letter.
            result.addDiscountTable(discountLetter)
            For breakIndex = 1 To 10
                Dim discountTableIndex = ((discountIndex - 1) * 10) + breakIndex - 1
                ' The break array's 50 doubles take 400 bytes, from 1750 to 2149, ending exactly
                ' where the percent array starts at 2150.
                Dim discountBreak = Sage50FileLayout.ReadDouble(data, 1750 + (8 * discountTableIndex)) ' (decimal) DISC_BREAK01
                Dim discountPercent = Sage50FileLayout.ReadDouble(data, 2150 + (8 * discountTableIndex)) ' (decimal) DISC_PERCENT01
                result.setDiscountBreak(discountLetter, breakIndex, discountBreak, discountPercent)
            Next
        Next

        'FOR WRITING
        result.new_STOCK_CODE = result.STOCK_CODE
        ' The new_ copies of code, description and inactive flag start equal to the values just
        ' read.
        result.new_DESCRIPTION = result.DESCRIPTION
        result.new_INACTIVE_FLAG = result.INACTIVE_FLAG
        ' fullyLoaded is set only after the components and discount tables, so it marks a product
        ' whose every section was read.
        result.fullyLoaded = True

        Return result
    End Function
#End Region

#Region "Project"
    ''' <summary>
    ''' Reads a project's identity, customer link, order reference, dates and cost totals. It then
    ''' resolves the project status through ProjectStatus.getProjectStatusById.
    ''' </summary>
    Friend Function ParseProject(data As Byte()) As ProjectFunctions.Project
        Dim result As New ProjectFunctions.Project

        result.Reference = Sage50FileLayout.ReadCp1252String(data, 4, 12).Trim   ' PROJECT_REF
        result.Name = Sage50FileLayout.ReadCp1252String(data, 17, 60).Trim   ' NAME
        result.ProjectID = Sage50FileLayout.ReadInt32(data, 0)   'PROJECT_ID

        result.CustomerReference = Sage50FileLayout.ReadCp1252String(data, 342, 8).Trim   'ACCOUNT_REF
        result.Description = Sage50FileLayout.ReadCp1252String(data, 86, 255).Trim   'DESCRIPTION
        result.OrderNumber = Sage50FileLayout.ReadCp1252String(data, 351, 30).Trim   'ORD_REF
        ' The status id at 78 is a 32-bit value that precedes the two date fields at 82 and 84.
        result.StartDate = Sage50FileLayout.ReadDate(data, 82)   'START_DATE
        result.EndDate = Sage50FileLayout.ReadDate(data, 84)   'END_DATE

        ' The totals are doubles: billed net 1172, billed VAT 1180, total budget 1212, actual 1230
        ' and committed 1258.
        result.ActualCost = Sage50FileLayout.ReadDouble(data, 1230)   ' (decimal)  ACTUAL
        result.CommittedCost = Sage50FileLayout.ReadDouble(data, 1258)   ' (decimal)  COMMIT
        result.TotalBudget = Sage50FileLayout.ReadDouble(data, 1212)   ' (decimal)  TOTAL_BUDG
        result.BilledNet = Sage50FileLayout.ReadDouble(data, 1172)   ' (decimal)  BILLED_NET
        result.BilledVAT = Sage50FileLayout.ReadDouble(data, 1180)   ' (decimal)  BILLED_VAT

        Dim statusId As Integer = Sage50FileLayout.ReadInt32(data, 78)
        ' A negative status id skips the lookup and leaves the status name, reference and postings
        ' flag at their defaults. Ids of zero and above are looked up, and the name, reference and
        ' allowPostings of the returned status are copied.
        If statusId >= 0 Then
            Dim status = ProjectStatus.getProjectStatusById(statusId)
            result.StatusName = status.name
            result.StatusReference = status.reference
            result.StatusPostings = status.allowPostings
        End If

        Return result
    End Function
#End Region

#Region "Project Status"
    ''' <summary>
    ''' Reads a status's 32-bit id, 15-character reference, 30-character name and postings flag.
    ''' CBool on the 16-bit value at 53 gives True for any non-zero value.
    ''' </summary>
    Friend Function ParseProjectStatus(data As Byte()) As ProjectStatus
        Dim status = New ProjectStatus

        status.id = Sage50FileLayout.ReadInt32(data, 0)
        status.reference = Sage50FileLayout.ReadCp1252String(data, 4, 15).Trim
        status.name = Sage50FileLayout.ReadCp1252String(data, 20, 30).Trim
        status.allowPostings = CBool(Sage50FileLayout.ReadUInt16(data, 53))

        Return status
    End Function
#End Region

#Region "Project Transaction Data"
    ''' <summary>
    ''' Hands the record to SageRecordParser2.ParseJournalLine, so project records follow that
    ''' parser's layout and rules. Nothing is read in this module.
    ''' </summary>
    Friend Function ParseProjectRecord(data As Byte()) As SageTransaction
        Return SageRecordParser2.ParseJournalLine(data)
    End Function

    ''' <summary>
    ''' This is also delegated to SageRecordParser2, which keeps both project entry points reachable
    ''' through this module.
    ''' </summary>
    Friend Function ParseProjectTransaction(data As Byte()) As ProjectTransaction
        Return SageRecordParser2.ParseProjectTransaction(data)
    End Function
#End Region

#Region "Purchase Order"
    ''' <summary>
    ''' Builds a purchase order from its number and header record. The document type is fixed to
    ''' PURCHASE_ORDER before any read, and ORDER_NUMBER holds the number as text. When setLineItems
    ''' is False, the order's line items are also loaded.
    ''' </summary>
    Friend Function ParsePurchaseOrder(documentNo As Integer, data As Byte(), setLineItems As Boolean) As PurchaseOrderFunctions.PurchaseOrder
        Dim result As New PurchaseOrderFunctions.PurchaseOrder

        result.documentType = LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER

        result.ORDER_NUMBER = documentNo.ToString()

        ' The header shares offsets with the sales invoice and sales order parsers: account at 4,
        ' name at 13, address lines from 74, delivery lines from 440 and totals from 1253.
        result.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 4, 8).Trim   ' ACCOUNT_REF 
        result.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 74, 60).Trim   ' ADDRESS_1 
        result.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 135, 60).Trim   ' ADDRESS_2 
        result.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 196, 60).Trim   ' ADDRESS_3 
        result.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 257, 60).Trim   ' ADDRESS_4 
        result.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 318, 60).Trim   ' ADDRESS_5 
        result.AMOUNT_PREPAID = Sage50FileLayout.ReadDouble(data, 1277)   '(decimal) AMOUNT_PREPAID 
        result.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(data, 1943, 30).Trim   ' ANALYSIS_1 
        result.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(data, 1974, 30).Trim   ' ANALYSIS_2 
        result.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(data, 2005, 30).Trim   ' ANALYSIS_3 
        result.BASE_AMOUNT_PAID = Sage50FileLayout.ReadDouble(data, 1333)   '(decimal) BASE_AMOUNT_PAID 
        result.BASE_CARR_NET = Sage50FileLayout.ReadDouble(data, 1341)   '(decimal) BASE_CARR_NET 
        result.BASE_CARR_TAX = Sage50FileLayout.ReadDouble(data, 1349)   '(decimal) BASE_CARR_TAX 
        result.BASE_SETT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1325)   '(decimal) BASE_SETT_DISC_RATE 
        result.BASE_TOT_NET = Sage50FileLayout.ReadDouble(data, 1309)   '(decimal) BASE_TOT_NET 
        result.BASE_TOT_TAX = Sage50FileLayout.ReadDouble(data, 1317)   '(decimal) BASE_TOT_TAX 
        result.CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1373)   ' CARR_DEPT_NUMBER 
        result.CARR_NET = Sage50FileLayout.ReadDouble(data, 1285)   '(decimal) CARR_NET 
        result.CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1162, 8).Trim   ' CARR_NOM_CODE 
        result.CARR_TAX = Sage50FileLayout.ReadDouble(data, 1293)   '(decimal) CARR_TAX 
        result.CARR_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1371)   ' CARR_TAX_CODE 
        ' CONSIGNMENT_REF is not trimmed, unlike the fields around it, so it keeps any padding
        ' ReadCp1252String returns.
        result.CONSIGNMENT_REF = Sage50FileLayout.ReadCp1252String(data, 1387, 30)   ' CONSIGNMENT_REF 
        result.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 745, 30).Trim   ' CONTACT_NAME 
        result.COST_CODE_ID = Sage50FileLayout.ReadInt32(data, 1552)   ' COST_CODE_ID 
        result.COURIER = Sage50FileLayout.ReadInt16(data, 1418)   ' COURIER 
        result.CURRENCYID = data(1420) ' CURRENCYID 
        result.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 440, 60).Trim   ' DEL_ADDRESS_1 
        result.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 501, 60).Trim   ' DEL_ADDRESS_2 
        result.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 562, 60).Trim   ' DEL_ADDRESS_3 
        result.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 623, 60).Trim   ' DEL_ADDRESS_4 
        result.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 684, 60).Trim   ' DEL_ADDRESS_5 
        result.DELIVERY_DATE = Sage50FileLayout.ReadDate(data, 1369)   ' D
        result.DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 1458)   ' DELETED_FLAG (boolean)
        result.DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(data, 379, 60).Trim   ' DELIVERY_NAME 
        result.DISCOUNT_TYPE = data(1251) ' DISCOUNT_TYPE 
        result.DUE_DATE = Sage50FileLayout.ReadDate(data, 1369)   ' D
        result.DUNS_NUMBER = Sage50FileLayout.ReadCp1252String(data, 1576, 9).Trim   ' DUNS_NUMBER 
        result.EURO_GROSS = Sage50FileLayout.ReadDouble(data, 1422)   '(decimal) EURO_GROSS 
        result.EURO_RATE = Sage50FileLayout.ReadDouble(data, 1430)   '(decimal) EURO_RATE 
        result.EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(data, 1454)
        result.FIRST_ITEM = Sage50FileLayout.ReadInt32(data, 1383)
        result.FOREIGN_GROSS = Sage50FileLayout.ReadDouble(data, 1438)
        result.FOREIGN_RATE = Sage50FileLayout.ReadDouble(data, 1446)
        result.GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1377)
        result.INTRASTAT_STATUS = Sage50FileLayout.ReadInt16(data, 2039)
        ' In a purchase order, the 7-character field at 787 is stored as INVOICE_NUMBER.
        ' ParseSalesInvoice stores the same offset as ORDER_NUMBER.
        result.INVOICE_NUMBER = Sage50FileLayout.ReadCp1252String(data, 787, 7).Trim   ' INVOICE_NUMBER 
        result.ITEMS_NET = Sage50FileLayout.ReadDouble(data, 1253)
        result.ITEMS_TAX = Sage50FileLayout.ReadDouble(data, 1261)
        result.NAME = Sage50FileLayout.ReadCp1252String(data, 13, 60).Trim   ' NAME 
        result.NOTES_1 = Sage50FileLayout.ReadCp1252String(data, 948, 60).Trim   ' NOTES_1 
        result.NOTES_2 = Sage50FileLayout.ReadCp1252String(data, 1009, 60).Trim   ' NOTES_2 
        result.NOTES_3 = Sage50FileLayout.ReadCp1252String(data, 1070, 60).Trim   ' NOTES_3 
        result.ORDER_DATE = Sage50FileLayout.ReadDate(data, 1365)
        result.ORDER_TYPE = data(1250)
        result.PAYMENT_REF = Sage50FileLayout.ReadCp1252String(data, 1131, 30).Trim   ' PAYMENT_REF 
        result.PAYMENT_TYPE = data(1252)
        result.POSTED_CODE = data(2037)
        result.PRINTED_CODE = data(2036)
        ' PROJECT_ID at 1548 and COST_CODE_ID at 1552 are adjacent 32-bit values.
        result.PROJECT_ID = Sage50FileLayout.ReadInt32(data, 1548)
        ' The create and modify dates are read without a fallback, so a failing ReadOADate
        ' propagates to the caller. ParseSalesInvoice guards the same reads with a fallback.
        result.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 2057)
        result.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 2065)
        result.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1269)
        result.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1367)
        result.STATUS = data(2038)
        result.SUPP_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1301)
        result.SUPP_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(data, 856, 60).Trim
        result.SUPP_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(data, 917, 30).Trim
        result.TAKEN_BY = Sage50FileLayout.ReadCp1252String(data, 795, 60).Trim

        ' grossTotal covers items only: net plus tax, so 100 + 20 = 120. Carriage in CARR_NET and
        ' CARR_TAX is not added.
        result.grossTotal = result.ITEMS_NET + result.ITEMS_TAX

        ' Line items follow the same rule as ParseSalesInvoice: they are loaded here only when
        ' setLineItems is False, after every header field is filled.
        If Not setLineItems Then
            result.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(result, Nothing)
        End If

        Return result
    End Function
#End Region

#Region "Contact"
    ''' <summary>
    ''' Fills an ImportRecord from a contact-layout record. It reads the key from bytes 0 to 10, a
    ''' name from an 8-character field at 97, the address lines, analysis, stock, job and taken-by
    ''' fields, and then the record number from 1476.
    ''' </summary>
    Friend Function ParseContact(data As Byte()) As ImportHelpers.ImportRecord
        Dim result As New ImportHelpers.ImportRecord

        result.AccountReference = Sage50FileLayout.ReadCp1252String(data, 0, 11).Trim
        ' The key test matches the account parsers in shape but compares against its own
        ' StringTable entry.
        If result.AccountReference.Contains(Chr(255)) Or result.AccountReference.Equals(StringTable.GetString(-54102024)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        result.Name = Sage50FileLayout.ReadCp1252String(data, 97, 8).Trim
        result.Analysis2 = Sage50FileLayout.ReadCp1252String(data, 949, 60).Trim
        ' Address lines run from 106 on the 61-byte stride to 350. The analysis, stock, job and
        ' taken-by fields continue that stride from 411 to 777. Analysis2 is the exception, at
        ' 949.
        result.Address1 = Sage50FileLayout.ReadCp1252String(data, 106, 60).Trim
        result.Address2 = Sage50FileLayout.ReadCp1252String(data, 167, 60).Trim
        result.Address3 = Sage50FileLayout.ReadCp1252String(data, 228, 60).Trim
        result.Address4 = Sage50FileLayout.ReadCp1252String(data, 289, 60).Trim
        result.Address5 = Sage50FileLayout.ReadCp1252String(data, 350, 60).Trim
        result.Analysis1 = Sage50FileLayout.ReadCp1252String(data, 411, 60).Trim
        result.Analysis3 = Sage50FileLayout.ReadCp1252String(data, 472, 60).Trim
        result.Analysis4 = Sage50FileLayout.ReadCp1252String(data, 533, 60).Trim
        result.Analysis5 = Sage50FileLayout.ReadCp1252String(data, 594, 60).Trim
        result.StockCode = Sage50FileLayout.ReadCp1252String(data, 655, 60).Trim
        result.JobReference = Sage50FileLayout.ReadCp1252String(data, 716, 60).Trim
        result.TakenBy = Sage50FileLayout.ReadCp1252String(data, 777, 60).Trim
        ' The record number is passed in through SetRecordNumber rather than assigned to a
        ' property directly.
        result.SetRecordNumber(Sage50FileLayout.ReadInt32(data, 1476))

        Return result
    End Function
#End Region

#Region "Sales Order"
    ''' <summary>
    ''' Handles sales orders in the same way ParsePurchaseOrder handles purchase orders. The type is
    ''' fixed to SALES_ORDER, the number is assigned from documentNo, the header fields are read
    ''' from the shared offsets, and quote expiry and status are added.
    ''' </summary>
    Friend Function ParseSalesOrder(documentNo As Integer, data As Byte(), setLineItems As Boolean) As SalesOrderFunctions.SalesOrder
        Dim result As New SalesOrderFunctions.SalesOrder

        result.documentType = LedgerDocumentFunctions.SageDocumentType.SALES_ORDER

        ' documentNo is assigned directly, whereas ParsePurchaseOrder stores it with ToString().
        ' The conversion depends on the declared type of ORDER_NUMBER.
        result.ORDER_NUMBER = documentNo

        result.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 4, 8).Trim   ' ACCOUNT_REF 
        result.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 74, 60).Trim   ' ADDRESS_1 
        result.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 135, 60).Trim   ' ADDRESS_2 
        result.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 196, 60).Trim   ' ADDRESS_3 
        result.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 257, 60).Trim   ' ADDRESS_4 
        result.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 318, 60).Trim   ' ADDRESS_5 
        result.AMOUNT_PREPAID = Sage50FileLayout.ReadDouble(data, 1277)   '(decimal) AMOUNT_PREPAID 
        result.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(data, 1943, 30).Trim   ' ANALYSIS_1 
        result.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(data, 1974, 30).Trim   ' ANALYSIS_2 
        result.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(data, 2005, 30).Trim   ' ANALYSIS_3 
        result.BANK_CODE = Sage50FileLayout.ReadCp1252String(data, 1171, 8).Trim   ' BANK_CODE 
        result.BASE_AMOUNT_PAID = Sage50FileLayout.ReadDouble(data, 1333)   '(decimal) BASE_AMOUNT_PAID 
        result.BASE_CARR_NET = Sage50FileLayout.ReadDouble(data, 1341)   '(decimal) BASE_CARR_NET 
        result.BASE_CARR_TAX = Sage50FileLayout.ReadDouble(data, 1349)   '(decimal) BASE_CARR_TAX 
        result.BASE_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1785)   '(decimal) BASE_NETVALUE_DISCOUNT 
        result.BASE_SETT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1325)   '(decimal) BASE_SETT_DISC_RATE 
        result.BASE_TOT_NET = Sage50FileLayout.ReadDouble(data, 1309)   '(decimal) BASE_TOT_NET 
        result.BASE_TOT_TAX = Sage50FileLayout.ReadDouble(data, 1317)   '(decimal) BASE_TOT_TAX 
        result.CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1373)   ' CARR_DEPT_NUMBER 
        result.CARR_NET = Sage50FileLayout.ReadDouble(data, 1285)   '(decimal) CARR_NET 
        result.CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1162, 8).Trim   ' CARR_NOM_CODE 
        result.CARR_TAX = Sage50FileLayout.ReadDouble(data, 1293)   '(decimal) CARR_TAX 
        result.CARR_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1371)   ' CARR_TAX_CODE 
        result.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 745, 30).Trim   ' CONTACT_NAME 
        result.CURRENCYID = data(1420) ' CURRENCYID 
        result.CUST_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1301)   '(decimal) CUST_DISC_RATE 
        result.CUST_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(data, 856, 60).Trim   ' CUST_ORDER_NUMBER 
        result.CUST_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(data, 917, 30).Trim   ' CUST_TEL_NUMBER 
        result.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 440, 60).Trim   ' DEL_ADDRESS_1 
        result.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 501, 60).Trim   ' DEL_ADDRESS_2 
        result.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 562, 60).Trim   ' DEL_ADDRESS_3 
        result.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 623, 60).Trim   ' DEL_ADDRESS_4 
        result.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 684, 60).Trim   ' DEL_ADDRESS_5 
        result.DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 1458)   ' DELETED_FLAG (boolean)
        result.DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(data, 379, 60).Trim   ' DELIVERY_NAME 
        result.DISCOUNT_COMMENT1 = Sage50FileLayout.ReadCp1252String(data, 1663, 60).Trim   ' DISCOUNT_COMMENT1 
        result.DISCOUNT_COMMENT2 = Sage50FileLayout.ReadCp1252String(data, 1724, 60).Trim   ' DISCOUNT_COMMENT2 
        result.DISCOUNT_TYPE = data(1251) ' DISCOUNT_TYPE 
        result.EURO_GROSS = Sage50FileLayout.ReadDouble(data, 1422)   '(decimal) EURO_GROSS 
        result.EURO_RATE = Sage50FileLayout.ReadDouble(data, 1430)   '(decimal) EURO_RATE 
        result.EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(data, 1454)   ' EXTERNAL_USAGE 
        result.FIRST_ITEM = Sage50FileLayout.ReadInt32(data, 1383)   ' FIRST_ITEM 
        result.FOREIGN_GROSS = Sage50FileLayout.ReadDouble(data, 1438)   '(decimal) FOREIGN_GROSS 
        result.FOREIGN_RATE = Sage50FileLayout.ReadDouble(data, 1446)   '(decimal) FOREIGN_RATE 
        result.INTRASTAT_STATUS = Sage50FileLayout.ReadInt16(data, 2039)
        result.INVOICE_NUMBER = Sage50FileLayout.ReadCp1252String(data, 787, 7).Trim   ' INVOICE_NUMBER 
        result.GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1377)   ' GLOBAL_DEPT_NUMBER
        result.ITEMS_NET = Sage50FileLayout.ReadDouble(data, 1253)   '(decimal) ITEMS_NET 
        result.ITEMS_TAX = Sage50FileLayout.ReadDouble(data, 1261)   '(decimal) ITEMS_TAX 
        result.LAST_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1538)   '(decimal) LAST_NETVALUE_DISCOUNT 
        result.NAME = Sage50FileLayout.ReadCp1252String(data, 13, 60).Trim   ' NAME 
        result.NETVALUE_DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 1602, 60).Trim   ' NETVALUE_DESCRIPTION 
        result.NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1586)   '(decimal) NETVALUE_DISCOUNT 
        result.NETVALUE_DISCOUNT_PERCENT = Sage50FileLayout.ReadDouble(data, 1594)   '(decimal) NETVALUE_DISCOUNT_PERCENT 
        result.NOTES_1 = Sage50FileLayout.ReadCp1252String(data, 948, 60).Trim   ' NOTES_1 
        result.NOTES_2 = Sage50FileLayout.ReadCp1252String(data, 1009, 60).Trim   ' NOTES_2 
        result.NOTES_3 = Sage50FileLayout.ReadCp1252String(data, 1070, 60).Trim   ' NOTES_3 
        result.ORDER_DATE = Sage50FileLayout.ReadDate(data, 1365)  ' D
        result.ORDER_TYPE = data(1250) ' ORDER_TYPE 
        result.PAYMENT_REF = Sage50FileLayout.ReadCp1252String(data, 1131, 30).Trim   ' PAYMENT_REF 
        result.PAYMENT_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1526)   ' PAYMENT_TAX_CODE 
        result.PAYMENT_TYPE = data(1252) ' PAYMENT_TYPE 
        result.PRINTED_CODE = data(2036) ' PRINTED_CODE 
        ' Quote expiry is a date at 1556, and quote status is a 16-bit value two bytes later at
        ' 1558.
        result.QUOTE_EXPIRY = Sage50FileLayout.ReadDate(data, 1556)  ' D
        result.QUOTE_STATUS = Sage50FileLayout.ReadInt16(data, 1558)   ' QUOTE_STATUS 
        ' These dates have no fallback, as in ParsePurchaseOrder, so an unreadable date aborts the
        ' parse.
        result.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 2057)  ' RECORD_CREATE_DATE
        result.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 2065)  ' RECORD_MODIFY_DATE
        result.SEND_VIA_EMAIL = data(1574) ' SEND_VIA_EMAIL 
        result.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1269)   '(decimal) SETTLEMENT_DISC_RATE 
        result.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1367)   ' SETTLEMENT_DUE_DAYS 
        result.STATUS = data(2038) ' STATUS 
        result.TAKEN_BY = Sage50FileLayout.ReadCp1252String(data, 795, 60).Trim   ' TAKEN_BY 
        result.UNALLOCATED_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1530)   '(decimal) UNALLOCATED_NETVALUE_DISCOUNT 

        ' grossTotal is items net plus items tax, without carriage, the same as for purchase
        ' orders.
        result.grossTotal = result.ITEMS_NET + result.ITEMS_TAX

        ' Line items are loaded here only when setLineItems is False, with the header fully
        ' filled. When it is True, they are left untouched.
        If Not setLineItems Then
            result.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(result, Nothing)
        End If

        Return result
    End Function
#End Region

#Region "Setup Data"
    ''' <summary>
    ''' Reads the first record of the SETUP data file, copies company, default and VAT settings into
    ''' a new SetupData, and publishes it through SetupData.setSetupData. Log entries 26000, 26001
    ''' and 26002 mark the points before opening, after opening and after publishing.
    ''' </summary>
    Friend Sub LoadSetupData()
        Dim setupData As New SetupDataFunctions.SetupData

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102038), 26000, 26, 0)

        ' OpenRecords receives a StringTable name and the SETUP file kind. Only the record at
        ' index 0 is used.
        Dim filesData As List(Of Byte()) = RecordFile.OpenRecords(StringTable.GetString(-54349602), Sage50FileLayout.Sage50AccountsDtaFile.SETUP, -1, -1)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102072), 26001, 26, 0)

        ' At least one record must come back. An empty list makes filesData(0) throw
        ' ArgumentOutOfRangeException, and Nothing throws NullReferenceException, in both cases
        ' before anything is published. LoadTaxCodes checks for exactly one record first.
        Dim data = filesData(0)

        ' Company address lines use the 61-byte stride from 64 to 308.
        setupData.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 64, 60).Trim  ' DEFCOMP_ADD1 Line 1 of address
        setupData.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 125, 60).Trim  ' DEFCOMP_ADD2 Line 2 of address
        setupData.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 186, 60).Trim  ' DEFCOMP_ADD3 Line 3 of address
        setupData.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 247, 60).Trim  ' DEFCOMP_ADD4 Line 4 of address
        setupData.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 308, 60).Trim  ' DEFCOMP_ADD5 Line 5 of address
        setupData.BASE_CURRENCY = Sage50FileLayout.ReadInt16(data, 4731)  ' DEFCURR Base Currency
        setupData.BUDGETING_TYPE = Sage50FileLayout.ReadInt16(data, 10755)  ' PLBUDGTYPE Type of budgeting used by P/L 0=department, 1=nominal code
        setupData.CHARITY_ENABLED = data(10649)  ' PUTINCORPORATECHARITIESON Put in Corporate Charities on ?
        ' CLOSED_LEDGER_CHECK_DATE is a date at 11686, and its on/off switch is the raw byte at
        ' 11682.
        setupData.CLOSED_LEDGER_CHECK_DATE = Sage50FileLayout.ReadDate(data, 11686)  ' CLOSED_LEDGER Blocks posting before this date
        setupData.CLOSED_LEDGER_DATE_CONTROL_ENABLED = data(11682)  ' APDATECNTRL Apply Date Control From Date True/False
        setupData.COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(data, 6332, 2).Trim  ' DEFCOMP_CNTRY FK Used to link to country type
        setupData.DEFAULT_CHART = Sage50FileLayout.ReadInt16(data, 1020)  ' DEFAULT_CHART FK Specifies the default chart
        setupData.DEPARTMENTS_LABEL = Sage50FileLayout.ReadCp1252String(data, 4890, 10).Trim  ' DEPT_LABEL The setup label for departments
        setupData.E_MAIL = Sage50FileLayout.ReadCp1252String(data, 4153, 255).Trim  ' DEFCOMP_EMAIL Company E-mail
        ' FINYEAR_MONTH is the single byte at 1022, and FINYEAR_YEAR is the 16-bit value right
        ' after it at 1023.
        setupData.FINYEAR_MONTH = data(1022)  ' FINYEARMTH Last month of the year
        setupData.FINYEAR_YEAR = Sage50FileLayout.ReadInt16(data, 1023)  ' FINYEARYR Year of last month of the year
        setupData.FLAT_RATE_VAT_PERCENT = Sage50FileLayout.ReadDouble(data, 11575)
        setupData.INVOICE_ANALYSIS_1_LABEL = Sage50FileLayout.ReadCp1252String(data, 3791, 10).Trim  ' SLINVANAL_1 Available for user defined analysis
        setupData.INVOICE_ANALYSIS_2_LABEL = Sage50FileLayout.ReadCp1252String(data, 3802, 10).Trim  ' SLINVANAL_2 Available for user defined analysis
        setupData.INVOICE_ANALYSIS_3_LABEL = Sage50FileLayout.ReadCp1252String(data, 3813, 10).Trim  ' SLINVANAL_3 Available for user defined analysis
        setupData.ITEM_AMENDABLE = Sage50FileLayout.ReadInt16(data, 1016)  ' SLITEM_AMM Item Amendable
        setupData.MAJOR_VERSION = data(0)  ' MAJVERSION VERSION of application
        ' The 16-bit application type is cast to SdoProgramType without a range check.
        setupData.PROGRAM_TYPE = CType(Sage50FileLayout.ReadInt16(data, 4721), ZenneRo.Constants.SdoProgramType)  ' APP_TYPE Type (2 = Sage50 Accounts)
        setupData.NAME = Sage50FileLayout.ReadCp1252String(data, 3, 60).Trim  ' APP_NAME Program Type as a string
        setupData.NON_VATABLE_TAX_CODE = Sage50FileLayout.ReadInt16(data, 3873)  ' DEFNONVATTAXCODE Non-VATable TaxCode Allows default Product to be changed PC only
        setupData.PO_ANALYSIS_1_LABEL = Sage50FileLayout.ReadCp1252String(data, 3824, 10).Trim  ' POANAL_1 Available for user defined analysis
        setupData.PO_ANALYSIS_2_LABEL = Sage50FileLayout.ReadCp1252String(data, 3835, 10).Trim  ' POANAL_2 Available for user defined analysis
        setupData.PO_ANALYSIS_3_LABEL = Sage50FileLayout.ReadCp1252String(data, 3846, 10).Trim  ' POANAL_3 Available for user defined analysis
        setupData.PURCHASE_DEPARTMENT = Sage50FileLayout.ReadInt16(data, 883)  '  Department for the Creditors control account
        setupData.PURCHASE_NOMINAL = Sage50FileLayout.ReadCp1252String(data, 808, 8).Trim  ' DEFCRED_NO FK Specifies the default creditor control nomin
        ' The purchase tax code is read as an unsigned 16-bit value and narrowed with CShort.
        ' Under the default overflow checks, a value above 32767 makes CShort throw
        ' OverflowException.
        setupData.PURCHASE_TAXCODE = CShort(Sage50FileLayout.ReadUInt16(data, 889))  ' DEFPURTC FK Used to link to a TaxCode type
        setupData.SALES_NOMINAL = Sage50FileLayout.ReadCp1252String(data, 457, 8).Trim  ' DEFDEB_NO FK Specifies the default debtor control nominal co
        setupData.STOCK_CATEGORY = Sage50FileLayout.ReadInt16(data, 976)  ' DEFSTKCAT FK Specifies the default Stock Category
        setupData.STOCK_DEPARTMENT = Sage50FileLayout.ReadInt16(data, 972)  ' DEFSTKDEP FK for department code 0 - n
        setupData.STOCK_NOMINAL = Sage50FileLayout.ReadCp1252String(data, 954, 8).Trim  ' DEFSTOCK_NO FK Specifies the default stock account nominal co
        setupData.STOCK_PURCHASE_NOMINAL = Sage50FileLayout.ReadCp1252String(data, 978, 8).Trim  ' DEFSTOCKPUR_NO FK Specifies the default stock purchase control nomi
        setupData.STOCK_QTYDP = Sage50FileLayout.ReadInt16(data, 1014)  ' DEFSTKQTYDP Number of decimal places for quantities
        setupData.STOCK_TAXCODE = Sage50FileLayout.ReadInt16(data, 974)  ' DEFSTKTC FK Used to link to a TaxCode type
        setupData.STOCK_UNITDP = Sage50FileLayout.ReadInt16(data, 1012)  ' DEFSTKUNITDP Number of decimal places for unit price
        setupData.STOCK_UNITS = Sage50FileLayout.ReadCp1252String(data, 963, 8).Trim  ' DEFSTOCKUNITS A user defined unit of measure
        setupData.TELEPHONE = Sage50FileLayout.ReadCp1252String(data, 3905, 30).Trim  ' DEFCOMP_TEL Company Telephone Number
        setupData.VAT_CASH_FLAG = data(1029)  ' VATREGTYPE VAT Scheme flag RDBMS  PC  Registe this VAT schem
        setupData.VAT_REG_NUMBER = Sage50FileLayout.ReadCp1252String(data, 3967, 20).Trim  ' DEFCOMP_VAT VAT Registration Number
        setupData.VAT_REGISTERED_FLAG = data(3876)  ' VATREGISTERED VAT registered True/False
        ' This reads the same byte, 1029, as VAT_CASH_FLAG above, so both properties always hold
        ' the same value.
        setupData.VAT_SCHEME_FLAG = data(1029)

        ' The S1, S2 and S3 tax codes are consecutive 16-bit values at 3785, 3787 and 3789.
        setupData.S1_TAX_CODE = Sage50FileLayout.ReadInt16(data, 3785)  ' S1TAXCODE FK Used to link to a TaxCode type
        setupData.S2_TAX_CODE = Sage50FileLayout.ReadInt16(data, 3787)  ' S2TAXCODE FK Used to link to a TaxCode type
        setupData.S3_TAX_CODE = Sage50FileLayout.ReadInt16(data, 3789)  ' S3TAXCODE FK Used to link to a TaxCode type

        ' Publishing happens only after every field is read. A failing read therefore leaves the
        ' setup data published earlier in place.
        SetupDataFunctions.SetupData.setSetupData(setupData)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102521), 26002, 26, 0)
    End Sub
#End Region

#Region "Sage Split"
    ''' <summary>
    ''' Reads one split: amounts, dates, department, tax code, nominal code, header and transaction
    ''' numbers, and the next and previous split and nominal values. It then derives the type label
    ''' and outstanding amounts in the same way as ParseHeaderData.
    ''' </summary>
    Friend Function ParseSplitData(data As Byte()) As SplitData
        Dim result As New SplitData
        result.amountPaid = Sage50FileLayout.ReadDouble(data, 135) ' (decimal)
        ' transactionDate at 107 and POSTED_DATE at 109 are adjacent date fields. The 16-bit
        ' department at 111 and tax code at 115 follow them.
        result.transactionDate = Sage50FileLayout.ReadDate(data, 107) ' D
        result.DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 207) ' DELETED_FLAG (boolean)
        result.departmentCode = Sage50FileLayout.ReadInt16(data, 111) ' DEPT_NUMBER (integer)
        result.details = Sage50FileLayout.ReadCp1252String(data, 10, 60).Trim ' DETAILS
        result.extraRef = Sage50FileLayout.ReadCp1252String(data, 212, 30).Trim ' EXTRA_REF
        result.foreignNetAmount = Sage50FileLayout.ReadDouble(data, 143) ' (decimal)
        result.foreignTaxAmount = Sage50FileLayout.ReadDouble(data, 151) ' (decimal)
        result.foreignAmountPaid = Sage50FileLayout.ReadDouble(data, 159) ' (decimal)
        result.HEADER_NUMBER = Sage50FileLayout.ReadInt32(data, 175) ' HEADER_NUMBER (integer)
        ' The amounts are doubles 8 bytes apart: net 119, tax 127, paid 135, foreign net 143,
        ' foreign tax 151 and foreign paid 159.
        result.netAmount = Sage50FileLayout.ReadDouble(data, 119)  ' (decimal)
        result.NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(data, 1, 8).Trim  ' NOMINAL_CODE
        result.NEXT_NOMINAL = Sage50FileLayout.ReadInt32(data, 195) ' NEXT_NOMINAL (integer)
        result.NEXT_SPLIT = Sage50FileLayout.ReadInt32(data, 179) ' NEXT_SPLIT (integer)
        result.POSTED_DATE = Sage50FileLayout.ReadDate(data, 109) ' D
        result.PREV_NOMINAL = Sage50FileLayout.ReadInt32(data, 199) ' PREV_NOMINAL (integer)
        result.PREV_SPLIT = Sage50FileLayout.ReadInt32(data, 183) ' PREV_SPLIT (integer)
        ' The modify date at 488 has no fallback, so a failing ReadOADate aborts the parse.
        result.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 488)
        result.taxAmount = Sage50FileLayout.ReadDouble(data, 127) ' (decimal)
        result.taxCode = Sage50FileLayout.ReadInt16(data, 115) ' TAX_CODE (integer)
        result.TRAN_NUMBER = Sage50FileLayout.ReadInt32(data, 277) ' TRAN_NUMBER (integer)
        ' Byte 0 is mapped through HeaderData.sdoIntegerToType, the same mapping the header parser
        ' uses, so splits and headers share type values and names.
        result.typeAsSdoInteger = data(0) ' TYPE
        Dim typeLabel = HeaderData.sdoIntegerToType(result.typeAsSdoInteger)
        result.type = typeLabel.type
        result.typeName = typeLabel.name
        result.projectId = Sage50FileLayout.ReadInt32(data, 281) 'PROJECT_ID (integer)
        result.costCodeId = Sage50FileLayout.ReadInt32(data, 285) 'COST_CODE_ID (integer)

        ' Outstanding is net plus tax minus paid, so a fully paid split gives 80 + 16 - 96 = 0.
        ' The foreign figure uses the foreign fields.
        result.outstandingAmount = result.netAmount + result.taxAmount - result.amountPaid
        result.foreignOutstandingAmount = result.foreignNetAmount + result.foreignTaxAmount - result.foreignAmountPaid

        Return result
    End Function
#End Region

#Region "Transaction Record"
    ''' <summary>
    ''' Maps one transaction record to a LedgerRecord. The amount is converted from double to
    ''' Decimal, the period comes from a 16-bit value, and dates, flags and link numbers are read.
    ''' The type code and title come from byte 0.
    ''' </summary>
    Friend Function ParseTransactionRecord(data As Byte()) As LedgerRecord
        Dim result As New LedgerRecord

        ' CDec of a double keeps at most 15 significant digits, so the double nearest 0.1 becomes
        ' exactly 0.1 as a Decimal. Balance below stays a double.
        result.Amount = CDec(Sage50FileLayout.ReadDouble(data, 128))
        result.PostDate = Sage50FileLayout.ReadDate(data, 126)
        result.Period = CInt(Sage50FileLayout.ReadInt16(data, 180))
        result.Description = Sage50FileLayout.ReadCp1252String(data, 32, 60).Trim
        result.Flags = Sage50FileLayout.ReadInt32(data, 176)
        result.Balance = Sage50FileLayout.ReadDouble(data, 136)
        result.Department = Sage50FileLayout.ReadInt32(data, 156)
        result.Project = Sage50FileLayout.ReadInt32(data, 168)
        result.Category = Sage50FileLayout.ReadInt32(data, 172)
        ' DueDate at 325 and CreatedDate at 333 are read with ReadDate. They are 8 bytes apart.
        result.DueDate = Sage50FileLayout.ReadDate(data, 325)
        result.CreatedDate = Sage50FileLayout.ReadDate(data, 333)
        result.Note = Sage50FileLayout.ReadCp1252String(data, 1, 30).Trim
        result.BlockNumber = Sage50FileLayout.ReadInt32(data, 160)
        result.LinkNumber = Sage50FileLayout.ReadInt32(data, 164)
        ' Sequence is byte 0 as an integer. The same number is passed to sdoIntegerToType, whose
        ' type and name become Code and Title.
        result.Sequence = CInt(data(0))
        Dim typeLabel = HeaderData.sdoIntegerToType(result.Sequence())
        result.Code = typeLabel.type
        result.Title = typeLabel.name
        ' The checksum is a 16-bit value at 152, widened to Integer with CInt. It is stored
        ' without being verified.
        result.Checksum = CInt(Sage50FileLayout.ReadInt16(data, 152))
        result.Memo = Sage50FileLayout.ReadCp1252String(data, 93, 32).Trim

        Return result
    End Function

    ''' <summary>
    ''' Returns the first 30 characters of a record, trimmed, so an all-blank field gives an empty
    ''' string.
    ''' </summary>
    Friend Function ParseReference(data As Byte()) As String
        Return Sage50FileLayout.ReadCp1252String(data, 0, 30).Trim
    End Function
#End Region

#Region "Stock Transaction"
    ''' <summary>
    ''' Builds a stock movement from one record and the caller's stock code. The code is taken from
    ''' the caller, not from this record.
    ''' </summary>
    Friend Function ParseStockTransaction(cStockCode As String, data() As Byte) As StockUpdateFunctions.StockTransaction
        Dim result As New StockUpdateFunctions.StockTransaction

        result.ARTEFACT_TYPE = data(250) ' ARTEFACT_TYPE 
        ' Prices and quantities are doubles 8 bytes apart: QUANTITY 123, COST_PRICE 131,
        ' DISCOUNT_COST_PRICE 139, SALES_PRICE 147 and QTY_USED 155.
        result.COST_PRICE = Sage50FileLayout.ReadDouble(data, 131)   '(decimal) COST_PRICE 
        result.DATE = Sage50FileLayout.ReadDate(data, 165)  ' D
        result.DETAILS = Sage50FileLayout.ReadCp1252String(data, 31, 60).Trim   ' DETAILS 
        result.DISCOUNT_COST_PRICE = Sage50FileLayout.ReadDouble(data, 139)   '(decimal) DISCOUNT_COST_PRICE 
        result.GDN_NUMBER = Sage50FileLayout.ReadInt32(data, 251)   ' GDN_NUMBER 
        result.GRN_NUMBER = Sage50FileLayout.ReadInt32(data, 255)   ' GRN_NUMBER 
        result.ISP_REFERENCE = Sage50FileLayout.ReadInt32(data, 246)   ' ISP_REFERENCE 
        ' NEXT_ITEM and PREV_ITEM are 32-bit values stored as read. This parser does not follow
        ' them.
        result.NEXT_ITEM = Sage50FileLayout.ReadInt32(data, 167)   ' NEXT_ITEM 
        result.PREV_ITEM = Sage50FileLayout.ReadInt32(data, 171)   ' PREV_ITEM 
        result.QTY_USED = Sage50FileLayout.ReadDouble(data, 155)   '(decimal) QTY_USED 
        result.QUANTITY = Sage50FileLayout.ReadDouble(data, 123)   '(decimal) QUANTITY 
        result.REFERENCE = Sage50FileLayout.ReadCp1252String(data, 92, 30).Trim   ' REFERENCE 
        result.SALES_PRICE = Sage50FileLayout.ReadDouble(data, 147)   '(decimal) SALES_PRICE 
        result.STOCK_CODE = cStockCode
        result.TYPE = data(163) ' TYPE - Did not used numeric values as they were different
        ' PROJECT_ID at 236 and COST_CODE_ID at 240 are adjacent 32-bit values. ISP_REFERENCE
        ' follows at 246.
        result.costCodeId = Sage50FileLayout.ReadInt32(data, 240)  ' COST_CODE_ID
        result.projectId = Sage50FileLayout.ReadInt32(data, 236)  ' PROJECT_ID

        Return result
    End Function
#End Region

#Region "Supplier Code"
    Friend Function ParseSupplier(data() As Byte, accountRef As String) As SupplierFunctions.SupplierCode
        Dim result As New SupplierFunctions.SupplierCode

        result.ACCOUNT_REF = accountRef
        ' This is the same key rejection as ParseBankCode, run before any byte of data is read.
        If result.ACCOUNT_REF.Contains(Chr(255)) Or result.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If

        result.ACCOUNT_ON_HOLD = data(1118)
        result.ACCOUNT_STATUS = Sage50FileLayout.ReadInt16(data, 1687)
        result.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 70, 60).Trim  ' ADDRESS_1
        result.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 131, 60).Trim ' ADDRESS_2
        result.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 192, 60).Trim ' ADDRESS_3
        result.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 253, 60).Trim  ' ADDRESS_4
        result.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 314, 60).Trim  ' ADDRESS_5
        result.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(data, 927, 30).Trim  ' EXTRA_REF_1
        result.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(data, 958, 30).Trim  ' EXTRA_REF_2
        result.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(data, 989, 30).Trim  ' EXTRA_REF_3
        result.BALANCE = Sage50FileLayout.ReadDouble(data, 3893)  ' (decimal)  BALANCE
        ' Bank details: account name at 1120, bank name at 1181, bank address lines on the 61-byte
        ' stride from 1242 to 1486, sort code at 1547 and account number at 1558.
        result.BANK_ACCOUNT_NAME = Sage50FileLayout.ReadCp1252String(data, 1120, 60).Trim  ' NAME
        result.BANK_ACCOUNT_NUMBER = Sage50FileLayout.ReadCp1252String(data, 1558, 60).Trim  ' ACCOUNT_NO
        result.BANK_ADDITIONAL_REF1 = Sage50FileLayout.ReadCp1252String(data, 2833, 60).Trim  ' BANK_REF1
        result.BANK_ADDITIONAL_REF2 = Sage50FileLayout.ReadCp1252String(data, 2894, 60).Trim  ' BANK_REF2
        result.BANK_ADDITIONAL_REF3 = Sage50FileLayout.ReadCp1252String(data, 2955, 60).Trim  ' BANK_REF3
        result.BANK_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 1242, 60).Trim   ' BANK_ADDRESS_1
        result.BANK_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 1303, 60).Trim   ' BANK_ADDRESS_2
        result.BANK_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 1364, 60).Trim  ' BANK_ADDRESS_3
        result.BANK_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 1425, 60).Trim  ' BANK_ADDRESS_4
        result.BANK_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 1486, 60).Trim  ' BANK_ADDRESS_5
        ' IBAN at 2650, BIC at 2711, roll number at 2772 and the three extra references from 2833
        ' all follow the same 61-byte stride.
        result.BANK_BICSWIFT = Sage50FileLayout.ReadCp1252String(data, 2711, 60).Trim  ' BIC_SWIFT
        result.BANK_IBAN = Sage50FileLayout.ReadCp1252String(data, 2650, 60).Trim  ' IBAN
        result.BANK_NAME = Sage50FileLayout.ReadCp1252String(data, 1181, 60).Trim   ' BANK_NAME
        result.BANK_ROLL_NUMBER = Sage50FileLayout.ReadCp1252String(data, 2772, 60).Trim  ' ROLL_NO
        result.BANK_SORT_CODE = Sage50FileLayout.ReadCp1252String(data, 1547, 10).Trim   ' SORT_CODE
        result.BUILD_SOCIETY_REF = Sage50FileLayout.ReadCp1252String(data, 2301, 60).Trim   ' BLDG_SOC_REF
        result.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 375, 30).Trim  ' CONTACT_NAME
        result.COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(data, 2622, 2).Trim  ' COUNTRY
        result.CURRENCY = data(1116)  ' CURRENCY
        result.DEF_FUND_NUMBER = Sage50FileLayout.ReadInt32(data, 2642)  ' DEF_FUND_NUM
        result.DEF_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1051, 8).Trim  ' DEF_NOM_CODE
        result.DEF_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1673)   ' DEF_TAX_CODE
        result.DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1671)  ' DEPT_NUMBER
        result.DISCOUNT_RATE = Sage50FileLayout.ReadDouble(data, 1659)  ' (decimal)  DISCOUNT_RATE
        result.E_MAIL = Sage50FileLayout.ReadCp1252String(data, 1693, 255).Trim  ' E_MAIL
        result.E_MAIL2 = Sage50FileLayout.ReadCp1252String(data, 3162, 255).Trim  ' E_MAIL2
        result.E_MAIL3 = Sage50FileLayout.ReadCp1252String(data, 3418, 255).Trim   ' E_MAIL3
        result.FIRST_HEADER = Sage50FileLayout.ReadInt32(data, 4249)  ' FIRST_HEADER
        result.LAST_HEADER = Sage50FileLayout.ReadInt32(data, 4253)  ' LAST_HEADER
        result.INACTIVE_FLAG = data(3751)    ' INACTIVE_FLAG
        result.NAME = Sage50FileLayout.ReadCp1252String(data, 9, 60).Trim   ' NAME
        result.OVERRIDE_PRODUCT_NOMINAL = data(2641)
        result.OVERRIDE_PRODUCT_TAX = data(1119)
        result.PRICE_LIST_REF = Sage50FileLayout.ReadCp1252String(data, 2598, 8).Trim
        result.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1619)   '(decimal)  SETTLEMENT_DISC_RATE
        result.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1669)   ' SETTLEMENT_DUE_DAYS
        result.TELEPHONE = Sage50FileLayout.ReadCp1252String(data, 406, 30).Trim  ' TELE_1
        result.TELEPHONE_2 = Sage50FileLayout.ReadCp1252String(data, 2205, 30).Trim  ' TELE_2
        result.VAT_REG_NUMBER = Sage50FileLayout.ReadCp1252String(data, 1060, 20).Trim   ' VAT_REG_NO

        result.ACCOUNT_MANAGER = Sage50FileLayout.ReadCp1252String(data, 2500, 60).Trim  ' ACCOUNT_MGR
        result.CREDIT_LIMIT = Sage50FileLayout.ReadDouble(data, 1627)  ' (decimal) CREDIT_LIMIT
        ' Credit, invoice, payment and receipt months sit at the same offsets as in ParseCustomer:
        ' 4025, 3913, 4137 and 4265, with an 8-byte step.
        result.CREDIT_MTH1 = Sage50FileLayout.ReadDouble(data, 4025)  ' (decimal) CREDIT_MTH1
        result.CREDIT_MTH2 = Sage50FileLayout.ReadDouble(data, 4033)  ' (decimal) CREDIT_MTH2
        result.CREDIT_MTH3 = Sage50FileLayout.ReadDouble(data, 4041)  ' (decimal) CREDIT_MTH3
        result.CREDIT_MTH4 = Sage50FileLayout.ReadDouble(data, 4049)  ' (decimal) CREDIT_MTH4
        result.CREDIT_MTH5 = Sage50FileLayout.ReadDouble(data, 4057)  ' (decimal) CREDIT_MTH5
        result.CREDIT_MTH6 = Sage50FileLayout.ReadDouble(data, 4065)  ' (decimal) CREDIT_MTH6
        result.CREDIT_MTH7 = Sage50FileLayout.ReadDouble(data, 4073)  ' (decimal) CREDIT_MTH7
        result.CREDIT_MTH8 = Sage50FileLayout.ReadDouble(data, 4081)  ' (decimal) CREDIT_MTH8
        result.CREDIT_MTH9 = Sage50FileLayout.ReadDouble(data, 4089)  ' (decimal) CREDIT_MTH9
        result.CREDIT_MTH10 = Sage50FileLayout.ReadDouble(data, 4097)  ' (decimal) CREDIT_MTH10
        result.CREDIT_MTH11 = Sage50FileLayout.ReadDouble(data, 4105)  ' (decimal) CREDIT_MTH11
        result.CREDIT_MTH12 = Sage50FileLayout.ReadDouble(data, 4113)  ' (decimal) CREDIT_MTH12
        result.CREDIT_POSITION = Sage50FileLayout.ReadInt16(data, 2625)  ' CREDIT_POSITION
        result.INVOICE_MTH1 = Sage50FileLayout.ReadDouble(data, 3913)  ' (decimal) INVOICE_MTH1
        result.INVOICE_MTH2 = Sage50FileLayout.ReadDouble(data, 3921)  ' (decimal) INVOICE_MTH2
        result.INVOICE_MTH3 = Sage50FileLayout.ReadDouble(data, 3929)  ' (decimal) INVOICE_MTH3
        result.INVOICE_MTH4 = Sage50FileLayout.ReadDouble(data, 3937)  ' (decimal) INVOICE_MTH4
        result.INVOICE_MTH5 = Sage50FileLayout.ReadDouble(data, 3945)  ' (decimal) INVOICE_MTH5
        result.INVOICE_MTH6 = Sage50FileLayout.ReadDouble(data, 3953)  ' (decimal) INVOICE_MTH6
        result.INVOICE_MTH7 = Sage50FileLayout.ReadDouble(data, 3961)  ' (decimal) INVOICE_MTH7
        result.INVOICE_MTH8 = Sage50FileLayout.ReadDouble(data, 3969)  ' (decimal) INVOICE_MTH8
        result.INVOICE_MTH9 = Sage50FileLayout.ReadDouble(data, 3977)  ' (decimal) INVOICE_MTH9
        result.INVOICE_MTH10 = Sage50FileLayout.ReadDouble(data, 3985)  ' (decimal) INVOICE_MTH10
        result.INVOICE_MTH11 = Sage50FileLayout.ReadDouble(data, 3993)  ' (decimal) INVOICE_MTH11
        result.INVOICE_MTH12 = Sage50FileLayout.ReadDouble(data, 4001)  ' (decimal) INVOICE_MTH12
        result.PAYMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1667)  ' PAYMENT_DUE_DAYS
        result.PAYMENT_DUE_FROM = Sage50FileLayout.ReadUInt16(data, 4325)
        result.PAYMENT_MTH1 = Sage50FileLayout.ReadDouble(data, 4137)  ' (decimal) PAYMENT_MTH1
        result.PAYMENT_MTH2 = Sage50FileLayout.ReadDouble(data, 4145)  ' (decimal) PAYMENT_MTH2
        result.PAYMENT_MTH3 = Sage50FileLayout.ReadDouble(data, 4153)  ' (decimal) PAYMENT_MTH3
        result.PAYMENT_MTH4 = Sage50FileLayout.ReadDouble(data, 4161)  ' (decimal) PAYMENT_MTH4
        result.PAYMENT_MTH5 = Sage50FileLayout.ReadDouble(data, 4169)  ' (decimal) PAYMENT_MTH5
        result.PAYMENT_MTH6 = Sage50FileLayout.ReadDouble(data, 4177)  ' (decimal) PAYMENT_MTH6
        result.PAYMENT_MTH7 = Sage50FileLayout.ReadDouble(data, 4185)  ' (decimal) PAYMENT_MTH7
        result.PAYMENT_MTH8 = Sage50FileLayout.ReadDouble(data, 4193)  ' (decimal) PAYMENT_MTH8
        result.PAYMENT_MTH9 = Sage50FileLayout.ReadDouble(data, 4201)  ' (decimal) PAYMENT_MTH9
        result.PAYMENT_MTH10 = Sage50FileLayout.ReadDouble(data, 4209)  ' (decimal) PAYMENT_MTH10
        result.PAYMENT_MTH11 = Sage50FileLayout.ReadDouble(data, 4217)  ' (decimal) PAYMENT_MTH11
        result.PAYMENT_MTH12 = Sage50FileLayout.ReadDouble(data, 4225)  ' (decimal) PAYMENT_MTH12
        result.RECEIPT_MTH1 = Sage50FileLayout.ReadDouble(data, 4265)  ' (decimal) RECEIPT_MTH1
        result.RECEIPT_MTH2 = Sage50FileLayout.ReadDouble(data, 4273)  ' (decimal) RECEIPT_MTH2
        result.RECEIPT_MTH3 = Sage50FileLayout.ReadDouble(data, 4281)  ' (decimal) RECEIPT_MTH3
        result.RECEIPT_MTH4 = Sage50FileLayout.ReadDouble(data, 4289)  ' (decimal) RECEIPT_MTH4
        result.RECEIPT_MTH5 = Sage50FileLayout.ReadDouble(data, 4297)  ' (decimal) RECEIPT_MTH5
        result.RECEIPT_MTH6 = Sage50FileLayout.ReadDouble(data, 4305)  ' (decimal) RECEIPT_MTH6
        result.RECEIPT_MTH7 = Sage50FileLayout.ReadDouble(data, 4313)  ' (decimal) RECEIPT_MTH7
        result.RECEIPT_MTH8 = Sage50FileLayout.ReadDouble(data, 4321)  ' (decimal) RECEIPT_MTH8
        result.RECEIPT_MTH9 = Sage50FileLayout.ReadDouble(data, 4329)  ' (decimal) RECEIPT_MTH9
        result.RECEIPT_MTH10 = Sage50FileLayout.ReadDouble(data, 4337)  ' (decimal) RECEIPT_MTH10
        result.RECEIPT_MTH11 = Sage50FileLayout.ReadDouble(data, 4345)  ' (decimal) RECEIPT_MTH11
        result.RECEIPT_MTH12 = Sage50FileLayout.ReadDouble(data, 4353)  ' (decimal) RECEIPT_MTH12
        result.SALES_REP = Sage50FileLayout.ReadCp1252String(data, 2439, 60).Trim  ' SALESREP
        result.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1669)  ' SETTLEMENT_DUE_DAYS

        ' BACS is a raw byte and PAYMENT_TYPE an unsigned 16-bit value. TRADE_CONTACT is untrimmed
        ' text, so it keeps any padding.
        result.BACS = data(2236)
        result.PAYMENT_TYPE = Sage50FileLayout.ReadUInt16(data, 3122)
        result.TRADE_CONTACT = Sage50FileLayout.ReadCp1252String(data, 2561, 30)

        ' The new_ copies start equal to the values just read.
        result.new_ACCOUNT_REF = result.ACCOUNT_REF
        result.new_NAME = result.NAME
        result.new_INACTIVE_FLAG = result.INACTIVE_FLAG

        Return result
    End Function
#End Region

#Region "Control Data"
    ''' <summary>
    ''' Reads the single control record of the ACCOUNT data file. It publishes the control account
    ''' numbers through ControlData.setControlData, then builds 100 tax codes from the same record
    ''' and publishes them with TaxCode.setTaxCodes. Log entries 25000, 25001 and 25002 mark start,
    ''' file opened and done.
    ''' </summary>
    Friend Sub LoadTaxCodes()
        Dim taxCodes As New List(Of TaxFunctions.TaxCode) ' We clear the cache of tax codes at the point where we overwrite it and this is the first time we look to read it.

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102433), 25000, 25, 0)

        Dim filesData As List(Of Byte()) = RecordFile.OpenRecords(StringTable.GetString(-54347828), Sage50FileLayout.Sage50AccountsDtaFile.ACCOUNT, -1, -1)

        ' Anything other than exactly one record, including Nothing or an empty list, logs error
        ' 25006 and throws RecoverableException before any shared data is replaced. OrElse keeps
        ' the Count test from running on Nothing.
        If filesData Is Nothing OrElse filesData.Count <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54102337), 25006, 25, 0)
            Throw New RecoverableException
        End If

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102382), 25001, 25, 0)

        Dim data = filesData(0)

        ' Control data is published before the tax codes. If a tax code read throws, the new
        ' control data is already set while the tax code list is still the old one.
        TaxFunctions.ControlData.setControlData(
                New TaxFunctions.ControlData() With {
                                                    .ACCRUALS_NO = Sage50FileLayout.ReadInt32(data, 36), ' ACCRUALS_NO
                                                    .BADDEBTS_NO = Sage50FileLayout.ReadInt32(data, 44), ' BADDEBTS_NO
                                                    .CREDITORS_NO = Sage50FileLayout.ReadInt32(data, 4), ' CREDITORS_NO
                                                    .DEBTORS_NO = Sage50FileLayout.ReadInt32(data, 0), ' DEBTORS_NO
                                                    .DEFBANK_NO = Sage50FileLayout.ReadInt32(data, 8), ' DEFBANK_NO
                                                    .DEFFINANCE_NO = Sage50FileLayout.ReadInt32(data, 56), ' DEFFINANCE_NO
                                                    .DEFREVALUE_NO = Sage50FileLayout.ReadInt32(data, 60), ' DEFREVALUE_NO
                                                    .DEFSALES_NO = Sage50FileLayout.ReadInt32(data, 32), ' DEFSALES_NO
                                                    .LAST_GRN = Sage50FileLayout.ReadInt32(data, 12408), ' GOODS RECEIVED NOTE
                                                    .MANUALADJUSTMENTS_NO = Sage50FileLayout.ReadInt32(data, 68), ' MANUALADJUSTMENTS_NO
                                                    .MISPOSTINGS_NO = Sage50FileLayout.ReadInt32(data, 48), ' MISPOSTINGS_NO
                                                    .PDISCOUNT_NO = Sage50FileLayout.ReadInt32(data, 24), ' PDISCOUNT_NO
                                                    .PLYEARAC_NO = Sage50FileLayout.ReadInt32(data, 28), ' PLYEARAC_NO
                                                    .PREPAYMENTS_NO = Sage50FileLayout.ReadInt32(data, 40), ' PREPAYMENTS_NO
                                                    .PTAX_NO = Sage50FileLayout.ReadInt32(data, 16), ' PTAX_NO
                                                    .SDISCOUNT_NO = Sage50FileLayout.ReadInt32(data, 20), ' SDISCOUNT_NO
                                                    .STAX_NO = Sage50FileLayout.ReadInt32(data, 12), ' STAX_NO
                                                    .SUSPENSE_NO = Sage50FileLayout.ReadInt32(data, 52), ' SUSPENSE_NO
                                                    .VATLIABILITY_NO = Sage50FileLayout.ReadInt32(data, 64) ' VATLIABILITY_NO
                                                    })

        ' Tax codes 0 to 99 each take a 123-byte block starting at 92: the rate double at the
        ' block start, the in-use byte at +8 and the 60-character description at +12. Code 1 is at
        ' 215, 223 and 227. Code 99's description ends at 12340, before LAST_GRN at 12408.
        For i = 0 To 99
            Dim statusByteIndex = 100 + (i * 123)
            ' IN_USE is True for any non-zero status byte. Entry i gets taxRateNumber i, so list
            ' position and number match.
            Dim taxRate As New TaxFunctions.TaxCode With {
                .taxRateNumber = i,
                .IN_USE = data(statusByteIndex) <> 0, ' IN_USE
                .DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 104 + (i * 123), 60).Trim,
                .RATE = Sage50FileLayout.ReadDouble(data, 92 + (i * 123)) ' (decimal) RATE
                }
            taxCodes.Add(taxRate)
        Next

        ' The whole list is handed over at once, after all 100 entries are built.
        TaxFunctions.TaxCode.setTaxCodes(taxCodes)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102285), 25002, 25, 0)
    End Sub
#End Region

End Module
