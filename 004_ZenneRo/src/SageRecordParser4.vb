''' <summary>
''' Turns fixed-layout binary records from the accounts data files into the program's entity
''' objects, with one Friend member per record kind. Most parsers read each field at a fixed byte
''' offset through the Sage50FileLayout helpers or by indexing one byte, so the offsets here are the
''' record layout and must match the file exactly. Several parsers check the record's key first and
''' throw InvalidRecordException so that no object is built for a rejected key. Others call out to
''' other modules for line items, bank records, tax-code names or project statuses. LoadSetupData
''' and LoadTaxCodes are the only members that call RecordFile.OpenRecords, and they publish their
''' results as shared state.
''' </summary>
Module SageRecordParser4
    ''' <summary>
    ''' Fills an address object of the kind the caller names from one address record. The contact
    ''' fields are read for every kind. Only CUSTOMER and SUPPLIER go on to read the linked account
    ''' code, tax code and VAT number. If any read or the tax lookup throws, nothing is returned, so
    ''' a returned object always has fullyLoaded set.
    ''' </summary>
    Friend Function ParseSageAddress(addressType As AddressFunctions.SageAddressTypes, data As Byte()) As AddressFunctions.SageAddress
        Dim result As New AddressFunctions.SageAddress
        result.sageAddressType = addressType
        ' Text fields are fixed-width CP1252 slots, and Trim strips their padding. The offsets
        ' leave one spare byte between neighbouring slots. For example, addressLine1 covers bytes
        ' 152 to 211, byte 212 is skipped, and addressLine2 starts at 213.
        result.addressKey = Sage50FileLayout.ReadCp1252String(data, 0, 12).Trim
        result.addressLine1 = Sage50FileLayout.ReadCp1252String(data, 152, 60).Trim
        result.addressLine2 = Sage50FileLayout.ReadCp1252String(data, 213, 60).Trim
        result.addressLine3 = Sage50FileLayout.ReadCp1252String(data, 274, 60).Trim
        result.addressLine4 = Sage50FileLayout.ReadCp1252String(data, 335, 60).Trim
        result.addressLine5 = Sage50FileLayout.ReadCp1252String(data, 396, 60).Trim
        result.addressNumber = Sage50FileLayout.ReadInt32(data, 13)
        ' A single raw byte, so the value ranges from 0 to 255 with no conversion. It is separate
        ' from sageAddressType, which comes from the caller and not from the record.
        result.addressType = data(832)
        result.contact = Sage50FileLayout.ReadCp1252String(data, 519, 30).Trim
        result.country = Sage50FileLayout.ReadCp1252String(data, 808, 2).Trim
        result.description = Sage50FileLayout.ReadCp1252String(data, 82, 30).Trim
        result.email = Sage50FileLayout.ReadCp1252String(data, 550, 255).Trim
        result.fax = Sage50FileLayout.ReadCp1252String(data, 488, 30).Trim
        result.name = Sage50FileLayout.ReadCp1252String(data, 21, 60).Trim
        result.notes = Sage50FileLayout.ReadCp1252String(data, 864, 200).Trim
        result.role = Sage50FileLayout.ReadCp1252String(data, 833, 30).Trim
        result.telephone = Sage50FileLayout.ReadCp1252String(data, 457, 30).Trim
        result.telephone2 = Sage50FileLayout.ReadCp1252String(data, 1065, 30).Trim

        ' Customer and supplier records keep the 8-character account code, the tax-code byte and
        ' the VAT number at the same offsets. The two branches differ only in which field receives
        ' the code. COMPANY and any other value read none of these, so those fields keep their
        ' defaults.
        Select Case result.sageAddressType
            Case AddressFunctions.SageAddressTypes.CUSTOMER
                result.customer = Sage50FileLayout.ReadCp1252String(data, 143, 8).Trim
                result.taxCodeNumber = data(806)
                ' The tax-code byte is turned into text for the lookup, so code 1 is looked up as
                ' "1". DESCRIPTION is read straight from the object the lookup returns, so an
                ' entry must exist for the code. LoadTaxCodes publishes the tax-code list through
                ' TaxCode.setTaxCodes.
                result.taxCodeName = TaxFunctions.TaxCode.getTaxCodeFromList(CStr(result.taxCodeNumber)).DESCRIPTION
                result.vatNumber = Sage50FileLayout.ReadCp1252String(data, 811, 20).Trim
            Case AddressFunctions.SageAddressTypes.SUPPLIER
                result.supplier = Sage50FileLayout.ReadCp1252String(data, 143, 8).Trim
                result.taxCodeNumber = data(806)
                result.taxCodeName = TaxFunctions.TaxCode.getTaxCodeFromList(CStr(result.taxCodeNumber)).DESCRIPTION
                result.vatNumber = Sage50FileLayout.ReadCp1252String(data, 811, 20).Trim
            Case AddressFunctions.SageAddressTypes.COMPANY
        End Select

        ' Set as the last step, after every read and the tax lookup have completed.
        result.fullyLoaded = True

        Return result
    End Function

    ''' <summary>
    '''  Create a BankCode object from the raw data
    ''' </summary>
    ''' <param name="data">The raw data to extract the BankCode object from</param>
    ''' <param name="ACCOUNT_REF">The ACCOUNT_REF property for the BankCode object</param>
    ''' <returns>A BankCode object</returns>
    Friend Function ParseBankCode(data() As Byte, ACCOUNT_REF As String) As BankFunctions.BankCode
        ' The account reference comes from the caller, not from the record, and it is checked
        ' before any byte of data is read.
        Dim result As New BankFunctions.BankCode
        result.ACCOUNT_REF = ACCOUNT_REF

        ' A reference that contains Chr(255), or that equals the StringTable comparison string,
        ' ends parsing with InvalidRecordException, so no half-filled BankCode is returned for it.
        ' Or evaluates both sides. A Nothing reference makes Contains throw NullReferenceException
        ' instead.
        If (result.ACCOUNT_REF.Contains(Chr(255)) Or result.ACCOUNT_REF.Equals(StringTable.GetString(-54304482))) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If

        ' ACCOUNT_TYPE and CURRENCY are raw single bytes (0 to 255), stored without any mapping.
        result.ACCOUNT_TYPE = data(534)
        result.CURRENCY = data(497)
        ' An 8-byte double read as stored. No currency conversion is applied here.
        result.FOREIGN_BALANCE = Sage50FileLayout.ReadDouble(data, 1164)
        result.NAME = Sage50FileLayout.ReadCp1252String(data, 9, 60).Trim

        result.FIRST_SPLIT = Sage50FileLayout.ReadInt32(data, 1797)
        result.LAST_SPLIT = Sage50FileLayout.ReadInt32(data, 1801)
        result.NO_OF_SPLIT = Sage50FileLayout.ReadInt32(data, 1793)
        result.NO_OF_TRAN = Sage50FileLayout.ReadInt32(data, 1785)

        Return result
    End Function

    Friend Function ParseBankRemittance(data As Byte()) As BankRemittanceData
        ' Built in one object initializer. None of the text fields is trimmed here, so each string
        ' may carry the slot's trailing padding. The dates take two bytes each in this layout:
        ' PAYMENT_DATE at 67 is followed by PAYMENT_NO at 69, and DATE at 76 is followed by
        ' INV_REF at 78.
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

    ''' <summary>
    ''' HIGH and LOW are stored as 8-character text, not as binary integers, and both are converted
    ''' the same way.
    ''' </summary>
    Friend Function ParseCategory(data As Byte()) As CategoryFunctions.Category
        Dim result As New CategoryFunctions.Category

        ' A blank slot gives 0. Otherwise Convert.ToInt32 parses the trimmed text, so "  4000  "
        ' gives 4000. Non-numeric text throws FormatException, and a number outside the Int32
        ' range throws OverflowException.
        Dim highString As String = Sage50FileLayout.ReadCp1252String(data, 70, 8).Trim
        If highString = String.Empty Then
            result.HIGH = 0
        Else
            result.HIGH = Convert.ToInt32(highString)
        End If

        ' LOW sits before HIGH in the record: 61 to 68, then one spare byte, then HIGH at 70.
        Dim lowString As String = Sage50FileLayout.ReadCp1252String(data, 61, 8).Trim
        If lowString = String.Empty Then
            result.LOW = 0
        Else
            result.LOW = Convert.ToInt32(lowString)
        End If

        result.NAME = Sage50FileLayout.ReadCp1252String(data, 0, 60).Trim

        Return result
    End Function

    Friend Function ParseCharityFund(data As Byte(), FUNDID As Integer) As CharityFundFunctions.CharityFund
        Dim result As New CharityFundFunctions.CharityFund
        result.FUNDID = FUNDID
        ' A FUNDID of -1 from the caller is rejected before the description is read, so no fund
        ' object exists for it.
        If result.FUNDID = -1 Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If

        result.DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 8, 63).Trim
        Return result
    End Function

    Friend Function ParseChartOfAccounts(data As Byte()) As ChartOfAccountsFunctions.ChartData
        Dim result As New ChartOfAccountsFunctions.ChartData

        ' The account groups repeat every 96 bytes. Each has a 60-character name, and for nine of
        ' them a one-byte index sits 61 bytes after the name. For example, SALES has its name at
        ' 61 and index at 122, PURCHASE 157/218, EXPENSE 253/314, and so on up to CAPITAL_RESERVES
        ' 829/890. NAME_TAXATION at 925 is read with no index.
        result.CHART_NAME = Sage50FileLayout.ReadCp1252String(data, 0, 60).Trim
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
        result.SALES_INDEX = data(122)
        result.CAPITAL_RESERVES_INDEX = data(890)
        result.CURRENT_ASSETS_INDEX = data(602)
        result.CURRENT_LIABILITIES_INDEX = data(698)
        result.EXPENSE_INDEX = data(314)
        result.FIXED_ASSETS_INDEX = data(506)
        result.LONG_TERM_LIABILITIES_INDEX = data(794)
        result.OVERHEADS_INDEX = data(410)
        result.PURCHASE_INDEX = data(218)

        ' A stored value that ReadOADate cannot turn into a date is caught and replaced with 30
        ' December 1899, the zero point of OLE Automation dates. That is the same date an OADate
        ' of 0 gives. The bare Catch swallows any exception from the read, not just conversion
        ' failures.
        Try
            result.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 1021)
        Catch
            result.RECORD_CREATE_DATE = New Date(1899, 12, 30)
        End Try
        ' This 16-bit value follows the create date (1021 to 1028) and the modify date (1029 to
        ' 1036).
        result.RECORD_DELETED = Sage50FileLayout.ReadInt16(data, 1037)
        Try
            result.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 1029)
        Catch
            result.RECORD_MODIFY_DATE = New Date(1899, 12, 30)
        End Try

        Return result
    End Function

    Friend Function ParseCostCode(data() As Byte) As CostCodeFunctions.CostCode
        ' The 32-bit CostCodeID occupies bytes 0 to 3. The 8-character reference starts right
        ' after it at 4, and the description at 13.
        Return New CostCodeFunctions.CostCode With {
            .Reference = Sage50FileLayout.ReadCp1252String(data, 4, 8).Trim,
            .Description = Sage50FileLayout.ReadCp1252String(data, 13, 60).Trim,
            .CostCodeID = Sage50FileLayout.ReadInt32(data, 0)
            }
    End Function

    Friend Function ParseCountry(data As Byte()) As CountryFunctions.Country
        ' COUNTRY_CODE is 2 characters at 31. EU_MEMBER is a 16-bit value at 135, just after the
        ' 100-character VAT_FORMAT slot (34 to 133) and one spare byte.
        Return New CountryFunctions.Country With {
            .COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(data, 31, 2).Trim,
            .COUNTRY_NAME = Sage50FileLayout.ReadCp1252String(data, 0, 30).Trim,
            .EU_MEMBER = Sage50FileLayout.ReadInt16(data, 135),
            .VAT_FORMAT = Sage50FileLayout.ReadCp1252String(data, 34, 100).Trim
            }
    End Function

    Friend Function ParseCurrency(data As Byte()) As CurrencyFunctions.Currency
        ' CODE and SYMBOL are 3-character slots at 31 and 35. EXCHANGE_RATE is the 8-byte double
        ' that follows at 39.
        Return New CurrencyFunctions.Currency With {
            .CODE = Sage50FileLayout.ReadCp1252String(data, 31, 3).Trim,
            .EXCHANGE_RATE = Sage50FileLayout.ReadDouble(data, 39),
            .NAME = Sage50FileLayout.ReadCp1252String(data, 0, 30).Trim,
            .SYMBOL = Sage50FileLayout.ReadCp1252String(data, 35, 3).Trim
            }
    End Function

    ''' <summary>
    ''' Unlike ParseSupplierCode, this reads the account reference from the record itself (the first
    ''' 8 characters). It then checks the reference before reading any other field.
    ''' </summary>
    Friend Function ParseCustomer(data As Byte()) As CustomerFunctions.Customer

        Dim result As New CustomerFunctions.Customer
        result.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 0, 8).Trim
        ' This is the same key test as the other account parsers. A Chr(255) or the StringTable
        ' comparison string throws InvalidRecordException.
        If (result.ACCOUNT_REF.Contains(Chr(255)) Or result.ACCOUNT_REF.Equals(StringTable.GetString(-54304482))) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If

        result.ACCOUNT_ON_HOLD = data(1118)
        result.ACCOUNT_STATUS = Sage50FileLayout.ReadInt16(data, 1687)
        result.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 70, 60).Trim
        result.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 131, 60).Trim
        result.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 192, 60).Trim
        result.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 253, 60).Trim
        result.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 314, 60).Trim
        result.BALANCE = Sage50FileLayout.ReadDouble(data, 4284)
        result.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(data, 927, 30).Trim
        result.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(data, 958, 30).Trim
        result.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(data, 989, 30).Trim
        result.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 375, 30).Trim
        result.COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(data, 2622, 2).Trim
        result.CREDIT_LIMIT = Sage50FileLayout.ReadDouble(data, 1627)
        result.CURRENCY = data(1116)
        result.DEF_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1051, 8).Trim
        result.DEF_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1673)
        result.DEL_NAME = Sage50FileLayout.ReadCp1252String(data, 468, 60).Trim
        result.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 529, 60).Trim
        result.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 590, 60).Trim
        result.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 651, 60).Trim
        result.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 712, 60).Trim
        result.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 773, 60).Trim
        result.DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1671)
        result.DISCOUNT_RATE = Sage50FileLayout.ReadDouble(data, 1659)
        result.DISCOUNT_TYPE = data(1117)
        result.E_MAIL = Sage50FileLayout.ReadCp1252String(data, 1693, 255).Trim
        result.E_MAIL2 = Sage50FileLayout.ReadCp1252String(data, 3162, 255).Trim
        result.E_MAIL3 = Sage50FileLayout.ReadCp1252String(data, 3418, 255).Trim
        result.FIRST_HEADER = Sage50FileLayout.ReadInt32(data, 4640)
        result.INACTIVE_FLAG = data(3751)
        result.LAST_HEADER = Sage50FileLayout.ReadInt32(data, 4644)
        result.NAME = Sage50FileLayout.ReadCp1252String(data, 9, 60).Trim
        result.OVERRIDE_PRODUCT_NOMINAL = data(2641)
        result.OVERRIDE_PRODUCT_TAX = data(1119)
        result.PAYMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1667)
        result.PRICE_LIST_REF = Sage50FileLayout.ReadCp1252String(data, 2598, 8).Trim
        ' The create and modify dates fall back to 30 December 1899 when ReadOADate throws, so one
        ' bad date does not stop the customer from loading.
        Try
            result.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 4637)
        Catch
            result.RECORD_CREATE_DATE = New Date(1899, 12, 30)
        End Try
        Try
            result.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 4645)
        Catch
            result.RECORD_MODIFY_DATE = New Date(1899, 12, 30)
        End Try
        result.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1619)
        result.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1669)
        result.TELEPHONE = Sage50FileLayout.ReadCp1252String(data, 406, 30).Trim
        result.TELEPHONE_2 = Sage50FileLayout.ReadCp1252String(data, 2205, 30).Trim
        result.TRADER_FOREIGN_BALANCE = Sage50FileLayout.ReadDouble(data, 4766)
        result.VAT_REG_NUMBER = Sage50FileLayout.ReadCp1252String(data, 1060, 20).Trim
        result.WWW = Sage50FileLayout.ReadCp1252String(data, 1949, 255).Trim

        result.ACCOUNT_MANAGER = Sage50FileLayout.ReadCp1252String(data, 2500, 60).Trim
        result.CREDIT_LIMIT = Sage50FileLayout.ReadDouble(data, 1627)
        ' The monthly figures form four blocks of twelve doubles in 8-byte steps: INVOICE_MTHn at
        ' 4296+8n, CREDIT_MTHn at 4408+8n, PAYMENT_MTHn at 4520+8n and RECEIPT_MTHn at 4648+8n.
        ' For example, RECEIPT_MTH7 is at 4648+56 = 4704. ParseSupplierCode uses the same offsets.
        result.CREDIT_MTH1 = Sage50FileLayout.ReadDouble(data, 4416)
        result.CREDIT_MTH2 = Sage50FileLayout.ReadDouble(data, 4424)
        result.CREDIT_MTH3 = Sage50FileLayout.ReadDouble(data, 4432)
        result.CREDIT_MTH4 = Sage50FileLayout.ReadDouble(data, 4440)
        result.CREDIT_MTH5 = Sage50FileLayout.ReadDouble(data, 4448)
        result.CREDIT_MTH6 = Sage50FileLayout.ReadDouble(data, 4456)
        result.CREDIT_MTH7 = Sage50FileLayout.ReadDouble(data, 4464)
        result.CREDIT_MTH8 = Sage50FileLayout.ReadDouble(data, 4472)
        result.CREDIT_MTH9 = Sage50FileLayout.ReadDouble(data, 4480)
        result.CREDIT_MTH10 = Sage50FileLayout.ReadDouble(data, 4488)
        result.CREDIT_MTH11 = Sage50FileLayout.ReadDouble(data, 4496)
        result.CREDIT_MTH12 = Sage50FileLayout.ReadDouble(data, 4504)
        result.CREDIT_POSITION = Sage50FileLayout.ReadInt16(data, 2625)
        result.INVOICE_MTH1 = Sage50FileLayout.ReadDouble(data, 4304)
        result.INVOICE_MTH2 = Sage50FileLayout.ReadDouble(data, 4312)
        result.INVOICE_MTH3 = Sage50FileLayout.ReadDouble(data, 4320)
        result.INVOICE_MTH4 = Sage50FileLayout.ReadDouble(data, 4328)
        result.INVOICE_MTH5 = Sage50FileLayout.ReadDouble(data, 4336)
        result.INVOICE_MTH6 = Sage50FileLayout.ReadDouble(data, 4344)
        result.INVOICE_MTH7 = Sage50FileLayout.ReadDouble(data, 4352)
        result.INVOICE_MTH8 = Sage50FileLayout.ReadDouble(data, 4360)
        result.INVOICE_MTH9 = Sage50FileLayout.ReadDouble(data, 4368)
        result.INVOICE_MTH10 = Sage50FileLayout.ReadDouble(data, 4376)
        result.INVOICE_MTH11 = Sage50FileLayout.ReadDouble(data, 4384)
        result.INVOICE_MTH12 = Sage50FileLayout.ReadDouble(data, 4392)
        result.PAYMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1667)
        ' Read as unsigned 16-bit, so its range is 0 to 65535. The neighbouring day counts are
        ' read as signed.
        result.PAYMENT_DUE_FROM = Sage50FileLayout.ReadUInt16(data, 4282)
        result.PAYMENT_MTH1 = Sage50FileLayout.ReadDouble(data, 4528)
        result.PAYMENT_MTH2 = Sage50FileLayout.ReadDouble(data, 4536)
        result.PAYMENT_MTH3 = Sage50FileLayout.ReadDouble(data, 4544)
        result.PAYMENT_MTH4 = Sage50FileLayout.ReadDouble(data, 4552)
        result.PAYMENT_MTH5 = Sage50FileLayout.ReadDouble(data, 4560)
        result.PAYMENT_MTH6 = Sage50FileLayout.ReadDouble(data, 4568)
        result.PAYMENT_MTH7 = Sage50FileLayout.ReadDouble(data, 4576)
        result.PAYMENT_MTH8 = Sage50FileLayout.ReadDouble(data, 4584)
        result.PAYMENT_MTH9 = Sage50FileLayout.ReadDouble(data, 4592)
        result.PAYMENT_MTH10 = Sage50FileLayout.ReadDouble(data, 4600)
        result.PAYMENT_MTH11 = Sage50FileLayout.ReadDouble(data, 4608)
        result.PAYMENT_MTH12 = Sage50FileLayout.ReadDouble(data, 4616)
        result.RECEIPT_MTH1 = Sage50FileLayout.ReadDouble(data, 4656)
        result.RECEIPT_MTH2 = Sage50FileLayout.ReadDouble(data, 4664)
        result.RECEIPT_MTH3 = Sage50FileLayout.ReadDouble(data, 4672)
        result.RECEIPT_MTH4 = Sage50FileLayout.ReadDouble(data, 4680)
        result.RECEIPT_MTH5 = Sage50FileLayout.ReadDouble(data, 4688)
        result.RECEIPT_MTH6 = Sage50FileLayout.ReadDouble(data, 4696)
        result.RECEIPT_MTH7 = Sage50FileLayout.ReadDouble(data, 4704)
        result.RECEIPT_MTH8 = Sage50FileLayout.ReadDouble(data, 4712)
        result.RECEIPT_MTH9 = Sage50FileLayout.ReadDouble(data, 4720)
        result.RECEIPT_MTH10 = Sage50FileLayout.ReadDouble(data, 4728)
        result.RECEIPT_MTH11 = Sage50FileLayout.ReadDouble(data, 4736)
        result.RECEIPT_MTH12 = Sage50FileLayout.ReadDouble(data, 4744)
        result.SALES_REP = Sage50FileLayout.ReadCp1252String(data, 2439, 60).Trim
        result.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1669)

        ' The new_ copies are taken after every read, so they start equal to the values just
        ' loaded.
        result.new_ACCOUNT_REF = result.ACCOUNT_REF
        result.new_NAME = result.NAME
        result.new_INACTIVE_FLAG = result.INACTIVE_FLAG

        ' Set only after all reads have succeeded.
        result.fullyLoaded = True

        Return result
    End Function

    Friend Function ParseDepartment(data As Byte()) As DepartmentFunctions.DepartmentCode
        Dim result As New DepartmentFunctions.DepartmentCode
        ' In this layout the name comes first (4) and DEPT_REF follows at 65. new_DEPT_REF starts
        ' as a copy of the loaded reference.
        result.NAME = Sage50FileLayout.ReadCp1252String(data, 4, 60).Trim
        result.DEPT_REF = Sage50FileLayout.ReadCp1252String(data, 65, 8).Trim
        result.new_DEPT_REF = result.DEPT_REF
        Return result
    End Function

    Friend Function ParseFinancialBudget(data As Byte(), NominalRefn As String) As FinancialBudgetFunctions.FinancialBudget
        Dim result As New FinancialBudgetFunctions.FinancialBudget
        ' The stored values keep their sign here. Actual and Budget below hold the rounded
        ' magnitudes.
        result.PersistedActual = Sage50FileLayout.ReadDouble(data, 25)
        result.PersistedBudget = Sage50FileLayout.ReadDouble(data, 15)
        result.DepartmentID = Sage50FileLayout.ReadInt32(data, 9)
        result.NomCategory = data(41)
        result.NominalRefn = NominalRefn
        result.Period = Sage50FileLayout.ReadInt16(data, 23)
        result.Year = Sage50FileLayout.ReadInt16(data, 13)

        ' Math.Abs drops the sign, so stored values of 250.375 and -250.375 both give 250.375. The
        ' signed originals stay in PersistedActual and PersistedBudget.
        result.Actual = Math.Abs(result.PersistedActual)
        result.Budget = Math.Abs(result.PersistedBudget)

        ' Math.Round without a mode rounds half to even. So 250.375 becomes 250.38, while 250.125
        ' becomes 250.12.
        result.Actual = Math.Round(result.Actual, 2)
        result.Budget = Math.Round(result.Budget, 2)

        Return result
    End Function

    ''' <summary>
    ''' Create a new GoodsReceivedNote object from the supplied raw data
    ''' </summary>
    ''' <param name="REFERENCE">The REFERENCE property for the new GoodsReceivedNote object</param>
    ''' <param name="data">The data buffer to extract the GoodsReceivedNote object from</param>
    ''' <returns>A GoodsReceivedNote object</returns>
    Friend Function ParseGoodsReceivedNote(REFERENCE As String, data() As Byte, isPlant As Boolean) As GoodsNoteFunctions.GoodsReceivedNote
        ' ORDER_NO, GOODS_NO and ITEM_NO are the record's first three 32-bit values, at 0, 8 and 4
        ' respectively by field, that is offsets 0, 4 and 8.
        Dim result As New GoodsNoteFunctions.GoodsReceivedNote
        result.REFERENCE = REFERENCE
        result.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 12, 8).Trim
        result.GOODS_NO = Sage50FileLayout.ReadInt32(data, 4)
        result.GRN_NEXT = Sage50FileLayout.ReadInt32(data, 178)
        result.GRN_PREV = Sage50FileLayout.ReadInt32(data, 182)
        result.ITEM_NO = Sage50FileLayout.ReadInt32(data, 8)
        result.ORDER_NO = Sage50FileLayout.ReadInt32(data, 0)
        ' Unsigned 16-bit at 21, between ACCOUNT_REF (12 to 19) and STOCK_CODE at 23.
        result.POP_ITEM_NO = Sage50FileLayout.ReadUInt16(data, 21)
        ' POSTED_DATE uses the same 30 December 1899 fallback as the OADate fields when ReadDate
        ' throws.
        Try
            result.POSTED_DATE = Sage50FileLayout.ReadDate(data, 136)
        Catch
            result.POSTED_DATE = New Date(1899, 12, 30)
        End Try
        result.QTY_AMOUNT = Sage50FileLayout.ReadDouble(data, 138)
        result.QTY_BALANCE = Sage50FileLayout.ReadDouble(data, 170)
        result.QTY_ORDERED = Sage50FileLayout.ReadDouble(data, 146)
        result.QTY_RECEIVED = Sage50FileLayout.ReadDouble(data, 162)
        result.QTY_TO_DELIVER = Sage50FileLayout.ReadDouble(data, 154)
        result.STOCK_CODE = Sage50FileLayout.ReadCp1252String(data, 23, 30).Trim
        result.STOCK_DESC = Sage50FileLayout.ReadCp1252String(data, 54, 60).Trim
        result.SUPPLIER_GRN = Sage50FileLayout.ReadCp1252String(data, 115, 20).Trim

        Try
            result.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 206)
        Catch
            result.RECORD_CREATE_DATE = New Date(1899, 12, 30)
        End Try
        Try
            result.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 214)
        Catch
            result.RECORD_MODIFY_DATE = New Date(1899, 12, 30)
        End Try

        ' Builds a key from the three numbers, zero-padded to 7, 8 and 8 digits, with ITEM_NO
        ' reduced by one. For ORDER_NO 42, GOODS_NO 7 and ITEM_NO 3 this gives "0000042" &
        ' "00000007" & "00000002" = "00000420000000700000002". PadLeft never truncates, so a
        ' longer number lengthens the key. ITEM_NO 0 yields "000000-1".
        result.REFERENCE = CStr(result.ORDER_NO).PadLeft(7, "0"c) _
            & CStr(result.GOODS_NO).PadLeft(8, "0"c) _
            & CStr(result.ITEM_NO - 1).PadLeft(8, "0"c)

        Return result
    End Function

    ''' <summary>
    '''  Create a HeaderData object from the raw data
    ''' </summary>
    ''' <param name="ACCOUNT_REF">The ACCOUNT_REF property for the HeaderData object</param>
    ''' <param name="data">The raw data to extract the HeaderData object from</param>
    ''' <returns>A HeaderData object</returns>
    Friend Function ParseHeaderData(ACCOUNT_REF As String, data() As Byte) As HeaderData
        ' ACCOUNT_REF comes from the caller. Everything else is read from the record, and the
        ' derived fields at the end are computed from those reads.
        Dim result As New HeaderData
        result.ACCOUNT_REF = ACCOUNT_REF
        result.AMOUNT_PAID = Sage50FileLayout.ReadDouble(data, 168)
        result.BANK_CODE = Sage50FileLayout.ReadCp1252String(data, 10, 8).Trim
        result.DATE = Sage50FileLayout.ReadDate(data, 148)
        result.DATE_DUE = Sage50FileLayout.ReadDate(data, 241)
        result.DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 236)
        result.DETAILS = Sage50FileLayout.ReadCp1252String(data, 50, 60).Trim
        result.FIRST_SPLIT = Sage50FileLayout.ReadInt32(data, 204)
        result.FOREIGN_AMOUNT_PAID = Sage50FileLayout.ReadDouble(data, 192)
        result.FOREIGN_NET_AMOUNT = Sage50FileLayout.ReadDouble(data, 176)
        result.FOREIGN_RATE = Sage50FileLayout.ReadDouble(data, 345)
        result.FOREIGN_TAX_AMOUNT = Sage50FileLayout.ReadDouble(data, 184)
        result.INV_REF = Sage50FileLayout.ReadCp1252String(data, 19, 30).Trim
        result.ISP_REFERENCE = Sage50FileLayout.ReadInt32(data, 665)
        result.NET_AMOUNT = Sage50FileLayout.ReadDouble(data, 152)
        ' These record numbers are copied as stored 32-bit values. This parser does not follow
        ' them.
        result.NEXT_ACCOUNT = Sage50FileLayout.ReadInt32(data, 216)
        result.NEXT_BANK = Sage50FileLayout.ReadInt32(data, 224)
        result.PREV_ACCOUNT = Sage50FileLayout.ReadInt32(data, 220)
        result.PREV_BANK = Sage50FileLayout.ReadInt32(data, 228)
        ' There is no try/catch here, so a value that ReadOADate rejects propagates out of
        ' ParseHeaderData.
        result.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 759)
        result.TAX_AMOUNT = Sage50FileLayout.ReadDouble(data, 160)
        result.UNIQUE_REF = Sage50FileLayout.ReadInt32(data, 200)
        result.username = Sage50FileLayout.ReadCp1252String(data, 115, 32).Trim

        ' The first byte is the transaction type code. HeaderData.sdoIntegerToType maps it to a
        ' label, and that label's type and name are copied. ParseSplitData and
        ' ParseTransactionRecord use the same mapping on their own first byte.
        result.typeAsSdoInteger = data(0)
        Dim typeLabel As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(result.typeAsSdoInteger)
        result.type = typeLabel.type
        result.typeName = typeLabel.name

        ' The amount still owed is net plus tax minus paid. For example, 100 + 20 - 50 = 70, and
        ' an overpayment gives a negative value. The foreign amount is derived in the same way
        ' from the foreign-currency fields.
        result.outstandingAmount = result.NET_AMOUNT + result.TAX_AMOUNT - result.AMOUNT_PAID
        result.outstandingAmountForeign = result.FOREIGN_NET_AMOUNT + result.FOREIGN_TAX_AMOUNT - result.FOREIGN_AMOUNT_PAID
        ' Date.Now includes the time of day, and CInt rounds half to even. So a DATE three days
        ' ago, read at 18:00, gives 3.75 and becomes 4, while exactly 2.5 becomes 2. The value is
        ' fixed when parsing happens and is negative for future dates.
        result.numberOfDaysOutstanding = CInt((Date.Now - result.DATE).TotalDays)

        Return result
    End Function

    ''' <summary>
    ''' Create a new Invoice object from the supplied raw data
    ''' </summary>
    ''' <param name="INVOICE_NUMBER">The INVOICE_NUMBER property for the new Invoice object</param>
    ''' <param name="data">The data buffer to extract the Invoice object from</param>
    ''' <param name="dataOnly">Set to TRUE to omit line items</param>
    ''' <returns>An Invoice object</returns>
    Friend Function ParseSalesInvoice(INVOICE_NUMBER As Integer, data() As Byte, dataOnly As Boolean) As SalesInvoiceFunctions.Invoice
        Dim result As New SalesInvoiceFunctions.Invoice

        ' The invoice number comes from the caller and is copied into both number fields. No field
        ' of the record is read for it.
        result.INVOICE_NUMBER = INVOICE_NUMBER
        result.INVOICE_NUMBER_FOR_INVOICES = INVOICE_NUMBER

        ' Sales invoices, sales orders and purchase orders share this header layout. The account
        ' is at 4 and the name at 13. Five address lines run from 74 in 61-byte steps, the
        ' delivery name is at 379, and the delivery lines run from 440.
        result.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 4, 8).Trim
        result.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 74, 60).Trim
        result.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 135, 60).Trim
        result.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 196, 60).Trim
        result.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 257, 60).Trim
        result.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 318, 60).Trim
        result.AMOUNT_PREPAID = Sage50FileLayout.ReadDouble(data, 1277)
        result.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(data, 1943, 30).Trim
        result.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(data, 1974, 30).Trim
        result.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(data, 2005, 30).Trim
        result.BANK_CODE = Sage50FileLayout.ReadCp1252String(data, 1171, 8).Trim
        result.BASE_AMOUNT_PAID = Sage50FileLayout.ReadDouble(data, 1333)
        result.BASE_CARR_NET = Sage50FileLayout.ReadDouble(data, 1341)
        result.BASE_CARR_TAX = Sage50FileLayout.ReadDouble(data, 1349)
        result.BASE_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1785)
        result.BASE_SETT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1325)
        result.BASE_TOT_NET = Sage50FileLayout.ReadDouble(data, 1309)
        result.BASE_TOT_TAX = Sage50FileLayout.ReadDouble(data, 1317)
        result.CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1373)
        result.CARR_NET = Sage50FileLayout.ReadDouble(data, 1285)
        result.CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1162, 8).Trim
        result.CARR_TAX = Sage50FileLayout.ReadDouble(data, 1293)
        result.CARR_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1371)
        result.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 745, 30).Trim
        ' The currency is a single byte, so ids range from 0 to 255.
        result.CURRENCYID = data(1420)
        result.CUST_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1301)
        result.CUST_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(data, 856, 60).Trim
        result.CUST_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(data, 917, 30).Trim
        result.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 440, 60).Trim
        result.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 501, 60).Trim
        result.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 562, 60).Trim
        result.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 623, 60).Trim
        result.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 684, 60).Trim
        result.DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 1458)
        result.DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(data, 379, 60).Trim
        result.DISCOUNT_COMMENT1 = Sage50FileLayout.ReadCp1252String(data, 1663, 60).Trim
        result.DISCOUNT_COMMENT2 = Sage50FileLayout.ReadCp1252String(data, 1724, 60).Trim
        result.DISCOUNT_TYPE = data(1251)
        result.EURO_GROSS = Sage50FileLayout.ReadDouble(data, 1422)
        result.EURO_RATE = Sage50FileLayout.ReadDouble(data, 1430)
        result.EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(data, 1454)

        ' FIRST_ITEM is set well before the line-item loader runs at the end of the method. The
        ' loader is handed this object.
        result.FIRST_ITEM = Sage50FileLayout.ReadInt32(data, 1383)

        result.FOREIGN_GROSS = Sage50FileLayout.ReadDouble(data, 1438)
        result.FOREIGN_RATE = Sage50FileLayout.ReadDouble(data, 1446)
        result.GDN_NUMBER = Sage50FileLayout.ReadInt32(data, 1939)
        result.GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1377)
        result.INVOICE_DATE = Sage50FileLayout.ReadDate(data, 1365)
        result.INVOICE_TYPE_CODE = data(1250)
        result.ITEMS_NET = Sage50FileLayout.ReadDouble(data, 1253)
        result.ITEMS_TAX = Sage50FileLayout.ReadDouble(data, 1261)
        result.LAST_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1538)
        result.NAME = Sage50FileLayout.ReadCp1252String(data, 13, 60).Trim
        result.NETVALUE_DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 1602, 60).Trim
        result.NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1586)
        result.NETVALUE_DISCOUNT_PERCENT = Sage50FileLayout.ReadDouble(data, 1594)
        result.NOTES_1 = Sage50FileLayout.ReadCp1252String(data, 948, 60).Trim
        result.NOTES_2 = Sage50FileLayout.ReadCp1252String(data, 1009, 60).Trim
        result.NOTES_3 = Sage50FileLayout.ReadCp1252String(data, 1070, 60).Trim
        ' For an invoice, the 7-character slot at 787 is ORDER_NUMBER. The order parsers read the
        ' same slot as INVOICE_NUMBER, and byte 1250 as ORDER_TYPE instead of INVOICE_TYPE_CODE.
        result.ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(data, 787, 7).Trim
        result.PAYMENT_DUE_DATE = Sage50FileLayout.ReadDate(data, 2036)
        result.PAYMENT_REF = Sage50FileLayout.ReadCp1252String(data, 1131, 30).Trim
        result.PAYMENT_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1526)
        result.PAYMENT_TYPE = data(1252)

        ' PRINTED_CODE, POSTED_CODE and STATUS are the consecutive raw bytes 2038, 2039 and 2040.
        result.POSTED_CODE = data(2039)
        result.PRINTED_CODE = data(2038)

        ' The same 30 December 1899 fallback applies when ReadOADate throws, for both record
        ' dates.
        Try
            result.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 2059)
        Catch
            result.RECORD_CREATE_DATE = New Date(1899, 12, 30)
        End Try
        Try
            result.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 2067)
        Catch
            result.RECORD_MODIFY_DATE = New Date(1899, 12, 30)
        End Try

        result.SEND_VIA_EMAIL = data(1574)
        result.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1269)
        result.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1367)
        result.STATUS = data(2040)
        result.TAKEN_BY = Sage50FileLayout.ReadCp1252String(data, 795, 60).Trim
        result.UNALLOCATED_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1530)

        ' Line items
        If Not dataOnly Then
            ' This runs only when dataOnly is False, and only after every header field is set,
            ' because the loader receives the finished invoice. The second argument is passed as
            ' Nothing. With dataOnly True, lineItems keeps whatever value the Invoice type starts
            ' with.
            result.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(result, Nothing)
        End If

        Return result
    End Function

    Friend Function ParseLineItem(data As Byte(), documentType As LedgerDocumentFunctions.SageDocumentType) As LineItemFunctions.LineItem
        Dim result As New LineItemFunctions.LineItem
        ' documentType comes from the caller and changes exactly one read below: QTY_INVOICED.
        result.documentType = documentType

        result.ADD_DISC_RATE = Sage50FileLayout.ReadDouble(data, 348)
        result.BASE_FULL_NET = Sage50FileLayout.ReadDouble(data, 356)
        result.BASE_NET = Sage50FileLayout.ReadDouble(data, 364)
        result.BASE_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 556)
        result.BASE_TAX = Sage50FileLayout.ReadDouble(data, 372)
        result.COMMENT_1 = Sage50FileLayout.ReadCp1252String(data, 92, 60).Trim
        result.COMMENT_2 = Sage50FileLayout.ReadCp1252String(data, 153, 60).Trim
        result.COST_CODE_ID = Sage50FileLayout.ReadInt32(data, 510)
        result.DELIVERY_DATE = Sage50FileLayout.ReadDate(data, 287)
        result.DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 390)
        result.DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 31, 60).Trim
        result.DISCOUNT_AMOUNT = Sage50FileLayout.ReadDouble(data, 279)
        result.DISCOUNT_RATE = Sage50FileLayout.ReadDouble(data, 271)
        result.DUE_DATE = Sage50FileLayout.ReadDate(data, 538)
        result.EXT_ORDER_LINE_REF = Sage50FileLayout.ReadInt32(data, 502)
        result.EXT_ORDER_REF = Sage50FileLayout.ReadCp1252String(data, 471, 30).Trim
        result.FULL_NET_AMOUNT = Sage50FileLayout.ReadDouble(data, 324)
        result.FUND_NUMBER = Sage50FileLayout.ReadInt32(data, 534)
        ' INVOICE_NUMBER and ITEM_NUMBER are read from the line record itself, independent of the
        ' document passed to the loader.
        result.INVOICE_NUMBER = Sage50FileLayout.ReadInt32(data, 305)
        result.ITEM_NUMBER = Sage50FileLayout.ReadInt16(data, 309)
        result.ITEMID = Sage50FileLayout.ReadInt32(data, 540)
        result.JOB_REFERENCE = Sage50FileLayout.ReadCp1252String(data, 402, 60).Trim
        result.NET_AMOUNT = Sage50FileLayout.ReadDouble(data, 332)
        result.NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 544)
        result.NEXT_ITEM = Sage50FileLayout.ReadInt32(data, 398)
        result.NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(data, 380, 8).Trim
        result.OFFSET = Sage50FileLayout.ReadInt32(data, 312)
        result.PREV_ITEM = Sage50FileLayout.ReadInt32(data, 394)
        result.PROJECT_ID = Sage50FileLayout.ReadInt32(data, 506)
        result.QTY_ALLOCATED = Sage50FileLayout.ReadDouble(data, 231)
        result.QTY_DELIVERED = Sage50FileLayout.ReadDouble(data, 239)
        result.QTY_DESPATCH = Sage50FileLayout.ReadDouble(data, 247)
        result.QTY_INTRASTAT_CONFIRMED = Sage50FileLayout.ReadDouble(data, 289)
        If documentType = LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER Then
            ' Only PURCHASE_ORDER lines read QTY_INVOICED at 463. For every other document type
            ' the field keeps its default.
            result.QTY_INVOICED = Sage50FileLayout.ReadDouble(data, 463)
        End If
        result.QTY_ORDER = Sage50FileLayout.ReadDouble(data, 223)
        result.SERVICE_FLAG = data(311)
        result.SERVICE_ITEM_LINES = Sage50FileLayout.ReadInt32(data, 287)
        result.STOCK_CODE = Sage50FileLayout.ReadCp1252String(data, 0, 30).Trim
        result.TAX_AMOUNT = Sage50FileLayout.ReadDouble(data, 340)
        result.TAX_CODE = Sage50FileLayout.ReadInt16(data, 392)
        result.TAX_FLAG = data(389)
        result.TAX_RATE = Sage50FileLayout.ReadDouble(data, 316)
        result.UNIT_OF_SALE = Sage50FileLayout.ReadCp1252String(data, 214, 8).Trim
        result.UNIT_PRICE = Sage50FileLayout.ReadDouble(data, 255)

        ' A positive OFFSET triggers a separate lookup of the service item text through
        ' LineItem.getServiceItemText. Zero or negative leaves serviceItemText unset.
        If result.OFFSET > 0 Then
            result.serviceItemText = LineItemFunctions.LineItem.getServiceItemText(result.OFFSET)
        End If

        ' The sum is rounded to two decimals, half to even. For example, NET 99.99 plus TAX 19.998
        ' is 119.988, which is stored as 119.99.
        result.grossAmount = Math.Round(result.NET_AMOUNT + result.TAX_AMOUNT, 2)
        ' Marks the line as read from the data file, as opposed to one built in memory.
        result.existsInAccounts = True

        Return result
    End Function

    ''' <summary>
    '''  Create a NominalCode object from the raw data
    ''' </summary>
    ''' <param name="data">The raw data to extract the NominalCode from</param>
    ''' <param name="ACCOUNT_REF">The ACCOUNT_REF property for the NominalCode </param>
    ''' <returns>A NominalCode object</returns>
    Friend Function ParseNominalCode(data() As Byte, ACCOUNT_REF As String, delegator As ZenneRo.Constants.ConnectionMode) As NominalFunctions.NominalCode
        Dim result As New NominalFunctions.NominalCode

        ' The reference comes from the caller. delegator is used only if the account proves to be
        ' a bank account.
        result.ACCOUNT_REF = ACCOUNT_REF
        If (result.ACCOUNT_REF.Contains(Chr(255)) Or result.ACCOUNT_REF.Equals(StringTable.GetString(-54304482))) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If

        result.ACCOUNT_TYPE = data(91)
        ' The balance, credit and debit blocks each hold fourteen doubles (brought forward, twelve
        ' months, future) in 8-byte steps: BALANCE_MTHn at 787+8n, CREDIT_MTHn at 899+8n and
        ' DEBIT_MTHn at 1011+8n. For example, DEBIT_MTH5 is at 1011+40 = 1051. BALANCE itself sits
        ' just before them at 779.
        result.BALANCE = Sage50FileLayout.ReadDouble(data, 779)
        result.BALANCE_BF = Sage50FileLayout.ReadDouble(data, 787)
        result.BALANCE_MTH1 = Sage50FileLayout.ReadDouble(data, 795)
        result.BALANCE_MTH2 = Sage50FileLayout.ReadDouble(data, 803)
        result.BALANCE_MTH3 = Sage50FileLayout.ReadDouble(data, 811)
        result.BALANCE_MTH4 = Sage50FileLayout.ReadDouble(data, 819)
        result.BALANCE_MTH5 = Sage50FileLayout.ReadDouble(data, 827)
        result.BALANCE_MTH6 = Sage50FileLayout.ReadDouble(data, 835)
        result.BALANCE_MTH7 = Sage50FileLayout.ReadDouble(data, 843)
        result.BALANCE_MTH8 = Sage50FileLayout.ReadDouble(data, 851)
        result.BALANCE_MTH9 = Sage50FileLayout.ReadDouble(data, 859)
        result.BALANCE_MTH10 = Sage50FileLayout.ReadDouble(data, 867)
        result.BALANCE_MTH11 = Sage50FileLayout.ReadDouble(data, 875)
        result.BALANCE_MTH12 = Sage50FileLayout.ReadDouble(data, 883)
        result.BALANCE_FUTURE = Sage50FileLayout.ReadDouble(data, 891)
        result.CREDIT_BF = Sage50FileLayout.ReadDouble(data, 899)
        result.CREDIT_MTH1 = Sage50FileLayout.ReadDouble(data, 907)
        result.CREDIT_MTH2 = Sage50FileLayout.ReadDouble(data, 915)
        result.CREDIT_MTH3 = Sage50FileLayout.ReadDouble(data, 923)
        result.CREDIT_MTH4 = Sage50FileLayout.ReadDouble(data, 931)
        result.CREDIT_MTH5 = Sage50FileLayout.ReadDouble(data, 939)
        result.CREDIT_MTH6 = Sage50FileLayout.ReadDouble(data, 947)
        result.CREDIT_MTH7 = Sage50FileLayout.ReadDouble(data, 955)
        result.CREDIT_MTH8 = Sage50FileLayout.ReadDouble(data, 963)
        result.CREDIT_MTH9 = Sage50FileLayout.ReadDouble(data, 971)
        result.CREDIT_MTH10 = Sage50FileLayout.ReadDouble(data, 979)
        result.CREDIT_MTH11 = Sage50FileLayout.ReadDouble(data, 987)
        result.CREDIT_MTH12 = Sage50FileLayout.ReadDouble(data, 995)
        result.CREDIT_FUTURE = Sage50FileLayout.ReadDouble(data, 1003)
        result.DEBIT_BF = Sage50FileLayout.ReadDouble(data, 1011)
        result.DEBIT_MTH1 = Sage50FileLayout.ReadDouble(data, 1019)
        result.DEBIT_MTH2 = Sage50FileLayout.ReadDouble(data, 1027)
        result.DEBIT_MTH3 = Sage50FileLayout.ReadDouble(data, 1035)
        result.DEBIT_MTH4 = Sage50FileLayout.ReadDouble(data, 1043)
        result.DEBIT_MTH5 = Sage50FileLayout.ReadDouble(data, 1051)
        result.DEBIT_MTH6 = Sage50FileLayout.ReadDouble(data, 1059)
        result.DEBIT_MTH7 = Sage50FileLayout.ReadDouble(data, 1067)
        result.DEBIT_MTH8 = Sage50FileLayout.ReadDouble(data, 1075)
        result.DEBIT_MTH9 = Sage50FileLayout.ReadDouble(data, 1083)
        result.DEBIT_MTH10 = Sage50FileLayout.ReadDouble(data, 1091)
        result.DEBIT_MTH11 = Sage50FileLayout.ReadDouble(data, 1099)
        result.DEBIT_MTH12 = Sage50FileLayout.ReadDouble(data, 1107)
        result.DEBIT_FUTURE = Sage50FileLayout.ReadDouble(data, 1115)
        ' There are five prior years of twelve doubles each, 96 bytes per year. PRIOR_YRk_MTHn
        ' (with plain PRIOR_YR as k = 1) is at 93 + 96(k-1) + 8(n-1). For k = 3, n = 4 that gives
        ' 93 + 192 + 24 = 309. The twelve budget months follow at 573 + 8(n-1).
        result.PRIOR_YR_MTH1 = Sage50FileLayout.ReadDouble(data, 93)
        result.PRIOR_YR_MTH2 = Sage50FileLayout.ReadDouble(data, 101)
        result.PRIOR_YR_MTH3 = Sage50FileLayout.ReadDouble(data, 109)
        result.PRIOR_YR_MTH4 = Sage50FileLayout.ReadDouble(data, 117)
        result.PRIOR_YR_MTH5 = Sage50FileLayout.ReadDouble(data, 125)
        result.PRIOR_YR_MTH6 = Sage50FileLayout.ReadDouble(data, 133)
        result.PRIOR_YR_MTH7 = Sage50FileLayout.ReadDouble(data, 141)
        result.PRIOR_YR_MTH8 = Sage50FileLayout.ReadDouble(data, 149)
        result.PRIOR_YR_MTH9 = Sage50FileLayout.ReadDouble(data, 157)
        result.PRIOR_YR_MTH10 = Sage50FileLayout.ReadDouble(data, 165)
        result.PRIOR_YR_MTH11 = Sage50FileLayout.ReadDouble(data, 173)
        result.PRIOR_YR_MTH12 = Sage50FileLayout.ReadDouble(data, 181)
        result.PRIOR_YR2_MTH1 = Sage50FileLayout.ReadDouble(data, 189)
        result.PRIOR_YR2_MTH2 = Sage50FileLayout.ReadDouble(data, 197)
        result.PRIOR_YR2_MTH3 = Sage50FileLayout.ReadDouble(data, 205)
        result.PRIOR_YR2_MTH4 = Sage50FileLayout.ReadDouble(data, 213)
        result.PRIOR_YR2_MTH5 = Sage50FileLayout.ReadDouble(data, 221)
        result.PRIOR_YR2_MTH6 = Sage50FileLayout.ReadDouble(data, 229)
        result.PRIOR_YR2_MTH7 = Sage50FileLayout.ReadDouble(data, 237)
        result.PRIOR_YR2_MTH8 = Sage50FileLayout.ReadDouble(data, 245)
        result.PRIOR_YR2_MTH9 = Sage50FileLayout.ReadDouble(data, 253)
        result.PRIOR_YR2_MTH10 = Sage50FileLayout.ReadDouble(data, 261)
        result.PRIOR_YR2_MTH11 = Sage50FileLayout.ReadDouble(data, 269)
        result.PRIOR_YR2_MTH12 = Sage50FileLayout.ReadDouble(data, 277)
        result.PRIOR_YR3_MTH1 = Sage50FileLayout.ReadDouble(data, 285)
        result.PRIOR_YR3_MTH2 = Sage50FileLayout.ReadDouble(data, 293)
        result.PRIOR_YR3_MTH3 = Sage50FileLayout.ReadDouble(data, 301)
        result.PRIOR_YR3_MTH4 = Sage50FileLayout.ReadDouble(data, 309)
        result.PRIOR_YR3_MTH5 = Sage50FileLayout.ReadDouble(data, 317)
        result.PRIOR_YR3_MTH6 = Sage50FileLayout.ReadDouble(data, 325)
        result.PRIOR_YR3_MTH7 = Sage50FileLayout.ReadDouble(data, 333)
        result.PRIOR_YR3_MTH8 = Sage50FileLayout.ReadDouble(data, 341)
        result.PRIOR_YR3_MTH9 = Sage50FileLayout.ReadDouble(data, 349)
        result.PRIOR_YR3_MTH10 = Sage50FileLayout.ReadDouble(data, 357)
        result.PRIOR_YR3_MTH11 = Sage50FileLayout.ReadDouble(data, 365)
        result.PRIOR_YR3_MTH12 = Sage50FileLayout.ReadDouble(data, 373)
        result.PRIOR_YR4_MTH1 = Sage50FileLayout.ReadDouble(data, 381)
        result.PRIOR_YR4_MTH2 = Sage50FileLayout.ReadDouble(data, 389)
        result.PRIOR_YR4_MTH3 = Sage50FileLayout.ReadDouble(data, 397)
        result.PRIOR_YR4_MTH4 = Sage50FileLayout.ReadDouble(data, 405)
        result.PRIOR_YR4_MTH5 = Sage50FileLayout.ReadDouble(data, 413)
        result.PRIOR_YR4_MTH6 = Sage50FileLayout.ReadDouble(data, 421)
        result.PRIOR_YR4_MTH7 = Sage50FileLayout.ReadDouble(data, 429)
        result.PRIOR_YR4_MTH8 = Sage50FileLayout.ReadDouble(data, 437)
        result.PRIOR_YR4_MTH9 = Sage50FileLayout.ReadDouble(data, 445)
        result.PRIOR_YR4_MTH10 = Sage50FileLayout.ReadDouble(data, 453)
        result.PRIOR_YR4_MTH11 = Sage50FileLayout.ReadDouble(data, 461)
        result.PRIOR_YR4_MTH12 = Sage50FileLayout.ReadDouble(data, 469)
        result.PRIOR_YR5_MTH1 = Sage50FileLayout.ReadDouble(data, 477)
        result.PRIOR_YR5_MTH2 = Sage50FileLayout.ReadDouble(data, 485)
        result.PRIOR_YR5_MTH3 = Sage50FileLayout.ReadDouble(data, 493)
        result.PRIOR_YR5_MTH4 = Sage50FileLayout.ReadDouble(data, 501)
        result.PRIOR_YR5_MTH5 = Sage50FileLayout.ReadDouble(data, 509)
        result.PRIOR_YR5_MTH6 = Sage50FileLayout.ReadDouble(data, 517)
        result.PRIOR_YR5_MTH7 = Sage50FileLayout.ReadDouble(data, 525)
        result.PRIOR_YR5_MTH8 = Sage50FileLayout.ReadDouble(data, 533)
        result.PRIOR_YR5_MTH9 = Sage50FileLayout.ReadDouble(data, 541)
        result.PRIOR_YR5_MTH10 = Sage50FileLayout.ReadDouble(data, 549)
        result.PRIOR_YR5_MTH11 = Sage50FileLayout.ReadDouble(data, 557)
        result.PRIOR_YR5_MTH12 = Sage50FileLayout.ReadDouble(data, 565)
        result.BUDGET_MTH1 = Sage50FileLayout.ReadDouble(data, 573)
        result.BUDGET_MTH2 = Sage50FileLayout.ReadDouble(data, 581)
        result.BUDGET_MTH3 = Sage50FileLayout.ReadDouble(data, 589)
        result.BUDGET_MTH4 = Sage50FileLayout.ReadDouble(data, 597)
        result.BUDGET_MTH5 = Sage50FileLayout.ReadDouble(data, 605)
        result.BUDGET_MTH6 = Sage50FileLayout.ReadDouble(data, 613)
        result.BUDGET_MTH7 = Sage50FileLayout.ReadDouble(data, 621)
        result.BUDGET_MTH8 = Sage50FileLayout.ReadDouble(data, 629)
        result.BUDGET_MTH9 = Sage50FileLayout.ReadDouble(data, 637)
        result.BUDGET_MTH10 = Sage50FileLayout.ReadDouble(data, 645)
        result.BUDGET_MTH11 = Sage50FileLayout.ReadDouble(data, 653)
        result.BUDGET_MTH12 = Sage50FileLayout.ReadDouble(data, 661)

        result.FIRST_SPLIT = Sage50FileLayout.ReadInt32(data, 1127)
        result.LAST_SPLIT = Sage50FileLayout.ReadInt32(data, 1131)
        result.NAME = Sage50FileLayout.ReadCp1252String(data, 9, 60).Trim
        ' This record supplies no inactive flag, so it is fixed at 0, and new_INACTIVE_FLAG copies
        ' that 0 below.
        result.INACTIVE_FLAG = 0

        ' Only bank-type accounts trigger BankCode.findByAccountRef, which gets the same reference
        ' and the caller's connection mode. Any other type leaves bankRecord unset. As a result,
        ' parsing a bank nominal record also depends on the bank lookup.
        If result.ACCOUNT_TYPE = NominalFunctions.NominalAccountType.sdoTypeBank Then
            result.bankRecord = BankFunctions.BankCode.findByAccountRef(result.ACCOUNT_REF, delegator, True)
        End If

        result.new_ACCOUNT_REF = result.ACCOUNT_REF
        result.new_NAME = result.NAME
        result.new_INACTIVE_FLAG = result.INACTIVE_FLAG

        Return result
    End Function

    Friend Function ParsePrice(data As Byte(), reference As String) As Price
        Dim result As New Price
        result.reference = reference
        ' This is the same Chr(255) and StringTable comparison test as the account parsers,
        ' applied to the price reference before any field is read.
        If (result.reference.Contains(Chr(255)) Or result.reference.Equals(StringTable.GetString(-54304482))) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If

        result.discountType = data(81)
        result.extRef = Sage50FileLayout.ReadCp1252String(data, 41, 8).Trim
        result.rounderAdjustment = Sage50FileLayout.ReadDouble(data, 111)
        result.rounderDirection = data(102)
        result.rounderMethod = data(101)
        result.rounderMultipleOf = Sage50FileLayout.ReadDouble(data, 103)
        result.stockCode = Sage50FileLayout.ReadCp1252String(data, 50, 30).Trim
        result.storedPrice = Sage50FileLayout.ReadDouble(data, 93)
        ' type, discountType (81), rounderMethod (101) and rounderDirection (102) are raw single
        ' bytes.
        result.type = data(40)
        result.value = Sage50FileLayout.ReadDouble(data, 85)

        Return result
    End Function

    Friend Function ParsePriceList(data As Byte(), reference As String) As PriceList
        Dim result As New PriceList
        result.reference = reference
        If (result.reference.Contains(Chr(255)) Or result.reference.Equals(StringTable.GetString(-54304482))) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If

        result.currency = data(71)
        ' The first = is assignment and the second is comparison. The flag is True only when byte
        ' 72 is exactly 1, so a value of 2 gives False.
        result.hasStaticPrices = data(72) = 1
        result.name = Sage50FileLayout.ReadCp1252String(data, 10, 60).Trim
        result.type = data(0)

        Return result
    End Function

    Friend Function ParseProductCode(data As Byte(), STOCK_CODE As String) As ProductFunctions.ProductCode
        Dim result As New ProductFunctions.ProductCode
        result.STOCK_CODE = STOCK_CODE
        ' This product check uses a different StringTable comparison string from the account and
        ' price parsers.
        If (result.STOCK_CODE.Contains(Chr(255)) Or result.STOCK_CODE.Equals(StringTable.GetString(-54524460))) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If

        result.ASSEMBLY_LEVEL = Sage50FileLayout.ReadInt16(data, 3875)
        result.AVERAGE_COST_PRICE = Sage50FileLayout.ReadDouble(data, 5453)
        result.CUSTOM_1 = Sage50FileLayout.ReadCp1252String(data, 3954, 60).Trim
        result.CUSTOM_2 = Sage50FileLayout.ReadCp1252String(data, 4015, 60).Trim
        result.CUSTOM_3 = Sage50FileLayout.ReadCp1252String(data, 4076, 60).Trim
        result.DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 3871)
        result.DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 31, 60).Trim
        result.INACTIVE_FLAG = data(5319)
        result.ITEM_TYPE = data(3870)
        result.LINK_LEVEL = Sage50FileLayout.ReadInt16(data, 3877)
        result.LAST_PURCHASE_PRICE = Sage50FileLayout.ReadDouble(data, 5453)
        result.LOCATION = Sage50FileLayout.ReadCp1252String(data, 136, 16).Trim
        result.NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(data, 101, 8).Trim
        result.PURCHASE_NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(data, 5231, 8).Trim
        result.PURCHASE_REF = Sage50FileLayout.ReadCp1252String(data, 110, 8).Trim
        result.QTY_ALLOCATED = Sage50FileLayout.ReadDouble(data, 5485)
        result.QTY_IN_STOCK = Sage50FileLayout.ReadDouble(data, 5469)
        result.QTY_ON_ORDER = Sage50FileLayout.ReadDouble(data, 5477)
        result.SALES_PRICE = Sage50FileLayout.ReadDouble(data, 1734)
        result.STOCK_CAT = Sage50FileLayout.ReadInt16(data, 3879)
        result.SUPPLIER_PART_NUMBER = Sage50FileLayout.ReadCp1252String(data, 119, 16).Trim
        result.TAX_CODE = Sage50FileLayout.ReadInt16(data, 3873)
        result.UNIT_OF_SALE = Sage50FileLayout.ReadCp1252String(data, 92, 8).Trim

        ' A new dictionary is created only when components is Nothing. Dictionary.Add throws
        ' ArgumentException if one of the keys 1 to 50 is already present.
        If result.components Is Nothing Then
            result.components = New Generic.Dictionary(Of Integer, ProductFunctions.BomComponent)
        End If
        result.isBom = False
        ' Reads up to 50 component slots. Code i is 30 characters at 153 + 31(i-1), and its
        ' quantity is a double at 2550 + 8(i-1); slot 3, for example, has its code at 215 and
        ' quantity at 2566. The loop stops at the first blank code, so keys run from 1 to n
        ' without holes and slots after a blank are never read.
        For i As Integer = 1 To 50
            Dim tmpString As String = Sage50FileLayout.ReadCp1252String(data, 153 + ((i - 1) * 31), 30).Trim
            If tmpString = String.Empty Then
                Exit For
            End If
            Dim tmpFloat As Decimal = Sage50FileLayout.ReadDouble(data, 2550 + ((i - 1) * 8))
            result.components.Add(i, New ProductFunctions.BomComponent(tmpString, tmpFloat))
            ' isBom becomes True with the first component added, so it ends True exactly when slot
            ' 1 holds a code.
            If Not result.isBom Then
                If Not tmpString = String.Empty Then
                    result.isBom = True
                End If
            End If
        Next

        ' Builds five tables named Chr(&H40 + i), which gives "A" to "E", each with ten breaks.
        ' Break j of table i uses index (i-1)*10 + (j-1) into two parallel arrays of 50 doubles:
        ' quantities from 1750 and percentages from 2150. Table B, break 3, is index 12, so its
        ' quantity is at 1846 and its percentage at 2246.
        For i As Integer = 1 To 5
            Dim tableName As String = Chr(&H40 + i)
            ' Each table is added before any of its ten breaks is set.
            result.addDiscountTable(tableName)
            For j As Integer = 1 To 10
                Dim priceListIdx As Integer = ((i - 1) * 10) + (j - 1)
                Dim breakQty As Double = Sage50FileLayout.ReadDouble(data, 1750 + (8 * priceListIdx))
                Dim percentage As Double = Sage50FileLayout.ReadDouble(data, 2150 + (8 * priceListIdx))
                result.setDiscountBreak(tableName, j, breakQty, percentage)
            Next
        Next

        ' The new_ copies are taken after every read, so they start equal to the loaded values.
        result.new_STOCK_CODE = result.STOCK_CODE
        result.new_DESCRIPTION = result.DESCRIPTION
        result.new_INACTIVE_FLAG = result.INACTIVE_FLAG

        result.fullyLoaded = True

        Return result
    End Function

    Friend Function ParseProject(data As Byte()) As ProjectFunctions.Project
        Dim result As New ProjectFunctions.Project
        ' ProjectID is the 32-bit value at 0, and the 12-character reference starts at 4.
        result.Reference = Sage50FileLayout.ReadCp1252String(data, 4, 12).Trim
        result.Name = Sage50FileLayout.ReadCp1252String(data, 17, 60).Trim
        result.ProjectID = Sage50FileLayout.ReadInt32(data, 0)
        result.CustomerReference = Sage50FileLayout.ReadCp1252String(data, 342, 8).Trim
        result.Description = Sage50FileLayout.ReadCp1252String(data, 86, 255).Trim
        result.OrderNumber = Sage50FileLayout.ReadCp1252String(data, 351, 30).Trim
        ' The status id sits at 78, and the dates at 82 and 84, so each ReadDate value takes two
        ' bytes here.
        result.StartDate = Sage50FileLayout.ReadDate(data, 82)
        result.EndDate = Sage50FileLayout.ReadDate(data, 84)

        result.ActualCost = Sage50FileLayout.ReadDouble(data, 1230)
        result.CommittedCost = Sage50FileLayout.ReadDouble(data, 1258)
        result.TotalBudget = Sage50FileLayout.ReadDouble(data, 1212)
        result.BilledNet = Sage50FileLayout.ReadDouble(data, 1172)
        result.BilledVAT = Sage50FileLayout.ReadDouble(data, 1180)

        ' A negative status id means no status, and the three Status fields keep their defaults.
        ' Any id of 0 or more goes to ProjectStatus.getProjectStatusById, and the name, reference
        ' and allowPostings are read straight from its result, so that lookup must return an
        ' object.
        Dim statusId As Integer = Sage50FileLayout.ReadInt32(data, 78)
        If statusId >= 0 Then
            Dim status As ProjectStatus = ProjectStatus.getProjectStatusById(statusId)
            result.StatusName = status.name
            result.StatusReference = status.reference
            result.StatusPostings = status.allowPostings
        End If

        Return result
    End Function

    Friend Function ParseProjectStatus(data As Byte()) As ProjectStatus
        ' allowPostings is True for any non-zero 16-bit value at 53, for example 1 or 256.
        Return New ProjectStatus With {
            .id = Sage50FileLayout.ReadInt32(data, 0),
            .reference = Sage50FileLayout.ReadCp1252String(data, 4, 15).Trim,
            .name = Sage50FileLayout.ReadCp1252String(data, 20, 30).Trim,
            .allowPostings = Sage50FileLayout.ReadUInt16(data, 53) <> 0
            }
    End Function

    Friend Function ParseProjectRecord(data As Byte()) As SageTransaction
        ' Project records are parsed as journal lines by SageRecordParser2.ParseJournalLine.
        ' Nothing else is done with them here.
        Return SageRecordParser2.ParseJournalLine(data)
    End Function

    Friend Function ParseProjectTransaction(data As Byte()) As ProjectTransaction
        ' Handed straight to SageRecordParser2.ParseProjectTransaction.
        Return SageRecordParser2.ParseProjectTransaction(data)
    End Function

    ''' <summary>
    ''' Create a new PurchaseOrder object from the supplied raw data
    ''' </summary>
    ''' <param name="ORDER_NUMBER">The ORDER_NUMBER property for the new PurchaseOrder object</param>
    ''' <param name="data">The data buffer to extract the PurchaseOrder object from</param>
    ''' <param name="dataOnly">Set to TRUE to omit line items</param>
    ''' <returns>A PurchaseOrder object</returns>
    Friend Function ParsePurchaseOrder(ORDER_NUMBER As Integer, data() As Byte, dataOnly As Boolean) As PurchaseOrderFunctions.PurchaseOrder
        Dim result As New PurchaseOrderFunctions.PurchaseOrder
        ' documentType is set before the line-item loader is called with this object at the end of
        ' the method.
        result.documentType = LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER

        result.ORDER_NUMBER = ORDER_NUMBER
        result.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 4, 8).Trim
        result.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 74, 60).Trim
        result.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 135, 60).Trim
        result.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 196, 60).Trim
        result.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 257, 60).Trim
        result.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 318, 60).Trim
        result.AMOUNT_PREPAID = Sage50FileLayout.ReadDouble(data, 1277)
        result.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(data, 1943, 30).Trim
        result.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(data, 1974, 30).Trim
        result.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(data, 2005, 30).Trim
        result.BASE_AMOUNT_PAID = Sage50FileLayout.ReadDouble(data, 1333)
        result.BASE_CARR_NET = Sage50FileLayout.ReadDouble(data, 1341)
        result.BASE_CARR_TAX = Sage50FileLayout.ReadDouble(data, 1349)
        result.BASE_SETT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1325)
        result.BASE_TOT_NET = Sage50FileLayout.ReadDouble(data, 1309)
        result.BASE_TOT_TAX = Sage50FileLayout.ReadDouble(data, 1317)
        result.CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1373)
        result.CARR_NET = Sage50FileLayout.ReadDouble(data, 1285)
        result.CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1162, 8).Trim
        result.CARR_TAX = Sage50FileLayout.ReadDouble(data, 1293)
        result.CARR_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1371)
        result.CONSIGNMENT_REF = Sage50FileLayout.ReadCp1252String(data, 1387, 30)
        result.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 745, 30).Trim
        result.COST_CODE_ID = Sage50FileLayout.ReadInt32(data, 1552)
        result.COURIER = Sage50FileLayout.ReadInt16(data, 1418)
        result.CURRENCYID = data(1420)
        result.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 440, 60).Trim
        result.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 501, 60).Trim
        result.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 562, 60).Trim
        result.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 623, 60).Trim
        result.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 684, 60).Trim
        result.DELIVERY_DATE = Sage50FileLayout.ReadDate(data, 1369)
        result.DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 1458)
        result.DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(data, 379, 60).Trim
        result.DISCOUNT_TYPE = data(1251)
        result.DUE_DATE = Sage50FileLayout.ReadDate(data, 1369)
        result.DUNS_NUMBER = Sage50FileLayout.ReadCp1252String(data, 1576, 9).Trim
        result.EURO_GROSS = Sage50FileLayout.ReadDouble(data, 1422)
        result.EURO_RATE = Sage50FileLayout.ReadDouble(data, 1430)
        result.EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(data, 1454)

        result.FIRST_ITEM = Sage50FileLayout.ReadInt32(data, 1383)

        result.FOREIGN_GROSS = Sage50FileLayout.ReadDouble(data, 1438)
        result.FOREIGN_RATE = Sage50FileLayout.ReadDouble(data, 1446)
        result.GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1377)
        ' This 16-bit value follows the STATUS byte at 2040.
        result.INTRASTAT_STATUS = Sage50FileLayout.ReadInt16(data, 2041)
        result.INVOICE_NUMBER = Sage50FileLayout.ReadCp1252String(data, 787, 7).Trim
        result.ITEMS_NET = Sage50FileLayout.ReadDouble(data, 1253)
        result.ITEMS_TAX = Sage50FileLayout.ReadDouble(data, 1261)
        result.NAME = Sage50FileLayout.ReadCp1252String(data, 13, 60).Trim
        result.NOTES_1 = Sage50FileLayout.ReadCp1252String(data, 948, 60).Trim
        result.NOTES_2 = Sage50FileLayout.ReadCp1252String(data, 1009, 60).Trim
        result.NOTES_3 = Sage50FileLayout.ReadCp1252String(data, 1070, 60).Trim
        result.ORDER_DATE = Sage50FileLayout.ReadDate(data, 1365)
        result.ORDER_TYPE = data(1250)
        result.PAYMENT_REF = Sage50FileLayout.ReadCp1252String(data, 1131, 30).Trim
        result.PAYMENT_TYPE = data(1252)

        result.POSTED_CODE = data(2039)
        result.PRINTED_CODE = data(2038)
        result.PROJECT_ID = Sage50FileLayout.ReadInt32(data, 1548)
        ' There is no fallback here, so a date that ReadOADate rejects propagates out of
        ' ParsePurchaseOrder.
        result.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 2059)
        result.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 2067)
        result.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1269)
        result.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1367)
        result.STATUS = data(2040)
        result.SUPP_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1301)
        result.SUPP_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(data, 856, 60).Trim
        result.SUPP_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(data, 917, 30).Trim
        result.TAKEN_BY = Sage50FileLayout.ReadCp1252String(data, 795, 60).Trim
        ' Only the item figures are counted; carriage (CARR_NET, CARR_TAX) is not added. So
        ' ITEMS_NET 100, ITEMS_TAX 20 and CARR_NET 10 give 120.
        result.grossTotal = result.ITEMS_NET + result.ITEMS_TAX

        ' Line items
        If Not dataOnly Then
            ' As with invoices, the loader runs last and only when dataOnly is False.
            result.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(result, Nothing)
        End If

        Return result
    End Function

    Friend Function ParseLedgerRecord(data As Byte()) As ImportHelpers.ImportRecord
        Dim result As New ImportHelpers.ImportRecord

        ' The reference is 11 characters from offset 0 and is checked against a third StringTable
        ' comparison string. A rejected key throws before the other fields are read.
        result.AccountReference = Sage50FileLayout.ReadCp1252String(data, 0, 11).Trim
        If (result.AccountReference.Contains(Chr(255)) Or result.AccountReference.Equals(StringTable.GetString(-54102024))) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If

        result.Name = Sage50FileLayout.ReadCp1252String(data, 97, 8).Trim
        result.Analysis2 = Sage50FileLayout.ReadCp1252String(data, 949, 60).Trim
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
        ' The record number is a 32-bit value at 1476. It is applied through SetRecordNumber
        ' rather than assigned directly.
        result.SetRecordNumber(Sage50FileLayout.ReadInt32(data, 1476))

        Return result
    End Function

    ''' <summary>
    ''' Create a new SalesOrder object from the supplied raw data
    ''' </summary>
    ''' <param name="ORDER_NUMBER">The ORDER_NUMBER property for the new SalesOrder object</param>
    ''' <param name="data">The data buffer to extract the SalesOrder object from</param>
    ''' <param name="dataOnly">Set to TRUE to omit line items</param>
    ''' <returns>A SalesOrder object</returns>
    Friend Function ParseSalesOrder(ORDER_NUMBER As Integer, data() As Byte, dataOnly As Boolean) As SalesOrderFunctions.SalesOrder
        Dim result As New SalesOrderFunctions.SalesOrder
        ' SALES_ORDER is set before the line-item loader sees this object. The header offsets
        ' match ParseSalesInvoice.
        result.documentType = LedgerDocumentFunctions.SageDocumentType.SALES_ORDER

        result.ORDER_NUMBER = ORDER_NUMBER
        result.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 4, 8).Trim
        result.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 74, 60).Trim
        result.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 135, 60).Trim
        result.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 196, 60).Trim
        result.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 257, 60).Trim
        result.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 318, 60).Trim
        result.AMOUNT_PREPAID = Sage50FileLayout.ReadDouble(data, 1277)
        result.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(data, 1943, 30).Trim
        result.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(data, 1974, 30).Trim
        result.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(data, 2005, 30).Trim
        result.BANK_CODE = Sage50FileLayout.ReadCp1252String(data, 1171, 8).Trim
        result.BASE_AMOUNT_PAID = Sage50FileLayout.ReadDouble(data, 1333)
        result.BASE_CARR_NET = Sage50FileLayout.ReadDouble(data, 1341)
        result.BASE_CARR_TAX = Sage50FileLayout.ReadDouble(data, 1349)
        result.BASE_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1785)
        result.BASE_SETT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1325)
        result.BASE_TOT_NET = Sage50FileLayout.ReadDouble(data, 1309)
        result.BASE_TOT_TAX = Sage50FileLayout.ReadDouble(data, 1317)
        result.CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1373)
        result.CARR_NET = Sage50FileLayout.ReadDouble(data, 1285)
        result.CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1162, 8).Trim
        result.CARR_TAX = Sage50FileLayout.ReadDouble(data, 1293)
        result.CARR_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1371)
        result.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 745, 30).Trim
        result.CURRENCYID = data(1420)
        result.CUST_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1301)
        result.CUST_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(data, 856, 60).Trim
        result.CUST_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(data, 917, 30).Trim
        result.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 440, 60).Trim
        result.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 501, 60).Trim
        result.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 562, 60).Trim
        result.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 623, 60).Trim
        result.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 684, 60).Trim
        result.DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 1458)
        result.DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(data, 379, 60).Trim
        result.DISCOUNT_COMMENT1 = Sage50FileLayout.ReadCp1252String(data, 1663, 60).Trim
        result.DISCOUNT_COMMENT2 = Sage50FileLayout.ReadCp1252String(data, 1724, 60).Trim
        result.DISCOUNT_TYPE = data(1251)
        result.EURO_GROSS = Sage50FileLayout.ReadDouble(data, 1422)
        result.EURO_RATE = Sage50FileLayout.ReadDouble(data, 1430)
        result.EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(data, 1454)

        result.FIRST_ITEM = Sage50FileLayout.ReadInt32(data, 1383)

        result.FOREIGN_GROSS = Sage50FileLayout.ReadDouble(data, 1438)
        result.FOREIGN_RATE = Sage50FileLayout.ReadDouble(data, 1446)
        result.INTRASTAT_STATUS = Sage50FileLayout.ReadInt16(data, 2041)
        result.INVOICE_NUMBER = Sage50FileLayout.ReadCp1252String(data, 787, 7).Trim
        result.GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1377)
        result.ITEMS_NET = Sage50FileLayout.ReadDouble(data, 1253)
        result.ITEMS_TAX = Sage50FileLayout.ReadDouble(data, 1261)
        result.LAST_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1538)
        result.NAME = Sage50FileLayout.ReadCp1252String(data, 13, 60).Trim
        result.NETVALUE_DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 1602, 60).Trim
        result.NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1586)
        result.NETVALUE_DISCOUNT_PERCENT = Sage50FileLayout.ReadDouble(data, 1594)
        result.NOTES_1 = Sage50FileLayout.ReadCp1252String(data, 948, 60).Trim
        result.NOTES_2 = Sage50FileLayout.ReadCp1252String(data, 1009, 60).Trim
        result.NOTES_3 = Sage50FileLayout.ReadCp1252String(data, 1070, 60).Trim
        result.ORDER_DATE = Sage50FileLayout.ReadDate(data, 1365)
        result.ORDER_TYPE = data(1250)
        result.PAYMENT_REF = Sage50FileLayout.ReadCp1252String(data, 1131, 30).Trim
        result.PAYMENT_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1526)
        result.PAYMENT_TYPE = data(1252)

        result.PRINTED_CODE = data(2038)

        ' The expiry date at 1556 is followed by the 16-bit quote status at 1558, so the date
        ' takes two bytes.
        result.QUOTE_EXPIRY = Sage50FileLayout.ReadDate(data, 1556)
        result.QUOTE_STATUS = Sage50FileLayout.ReadInt16(data, 1558)

        ' There is no fallback here, so a date that ReadOADate rejects propagates out of
        ' ParseSalesOrder.
        result.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 2059)
        result.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 2067)

        result.SEND_VIA_EMAIL = data(1574)
        result.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1269)
        result.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1367)
        result.STATUS = data(2040)
        result.TAKEN_BY = Sage50FileLayout.ReadCp1252String(data, 795, 60).Trim
        result.UNALLOCATED_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1530)
        ' Item net plus item tax, with no carriage, as in ParsePurchaseOrder.
        result.grossTotal = result.ITEMS_NET + result.ITEMS_TAX

        ' Line items
        If Not dataOnly Then
            result.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(result, Nothing)
        End If

        Return result
    End Function

    Friend Sub LoadSetupData()
        ' The record's fields are filled into a new SetupData, which is published through
        ' SetupData.setSetupData only after every field is set.
        Dim newSetupData As New SetupDataFunctions.SetupData

        ' Log entries 26000, 26001 and 26002 mark reading, building and completion. If 26002 is
        ' missing from the log, the method did not finish.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Reading setup data", 26000, 26, 0)
        Dim setupDataFileContent As List(Of Byte()) = RecordFile.OpenRecords(StringTable.GetString(-54349602), Sage50FileLayout.Sage50AccountsDtaFile.SETUP, -1, -1)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Creating setup data", 26001, 26, 0)

        ' Only the first record is used. With no count check, an empty list makes this index throw
        ' ArgumentOutOfRangeException, and a Nothing result throws NullReferenceException.
        Dim inputBytes As Byte() = setupDataFileContent(0)

        newSetupData.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(inputBytes, 64, 60).Trim
        newSetupData.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(inputBytes, 125, 60).Trim
        newSetupData.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(inputBytes, 186, 60).Trim
        newSetupData.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(inputBytes, 247, 60).Trim
        newSetupData.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(inputBytes, 308, 60).Trim
        ' ALLOW_NEGATIVE_STOCK is read unsigned and BASE_CURRENCY signed, both 16-bit, at 4770 and
        ' 4768.
        newSetupData.ALLOW_NEGATIVE_STOCK = Sage50FileLayout.ReadUInt16(inputBytes, 4770)
        newSetupData.BASE_CURRENCY = Sage50FileLayout.ReadInt16(inputBytes, 4768)
        newSetupData.BUDGETING_TYPE = Sage50FileLayout.ReadInt16(inputBytes, 10792)
        newSetupData.CHARITY_ENABLED = inputBytes(10686)
        newSetupData.CLOSED_LEDGER_CHECK_DATE = Sage50FileLayout.ReadDate(inputBytes, 11723)
        newSetupData.CLOSED_LEDGER_DATE_CONTROL_ENABLED = inputBytes(11719)
        newSetupData.COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(inputBytes, 6369, 2).Trim
        newSetupData.DEFAULT_CHART = Sage50FileLayout.ReadInt16(inputBytes, 1057)
        newSetupData.DEPARTMENTS_LABEL = Sage50FileLayout.ReadCp1252String(inputBytes, 4927, 10).Trim
        newSetupData.E_MAIL = Sage50FileLayout.ReadCp1252String(inputBytes, 4190, 255).Trim
        ' The month is a single byte at 1059, and the year is the 16-bit value right after it at
        ' 1060.
        newSetupData.FINYEAR_MONTH = inputBytes(1059)
        newSetupData.FINYEAR_YEAR = Sage50FileLayout.ReadInt16(inputBytes, 1060)
        newSetupData.FLAT_RATE_VAT_PERCENT = Sage50FileLayout.ReadDouble(inputBytes, 11612)
        newSetupData.INVOICE_ANALYSIS_1_LABEL = Sage50FileLayout.ReadCp1252String(inputBytes, 3828, 10).Trim
        newSetupData.INVOICE_ANALYSIS_2_LABEL = Sage50FileLayout.ReadCp1252String(inputBytes, 3839, 10).Trim
        newSetupData.INVOICE_ANALYSIS_3_LABEL = Sage50FileLayout.ReadCp1252String(inputBytes, 3850, 10).Trim
        newSetupData.ITEM_AMENDABLE = Sage50FileLayout.ReadInt16(inputBytes, 1053)
        newSetupData.MAJOR_VERSION = inputBytes(0)
        ' CType to an enum does not check the value against SdoProgramType's members. An unknown
        ' number is stored as an unnamed enum value rather than throwing.
        newSetupData.PROGRAM_TYPE = CType(Sage50FileLayout.ReadInt16(inputBytes, 4758), ZenneRo.Constants.SdoProgramType)
        newSetupData.NAME = Sage50FileLayout.ReadCp1252String(inputBytes, 3, 60).Trim
        newSetupData.NON_VATABLE_TAX_CODE = Sage50FileLayout.ReadInt16(inputBytes, 3910)
        newSetupData.PO_ANALYSIS_1_LABEL = Sage50FileLayout.ReadCp1252String(inputBytes, 3861, 10).Trim
        newSetupData.PO_ANALYSIS_2_LABEL = Sage50FileLayout.ReadCp1252String(inputBytes, 3872, 10).Trim
        newSetupData.PO_ANALYSIS_3_LABEL = Sage50FileLayout.ReadCp1252String(inputBytes, 3883, 10).Trim
        newSetupData.PURCHASE_DEPARTMENT = Sage50FileLayout.ReadInt16(inputBytes, 885)
        newSetupData.PURCHASE_NOMINAL = Sage50FileLayout.ReadCp1252String(inputBytes, 810, 8).Trim
        newSetupData.PURCHASE_TAXCODE = Sage50FileLayout.ReadUInt16(inputBytes, 891)
        newSetupData.SALES_NOMINAL = Sage50FileLayout.ReadCp1252String(inputBytes, 457, 8).Trim
        newSetupData.STOCK_CATEGORY = Sage50FileLayout.ReadInt16(inputBytes, 1013)
        newSetupData.STOCK_DEPARTMENT = Sage50FileLayout.ReadInt16(inputBytes, 1009)
        newSetupData.STOCK_NOMINAL = Sage50FileLayout.ReadCp1252String(inputBytes, 991, 8).Trim
        newSetupData.STOCK_PURCHASE_NOMINAL = Sage50FileLayout.ReadCp1252String(inputBytes, 1015, 8).Trim
        newSetupData.STOCK_QTYDP = Sage50FileLayout.ReadInt16(inputBytes, 1051)
        newSetupData.STOCK_TAXCODE = Sage50FileLayout.ReadInt16(inputBytes, 1011)
        newSetupData.STOCK_UNITDP = Sage50FileLayout.ReadInt16(inputBytes, 1049)
        newSetupData.STOCK_UNITS = Sage50FileLayout.ReadCp1252String(inputBytes, 1000, 8).Trim
        newSetupData.TELEPHONE = Sage50FileLayout.ReadCp1252String(inputBytes, 3942, 30).Trim
        newSetupData.VAT_CASH_FLAG = inputBytes(1066)
        newSetupData.VAT_REG_NUMBER = Sage50FileLayout.ReadCp1252String(inputBytes, 4004, 20).Trim
        newSetupData.VAT_REGISTERED_FLAG = inputBytes(3913)
        newSetupData.VAT_SCHEME_FLAG = inputBytes(1066)
        ' The three tax codes are consecutive 16-bit values at 3822, 3824 and 3826.
        newSetupData.S1_TAX_CODE = Sage50FileLayout.ReadInt16(inputBytes, 3822)
        newSetupData.S2_TAX_CODE = Sage50FileLayout.ReadInt16(inputBytes, 3824)
        newSetupData.S3_TAX_CODE = Sage50FileLayout.ReadInt16(inputBytes, 3826)

        ' Publishing is the last step after all reads, so a read that throws leaves the previously
        ' published setup data in place.
        SetupDataFunctions.SetupData.setSetupData(newSetupData)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Completed reading setup data", 26002, 26, 0)
    End Sub

    ''' <summary>
    '''  Create a SplitData object from the raw data
    ''' </summary>
    ''' <param name="data">The raw data to extract the SplitData object from</param>
    ''' <returns>A SplitData object</returns>
    Friend Function ParseSplitData(data() As Byte) As SplitData
        Dim result As New SplitData

        ' Amounts are 8-byte doubles: net at 119, tax at 127, paid at 135, then the three foreign
        ' figures from 143 in 8-byte steps.
        result.amountPaid = Sage50FileLayout.ReadDouble(data, 135)
        result.transactionDate = Sage50FileLayout.ReadDate(data, 107)
        result.DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 207)
        result.departmentCode = Sage50FileLayout.ReadInt16(data, 111)
        result.details = Sage50FileLayout.ReadCp1252String(data, 10, 60).Trim
        result.extraRef = Sage50FileLayout.ReadCp1252String(data, 212, 30).Trim
        result.foreignNetAmount = Sage50FileLayout.ReadDouble(data, 143)
        result.foreignTaxAmount = Sage50FileLayout.ReadDouble(data, 151)
        result.foreignAmountPaid = Sage50FileLayout.ReadDouble(data, 159)
        ' HEADER_NUMBER and the NEXT/PREV split and nominal values are stored 32-bit record
        ' numbers. They are copied as read and not followed here.
        result.HEADER_NUMBER = Sage50FileLayout.ReadInt32(data, 175)
        result.netAmount = Sage50FileLayout.ReadDouble(data, 119)
        result.NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(data, 1, 8).Trim
        result.NEXT_NOMINAL = Sage50FileLayout.ReadInt32(data, 195)
        result.NEXT_SPLIT = Sage50FileLayout.ReadInt32(data, 179)
        result.POSTED_DATE = Sage50FileLayout.ReadDate(data, 109)
        result.PREV_NOMINAL = Sage50FileLayout.ReadInt32(data, 199)
        result.PREV_SPLIT = Sage50FileLayout.ReadInt32(data, 183)
        ' There is no fallback, so a date that ReadOADate rejects propagates out of
        ' ParseSplitData.
        result.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 514)
        result.taxAmount = Sage50FileLayout.ReadDouble(data, 127)
        result.taxCode = Sage50FileLayout.ReadInt16(data, 115)
        result.TRAN_NUMBER = Sage50FileLayout.ReadInt32(data, 277)

        ' The first byte is the type code, mapped through HeaderData.sdoIntegerToType exactly as
        ' in ParseHeaderData.
        result.typeAsSdoInteger = data(0)
        Dim typeLabel As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(result.typeAsSdoInteger)
        result.type = typeLabel.type
        result.typeName = typeLabel.name

        result.projectId = Sage50FileLayout.ReadInt32(data, 281)
        result.costCodeId = Sage50FileLayout.ReadInt32(data, 285)

        ' The amount still owed is net plus tax minus paid. For example, net 50, tax 10 and paid
        ' 60 give 0. The foreign version works the same way on the foreign fields.
        result.outstandingAmount = result.netAmount + result.taxAmount - result.amountPaid
        result.foreignOutstandingAmount = result.foreignNetAmount + result.foreignTaxAmount - result.foreignAmountPaid

        Return result
    End Function

    Friend Function ParseTransactionRecord(data As Byte()) As LedgerRecord
        Dim result As New LedgerRecord()
        ' CDec converts the stored double. A NaN or infinite value makes it throw
        ' OverflowException, and the decimal keeps at most 15 significant digits of the double.
        result.Amount = CDec(Sage50FileLayout.ReadDouble(data, 128))
        result.PostDate = Sage50FileLayout.ReadDate(data, 126)
        result.Period = Sage50FileLayout.ReadInt16(data, 180)
        result.Description = Sage50FileLayout.ReadCp1252String(data, 32, 60).Trim
        result.Flags = Sage50FileLayout.ReadInt32(data, 176)
        result.Balance = Sage50FileLayout.ReadDouble(data, 136)
        result.Department = Sage50FileLayout.ReadInt32(data, 156)
        result.Project = Sage50FileLayout.ReadInt32(data, 168)
        result.Category = Sage50FileLayout.ReadInt32(data, 172)
        result.DueDate = Sage50FileLayout.ReadDate(data, 325)
        result.CreatedDate = Sage50FileLayout.ReadDate(data, 333)
        result.Note = Sage50FileLayout.ReadCp1252String(data, 1, 30).Trim
        result.BlockNumber = Sage50FileLayout.ReadInt32(data, 160)
        result.LinkNumber = Sage50FileLayout.ReadInt32(data, 164)
        ' Sequence is the first byte (0 to 255). The same value is then passed to sdoIntegerToType
        ' to fill Code and Title.
        result.Sequence = CInt(data(0))

        Dim typeLabel As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(result.Sequence())
        result.Code = typeLabel.type
        result.Title = typeLabel.name

        ' The checksum is stored as read. Nothing in this method compares it against the data.
        result.Checksum = Sage50FileLayout.ReadInt16(data, 152)
        result.Memo = Sage50FileLayout.ReadCp1252String(data, 93, 32).Trim
        Return result
    End Function

    Friend Function ParseTrimmedText(data As Byte()) As String
        ' Only the first 30-character slot is read and the rest of the record is ignored. A blank
        ' slot gives an empty string.
        Return Sage50FileLayout.ReadCp1252String(data, 0, 30).Trim
    End Function

    Friend Function ParseStockTransaction(STOCK_CODE As String, data() As Byte) As StockUpdateFunctions.StockTransaction
        ' STOCK_CODE comes from the caller. TYPE (163) and ARTEFACT_TYPE (250) are raw single
        ' bytes.
        Return New StockUpdateFunctions.StockTransaction With {
            .ARTEFACT_TYPE = data(250),
            .COST_PRICE = Sage50FileLayout.ReadDouble(data, 131),
            .DATE = Sage50FileLayout.ReadDate(data, 165),
            .DETAILS = Sage50FileLayout.ReadCp1252String(data, 31, 60).Trim,
            .DISCOUNT_COST_PRICE = Sage50FileLayout.ReadDouble(data, 139),
            .GDN_NUMBER = Sage50FileLayout.ReadInt32(data, 251),
            .GRN_NUMBER = Sage50FileLayout.ReadInt32(data, 255),
            .ISP_REFERENCE = Sage50FileLayout.ReadInt32(data, 246),
            .NEXT_ITEM = Sage50FileLayout.ReadInt32(data, 167),
            .PREV_ITEM = Sage50FileLayout.ReadInt32(data, 171),
            .QTY_USED = Sage50FileLayout.ReadDouble(data, 155),
            .QUANTITY = Sage50FileLayout.ReadDouble(data, 123),
            .REFERENCE = Sage50FileLayout.ReadCp1252String(data, 92, 30).Trim,
            .SALES_PRICE = Sage50FileLayout.ReadDouble(data, 147),
            .STOCK_CODE = STOCK_CODE,
            .TYPE = data(163),
            .costCodeId = Sage50FileLayout.ReadInt32(data, 240),
            .projectId = Sage50FileLayout.ReadInt32(data, 236)
            }
    End Function

    Friend Function ParseSupplierCode(data As Byte(), ACCOUNT_REF As String) As SupplierFunctions.SupplierCode
        Dim result As New SupplierFunctions.SupplierCode
        ' The reference comes from the caller, not the record, and gets the same Chr(255) and
        ' StringTable test as ParseCustomer. The shared fields below use the customer offsets.
        result.ACCOUNT_REF = ACCOUNT_REF
        If (result.ACCOUNT_REF.Contains(Chr(255)) Or result.ACCOUNT_REF.Equals(StringTable.GetString(-54304482))) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If

        result.ACCOUNT_ON_HOLD = data(1118)
        result.ACCOUNT_STATUS = Sage50FileLayout.ReadInt16(data, 1687)
        result.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 70, 60).Trim
        result.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 131, 60).Trim
        result.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 192, 60).Trim
        result.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 253, 60).Trim
        result.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 314, 60).Trim
        result.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(data, 927, 30).Trim
        result.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(data, 958, 30).Trim
        result.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(data, 989, 30).Trim
        result.BALANCE = Sage50FileLayout.ReadDouble(data, 4284)
        ' The bank name and address slots run from 1120 to 1486 in 61-byte steps. The sort code is
        ' 10 characters at 1547, followed after a spare byte by the account number at 1558.
        result.BANK_ACCOUNT_NAME = Sage50FileLayout.ReadCp1252String(data, 1120, 60).Trim
        result.BANK_ACCOUNT_NUMBER = Sage50FileLayout.ReadCp1252String(data, 1558, 60).Trim
        result.BANK_ADDITIONAL_REF1 = Sage50FileLayout.ReadCp1252String(data, 2833, 60).Trim
        result.BANK_ADDITIONAL_REF2 = Sage50FileLayout.ReadCp1252String(data, 2894, 60).Trim
        result.BANK_ADDITIONAL_REF3 = Sage50FileLayout.ReadCp1252String(data, 2955, 60).Trim
        result.BANK_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 1242, 60).Trim
        result.BANK_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 1303, 60).Trim
        result.BANK_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 1364, 60).Trim
        result.BANK_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 1425, 60).Trim
        result.BANK_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 1486, 60).Trim
        result.BANK_BICSWIFT = Sage50FileLayout.ReadCp1252String(data, 2711, 60).Trim
        result.BANK_IBAN = Sage50FileLayout.ReadCp1252String(data, 2650, 60).Trim
        result.BANK_NAME = Sage50FileLayout.ReadCp1252String(data, 1181, 60).Trim
        result.BANK_ROLL_NUMBER = Sage50FileLayout.ReadCp1252String(data, 2772, 60).Trim
        result.BANK_SORT_CODE = Sage50FileLayout.ReadCp1252String(data, 1547, 10).Trim
        result.BUILD_SOCIETY_REF = Sage50FileLayout.ReadCp1252String(data, 2301, 60).Trim
        result.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 375, 30).Trim
        result.COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(data, 2622, 2).Trim
        result.CURRENCY = data(1116)
        ' A 32-bit value at 2642, right after the OVERRIDE_PRODUCT_NOMINAL byte at 2641.
        result.DEF_FUND_NUMBER = Sage50FileLayout.ReadInt32(data, 2642)
        result.DEF_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1051, 8).Trim
        result.DEF_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1673)
        result.DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1671)
        result.DISCOUNT_RATE = Sage50FileLayout.ReadDouble(data, 1659)
        result.E_MAIL = Sage50FileLayout.ReadCp1252String(data, 1693, 255).Trim
        result.E_MAIL2 = Sage50FileLayout.ReadCp1252String(data, 3162, 255).Trim
        result.E_MAIL3 = Sage50FileLayout.ReadCp1252String(data, 3418, 255).Trim
        result.INACTIVE_FLAG = data(3751)
        result.FIRST_HEADER = Sage50FileLayout.ReadInt32(data, 4640)
        result.LAST_HEADER = Sage50FileLayout.ReadInt32(data, 4644)
        result.NAME = Sage50FileLayout.ReadCp1252String(data, 9, 60).Trim
        result.OVERRIDE_PRODUCT_NOMINAL = data(2641)
        result.OVERRIDE_PRODUCT_TAX = data(1119)
        result.PRICE_LIST_REF = Sage50FileLayout.ReadCp1252String(data, 2598, 8).Trim
        result.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1619)
        result.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1669)
        result.TELEPHONE = Sage50FileLayout.ReadCp1252String(data, 406, 30).Trim
        result.TELEPHONE_2 = Sage50FileLayout.ReadCp1252String(data, 2205, 30).Trim
        result.VAT_REG_NUMBER = Sage50FileLayout.ReadCp1252String(data, 1060, 20).Trim

        result.ACCOUNT_MANAGER = Sage50FileLayout.ReadCp1252String(data, 2500, 60).Trim
        result.CREDIT_LIMIT = Sage50FileLayout.ReadDouble(data, 1627)
        ' The monthly blocks use the same offsets as in ParseCustomer: CREDIT_MTHn at 4408+8n,
        ' INVOICE_MTHn at 4296+8n, PAYMENT_MTHn at 4520+8n and RECEIPT_MTHn at 4648+8n.
        result.CREDIT_MTH1 = Sage50FileLayout.ReadDouble(data, 4416)
        result.CREDIT_MTH2 = Sage50FileLayout.ReadDouble(data, 4424)
        result.CREDIT_MTH3 = Sage50FileLayout.ReadDouble(data, 4432)
        result.CREDIT_MTH4 = Sage50FileLayout.ReadDouble(data, 4440)
        result.CREDIT_MTH5 = Sage50FileLayout.ReadDouble(data, 4448)
        result.CREDIT_MTH6 = Sage50FileLayout.ReadDouble(data, 4456)
        result.CREDIT_MTH7 = Sage50FileLayout.ReadDouble(data, 4464)
        result.CREDIT_MTH8 = Sage50FileLayout.ReadDouble(data, 4472)
        result.CREDIT_MTH9 = Sage50FileLayout.ReadDouble(data, 4480)
        result.CREDIT_MTH10 = Sage50FileLayout.ReadDouble(data, 4488)
        result.CREDIT_MTH11 = Sage50FileLayout.ReadDouble(data, 4496)
        result.CREDIT_MTH12 = Sage50FileLayout.ReadDouble(data, 4504)
        result.CREDIT_POSITION = Sage50FileLayout.ReadInt16(data, 2625)
        result.INVOICE_MTH1 = Sage50FileLayout.ReadDouble(data, 4304)
        result.INVOICE_MTH2 = Sage50FileLayout.ReadDouble(data, 4312)
        result.INVOICE_MTH3 = Sage50FileLayout.ReadDouble(data, 4320)
        result.INVOICE_MTH4 = Sage50FileLayout.ReadDouble(data, 4328)
        result.INVOICE_MTH5 = Sage50FileLayout.ReadDouble(data, 4336)
        result.INVOICE_MTH6 = Sage50FileLayout.ReadDouble(data, 4344)
        result.INVOICE_MTH7 = Sage50FileLayout.ReadDouble(data, 4352)
        result.INVOICE_MTH8 = Sage50FileLayout.ReadDouble(data, 4360)
        result.INVOICE_MTH9 = Sage50FileLayout.ReadDouble(data, 4368)
        result.INVOICE_MTH10 = Sage50FileLayout.ReadDouble(data, 4376)
        result.INVOICE_MTH11 = Sage50FileLayout.ReadDouble(data, 4384)
        result.INVOICE_MTH12 = Sage50FileLayout.ReadDouble(data, 4392)
        result.PAYMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1667)
        result.PAYMENT_DUE_FROM = Sage50FileLayout.ReadUInt16(data, 4282)
        result.PAYMENT_MTH1 = Sage50FileLayout.ReadDouble(data, 4528)
        result.PAYMENT_MTH2 = Sage50FileLayout.ReadDouble(data, 4536)
        result.PAYMENT_MTH3 = Sage50FileLayout.ReadDouble(data, 4544)
        result.PAYMENT_MTH4 = Sage50FileLayout.ReadDouble(data, 4552)
        result.PAYMENT_MTH5 = Sage50FileLayout.ReadDouble(data, 4560)
        result.PAYMENT_MTH6 = Sage50FileLayout.ReadDouble(data, 4568)
        result.PAYMENT_MTH7 = Sage50FileLayout.ReadDouble(data, 4576)
        result.PAYMENT_MTH8 = Sage50FileLayout.ReadDouble(data, 4584)
        result.PAYMENT_MTH9 = Sage50FileLayout.ReadDouble(data, 4592)
        result.PAYMENT_MTH10 = Sage50FileLayout.ReadDouble(data, 4600)
        result.PAYMENT_MTH11 = Sage50FileLayout.ReadDouble(data, 4608)
        result.PAYMENT_MTH12 = Sage50FileLayout.ReadDouble(data, 4616)
        result.RECEIPT_MTH1 = Sage50FileLayout.ReadDouble(data, 4656)
        result.RECEIPT_MTH2 = Sage50FileLayout.ReadDouble(data, 4664)
        result.RECEIPT_MTH3 = Sage50FileLayout.ReadDouble(data, 4672)
        result.RECEIPT_MTH4 = Sage50FileLayout.ReadDouble(data, 4680)
        result.RECEIPT_MTH5 = Sage50FileLayout.ReadDouble(data, 4688)
        result.RECEIPT_MTH6 = Sage50FileLayout.ReadDouble(data, 4696)
        result.RECEIPT_MTH7 = Sage50FileLayout.ReadDouble(data, 4704)
        result.RECEIPT_MTH8 = Sage50FileLayout.ReadDouble(data, 4712)
        result.RECEIPT_MTH9 = Sage50FileLayout.ReadDouble(data, 4720)
        result.RECEIPT_MTH10 = Sage50FileLayout.ReadDouble(data, 4728)
        result.RECEIPT_MTH11 = Sage50FileLayout.ReadDouble(data, 4736)
        result.RECEIPT_MTH12 = Sage50FileLayout.ReadDouble(data, 4744)
        result.SALES_REP = Sage50FileLayout.ReadCp1252String(data, 2439, 60).Trim
        result.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1669)

        ' BACS is a raw byte. PAYMENT_TYPE is unsigned 16-bit, from 0 to 65535.
        result.BACS = data(2236)
        result.PAYMENT_TYPE = Sage50FileLayout.ReadUInt16(data, 3122)

        result.TRADE_CONTACT = Sage50FileLayout.ReadCp1252String(data, 2561, 30)

        ' The new_ copies start equal to the values just loaded.
        result.new_ACCOUNT_REF = result.ACCOUNT_REF
        result.new_NAME = result.NAME
        result.new_INACTIVE_FLAG = result.INACTIVE_FLAG

        Return result
    End Function

    Friend Sub LoadTaxCodes()
        ' Builds the control account numbers and all 100 tax codes from the single record of the
        ' control file, and publishes each set only after it is complete.
        Dim resultSet As New List(Of TaxFunctions.TaxCode)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Reading control data", 25000, 25, 0)
        Dim controlDataFileContent As List(Of Byte()) = RecordFile.OpenRecords(StringTable.GetString(-54347828), Sage50FileLayout.Sage50AccountsDtaFile.ACCOUNT, -1, -1)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Creating control data", 25001, 25, 0)

        ' Nothing, or any count other than one, is logged as error 25006 and raised as
        ' RecoverableException before anything is published. The previously set control data and
        ' tax codes therefore stay in place.
        If controlDataFileContent Is Nothing OrElse controlDataFileContent.Count <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Error retrieving control data", 25006, 25, 0)
            Throw New AdvantageCommonCode.RecoverableException
        End If

        Dim inputBytes As Byte()
        inputBytes = controlDataFileContent(0)

        ' The control account numbers are 32-bit values packed from offset 0 in 4-byte steps:
        ' DEBTORS_NO at 0, CREDITORS_NO at 4, DEFBANK_NO at 8, up to MANUALADJUSTMENTS_NO at 68.
        ' LAST_GRN is read separately at 12408.
        TaxFunctions.ControlData.setControlData(New TaxFunctions.ControlData With {
                                                                             .ACCRUALS_NO = Sage50FileLayout.ReadInt32(inputBytes, 36),
                                                                             .BADDEBTS_NO = Sage50FileLayout.ReadInt32(inputBytes, 44),
                                                                             .CREDITORS_NO = Sage50FileLayout.ReadInt32(inputBytes, 4),
                                                                             .DEBTORS_NO = Sage50FileLayout.ReadInt32(inputBytes, 0),
                                                                             .DEFBANK_NO = Sage50FileLayout.ReadInt32(inputBytes, 8),
                                                                             .DEFFINANCE_NO = Sage50FileLayout.ReadInt32(inputBytes, 56),
                                                                             .DEFREVALUE_NO = Sage50FileLayout.ReadInt32(inputBytes, 60),
                                                                             .DEFSALES_NO = Sage50FileLayout.ReadInt32(inputBytes, 32),
                                                                             .LAST_GRN = Sage50FileLayout.ReadInt32(inputBytes, 12408),
                                                                             .MANUALADJUSTMENTS_NO = Sage50FileLayout.ReadInt32(inputBytes, 68),
                                                                             .MISPOSTINGS_NO = Sage50FileLayout.ReadInt32(inputBytes, 48),
                                                                             .PDISCOUNT_NO = Sage50FileLayout.ReadInt32(inputBytes, 24),
                                                                             .PLYEARAC_NO = Sage50FileLayout.ReadInt32(inputBytes, 28),
                                                                             .PREPAYMENTS_NO = Sage50FileLayout.ReadInt32(inputBytes, 40),
                                                                             .PTAX_NO = Sage50FileLayout.ReadInt32(inputBytes, 16),
                                                                             .SDISCOUNT_NO = Sage50FileLayout.ReadInt32(inputBytes, 20),
                                                                             .STAX_NO = Sage50FileLayout.ReadInt32(inputBytes, 12),
                                                                             .SUSPENSE_NO = Sage50FileLayout.ReadInt32(inputBytes, 52),
                                                                             .VATLIABILITY_NO = Sage50FileLayout.ReadInt32(inputBytes, 64)
                                                                             })
        ' Each tax code takes a 123-byte entry: the rate as a double at 92 + 123i, the in-use byte
        ' at 100 + 123i, and a 60-character description at 104 + 123i. Code 2 has its rate at 338,
        ' flag at 346 and description at 350. The last description (i = 99) spans 12281 to 12340.
        For i As Integer = 0 To 99
            Dim inUseOffset As Integer = 100 + (i * 123)
            Dim descOffset As Integer = 104 + (i * 123)
            Dim rateOffset As Integer = 92 + (i * 123)
            Dim taxCode As New TaxFunctions.TaxCode
            ' The loop index becomes the code number, so position i in the list is tax code i;
            ' resultSet(5), for example, is code 5.
            taxCode.taxRateNumber = i
            ' Any non-zero byte counts as in use.
            taxCode.IN_USE = inputBytes(inUseOffset) <> 0
            taxCode.DESCRIPTION = Sage50FileLayout.ReadCp1252String(inputBytes, descOffset, 60).Trim
            taxCode.RATE = Sage50FileLayout.ReadDouble(inputBytes, rateOffset)

            resultSet.Add(taxCode)
        Next
        ' Published after the loop, so readers get the full list of 100 codes in number order.
        TaxFunctions.TaxCode.setTaxCodes(resultSet)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Completed reading control data", 25002, 25, 0)
    End Sub

End Module
