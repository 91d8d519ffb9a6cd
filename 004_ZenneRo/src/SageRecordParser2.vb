' Turns single fixed-layout binary records from the accounts data files into the program's typed
' objects. Each Parse function copies fields from fixed byte offsets with ReadCp1252String,
' ReadInt16/ReadInt32, ReadDouble, ReadDate and ReadOADate, and mostly trims the text. Several
' check a key first and throw InvalidRecordException. Some derive totals, outstanding amounts or
' keys, and some call other modules for tax names, bank records, project statuses and line items.
' LoadTaxCodes and LoadSetupData open whole files through RecordFile.OpenRecords and publish into
' shared stores on ControlData, TaxCode and SetupData. Customer and supplier parsing share the
' module-level AccountBaseOffset.
Imports ZenneRo.AddressFunctions
Imports ZenneRo.BankFunctions
Imports ZenneRo.CategoryFunctions
Imports ZenneRo.CharityFundFunctions
Imports ZenneRo.ChartOfAccountsFunctions
Imports ZenneRo.CostCodeFunctions
Imports ZenneRo.CountryFunctions
Imports ZenneRo.CurrencyFunctions
Imports ZenneRo.CustomerFunctions
Imports ZenneRo.DepartmentFunctions
Imports ZenneRo.FinancialBudgetFunctions
Imports ZenneRo.GoodsNoteFunctions
Imports ZenneRo.LedgerDocumentFunctions
Imports ZenneRo.LineItemFunctions
Imports ZenneRo.NominalFunctions
Imports ZenneRo.PriceFunctions
Imports ZenneRo.ProductFunctions
Imports ZenneRo.ProjectFunctions
Imports ZenneRo.PurchaseOrderFunctions
Imports ZenneRo.SalesInvoiceFunctions
Imports ZenneRo.SalesOrderFunctions
Imports ZenneRo.SetupDataFunctions
Imports ZenneRo.StockUpdateFunctions
Imports ZenneRo.SupplierFunctions
Imports ZenneRo.TaxFunctions
Imports ZenneRo.TransactionFunctions
Imports Sage50FileLayout

''' <summary>
''' As a Module, every member is shared. AccountBaseOffset is therefore one value for the whole
''' assembly, and the Parse functions hold no other state between calls: each builds a fresh object
''' from the bytes it is given.
''' </summary>
Friend Module SageRecordParser2

    ''' <summary>
    ''' Start of the balance block in customer and supplier records, computed once by
    ''' GetVersionSizeAdjust(25) when the module is first used. BALANCE sits exactly here. Every
    ''' monthly figure, header link and last-date field in ParseCustomer and ParseSupplier is read
    ''' at a fixed distance past it, while the rest of those records use absolute offsets. Changing
    ''' this value moves the whole block together.
    ''' </summary>
    Friend AccountBaseOffset As Integer = GetVersionSizeAdjust(25)

    'function for extracting address fields from byte array
    Friend Function ParseSageAddress(ByVal c As SageAddressTypes, ByVal data() As Byte) As SageAddress
        ' Builds an address of the kind given in c. The fields every kind has are read first from
        ' fixed offsets, then the Select adds the ones only customer and supplier addresses carry.
        ' The five address lines sit in 60-character slots 61 bytes apart (152, 213, 274, 335,
        ' 396), leaving one byte between each slot and the next.
        Dim a As New SageAddress
        a.sageAddressType = c

        a.addressKey = ReadCp1252String(data, 0, 12).Trim
        a.addressLine1 = ReadCp1252String(data, 152, 60).Trim
        a.addressLine2 = ReadCp1252String(data, 213, 60).Trim
        a.addressLine3 = ReadCp1252String(data, 274, 60).Trim
        a.addressLine4 = ReadCp1252String(data, 335, 60).Trim
        a.addressLine5 = ReadCp1252String(data, 396, 60).Trim
        ' The address number is a four-byte integer at 13..16, which is why the name slot begins
        ' at 21, after the 12-character key at 0.
        a.addressNumber = ReadInt32(data, 13)
        a.addressType = data(832)
        a.contact = ReadCp1252String(data, 519, 30).Trim
        a.country = ReadCp1252String(data, 808, 2).Trim
        a.description = ReadCp1252String(data, 82, 30).Trim
        a.email = ReadCp1252String(data, 550, 255).Trim
        a.fax = ReadCp1252String(data, 488, 30).Trim
        a.name = ReadCp1252String(data, 21, 60).Trim
        a.notes = ReadCp1252String(data, 864, 200).Trim
        a.role = ReadCp1252String(data, 833, 30).Trim
        a.telephone = ReadCp1252String(data, 457, 30).Trim
        a.telephone2 = ReadCp1252String(data, 1065, 30).Trim

        ' Customer and supplier addresses read the same bytes: the account reference at 143 and
        ' the tax details at 806 and 811. They differ only in which property receives the
        ' reference. A company address, or any other kind, leaves these properties at their
        ' defaults.
        Select Case a.sageAddressType
            Case SageAddressTypes.CUSTOMER
                a.customer = ReadCp1252String(data, 143, 8).Trim
                a.taxCodeNumber = data(806)
                ' The tax name comes from TaxCode's list, looked up by the single byte at 806.
                ' LoadTaxCodes is the code in this module that fills that list, through
                ' TaxCode.setTaxCodes.
                a.taxCodeName = TaxCode.getTaxCodeFromList(a.taxCodeNumber).DESCRIPTION
                a.vatNumber = ReadCp1252String(data, 811, 20).Trim
            Case SageAddressTypes.SUPPLIER
                a.supplier = ReadCp1252String(data, 143, 8).Trim
                a.taxCodeNumber = data(806)
                a.taxCodeName = TaxCode.getTaxCodeFromList(a.taxCodeNumber).DESCRIPTION
                a.vatNumber = ReadCp1252String(data, 811, 20).Trim
            Case SageAddressTypes.COMPANY

        End Select

        ' fullyLoaded is set only after every read has succeeded. If a read throws, the exception
        ' leaves the function and no object is returned.
        a.fullyLoaded = True
        Return a

    End Function

    'function for extracting bank code fields from byte array
    Friend Function ParseBankCode(ByVal data() As Byte, ByVal account_ref As String) As BankCode
        ' Builds a bank account from its record, taking the reference from the caller rather than
        ' from the bytes. The reference is checked before any field is read.
        Dim a As BankCode = New BankCode
        a.ACCOUNT_REF = account_ref
        ' A reference containing character 255, or equal to the string-table entry, is rejected
        ' with InvalidRecordException, which propagates to the caller. A Nothing reference fails
        ' on Contains with NullReferenceException instead.
        If a.ACCOUNT_REF.Contains(Chr(255)) Or a.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        ' ACCOUNT_TYPE and CURRENCY are single raw bytes. The balance read here is the
        ' foreign-currency figure, an eight-byte double at 1164.
        a.ACCOUNT_TYPE = data(534)
        a.CURRENCY = data(497)
        a.FOREIGN_BALANCE = ReadDouble(data, 1164)
        a.NAME = ReadCp1252String(data, 9, 60).Trim
        ' The counters and split links form a run of integers: transaction count at 1785, split
        ' count at 1793, first split at 1797 and last split at 1801.
        a.FIRST_SPLIT = ReadInt32(data, 1797)
        a.LAST_SPLIT = ReadInt32(data, 1801)
        a.NO_OF_SPLIT = ReadInt32(data, 1793)
        a.NO_OF_TRAN = ReadInt32(data, 1785)

        Return a
    End Function

    'function for extracting bank code remittance from byte array
    Friend Function ParseBankRemittance(ByVal data() As Byte) As BankRemittanceData
        ' Copies one remittance line field by field. Unlike most parsers in this module, no string
        ' here is trimmed, so callers receive the text padded to its full slot width.
        Dim a As New BankRemittanceData
        a.ACCOUNT_REF = ReadCp1252String(data, 27, 8)
        a.ADDRESS_1 = ReadCp1252String(data, 283, 60)
        a.ADDRESS_2 = ReadCp1252String(data, 344, 60)
        a.ADDRESS_3 = ReadCp1252String(data, 405, 60)
        a.ADDRESS_4 = ReadCp1252String(data, 466, 60)
        a.ADDRESS_5 = ReadCp1252String(data, 527, 60)
        a.BANK = ReadCp1252String(data, 18, 8)
        a.CHEQUE_NO = ReadCp1252String(data, 36, 30)
        ' PAYMENT_DATE at 67 is followed by PAYMENT_NO at 69, and DATE at 76 by INV_REF at 78.
        ' Each ReadDate value therefore occupies two bytes.
        a.DATE = ReadDate(data, 76)
        a.DETAILS = ReadCp1252String(data, 109, 60)
        a.FAX = ReadCp1252String(data, 619, 30)
        a.FOREIGN_RATE = ReadDouble(data, 206)
        ' The five amounts are consecutive eight-byte doubles: gross 174, payment 182, net 190,
        ' VAT 198 and foreign rate 206. The three flags follow as Int16 values at 214, 216 and
        ' 218.
        a.GROSS_AMOUNT = ReadDouble(data, 174)
        a.INDEX = ReadCp1252String(data, 9, 8)
        a.INV_REF = ReadCp1252String(data, 78, 30)
        a.LASTLINE_FLAG = ReadInt16(data, 218)
        a.NAME = ReadCp1252String(data, 222, 60)
        a.NET_AMOUNT = ReadDouble(data, 190)
        a.PAYMENT_AMOUNT = ReadDouble(data, 182)
        a.PAYMENT_DATE = ReadDate(data, 67)
        a.PAYMENT_FLAG = ReadInt16(data, 216)
        a.PAYMENT_NO = ReadInt32(data, 69)
        a.PRINTED_FLAG = ReadInt16(data, 214)
        a.TAX_CODE = ReadCp1252String(data, 170, 3)
        a.TELEPHONE = ReadCp1252String(data, 588, 30)
        a.TRAN_TYPE = ReadCp1252String(data, 73, 2)
        a.URN = ReadCp1252String(data, 0, 8)
        a.VAT_AMOUNT = ReadDouble(data, 198)


        Return a
    End Function

    'function for extracting category fields from a byte array
    Friend Function ParseCategory(ByVal data() As Byte) As Category
        ' Reads a category name and its numeric range, which the record stores as text rather than
        ' as integers.
        Dim a As New Category

        Dim HIGH As String = ReadCp1252String(data, 70, 8).Trim
        ' A blank bound becomes 0. Otherwise Convert.ToInt32 parses it, so text such as 12A throws
        ' FormatException and a value beyond Int32 throws OverflowException, aborting the whole
        ' parse. LOW below follows the same rule.
        If HIGH = String.Empty Then : a.HIGH = 0 : Else : a.HIGH = Convert.ToInt32(HIGH) : End If

        Dim LOW As String = ReadCp1252String(data, 61, 8).Trim
        If LOW = String.Empty Then : a.LOW = 0 : Else : a.LOW = Convert.ToInt32(LOW) : End If

        a.NAME = ReadCp1252String(data, 0, 60).Trim
        Return a
    End Function

    'function for extracting charity fund  fields from byte array
    Friend Function ParseCharityFund(ByVal data() As Byte, ByVal fundId As Int32) As CharityFund
        ' Builds a charity fund whose id is supplied by the caller. The record's own fields begin
        ' at offset 4.
        Dim a As New CharityFund
        a.FUNDID = fundId
        ' An id of -1 is rejected with InvalidRecordException before any byte of the record is
        ' read.
        If a.FUNDID = -1 Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        a.FUNDTYPE = ReadInt32(data, 4)
        a.DESCRIPTION = ReadCp1252String(data, 8, 63).Trim
        a.CONTACT = ReadCp1252String(data, 72, 30).Trim
        a.HELDBY = ReadCp1252String(data, 103, 62).Trim
        a.NOMINAL = ReadCp1252String(data, 166, 8).Trim
        ' Balance and opening balance are consecutive doubles at 175 and 183, right after the
        ' eight-character nominal at 166.
        a.BALANCE = ReadDouble(data, 175)
        a.OPENING_BALANCE = ReadDouble(data, 183)
        Return a
    End Function

    Friend Function ParseChartOfAccounts(ByVal data() As Byte) As ChartData
        ' Reads the chart layout: the chart name at 0, then ten category names, each in a
        ' 60-character slot 96 bytes after the previous one (61, 157, 253, 349, 445, 541, 637,
        ' 733, 829, 925).
        Dim a As New ChartData
        a.CHART_NAME = ReadCp1252String(data, 0, 60).Trim
        a.NAME_CAPITAL_RESERVES = ReadCp1252String(data, 829, 60).Trim
        a.NAME_CURRENT_ASSETS = ReadCp1252String(data, 541, 60).Trim
        a.NAME_CURRENT_LIABILITIES = ReadCp1252String(data, 637, 60).Trim
        a.NAME_EXPENSE = ReadCp1252String(data, 253, 60).Trim
        a.NAME_FIXED_ASSETS = ReadCp1252String(data, 445, 60).Trim
        a.NAME_LONG_TERM_LIABILITIES = ReadCp1252String(data, 733, 60).Trim
        a.NAME_OVERHEADS = ReadCp1252String(data, 349, 60).Trim
        a.NAME_PURCHASE = ReadCp1252String(data, 157, 60).Trim
        a.NAME_SALES = ReadCp1252String(data, 61, 60).Trim
        a.NAME_TAXATION = ReadCp1252String(data, 925, 60).Trim
        ' Each category index is one byte, 61 past the start of its name slot. For example,
        ' purchase's name begins at 157 and its index is byte 218; sales' name at 61 gives index
        ' byte 122.
        a.SALES_INDEX = data(122)
        a.CAPITAL_RESERVES_INDEX = data(890)
        a.CURRENT_ASSETS_INDEX = data(602)
        a.CURRENT_LIABILITIES_INDEX = data(698)
        a.EXPENSE_INDEX = data(314)
        a.FIXED_ASSETS_INDEX = data(506)
        a.LONG_TERM_LIABILITIES_INDEX = data(794)
        a.OVERHEADS_INDEX = data(410)
        a.PURCHASE_INDEX = data(218)

        ' If the creation timestamp cannot be converted, the date falls back to 30 December 1899,
        ' the zero point of OLE Automation dates. One bad timestamp therefore does not lose the
        ' rest of the chart record.
        Try
            a.RECORD_CREATE_DATE = ReadOADate(data, 1021)
        Catch
            a.RECORD_CREATE_DATE = New Date(1899, 12, 30)
        End Try

        ' RECORD_DELETED sits right after the two eight-byte timestamps: create at 1021, modify at
        ' 1029, then this Int16 at 1037.
        a.RECORD_DELETED = ReadInt16(data, 1037)

        Try
            a.RECORD_MODIFY_DATE = ReadOADate(data, 1029)
        Catch
            a.RECORD_MODIFY_DATE = New Date(1899, 12, 30)
        End Try

        Return a
    End Function

    'function for extracting cost code fields from byte array
    Friend Function ParseCostCode(ByVal data() As Byte) As CostCode
        ' The cost code id is the integer at 0, the eight-character reference starts at 4 and the
        ' description at 13. Both text fields are trimmed.
        Return New CostCode With {.Reference = ReadCp1252String(data, 4, 8).Trim(), .Description = ReadCp1252String(data, 13, 60).Trim(), .CostCodeID = ReadInt32(data, 0)}
    End Function

    'function for extracting country fields from a byte array
    Friend Function ParseCountry(ByVal data() As Byte) As Country
        ' The country name comes first at 0, then the two-letter code at 31, the 100-character VAT
        ' format text at 34 and the EU membership flag as an Int16 at 135.
        Return New Country With {.COUNTRY_CODE = ReadCp1252String(data, 31, 2).Trim(), .COUNTRY_NAME = ReadCp1252String(data, 0, 30).Trim(), .EU_MEMBER = ReadInt16(data, 135), .VAT_FORMAT = ReadCp1252String(data, 34, 100).Trim()}
    End Function

    'function for extracting currency  fields from byte array
    Friend Function ParseCurrency(ByVal data() As Byte) As Currency
        ' The currency name is at 0, the three-character code at 31, the three-character symbol at
        ' 35 and the exchange rate, a double, at 39.
        Return New Currency With {.CODE = ReadCp1252String(data, 31, 3).Trim(), .EXCHANGE_RATE = ReadDouble(data, 39), .NAME = ReadCp1252String(data, 0, 30).Trim(), .SYMBOL = ReadCp1252String(data, 35, 3).Trim()}
    End Function

    'function for extracting customer fields from a byte array
    Friend Function ParseCustomer(ByVal data() As Byte) As Customer
        ' Builds a customer account from its record. Contact, address, analysis, e-mail, credit
        ' terms and flags use absolute offsets. Balances, monthly figures, header links and
        ' last-activity dates are read relative to AccountBaseOffset. ParseSupplier uses the same
        ' position for every field the two share.
        Dim a As New Customer
        ' Unlike ParseBankCode and ParseSupplier, this takes the reference from the first eight
        ' bytes of the record and then validates it. A rejected value throws
        ' InvalidRecordException before any other field is read.
        a.ACCOUNT_REF = ReadCp1252String(data, 0, 8).Trim
        If a.ACCOUNT_REF.Contains(Chr(255)) Or a.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        ' On-hold, currency, discount type and the override flags are single raw bytes kept as
        ' stored. ACCOUNT_STATUS and the tax and department defaults are Int16 values.
        a.ACCOUNT_ON_HOLD = data(1118)
        a.ACCOUNT_STATUS = ReadInt16(data, 1687)
        a.ADDRESS_1 = ReadCp1252String(data, 70, 60).Trim
        a.ADDRESS_2 = ReadCp1252String(data, 131, 60).Trim
        a.ADDRESS_3 = ReadCp1252String(data, 192, 60).Trim
        a.ADDRESS_4 = ReadCp1252String(data, 253, 60).Trim
        a.ADDRESS_5 = ReadCp1252String(data, 314, 60).Trim
        ' BALANCE is the first value of the block that starts at AccountBaseOffset. Every other
        ' read in this function that uses that base is placed relative to it.
        a.BALANCE = ReadDouble(data, AccountBaseOffset)

        a.ANALYSIS_1 = ReadCp1252String(data, 927, 30).Trim
        a.ANALYSIS_2 = ReadCp1252String(data, 958, 30).Trim
        a.ANALYSIS_3 = ReadCp1252String(data, 989, 30).Trim
        a.CONTACT_NAME = ReadCp1252String(data, 375, 30).Trim
        a.COUNTRY_CODE = ReadCp1252String(data, 2622, 2).Trim
        a.CURRENCY = data(1116)
        a.DEF_NOM_CODE = ReadCp1252String(data, 1051, 8).Trim
        a.DEF_TAX_CODE = ReadInt16(data, 1673)
        a.DEL_NAME = ReadCp1252String(data, 468, 60).Trim
        a.DEL_ADDRESS_1 = ReadCp1252String(data, 529, 60).Trim
        a.DEL_ADDRESS_2 = ReadCp1252String(data, 590, 60).Trim
        a.DEL_ADDRESS_3 = ReadCp1252String(data, 651, 60).Trim
        a.DEL_ADDRESS_4 = ReadCp1252String(data, 712, 60).Trim
        a.DEL_ADDRESS_5 = ReadCp1252String(data, 773, 60).Trim
        a.DEPT_NUMBER = ReadInt16(data, 1671)
        a.DISCOUNT_RATE = ReadDouble(data, 1659)
        a.DISCOUNT_TYPE = data(1117)
        a.E_MAIL = ReadCp1252String(data, 1693, 255).Trim
        a.E_MAIL2 = ReadCp1252String(data, 3162, 255).Trim
        a.E_MAIL3 = ReadCp1252String(data, 3418, 255).Trim
        ' The header links sit at base+356 and base+360 as integers, but the header count is at
        ' absolute offset 5187, outside the relative block.
        a.FIRST_HEADER = ReadInt32(data, AccountBaseOffset + 356)
        a.INACTIVE_FLAG = data(3751)
        a.LAST_HEADER = ReadInt32(data, AccountBaseOffset + 360)
        ' The last invoice and last payment dates are two-byte dates at base+8 and base+10.
        a.LAST_INV_DATE = ReadDate(data, AccountBaseOffset + 8)
        a.LAST_PAY_DATE = ReadDate(data, AccountBaseOffset + 10)
        a.NAME = ReadCp1252String(data, 9, 60).Trim
        a.NO_OF_HEADER = ReadInt32(data, 5187)
        a.OVERRIDE_PRODUCT_NOMINAL = data(2641)
        a.OVERRIDE_PRODUCT_TAX = data(1119)
        a.PRICE_LIST_REF = ReadCp1252String(data, 2598, 8).Trim
        ' A timestamp that cannot be converted falls back to 30 December 1899, the zero of OLE
        ' Automation dates, instead of failing the customer.
        Try
            a.RECORD_CREATE_DATE = ReadOADate(data, 5321)
        Catch
            a.RECORD_CREATE_DATE = New Date(1899, 12, 30)
        End Try
        Try
            a.RECORD_MODIFY_DATE = ReadOADate(data, 5329)
        Catch
            a.RECORD_MODIFY_DATE = New Date(1899, 12, 30)
        End Try
        a.SETTLEMENT_DISC_RATE = ReadDouble(data, 1619)
        a.SETTLEMENT_DUE_DAYS = ReadInt16(data, 1669)
        a.TELEPHONE = ReadCp1252String(data, 406, 30).Trim
        a.TELEPHONE_2 = ReadCp1252String(data, 2205, 30).Trim
        ' The foreign-currency balance is the furthest value read from the base block, at
        ' base+482.
        a.TRADER_FOREIGN_BALANCE = ReadDouble(data, AccountBaseOffset + 482)
        a.VAT_REG_NUMBER = ReadCp1252String(data, 1060, 20).Trim
        a.WWW = ReadCp1252String(data, 1949, 255).Trim

        a.ACCOUNT_MANAGER = ReadCp1252String(data, 2500, 60).Trim
        a.CREDIT_LIMIT = ReadDouble(data, 1627)
        ' Monthly credit values run as twelve doubles from base+132 to base+220. Month n is at
        ' base+132+8*(n-1), so month 7 is at base+180.
        a.CREDIT_MTH1 = ReadDouble(data, AccountBaseOffset + 132)
        a.CREDIT_MTH2 = ReadDouble(data, AccountBaseOffset + 140)
        a.CREDIT_MTH3 = ReadDouble(data, AccountBaseOffset + 148)
        a.CREDIT_MTH4 = ReadDouble(data, AccountBaseOffset + 156)
        a.CREDIT_MTH5 = ReadDouble(data, AccountBaseOffset + 164)
        a.CREDIT_MTH6 = ReadDouble(data, AccountBaseOffset + 172)
        a.CREDIT_MTH7 = ReadDouble(data, AccountBaseOffset + 180)
        a.CREDIT_MTH8 = ReadDouble(data, AccountBaseOffset + 188)
        a.CREDIT_MTH9 = ReadDouble(data, AccountBaseOffset + 196)
        a.CREDIT_MTH10 = ReadDouble(data, AccountBaseOffset + 204)
        a.CREDIT_MTH11 = ReadDouble(data, AccountBaseOffset + 212)
        a.CREDIT_MTH12 = ReadDouble(data, AccountBaseOffset + 220)
        a.CREDIT_POSITION = ReadInt16(data, 2625)
        ' Monthly invoice totals run as twelve doubles from base+20. Month n is at
        ' base+20+8*(n-1), so month 12 is at base+108. With a base of B, all twelve lie between
        ' B+20 and B+115.
        a.INVOICE_MTH1 = ReadDouble(data, AccountBaseOffset + 20)
        a.INVOICE_MTH2 = ReadDouble(data, AccountBaseOffset + 28)
        a.INVOICE_MTH3 = ReadDouble(data, AccountBaseOffset + 36)
        a.INVOICE_MTH4 = ReadDouble(data, AccountBaseOffset + 44)
        a.INVOICE_MTH5 = ReadDouble(data, AccountBaseOffset + 52)
        a.INVOICE_MTH6 = ReadDouble(data, AccountBaseOffset + 60)
        a.INVOICE_MTH7 = ReadDouble(data, AccountBaseOffset + 68)
        a.INVOICE_MTH8 = ReadDouble(data, AccountBaseOffset + 76)
        a.INVOICE_MTH9 = ReadDouble(data, AccountBaseOffset + 84)
        a.INVOICE_MTH10 = ReadDouble(data, AccountBaseOffset + 92)
        a.INVOICE_MTH11 = ReadDouble(data, AccountBaseOffset + 100)
        a.INVOICE_MTH12 = ReadDouble(data, AccountBaseOffset + 108)
        a.PAYMENT_CF = ReadDouble(data, 5179)
        a.PAYMENT_DUE_DAYS = ReadInt16(data, 1667)
        ' PAYMENT_DUE_FROM is read as unsigned, so a stored 0xFFFF becomes 65535 rather than -1.
        a.PAYMENT_DUE_FROM = ReadUInt16(data, 4325)
        ' Monthly payment values are twelve doubles from base+244 to base+332, with month n at
        ' base+244+8*(n-1).
        a.PAYMENT_MTH1 = ReadDouble(data, AccountBaseOffset + 244)
        a.PAYMENT_MTH2 = ReadDouble(data, AccountBaseOffset + 252)
        a.PAYMENT_MTH3 = ReadDouble(data, AccountBaseOffset + 260)
        a.PAYMENT_MTH4 = ReadDouble(data, AccountBaseOffset + 268)
        a.PAYMENT_MTH5 = ReadDouble(data, AccountBaseOffset + 276)
        a.PAYMENT_MTH6 = ReadDouble(data, AccountBaseOffset + 284)
        a.PAYMENT_MTH7 = ReadDouble(data, AccountBaseOffset + 292)
        a.PAYMENT_MTH8 = ReadDouble(data, AccountBaseOffset + 300)
        a.PAYMENT_MTH9 = ReadDouble(data, AccountBaseOffset + 308)
        a.PAYMENT_MTH10 = ReadDouble(data, AccountBaseOffset + 316)
        a.PAYMENT_MTH11 = ReadDouble(data, AccountBaseOffset + 324)
        a.PAYMENT_MTH12 = ReadDouble(data, AccountBaseOffset + 332)
        ' Monthly receipt values are twelve doubles from base+372 to base+460, placed after the
        ' header links at base+356 and base+360.
        a.RECEIPT_MTH1 = ReadDouble(data, AccountBaseOffset + 372)
        a.RECEIPT_MTH2 = ReadDouble(data, AccountBaseOffset + 380)
        a.RECEIPT_MTH3 = ReadDouble(data, AccountBaseOffset + 388)
        a.RECEIPT_MTH4 = ReadDouble(data, AccountBaseOffset + 396)
        a.RECEIPT_MTH5 = ReadDouble(data, AccountBaseOffset + 404)
        a.RECEIPT_MTH6 = ReadDouble(data, AccountBaseOffset + 412)
        a.RECEIPT_MTH7 = ReadDouble(data, AccountBaseOffset + 420)
        a.RECEIPT_MTH8 = ReadDouble(data, AccountBaseOffset + 428)
        a.RECEIPT_MTH9 = ReadDouble(data, AccountBaseOffset + 436)
        a.RECEIPT_MTH10 = ReadDouble(data, AccountBaseOffset + 444)
        a.RECEIPT_MTH11 = ReadDouble(data, AccountBaseOffset + 452)
        a.RECEIPT_MTH12 = ReadDouble(data, AccountBaseOffset + 460)
        a.SALES_REP = ReadCp1252String(data, 2439, 60).Trim
        a.SETTLEMENT_DUE_DAYS = ReadInt16(data, 1669)
        ' The new_ copies start equal to the values just read, so both sets describe the record as
        ' stored when the object is returned.
        a.new_ACCOUNT_REF = a.ACCOUNT_REF
        a.new_NAME = a.NAME
        a.new_INACTIVE_FLAG = a.INACTIVE_FLAG
        ' fullyLoaded is set last, after every field read has succeeded.
        a.fullyLoaded = True

        Return a
    End Function

    'function for extracting department fields from byte array
    Friend Function ParseDepartment(ByVal data() As Byte) As DepartmentCode
        ' The department name is read from offset 4 and its eight-character reference from 65.
        ' new_DEPT_REF starts equal to DEPT_REF.
        Dim a As DepartmentCode = New DepartmentCode With {.NAME = ReadCp1252String(data, 4, 60).Trim(), .DEPT_REF = ReadCp1252String(data, 65, 8).Trim()}
        a.new_DEPT_REF = a.DEPT_REF
        Return a
    End Function

    'function for extracting financial budget  fields from byte array
    Friend Function ParseFinancialBudget(ByVal data() As Byte, ByVal nominalRefn As String) As FinancialBudget
        ' Builds a budget row for the nominal reference the caller supplies. It reads the
        ' department id at 9, year at 13, budget at 15, period at 23, actual at 25 and the
        ' category byte at 41. The Persisted values keep the sign stored in the record.
        Dim a As FinancialBudget = New FinancialBudget With {.PersistedActual = ReadDouble(data, 25), .PersistedBudget = ReadDouble(data, 15), .DepartmentID = ReadInt32(data, 9), .NomCategory = data(41), .NominalRefn = nominalRefn, .Period = ReadInt16(data, 23), .Year = ReadInt16(data, 13)}
        ' Actual and Budget are the stored values made positive, then rounded to two places. For
        ' example, a stored -1234.567 becomes 1234.57. Math.Round rounds halves to even, so 0.125
        ' becomes 0.12.
        a.Actual = Math.Abs(a.PersistedActual)
        a.Budget = Math.Abs(a.PersistedBudget)
        a.Actual = Math.Round(a.Actual, 2)
        a.Budget = Math.Round(a.Budget, 2)
        Return a
    End Function

    'function for extracting goods received note transaction data from byte array
    Friend Function ParseGoodsReceivedNote(ByVal reference As String, ByVal data() As Byte, ByVal REBUILDING_TRAN_TABLE As Boolean) As GoodsReceivedNote
        ' Builds a goods received note line. The order number at 0, goods number at 4 and item
        ' number at 8 are the integers that later form the REFERENCE key.
        Dim a As New GoodsReceivedNote

        ' This caller-supplied reference is replaced at the end by one built from the record's own
        ' numbers, so the returned REFERENCE never comes from the argument.
        a.REFERENCE = reference
        a.ACCOUNT_REF = ReadCp1252String(data, 12, 8).Trim
        a.GOODS_NO = ReadInt32(data, 4)
        a.GRN_NEXT = ReadInt32(data, 178)
        a.GRN_PREV = ReadInt32(data, 182)
        a.ITEM_NO = ReadInt32(data, 8)
        a.ORDER_NO = ReadInt32(data, 0)
        ' The purchase order item number is an unsigned 16-bit value at 21, just before the stock
        ' code at 23.
        a.POP_ITEM_NO = ReadUInt16(data, 21)
        ' A posted date that cannot be read falls back to 30 December 1899, so the rest of the
        ' note stays usable.
        Try
            a.POSTED_DATE = ReadDate(data, 136)
        Catch
            a.POSTED_DATE = New Date(1899, 12, 30)
        End Try
        ' The quantities are five consecutive doubles from 138 to 170: amount, ordered, to
        ' deliver, received and balance. The next and previous note links follow as integers at
        ' 178 and 182.
        a.QTY_AMOUNT = ReadDouble(data, 138)
        a.QTY_BALANCE = ReadDouble(data, 170)
        a.QTY_ORDERED = ReadDouble(data, 146)
        a.QTY_RECEIVED = ReadDouble(data, 162)
        a.QTY_TO_DELIVER = ReadDouble(data, 154)
        a.STOCK_CODE = ReadCp1252String(data, 23, 30).Trim
        a.STOCK_DESC = ReadCp1252String(data, 54, 60).Trim
        a.SUPPLIER_GRN = ReadCp1252String(data, 115, 20).Trim

        Try
            a.RECORD_CREATE_DATE = ReadOADate(data, 206)
        Catch
            a.RECORD_CREATE_DATE = New Date(1899, 12, 30)
        End Try
        Try
            a.RECORD_MODIFY_DATE = ReadOADate(data, 214)
        Catch
            a.RECORD_MODIFY_DATE = New Date(1899, 12, 30)
        End Try

        ' Builds a 23-character key: the order number padded to 7 digits, the goods number to 8
        ' and the item number minus one to 8. Order 42, goods 3, item 1 gives 0000042, 00000003
        ' and 00000000, joined as 00000420000000300000000. PadLeft never truncates, so a longer
        ' number lengthens the key.
        a.REFERENCE = CStr(a.ORDER_NO).PadLeft(7, "0"c) & CStr(a.GOODS_NO).PadLeft(8, "0"c) & CStr(a.ITEM_NO - 1).PadLeft(8, "0"c)

        Return a
    End Function

    'function for extracting header data  fields from byte array
    Friend Function ParseHeader(ByVal account_ref As String, ByVal data() As Byte) As HeaderData
        ' Builds a transaction header for the given account reference. It reads amounts, dates and
        ' integer links from fixed offsets, then derives the type label, outstanding amounts and
        ' age in days.
        Dim a As New HeaderData

        a.ACCOUNT_REF = account_ref
        a.AMOUNT_PAID = ReadDouble(data, 168)
        a.BANK_CODE = ReadCp1252String(data, 10, 8).Trim
        a.DATE = ReadDate(data, 148)
        a.DATE_DUE = ReadDate(data, 241)
        a.DELETED_FLAG = ReadInt16(data, 236)
        a.DETAILS = ReadCp1252String(data, 50, 60).Trim
        a.EURO_GROSS = ReadDouble(data, 321)
        ' FIRST_SPLIT, LAST_SPLIT and NO_OF_SPLIT are integers at 204, 208 and 212.
        ' NEXT/PREV_ACCOUNT at 216/220 and NEXT/PREV_BANK at 224/228 are further integer links
        ' kept as stored.
        a.FIRST_SPLIT = ReadInt32(data, 204)
        a.FOREIGN_AMOUNT_PAID = ReadDouble(data, 192)
        a.FOREIGN_GROSS = ReadDouble(data, 337)
        a.FOREIGN_NET_AMOUNT = ReadDouble(data, 176)
        a.FOREIGN_RATE = ReadDouble(data, 345)
        a.FOREIGN_TAX_AMOUNT = ReadDouble(data, 184)
        a.INV_REF = ReadCp1252String(data, 19, 30).Trim
        a.ISP_REFERENCE = ReadInt32(data, 728)
        a.LAST_SPLIT = ReadInt32(data, 208)
        a.NET_AMOUNT = ReadDouble(data, 152)
        a.NEXT_ACCOUNT = ReadInt32(data, 216)
        a.NEXT_BANK = ReadInt32(data, 224)
        a.NO_OF_SPLIT = ReadInt32(data, 212)
        a.PAID_FLAG = ReadInt16(data, 113)
        a.POSTED_DATE = ReadDate(data, 150)
        a.PREV_ACCOUNT = ReadInt32(data, 220)
        a.PREV_BANK = ReadInt32(data, 228)

        ' Unlike most timestamps in this module, this read has no fallback, so an unconvertible
        ' value throws out of ParseHeader.
        a.RECORD_MODIFY_DATE = ReadOADate(data, 959)

        a.TAX_AMOUNT = ReadDouble(data, 160)
        a.UNIQUE_REF = ReadInt32(data, 200)
        a.username = ReadCp1252String(data, 115, 32).Trim
        ' The first byte is the transaction type code. HeaderData.sdoIntegerToType maps it to the
        ' mnemonic and display name kept on the header.
        a.typeAsSdoInteger = data(0)
        Dim typeNameType As TransactionTypeLabel = HeaderData.sdoIntegerToType(a.typeAsSdoInteger)
        a.type = typeNameType.type
        a.typeName = typeNameType.name

        ' Outstanding is net plus tax minus paid, so net 100, tax 20 and paid 50 leaves 70. The
        ' foreign figure below uses the foreign columns the same way.
        a.outstandingAmount = a.NET_AMOUNT + a.TAX_AMOUNT - a.AMOUNT_PAID
        a.outstandingAmountForeign = a.FOREIGN_NET_AMOUNT + a.FOREIGN_TAX_AMOUNT - a.FOREIGN_AMOUNT_PAID
        ' Age is whole days from the header DATE to now. CInt rounds TotalDays to the nearest
        ' integer, so 10.6 days gives 11, and a date in the future gives a negative count. The
        ' value depends on the clock at parse time.
        Dim span As TimeSpan = System.DateTime.Now - a.DATE
        a.numberOfDaysOutstanding = CInt(span.TotalDays)
        Return a
    End Function

    'function for extracting sales invoice fields from byte array
    Friend Function ParseSalesInvoice(ByVal invoiceNo As Integer, ByVal data() As Byte, ByVal REBUILDING_TRAN_TABLE As Boolean) As Invoice
        ' Builds a sales invoice for the number the caller supplies, kept both as text and as an
        ' integer. Most offsets here are the same as in ParsePurchaseOrder and ParseSalesOrder.
        Dim a As New Invoice
        a.INVOICE_NUMBER = CStr(invoiceNo)
        a.INVOICE_NUMBER_FOR_INVOICES = invoiceNo
        a.ACCOUNT_REF = ReadCp1252String(data, 4, 8).Trim
        a.ADDRESS_1 = ReadCp1252String(data, 74, 60).Trim
        a.ADDRESS_2 = ReadCp1252String(data, 135, 60).Trim
        a.ADDRESS_3 = ReadCp1252String(data, 196, 60).Trim
        a.ADDRESS_4 = ReadCp1252String(data, 257, 60).Trim
        a.ADDRESS_5 = ReadCp1252String(data, 318, 60).Trim
        a.AMOUNT_PREPAID = ReadDouble(data, 1277)
        a.ANALYSIS_1 = ReadCp1252String(data, 1943, 30).Trim
        a.ANALYSIS_2 = ReadCp1252String(data, 1974, 30).Trim
        a.ANALYSIS_3 = ReadCp1252String(data, 2005, 30).Trim
        a.BANK_CODE = ReadCp1252String(data, 1171, 8).Trim
        a.BASE_AMOUNT_PAID = ReadDouble(data, 1333)
        a.BASE_CARR_NET = ReadDouble(data, 1341)
        a.BASE_CARR_TAX = ReadDouble(data, 1349)
        a.BASE_NETVALUE_DISCOUNT = ReadDouble(data, 1785)
        a.BASE_SETT_DISC_RATE = ReadDouble(data, 1325)
        a.BASE_TOT_NET = ReadDouble(data, 1309)
        a.BASE_TOT_TAX = ReadDouble(data, 1317)
        a.CARR_DEPT_NUMBER = ReadInt16(data, 1373)
        a.CARR_NET = ReadDouble(data, 1285)
        a.CARR_NOM_CODE = ReadCp1252String(data, 1162, 8).Trim
        a.CARR_TAX = ReadDouble(data, 1293)
        a.CARR_TAX_CODE = ReadInt16(data, 1371)
        a.CONTACT_NAME = ReadCp1252String(data, 745, 30).Trim
        a.CURRENCYID = data(1420)
        a.CUST_DISC_RATE = ReadDouble(data, 1301)
        a.CUST_ORDER_NUMBER = ReadCp1252String(data, 856, 60).Trim
        a.CUST_TEL_NUMBER = ReadCp1252String(data, 917, 30).Trim
        a.DEL_ADDRESS_1 = ReadCp1252String(data, 440, 60).Trim
        a.DEL_ADDRESS_2 = ReadCp1252String(data, 501, 60).Trim
        a.DEL_ADDRESS_3 = ReadCp1252String(data, 562, 60).Trim
        a.DEL_ADDRESS_4 = ReadCp1252String(data, 623, 60).Trim
        a.DEL_ADDRESS_5 = ReadCp1252String(data, 684, 60).Trim
        a.DELETED_FLAG = ReadInt16(data, 1458)
        a.DELIVERY_NAME = ReadCp1252String(data, 379, 60).Trim
        a.DISCOUNT_COMMENT1 = ReadCp1252String(data, 1663, 60).Trim
        a.DISCOUNT_COMMENT2 = ReadCp1252String(data, 1724, 60).Trim
        a.DISCOUNT_TYPE = data(1251)
        a.EURO_GROSS = ReadDouble(data, 1422)
        a.EURO_RATE = ReadDouble(data, 1430)
        a.EXTERNAL_USAGE = ReadInt32(data, 1454)
        a.FIRST_ITEM = ReadInt32(data, 1383)
        a.FOREIGN_GROSS = ReadDouble(data, 1438)
        a.FOREIGN_RATE = ReadDouble(data, 1446)
        a.GDN_NUMBER = ReadInt32(data, 1939)
        a.GLOBAL_DEPT_NUMBER = ReadInt16(data, 1377)
        ' The invoice date at 1365 and the settlement due days at 1367 are adjacent, so the date
        ' is a two-byte value.
        a.INVOICE_DATE = ReadDate(data, 1365)
        a.INTRASTAT_STATUS = ReadInt16(data, 2208)
        a.INVOICE_TYPE_CODE = data(1250)
        a.ITEMS_NET = ReadDouble(data, 1253)
        a.ITEMS_TAX = ReadDouble(data, 1261)
        a.LAST_NETVALUE_DISCOUNT = ReadDouble(data, 1538)
        a.NAME = ReadCp1252String(data, 13, 60).Trim
        a.NETVALUE_DESCRIPTION = ReadCp1252String(data, 1602, 60).Trim
        a.NETVALUE_DISCOUNT = ReadDouble(data, 1586)
        a.NETVALUE_DISCOUNT_PERCENT = ReadDouble(data, 1594)
        a.NOTES_1 = ReadCp1252String(data, 948, 60).Trim
        a.NOTES_2 = ReadCp1252String(data, 1009, 60).Trim
        a.NOTES_3 = ReadCp1252String(data, 1070, 60).Trim
        a.ORDER_NUMBER = ReadCp1252String(data, 787, 7).Trim
        a.PAYMENT_DUE_DATE = ReadDate(data, 2036)
        a.PAYMENT_REF = ReadCp1252String(data, 1131, 30).Trim
        a.PAYMENT_TAX_CODE = ReadInt16(data, 1526)
        a.PAYMENT_TYPE = data(1252)
        a.POSTED_CODE = data(2206)
        a.PRINTED_CODE = data(2205)
        ' The create and modify timestamps fall back to 30 December 1899 when unreadable.
        ' ParsePurchaseOrder and ParseSalesOrder read the same offsets without any fallback.
        Try
            a.RECORD_CREATE_DATE = ReadOADate(data, 2226)
        Catch
            a.RECORD_CREATE_DATE = New Date(1899, 12, 30)
        End Try
        Try
            a.RECORD_MODIFY_DATE = ReadOADate(data, 2234)
        Catch
            a.RECORD_MODIFY_DATE = New Date(1899, 12, 30)
        End Try
        a.SEND_VIA_EMAIL = data(1574)
        a.SETTLEMENT_DISC_RATE = ReadDouble(data, 1269)
        a.SETTLEMENT_DUE_DAYS = ReadInt16(data, 1367)
        a.STATUS = data(2207)
        a.TAKEN_BY = ReadCp1252String(data, 795, 60).Trim
        a.UNALLOCATED_NETVALUE_DISCOUNT = ReadDouble(data, 1530)

        ' Line items are loaded through LineItem.loadLineItemsForLedgerDocument only when the
        ' transaction table is not being rebuilt. During a rebuild, lineItems keeps whatever value
        ' a new Invoice starts with.
        If Not REBUILDING_TRAN_TABLE Then
            a.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(a, Nothing)
        End If

        Return a
    End Function

    'function for extracting line item fields from byte array
    Friend Function ParseLineItem(ByVal data() As Byte, ByVal documentType As SageDocumentType) As LineItem
        ' Builds one line item of a ledger document. documentType is stored on the item and also
        ' decides which optional fields are read.
        Dim a As New LineItem
        a.documentType = documentType
        a.ADD_DISC_RATE = ReadDouble(data, 348)
        a.BASE_FULL_NET = ReadDouble(data, 356)
        a.BASE_NET = ReadDouble(data, 364)
        a.BASE_NETVALUE_DISCOUNT = ReadDouble(data, 556)
        a.BASE_TAX = ReadDouble(data, 372)
        a.COMMENT_1 = ReadCp1252String(data, 92, 60).Trim
        a.COMMENT_2 = ReadCp1252String(data, 153, 60).Trim
        a.COST_CODE_ID = ReadInt32(data, 510)
        a.DELIVERY_DATE = ReadDate(data, 287)
        a.DEPT_NUMBER = ReadInt16(data, 390)
        a.DESCRIPTION = ReadCp1252String(data, 31, 60).Trim
        a.DISCOUNT_AMOUNT = ReadDouble(data, 279)
        a.DISCOUNT_RATE = ReadDouble(data, 271)
        a.DUE_DATE = ReadDate(data, 538)
        a.EXT_ORDER_LINE_REF = ReadInt32(data, 502)
        a.EXT_ORDER_REF = ReadCp1252String(data, 471, 30).Trim
        a.FULL_NET_AMOUNT = ReadDouble(data, 324)
        a.FUND_NUMBER = ReadInt32(data, 534)
        a.INVOICE_NUMBER = ReadInt32(data, 305)
        ' IS_NEGATIVE_LINE is read only when documentType has the underlying value 0. For any
        ' other type it keeps its default.
        If documentType = 0 Then
            a.IS_NEGATIVE_LINE = ReadUInt16(data, 576)
        End If
        a.ITEM_NUMBER = ReadInt16(data, 309)
        a.ITEMID = ReadInt32(data, 540)
        a.JOB_REFERENCE = ReadCp1252String(data, 402, 60).Trim
        a.NET_AMOUNT = ReadDouble(data, 332)
        a.NETVALUE_DISCOUNT = ReadDouble(data, 544)
        a.NEXT_ITEM = ReadInt32(data, 398)
        a.NOMINAL_CODE = ReadCp1252String(data, 380, 8).Trim
        a.OFFSET = ReadInt32(data, 312)
        a.PREV_ITEM = ReadInt32(data, 394)
        a.PROJECT_ID = ReadInt32(data, 506)
        a.QTY_ALLOCATED = ReadDouble(data, 231)
        a.QTY_DELIVERED = ReadDouble(data, 239)
        a.QTY_DESPATCH = ReadDouble(data, 247)
        a.QTY_INTRASTAT_CONFIRMED = ReadDouble(data, 289)
        ' QTY_INVOICED is read only for purchase order lines. Other lines leave it at its default.
        If documentType = SageDocumentType.PURCHASE_ORDER Then
            a.QTY_INVOICED = ReadDouble(data, 463)
        End If
        a.QTY_ORDER = ReadDouble(data, 223)
        a.SERVICE_FLAG = data(311)
        a.SERVICE_ITEM_LINES = ReadInt32(data, 287)
        a.STOCK_CODE = ReadCp1252String(data, 0, 30).Trim
        a.TAX_AMOUNT = ReadDouble(data, 340)
        a.TAX_CODE = ReadInt16(data, 392)
        a.TAX_FLAG = data(389)
        a.TAX_RATE = ReadDouble(data, 316)
        a.UNIT_OF_SALE = ReadCp1252String(data, 214, 8).Trim
        a.UNIT_PRICE = ReadDouble(data, 255)
        ' Service text is fetched through LineItem.getServiceItemText only when OFFSET is
        ' positive. Zero or a negative value leaves serviceItemText unset.
        If a.OFFSET > 0 Then
            a.serviceItemText = LineItem.getServiceItemText(a.OFFSET)
        End If
        ' Gross is net plus tax rounded to two places. For example, 10.005 + 2.001 = 12.006 gives
        ' 12.01.
        a.grossAmount = Math.Round(a.NET_AMOUNT + a.TAX_AMOUNT, 2)
        ' existsInAccounts is set True on every line item this function produces.
        a.existsInAccounts = True
        Return a
    End Function

    'function for extracting nominal code fields from byte array
    Friend Function ParseNominalCode(ByVal data() As Byte, ByVal account_ref As String, _
                                       ByVal loadBank As ZenneRo.Constants.ConnectionMode) As NominalCode
        ' Builds a nominal account. loadBank is passed on to the bank lookup that runs for
        ' bank-type accounts.
        Dim a As New NominalCode
        a.ACCOUNT_REF = account_ref
        ' Validation runs on the caller's reference. The line after the check then replaces
        ' ACCOUNT_REF with the first eight bytes of the record, so the returned reference comes
        ' from the bytes, not from the argument.
        If a.ACCOUNT_REF.Contains(Chr(255)) Or a.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        a.ACCOUNT_REF = ReadCp1252String(data, 0, 8).Trim
        a.ACCOUNT_TYPE = data(91)
        ' Three blocks of contiguous doubles follow: balance (current, brought forward, months
        ' 1-12, future) from 1039, credit (brought forward, months 1-12, future) from 1159, and
        ' debit from 1271. The balance block holds 15 values, so 1039 + 15*8 = 1159. Each later
        ' block holds 14 values, so 1159 + 112 = 1271 and 1271 + 112 = 1383, where the split count
        ' starts.
        a.BALANCE = ReadDouble(data, 1039)
        a.BALANCE_BF = ReadDouble(data, 1047)
        a.BALANCE_MTH1 = ReadDouble(data, 1055)
        a.BALANCE_MTH2 = ReadDouble(data, 1063)
        a.BALANCE_MTH3 = ReadDouble(data, 1071)
        a.BALANCE_MTH4 = ReadDouble(data, 1079)
        a.BALANCE_MTH5 = ReadDouble(data, 1087)
        a.BALANCE_MTH6 = ReadDouble(data, 1095)
        a.BALANCE_MTH7 = ReadDouble(data, 1103)
        a.BALANCE_MTH8 = ReadDouble(data, 1111)
        a.BALANCE_MTH9 = ReadDouble(data, 1119)
        a.BALANCE_MTH10 = ReadDouble(data, 1127)
        a.BALANCE_MTH11 = ReadDouble(data, 1135)
        a.BALANCE_MTH12 = ReadDouble(data, 1143)
        a.BALANCE_FUTURE = ReadDouble(data, 1151)
        a.CREDIT_BF = ReadDouble(data, 1159)
        a.CREDIT_MTH1 = ReadDouble(data, 1167)
        a.CREDIT_MTH2 = ReadDouble(data, 1175)
        a.CREDIT_MTH3 = ReadDouble(data, 1183)
        a.CREDIT_MTH4 = ReadDouble(data, 1191)
        a.CREDIT_MTH5 = ReadDouble(data, 1199)
        a.CREDIT_MTH6 = ReadDouble(data, 1207)
        a.CREDIT_MTH7 = ReadDouble(data, 1215)
        a.CREDIT_MTH8 = ReadDouble(data, 1223)
        a.CREDIT_MTH9 = ReadDouble(data, 1231)
        a.CREDIT_MTH10 = ReadDouble(data, 1239)
        a.CREDIT_MTH11 = ReadDouble(data, 1247)
        a.CREDIT_MTH12 = ReadDouble(data, 1255)
        a.CREDIT_FUTURE = ReadDouble(data, 1263)
        a.DEBIT_BF = ReadDouble(data, 1271)
        a.DEBIT_MTH1 = ReadDouble(data, 1279)
        a.DEBIT_MTH2 = ReadDouble(data, 1287)
        a.DEBIT_MTH3 = ReadDouble(data, 1295)
        a.DEBIT_MTH4 = ReadDouble(data, 1303)
        a.DEBIT_MTH5 = ReadDouble(data, 1311)
        a.DEBIT_MTH6 = ReadDouble(data, 1319)
        a.DEBIT_MTH7 = ReadDouble(data, 1327)
        a.DEBIT_MTH8 = ReadDouble(data, 1335)
        a.DEBIT_MTH9 = ReadDouble(data, 1343)
        a.DEBIT_MTH10 = ReadDouble(data, 1351)
        a.DEBIT_MTH11 = ReadDouble(data, 1359)
        a.DEBIT_MTH12 = ReadDouble(data, 1367)
        a.DEBIT_FUTURE = ReadDouble(data, 1375)
        a.NO_OF_SPLIT = ReadInt32(data, 1383)
        ' The prior-year figures are five years of twelve doubles from 93. Year k, month m is at
        ' 93 + 96*(k-1) + 8*(m-1), so YR3 month 5 is at 93 + 192 + 32 = 317. The 480 bytes end at
        ' 573, where the budget months begin.
        a.PRIOR_YR_MTH1 = ReadDouble(data, 93)
        a.PRIOR_YR_MTH2 = ReadDouble(data, 101)
        a.PRIOR_YR_MTH3 = ReadDouble(data, 109)
        a.PRIOR_YR_MTH4 = ReadDouble(data, 117)
        a.PRIOR_YR_MTH5 = ReadDouble(data, 125)
        a.PRIOR_YR_MTH6 = ReadDouble(data, 133)
        a.PRIOR_YR_MTH7 = ReadDouble(data, 141)
        a.PRIOR_YR_MTH8 = ReadDouble(data, 149)
        a.PRIOR_YR_MTH9 = ReadDouble(data, 157)
        a.PRIOR_YR_MTH10 = ReadDouble(data, 165)
        a.PRIOR_YR_MTH11 = ReadDouble(data, 173)
        a.PRIOR_YR_MTH12 = ReadDouble(data, 181)
        a.PRIOR_YR2_MTH1 = ReadDouble(data, 189)
        a.PRIOR_YR2_MTH2 = ReadDouble(data, 197)
        a.PRIOR_YR2_MTH3 = ReadDouble(data, 205)
        a.PRIOR_YR2_MTH4 = ReadDouble(data, 213)
        a.PRIOR_YR2_MTH5 = ReadDouble(data, 221)
        a.PRIOR_YR2_MTH6 = ReadDouble(data, 229)
        a.PRIOR_YR2_MTH7 = ReadDouble(data, 237)
        a.PRIOR_YR2_MTH8 = ReadDouble(data, 245)
        a.PRIOR_YR2_MTH9 = ReadDouble(data, 253)
        a.PRIOR_YR2_MTH10 = ReadDouble(data, 261)
        a.PRIOR_YR2_MTH11 = ReadDouble(data, 269)
        a.PRIOR_YR2_MTH12 = ReadDouble(data, 277)
        a.PRIOR_YR3_MTH1 = ReadDouble(data, 285)
        a.PRIOR_YR3_MTH2 = ReadDouble(data, 293)
        a.PRIOR_YR3_MTH3 = ReadDouble(data, 301)
        a.PRIOR_YR3_MTH4 = ReadDouble(data, 309)
        a.PRIOR_YR3_MTH5 = ReadDouble(data, 317)
        a.PRIOR_YR3_MTH6 = ReadDouble(data, 325)
        a.PRIOR_YR3_MTH7 = ReadDouble(data, 333)
        a.PRIOR_YR3_MTH8 = ReadDouble(data, 341)
        a.PRIOR_YR3_MTH9 = ReadDouble(data, 349)
        a.PRIOR_YR3_MTH10 = ReadDouble(data, 357)
        a.PRIOR_YR3_MTH11 = ReadDouble(data, 365)
        a.PRIOR_YR3_MTH12 = ReadDouble(data, 373)
        a.PRIOR_YR4_MTH1 = ReadDouble(data, 381)
        a.PRIOR_YR4_MTH2 = ReadDouble(data, 389)
        a.PRIOR_YR4_MTH3 = ReadDouble(data, 397)
        a.PRIOR_YR4_MTH4 = ReadDouble(data, 405)
        a.PRIOR_YR4_MTH5 = ReadDouble(data, 413)
        a.PRIOR_YR4_MTH6 = ReadDouble(data, 421)
        a.PRIOR_YR4_MTH7 = ReadDouble(data, 429)
        a.PRIOR_YR4_MTH8 = ReadDouble(data, 437)
        a.PRIOR_YR4_MTH9 = ReadDouble(data, 445)
        a.PRIOR_YR4_MTH10 = ReadDouble(data, 453)
        a.PRIOR_YR4_MTH11 = ReadDouble(data, 461)
        a.PRIOR_YR4_MTH12 = ReadDouble(data, 469)
        a.PRIOR_YR5_MTH1 = ReadDouble(data, 477)
        a.PRIOR_YR5_MTH2 = ReadDouble(data, 485)
        a.PRIOR_YR5_MTH3 = ReadDouble(data, 493)
        a.PRIOR_YR5_MTH4 = ReadDouble(data, 501)
        a.PRIOR_YR5_MTH5 = ReadDouble(data, 509)
        a.PRIOR_YR5_MTH6 = ReadDouble(data, 517)
        a.PRIOR_YR5_MTH7 = ReadDouble(data, 525)
        a.PRIOR_YR5_MTH8 = ReadDouble(data, 533)
        a.PRIOR_YR5_MTH9 = ReadDouble(data, 541)
        a.PRIOR_YR5_MTH10 = ReadDouble(data, 549)
        a.PRIOR_YR5_MTH11 = ReadDouble(data, 557)
        a.PRIOR_YR5_MTH12 = ReadDouble(data, 565)
        ' The monthly budgets are twelve doubles from 573 to 661, month n at 573 + 8*(n-1).
        a.BUDGET_MTH1 = ReadDouble(data, 573)
        a.BUDGET_MTH2 = ReadDouble(data, 581)
        a.BUDGET_MTH3 = ReadDouble(data, 589)
        a.BUDGET_MTH4 = ReadDouble(data, 597)
        a.BUDGET_MTH5 = ReadDouble(data, 605)
        a.BUDGET_MTH6 = ReadDouble(data, 613)
        a.BUDGET_MTH7 = ReadDouble(data, 621)
        a.BUDGET_MTH8 = ReadDouble(data, 629)
        a.BUDGET_MTH9 = ReadDouble(data, 637)
        a.BUDGET_MTH10 = ReadDouble(data, 645)
        a.BUDGET_MTH11 = ReadDouble(data, 653)
        a.BUDGET_MTH12 = ReadDouble(data, 661)
        ' The first and last split links are integers at 1387 and 1391, just after the split count
        ' at 1383.
        a.FIRST_SPLIT = ReadInt32(data, 1387)
        a.LAST_SPLIT = ReadInt32(data, 1391)
        a.NAME = ReadCp1252String(data, 9, 60).Trim
        a.INACTIVE_FLAG = data(779)

        ' Only bank-type accounts fetch their bank record, through BankCode.findByAccountRef,
        ' using the reference read from the record. Other account types leave bankRecord unset.
        If a.ACCOUNT_TYPE = NominalAccountType.sdoTypeBank Then
            a.bankRecord = BankCode.findByAccountRef(a.ACCOUNT_REF, loadBank, True)
        End If

        ' The new_ fields start equal to the values as read.
        a.new_ACCOUNT_REF = a.ACCOUNT_REF
        a.new_NAME = a.NAME
        a.new_INACTIVE_FLAG = a.INACTIVE_FLAG
        Return a
    End Function

    'function for extracting price fields from a byte array
    Friend Function ParsePrice(ByVal data() As Byte, _
                                 ByVal reference As String) As Price

        ' Builds one price entry for the reference the caller supplies. The reference is validated
        ' before any byte of the record is read.
        Dim a As New Price
        a.reference = reference
        If a.reference.Contains(Chr(255)) Or a.reference.Equals(StringTable.GetString(-54304482)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If

        ' Single bytes are cast straight to enums. CType does no range check, so a byte with no
        ' matching enum member is kept as that number.
        a.discountType = CType(data(81), Price.DiscountAppType)
        a.extRef = ReadCp1252String(data, 41, 8).Trim()
        a.rounderAdjustment = ReadDouble(data, 111)
        a.rounderDirection = CType(data(102), RounderDirection)
        a.rounderMethod = CType(data(101), RounderMethod)
        a.rounderMultipleOf = ReadDouble(data, 103)
        a.stockCode = ReadCp1252String(data, 50, 30).Trim()
        a.storedPrice = ReadDouble(data, 93)
        a.type = CType(data(40), PriceListType)
        a.value = ReadDouble(data, 85)

        Return a
    End Function

    'function for extracting price list fields from a byte array
    Friend Function ParsePriceList(ByVal data() As Byte, _
                                     ByVal reference As String) As PriceList

        Dim a As New PriceList

        a.reference = reference
        If a.reference.Contains(Chr(255)) Or a.reference.Equals(StringTable.GetString(-54304482)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If


        ' The currency is the raw byte at 71, and the name is read from 10 as trimmed text.
        a.currency = data(71)
        ' hasStaticPrices is True only when byte 72 is exactly 1. A stored 0, 2 or any other value
        ' gives False.
        a.hasStaticPrices = (data(72) = 1)
        a.name = ReadCp1252String(data, 10, 60).Trim()
        a.type = CType(data(0), PriceListType)

        Return a
    End Function

    'function for extracting stock code fields from a byte array
    Friend Function ParseProduct(ByVal data() As Byte, ByVal stockCode As String) As ProductCode
        ' Builds a stock item. Scalar fields come from fixed offsets, then up to fifty
        ' bill-of-materials components and five discount tables of ten breaks each. The arrays for
        ' those lie back to back in the record.
        Dim a As New ProductCode
        a.STOCK_CODE = stockCode
        ' The caller's stock code is checked for character 255 and against its own string-table
        ' entry before anything else is read. A match throws InvalidRecordException.
        If a.STOCK_CODE.Contains(Chr(255)) Or a.STOCK_CODE.Equals(StringTable.GetString(-54524460)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If

        a.ASSEMBLY_LEVEL = ReadInt16(data, 3875)
        a.AVERAGE_COST_PRICE = ReadDouble(data, 5648)
        a.CUSTOM_1 = ReadCp1252String(data, 4149, 60).Trim
        a.CUSTOM_2 = ReadCp1252String(data, 4210, 60).Trim
        a.CUSTOM_3 = ReadCp1252String(data, 4271, 60).Trim
        a.DEPT_NUMBER = ReadInt16(data, 3871)
        a.DESCRIPTION = ReadCp1252String(data, 31, 60).Trim
        a.INACTIVE_FLAG = data(5514)
        ' ITEM_TYPE keeps the raw byte as decimal text, so byte 1 becomes the string 1.
        a.ITEM_TYPE = CStr(data(3870))
        a.LINK_LEVEL = ReadInt16(data, 3877)
        a.LAST_PURCHASE_PRICE = ReadDouble(data, 5648)
        a.LOCATION = ReadCp1252String(data, 136, 16).Trim
        a.NOMINAL_CODE = ReadCp1252String(data, 101, 8).Trim
        a.PURCHASE_NOMINAL_CODE = ReadCp1252String(data, 5426, 8).Trim
        a.PURCHASE_REF = ReadCp1252String(data, 110, 8).Trim
        ' The quantities allocated, in stock and on order are doubles at 5680, 5664 and 5672.
        a.QTY_ALLOCATED = (ReadDouble(data, 5680))
        a.QTY_IN_STOCK = (ReadDouble(data, 5664))
        a.QTY_ON_ORDER = (ReadDouble(data, 5672))
        a.SALES_PRICE = ReadDouble(data, 1734)
        a.STOCK_CAT = ReadInt16(data, 3879)
        a.SUPPLIER_PART_NUMBER = ReadCp1252String(data, 119, 16).Trim
        a.TAX_CODE = ReadInt16(data, 3873)
        a.UNIT_OF_SALE = ReadCp1252String(data, 92, 8).Trim

        ' The components dictionary is created only if the new product does not already have one.
        ' Entries are keyed by slot number, starting at 1, and Add throws if a key is already
        ' present.
        If a.components Is Nothing Then : a.components = New Dictionary(Of Integer, BomComponent) : End If
        a.isBom = False
        ' Component i's stock code is a 30-character slot at 153 + 31*(i-1), and its quantity is a
        ' double at 2550 + 8*(i-1). Component 3, for instance, reads its code at 215 and its
        ' quantity at 2566.
        For i As Int32 = 1 To 50
            Dim componentStockCode As String = ReadCp1252String(data, 153 + (i - 1) * 31, 30).Trim

            ' The first blank code ends the scan, so slots after a gap are never read.
            If componentStockCode = String.Empty Then : Exit For : End If

            ' The double is converted to Decimal for BomComponent. A NaN or out-of-range value
            ' would throw OverflowException and abort the product.
            Dim componentQuantity As Decimal = ReadDouble(data, 2550 + ((i - 1) * 8))

            a.components.Add(i, New BomComponent(componentStockCode, componentQuantity))

            ' Because a blank code exits the loop, isBom becomes True as soon as one component is
            ' stored. It stays False only when slot 1 is empty.
            If Not a.isBom Then
                If componentStockCode <> String.Empty Then : a.isBom = True : End If
            End If
        Next

        ' Five discount tables labelled A to E (Chr(65) to Chr(69)) are created, and each is
        ' filled with ten breaks.
        Dim i2, i3 As Int32
        Dim discType As String
        For i2 = 1 To 5
            discType = Chr(64 + i2)
            a.addDiscountTable(discType)
            For i3 = 1 To 10
                ' j numbers the breaks 0-49 across all tables. Break i3 of table i2 reads its
                ' discount at 1750 + 8j and its value at 2150 + 8j; table C break 4 gives j = 23,
                ' so offsets 1934 and 2334. The discount array ends at 2150 and the value array at
                ' 2550, where the component quantities start.
                Dim j As Int32 = ((i2 - 1) * 10) + i3 - 1
                Dim disc As Double = ReadDouble(data, 1750 + (8 * j))
                Dim discValue As Double = ReadDouble(data, 2150 + (8 * j))
                a.setDiscountBreak(discType, i3, disc, discValue)
            Next
        Next

        ' The new_ fields start equal to the values read, and fullyLoaded is set once every array
        ' has been read.
        a.new_STOCK_CODE = a.STOCK_CODE
        a.new_DESCRIPTION = a.DESCRIPTION
        a.new_INACTIVE_FLAG = a.INACTIVE_FLAG
        a.fullyLoaded = True
        Return a
    End Function

    'function for extracting project fields from a byte array
    Friend Function ParseProject(ByVal data() As Byte) As Project
        ' Builds a project from its record. When the record names a status, the status's name,
        ' reference and posting flag are copied onto it.
        Dim a As New Project

        a.Reference = ReadCp1252String(data, 4, 12).Trim() ' zero terminated string
        a.Name = ReadCp1252String(data, 17, 60).Trim()
        a.ProjectID = ReadInt32(data, 0)
        a.CustomerReference = ReadCp1252String(data, 342, 8).Trim() 'zero terminated string
        a.Description = ReadCp1252String(data, 86, 255).Trim() 'zero terminated string
        a.OrderNumber = ReadCp1252String(data, 351, 30).Trim 'zero terminated string
        a.StartDate = ReadDate(data, 82) 'date value - number of days since 30/12/1899
        a.EndDate = ReadDate(data, 84) 'date value - number of days since 30/12/1899
        a.ActualCost = ReadDouble(data, 1230) 'MV type
        a.CommittedCost = ReadDouble(data, 1258) 'MV type
        a.TotalBudget = ReadDouble(data, 1212) 'MV type
        a.BilledNet = ReadDouble(data, 1172) 'MV type
        a.BilledVAT = ReadDouble(data, 1180) 'MV type
        Dim projectStatusId As Integer = ReadInt32(data, 78) 'dword key into ppl_sts file

        ' A negative status id leaves the three status properties at their defaults. Any other id
        ' is looked up through ProjectStatus.getProjectStatusById.
        If projectStatusId >= 0 Then
            Dim projectStatus As ProjectStatus = ProjectStatus.getProjectStatusById(projectStatusId)
            a.StatusName = projectStatus.name
            a.StatusReference = projectStatus.reference
            a.StatusPostings = projectStatus.allowPostings
        End If

        Return a
    End Function

    'function for extracting details of project status from a byte array (obtained from _ppl_sts.dta file)
    Friend Function ParseProjectStatus(ByVal data() As Byte) As ProjectStatus
        ' The status id is at 0, the reference at 4 and the name at 20. Posting permission is True
        ' for any nonzero unsigned 16-bit value at 53.
        Return New ProjectStatus With {.id = ReadInt32(data, 0), .reference = ReadCp1252String(data, 4, 15).Trim(), .name = ReadCp1252String(data, 20, 30).Trim(), .allowPostings = (ReadUInt16(data, 53) <> 0)}
    End Function

    'function for extracting details of project transaction detail record from a byte array (obtained from _ppl_dtl.dta file)
    Friend Function ParseJournalLine(ByVal data() As Byte) As SageTransaction
        ' Builds a project transaction detail line as a SageTransaction: type byte at 4, reference
        ' at 5, details at 36, resource integer at 97, then quantity and rate as doubles at 101
        ' and 109.
        Dim a As SageTransaction = New SageTransaction
        a.Details = ReadCp1252String(data, 36, 60).Trim
        a.Quantity = ReadDouble(data, 101)
        a.Rate = ReadDouble(data, 109)
        a.Reference = ReadCp1252String(data, 5, 30).Trim
        a.Resource = ReadInt32(data, 97)
        a.Type = data(4)
        ' The type byte is mapped through HeaderData.sdoIntegerToType to the same mnemonic and
        ' name scheme used for headers and splits.
        Dim trType As TransactionTypeLabel = HeaderData.sdoIntegerToType(a.Type)
        a.TypeMnemonic = trType.type
        a.typeName = trType.name
        ' Amount is derived rather than read: a quantity of 2.5 at a rate of 40 gives 100, with no
        ' rounding applied.
        a.Amount = a.Quantity * a.Rate
        Return a
    End Function

    Friend Function ParseProjectTransaction(ByVal data() As Byte) As ProjectTransaction
        ' Reads the audit trail id at 4, stock transaction id at 8, project at 12, cost code at 16
        ' and a two-byte date at 24.
        Return New ProjectTransaction With {.AuditTrailID = ReadInt32(data, 4), .StockTranID = ReadInt32(data, 8), .CostCode = ReadInt32(data, 16), .transactionDate = ReadDate(data, 24), .Project = ReadInt32(data, 12)}
    End Function

    'function for extracting purchase order fields from byte array
    Friend Function ParsePurchaseOrder(ByVal orderNo As Integer, ByVal data() As Byte, ByVal REBUILDING_TRAN_TABLE As Boolean) As PurchaseOrder
        ' Builds a purchase order for the caller's order number. Every offset it shares with
        ' ParseSalesInvoice and ParseSalesOrder is the same, with supplier fields in the positions
        ' the sales documents use for customer fields.
        Dim a As New PurchaseOrder
        a.documentType = LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER
        a.ORDER_NUMBER = orderNo
        a.ACCOUNT_REF = ReadCp1252String(data, 4, 8).Trim
        a.ADDRESS_1 = ReadCp1252String(data, 74, 60).Trim
        a.ADDRESS_2 = ReadCp1252String(data, 135, 60).Trim
        a.ADDRESS_3 = ReadCp1252String(data, 196, 60).Trim
        a.ADDRESS_4 = ReadCp1252String(data, 257, 60).Trim
        a.ADDRESS_5 = ReadCp1252String(data, 318, 60).Trim
        a.AMOUNT_PREPAID = ReadDouble(data, 1277)
        a.ANALYSIS_1 = ReadCp1252String(data, 1943, 30).Trim
        a.ANALYSIS_2 = ReadCp1252String(data, 1974, 30).Trim
        a.ANALYSIS_3 = ReadCp1252String(data, 2005, 30).Trim
        a.BASE_AMOUNT_PAID = ReadDouble(data, 1333)
        a.BASE_CARR_NET = ReadDouble(data, 1341)
        a.BASE_CARR_TAX = ReadDouble(data, 1349)
        a.BASE_SETT_DISC_RATE = ReadDouble(data, 1325)
        a.BASE_TOT_NET = ReadDouble(data, 1309)
        a.BASE_TOT_TAX = ReadDouble(data, 1317)
        a.CARR_DEPT_NUMBER = ReadInt16(data, 1373)
        a.CARR_NET = ReadDouble(data, 1285)
        a.CARR_NOM_CODE = ReadCp1252String(data, 1162, 8).Trim
        a.CARR_TAX = ReadDouble(data, 1293)
        a.CARR_TAX_CODE = ReadInt16(data, 1371)
        a.CONSIGNMENT_REF = ReadCp1252String(data, 1387, 30)
        a.CONTACT_NAME = ReadCp1252String(data, 745, 30).Trim
        a.COST_CODE_ID = ReadInt32(data, 1552)
        a.COURIER = ReadInt16(data, 1418)
        a.CURRENCYID = data(1420)
        a.DEL_ADDRESS_1 = ReadCp1252String(data, 440, 60).Trim
        a.DEL_ADDRESS_2 = ReadCp1252String(data, 501, 60).Trim
        a.DEL_ADDRESS_3 = ReadCp1252String(data, 562, 60).Trim
        a.DEL_ADDRESS_4 = ReadCp1252String(data, 623, 60).Trim
        a.DEL_ADDRESS_5 = ReadCp1252String(data, 684, 60).Trim
        a.DELIVERY_DATE = ReadDate(data, 1369)
        a.DELETED_FLAG = ReadInt16(data, 1458)
        a.DELIVERY_NAME = ReadCp1252String(data, 379, 60).Trim
        a.DISCOUNT_TYPE = data(1251)
        a.DUE_DATE = ReadDate(data, 1369)
        a.EURO_GROSS = ReadDouble(data, 1422)
        a.EURO_RATE = ReadDouble(data, 1430)
        a.EXTERNAL_USAGE = ReadInt32(data, 1454)
        a.FIRST_ITEM = ReadInt32(data, 1383)
        a.FOREIGN_GROSS = ReadDouble(data, 1438)
        a.FOREIGN_RATE = ReadDouble(data, 1446)
        a.GLOBAL_DEPT_NUMBER = ReadInt16(data, 1377)
        a.INTRASTAT_STATUS = ReadInt16(data, 2208)
        a.INVOICE_NUMBER = ReadCp1252String(data, 787, 7).Trim
        a.ITEMS_NET = ReadDouble(data, 1253)
        a.ITEMS_TAX = ReadDouble(data, 1261)
        a.NAME = ReadCp1252String(data, 13, 60).Trim
        a.NOTES_1 = ReadCp1252String(data, 948, 60).Trim
        a.NOTES_2 = ReadCp1252String(data, 1009, 60).Trim
        a.NOTES_3 = ReadCp1252String(data, 1070, 60).Trim
        a.ORDER_DATE = ReadDate(data, 1365)
        a.ORDER_TYPE = data(1250)
        a.PAYMENT_REF = ReadCp1252String(data, 1131, 30).Trim
        a.PAYMENT_TYPE = data(1252)
        a.POSTED_CODE = data(2206)
        a.PRINTED_CODE = data(2205)
        a.PROJECT_ID = ReadInt32(data, 1548)
        ' These timestamp reads have no fallback, so an unconvertible value throws out of
        ' ParsePurchaseOrder.
        a.RECORD_CREATE_DATE = ReadOADate(data, 2226)
        a.RECORD_MODIFY_DATE = ReadOADate(data, 2234)
        a.SETTLEMENT_DISC_RATE = ReadDouble(data, 1269)
        a.SETTLEMENT_DUE_DAYS = ReadInt16(data, 1367)
        a.STATUS = data(2207)
        a.SUPP_DISC_RATE = ReadDouble(data, 1301)
        a.SUPP_ORDER_NUMBER = ReadCp1252String(data, 856, 60).Trim
        a.SUPP_TEL_NUMBER = ReadCp1252String(data, 917, 30).Trim
        a.TAKEN_BY = ReadCp1252String(data, 795, 60).Trim
        ' grossTotal adds only items net and items tax, so net 250 and tax 50 give 300. CARR_NET
        ' and CARR_TAX are kept separately and are not added.
        a.grossTotal = a.ITEMS_NET + a.ITEMS_TAX


        ' Line items are loaded only outside a transaction-table rebuild, as in ParseSalesInvoice.
        If Not REBUILDING_TRAN_TABLE Then
            a.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(a, Nothing)
        End If


        Return a
    End Function

    'function for extracting ledger entry fields from a byte array
    Friend Function ParseLedgerEntry(ByVal data() As Byte) As ImportHelpers.ImportRecord
        ' Builds an import record from a ledger entry. The eleven-character reference at 0 is
        ' validated first, then the name, address, analysis, stock, job and taken-by text are
        ' read.
        Dim a As New ImportHelpers.ImportRecord
        a.AccountReference = ReadCp1252String(data, 0, 11).Trim
        ' This check compares against a different string-table entry from the account parsers. A
        ' match, or a character 255, throws InvalidRecordException.
        If a.AccountReference.Contains(Chr(255)) Or a.AccountReference.Equals(StringTable.GetString(-54102024)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        a.Name = ReadCp1252String(data, 97, 8).Trim
        a.Analysis2 = ReadCp1252String(data, 949, 60).Trim
        a.Address1 = ReadCp1252String(data, 106, 60).Trim
        a.Address2 = ReadCp1252String(data, 167, 60).Trim
        a.Address3 = ReadCp1252String(data, 228, 60).Trim
        a.Address4 = ReadCp1252String(data, 289, 60).Trim
        a.Address5 = ReadCp1252String(data, 350, 60).Trim
        a.Analysis1 = ReadCp1252String(data, 411, 60).Trim
        a.Analysis3 = ReadCp1252String(data, 472, 60).Trim
        a.Analysis4 = ReadCp1252String(data, 533, 60).Trim
        a.Analysis5 = ReadCp1252String(data, 594, 60).Trim
        a.StockCode = ReadCp1252String(data, 655, 60).Trim
        a.JobReference = ReadCp1252String(data, 716, 60).Trim
        a.TakenBy = ReadCp1252String(data, 777, 60).Trim
        ' The record number is the integer at 1476 and is stored through SetRecordNumber rather
        ' than through a property.
        a.SetRecordNumber(ReadInt32(data, 1476))
        Return a
    End Function

    'function for extracting sales order  fields from byte array
    Friend Function ParseSalesOrder(ByVal orderNo As Integer, ByVal data() As Byte, ByVal REBUILDING_TRAN_TABLE As Boolean) As SalesOrder
        ' Builds a sales order for the caller's order number. On top of the layout shared with the
        ' invoice, it reads the quote fields and a DUNS number.
        Dim a As New SalesOrder
        a.documentType = LedgerDocumentFunctions.SageDocumentType.SALES_ORDER
        a.ORDER_NUMBER = orderNo
        a.ACCOUNT_REF = ReadCp1252String(data, 4, 8).Trim
        a.ADDRESS_1 = ReadCp1252String(data, 74, 60).Trim
        a.ADDRESS_2 = ReadCp1252String(data, 135, 60).Trim
        a.ADDRESS_3 = ReadCp1252String(data, 196, 60).Trim
        a.ADDRESS_4 = ReadCp1252String(data, 257, 60).Trim
        a.ADDRESS_5 = ReadCp1252String(data, 318, 60).Trim
        a.AMOUNT_PREPAID = ReadDouble(data, 1277)
        a.ANALYSIS_1 = ReadCp1252String(data, 1943, 30).Trim
        a.ANALYSIS_2 = ReadCp1252String(data, 1974, 30).Trim
        a.ANALYSIS_3 = ReadCp1252String(data, 2005, 30).Trim
        a.BANK_CODE = ReadCp1252String(data, 1171, 8).Trim
        a.BASE_AMOUNT_PAID = ReadDouble(data, 1333)
        a.BASE_CARR_NET = ReadDouble(data, 1341)
        a.BASE_CARR_TAX = ReadDouble(data, 1349)
        a.BASE_NETVALUE_DISCOUNT = ReadDouble(data, 1785)
        a.BASE_SETT_DISC_RATE = ReadDouble(data, 1325)
        a.BASE_TOT_NET = ReadDouble(data, 1309)
        a.BASE_TOT_TAX = ReadDouble(data, 1317)
        a.CARR_DEPT_NUMBER = ReadInt16(data, 1373)
        a.CARR_NET = ReadDouble(data, 1285)
        a.CARR_NOM_CODE = ReadCp1252String(data, 1162, 8).Trim
        a.CARR_TAX = ReadDouble(data, 1293)
        a.CARR_TAX_CODE = ReadInt16(data, 1371)
        a.CONTACT_NAME = ReadCp1252String(data, 745, 30).Trim
        a.CURRENCYID = data(1420)
        a.CUST_DISC_RATE = ReadDouble(data, 1301)
        a.CUST_ORDER_NUMBER = ReadCp1252String(data, 856, 60).Trim
        a.CUST_TEL_NUMBER = ReadCp1252String(data, 917, 30).Trim
        a.DEL_ADDRESS_1 = ReadCp1252String(data, 440, 60).Trim
        a.DEL_ADDRESS_2 = ReadCp1252String(data, 501, 60).Trim
        a.DEL_ADDRESS_3 = ReadCp1252String(data, 562, 60).Trim
        a.DEL_ADDRESS_4 = ReadCp1252String(data, 623, 60).Trim
        a.DEL_ADDRESS_5 = ReadCp1252String(data, 684, 60).Trim
        a.DELETED_FLAG = ReadInt16(data, 1458)
        a.DELIVERY_DATE = ReadDate(data, 1369)
        a.DELIVERY_NAME = ReadCp1252String(data, 379, 60).Trim
        a.DISCOUNT_COMMENT1 = ReadCp1252String(data, 1663, 60).Trim
        a.DISCOUNT_COMMENT2 = ReadCp1252String(data, 1724, 60).Trim
        a.DISCOUNT_TYPE = data(1251)
        a.DUE_DATE = ReadDate(data, 1369)
        a.DUNS_NUMBER = ReadCp1252String(data, 1576, 9).Trim
        a.EURO_GROSS = ReadDouble(data, 1422)
        a.EURO_RATE = ReadDouble(data, 1430)
        a.EXTERNAL_USAGE = ReadInt32(data, 1454)
        a.FIRST_ITEM = ReadInt32(data, 1383)
        a.FOREIGN_GROSS = ReadDouble(data, 1438)
        a.FOREIGN_RATE = ReadDouble(data, 1446)
        a.INTRASTAT_STATUS = ReadInt16(data, 2208)
        a.INVOICE_NUMBER = ReadCp1252String(data, 787, 7).Trim
        a.GLOBAL_DEPT_NUMBER = ReadInt16(data, 1377)
        a.ITEMS_NET = ReadDouble(data, 1253)
        a.ITEMS_TAX = ReadDouble(data, 1261)
        a.LAST_NETVALUE_DISCOUNT = ReadDouble(data, 1538)
        a.NAME = ReadCp1252String(data, 13, 60).Trim
        a.NETVALUE_DESCRIPTION = ReadCp1252String(data, 1602, 60).Trim
        a.NETVALUE_DISCOUNT = ReadDouble(data, 1586)
        a.NETVALUE_DISCOUNT_PERCENT = ReadDouble(data, 1594)
        a.NOTES_1 = ReadCp1252String(data, 948, 60).Trim
        a.NOTES_2 = ReadCp1252String(data, 1009, 60).Trim
        a.NOTES_3 = ReadCp1252String(data, 1070, 60).Trim
        a.ORDER_DATE = ReadDate(data, 1365)
        a.ORDER_TYPE = data(1250)
        a.PAYMENT_REF = ReadCp1252String(data, 1131, 30).Trim
        a.PAYMENT_TAX_CODE = ReadInt16(data, 1526)
        a.PAYMENT_TYPE = data(1252)
        a.PRINTED_CODE = data(2205)

        ' The quote expiry is a two-byte date at 1556, immediately followed by the quote status as
        ' an Int16 at 1558.
        a.QUOTE_EXPIRY = ReadDate(data, 1556)
        a.QUOTE_STATUS = ReadInt16(data, 1558)

        ' There is no fallback here, so a timestamp that cannot be converted throws out of
        ' ParseSalesOrder.
        a.RECORD_CREATE_DATE = ReadOADate(data, 2226)
        a.RECORD_MODIFY_DATE = ReadOADate(data, 2234)
        a.SEND_VIA_EMAIL = data(1574)
        a.SETTLEMENT_DISC_RATE = ReadDouble(data, 1269)
        a.SETTLEMENT_DUE_DAYS = ReadInt16(data, 1367)
        a.STATUS = data(2207)
        a.TAKEN_BY = ReadCp1252String(data, 795, 60).Trim
        a.UNALLOCATED_NETVALUE_DISCOUNT = ReadDouble(data, 1530)
        ' grossTotal is items net plus items tax, with carriage excluded, as for purchase orders.
        a.grossTotal = a.ITEMS_NET + a.ITEMS_TAX

        ' Line items are loaded only when the transaction table is not being rebuilt.
        If Not REBUILDING_TRAN_TABLE Then
            a.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(a, Nothing)
        End If

        Return a
    End Function

    'function for extracting setup data static variables from the Sage data files
    Friend Sub LoadSetupData()
        ' Reads the company setup record, copies its settings into a SetupData and publishes it
        ' with SetupData.setSetupData. Log entries 26000, 26001 and 26002 bracket the file open
        ' and the publish.
        Dim s As New SetupData
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102038), 26000, 26, 0)
        Dim setupRecords As List(Of Byte()) = RecordFile.OpenRecords(StringTable.GetString(-54349602), Sage50FileLayout.Sage50AccountsDtaFile.SETUP, -1, -1)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102072), 26001, 26, 0)
        ' Only the first record is used. An empty list throws ArgumentOutOfRangeException and a
        ' Nothing result throws NullReferenceException, both before anything is published.
        Dim b() As Byte = setupRecords.Item(0)
        s.ADDRESS_1 = ReadCp1252String(b, 64, 60).Trim
        s.ADDRESS_2 = ReadCp1252String(b, 125, 60).Trim
        s.ADDRESS_3 = ReadCp1252String(b, 186, 60).Trim
        s.ADDRESS_4 = ReadCp1252String(b, 247, 60).Trim
        s.ADDRESS_5 = ReadCp1252String(b, 308, 60).Trim
        s.ALLOW_NEGATIVE_STOCK = CShort(ReadUInt16(b, 4770))
        s.BASE_CURRENCY = ReadInt16(b, 4768)
        s.BUDGETING_TYPE = ReadInt16(b, 10792)
        s.CHARITY_ENABLED = b(10686)
        s.CLOSED_LEDGER_CHECK_DATE = ReadDate(b, 11723)
        s.CLOSED_LEDGER_DATE_CONTROL_ENABLED = b(11719)
        s.COUNTRY_CODE = ReadCp1252String(b, 6369, 2).Trim
        s.DEFAULT_CHART = ReadInt16(b, 1057)
        s.DEPARTMENTS_LABEL = ReadCp1252String(b, 4927, 10).Trim
        s.E_MAIL = ReadCp1252String(b, 4190, 255).Trim
        ' The financial year start is split into a month byte at 1059 and an Int16 year at 1060.
        s.FINYEAR_MONTH = b(1059)
        s.FINYEAR_YEAR = ReadInt16(b, 1060)
        s.FLAT_RATE_VAT_PERCENT = ReadDouble(b, 11612)
        s.INVOICE_ANALYSIS_1_LABEL = ReadCp1252String(b, 3828, 10).Trim
        s.INVOICE_ANALYSIS_2_LABEL = ReadCp1252String(b, 3839, 10).Trim
        s.INVOICE_ANALYSIS_3_LABEL = ReadCp1252String(b, 3850, 10).Trim
        s.ITEM_AMENDABLE = ReadInt16(b, 1053)
        ' MAJOR_VERSION is the first byte of the record, and the company name follows at 3.
        s.MAJOR_VERSION = b(0)
        ' The Int16 at 4758 is cast to SdoProgramType without a range check.
        s.PROGRAM_TYPE = CType(ReadInt16(b, 4758), ZenneRo.Constants.SdoProgramType)
        s.NAME = ReadCp1252String(b, 3, 60).Trim
        s.NON_VATABLE_TAX_CODE = ReadInt16(b, 3910)
        s.PO_ANALYSIS_1_LABEL = ReadCp1252String(b, 3861, 10).Trim
        s.PO_ANALYSIS_2_LABEL = ReadCp1252String(b, 3872, 10).Trim
        s.PO_ANALYSIS_3_LABEL = ReadCp1252String(b, 3883, 10).Trim
        s.PURCHASE_DEPARTMENT = ReadInt16(b, 885)
        s.PURCHASE_NOMINAL = ReadCp1252String(b, 810, 8).Trim
        s.PURCHASE_TAXCODE = CShort(ReadUInt16(b, 891))
        s.SALES_NOMINAL = ReadCp1252String(b, 457, 8).Trim
        s.STOCK_CATEGORY = ReadInt16(b, 1013)
        s.STOCK_DEPARTMENT = ReadInt16(b, 1009)
        s.STOCK_NOMINAL = ReadCp1252String(b, 991, 8).Trim
        s.STOCK_PURCHASE_NOMINAL = ReadCp1252String(b, 1015, 8).Trim
        s.STOCK_QTYDP = ReadInt16(b, 1051)
        s.STOCK_TAXCODE = ReadInt16(b, 1011)
        s.STOCK_UNITDP = ReadInt16(b, 1049)
        s.STOCK_UNITS = ReadCp1252String(b, 1000, 8).Trim
        s.TELEPHONE = ReadCp1252String(b, 3942, 30).Trim
        s.VAT_CASH_FLAG = b(1066)
        s.VAT_REG_NUMBER = ReadCp1252String(b, 4004, 20).Trim
        s.VAT_REGISTERED_FLAG = b(3913)
        s.VAT_SCHEME_FLAG = b(1066)
        s.S1_TAX_CODE = ReadInt16(b, 3822)
        s.S2_TAX_CODE = ReadInt16(b, 3824)
        s.S3_TAX_CODE = ReadInt16(b, 3826)

        ' The store is updated once, after every field is filled, so this call never publishes a
        ' partly filled SetupData.
        SetupData.setSetupData(s)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102521), 26002, 26, 0)
    End Sub

    Friend Function ParseSplit(ByVal data() As Byte) As SplitData
        ' Builds a transaction split. It reads amounts, dates, codes and the header, split,
        ' nominal and usage links, then derives the type label and the outstanding amounts.
        Dim a As New SplitData
        a.amountPaid = ReadDouble(data, 135)
        a.transactionDate = ReadDate(data, 107)
        a.DELETED_FLAG = ReadInt16(data, 207)
        a.departmentCode = ReadInt16(data, 111)
        a.details = ReadCp1252String(data, 10, 60).Trim
        a.extraRef = ReadCp1252String(data, 212, 30).Trim
        ' The usage links are three integers: count at 171, first at 187 and last at 191. The
        ' split links NEXT/PREV at 179/183 and the nominal links at 195/199 are kept as stored.
        a.FIRST_USAGE = ReadInt32(data, 187)
        a.foreignNetAmount = ReadDouble(data, 143)
        a.foreignTaxAmount = ReadDouble(data, 151)
        a.foreignAmountPaid = ReadDouble(data, 159)
        a.fundNumber = ReadInt32(data, 293)
        a.GIFT_AID = ReadUInt16(data, 317)
        a.HEADER_NUMBER = ReadInt32(data, 175)
        a.netAmount = ReadDouble(data, 119)
        a.LAST_USAGE = ReadInt32(data, 191)
        a.NO_OF_USAGE = ReadInt32(data, 171)
        a.NOMINAL_CODE = ReadCp1252String(data, 1, 8).Trim
        a.NEXT_NOMINAL = ReadInt32(data, 195)
        a.NEXT_SPLIT = ReadInt32(data, 179)
        a.PAID_FLAG = ReadUInt16(data, 104)
        a.POSTED_DATE = ReadDate(data, 109)
        a.PREV_NOMINAL = ReadInt32(data, 199)
        a.PREV_SPLIT = ReadInt32(data, 183)
        a.PROJECT_ID = ReadUInt16(data, 281)
        a.RECORD_MODIFY_DATE = ReadOADate(data, 584)
        a.taxAmount = ReadDouble(data, 127)
        a.taxCode = ReadInt16(data, 115)
        a.TRAN_NUMBER = ReadInt32(data, 277)
        ' The first byte is the transaction type, mapped to a mnemonic and name the same way as in
        ' ParseHeader.
        a.typeAsSdoInteger = data(0)
        Dim typeNameType As TransactionTypeLabel = HeaderData.sdoIntegerToType(a.typeAsSdoInteger)
        a.type = typeNameType.type
        a.typeName = typeNameType.name
        a.projectId = ReadInt32(data, 281)
        a.costCodeId = ReadInt32(data, 285)

        ' For example, net 80, tax 16 and paid 40 gives an outstanding 56.
        a.outstandingAmount = a.netAmount + a.taxAmount - a.amountPaid 'include VAT!
        ' The foreign outstanding figure combines the foreign net, tax and paid values the same
        ' way.
        a.foreignOutstandingAmount = a.foreignNetAmount + a.foreignTaxAmount - a.foreignAmountPaid

        Return a
    End Function

    'function to extract transaction data
    Friend Function ParseTransactionRecord(ByVal data() As Byte) As LedgerRecord
        ' Builds a ledger record. Amount and balance are doubles, the dates are two-byte values,
        ' and department, block, link, project, category and flags are integers.
        Dim t As New LedgerRecord

        ' Amount is converted from double to Decimal, so a NaN or out-of-range value throws
        ' OverflowException.
        t.Amount = CDec(ReadDouble(data, 128))
        t.PostDate = ReadDate(data, 126)
        t.Period = CInt(ReadInt16(data, 180))
        t.Description = ReadCp1252String(data, 32, 60).Trim
        t.Flags = ReadInt32(data, 176)
        t.Balance = ReadDouble(data, 136)
        t.Department = ReadInt32(data, 156)
        t.Project = ReadInt32(data, 168)
        t.Category = ReadInt32(data, 172)
        t.DueDate = ReadDate(data, 325)
        t.CreatedDate = ReadDate(data, 333)
        t.Note = ReadCp1252String(data, 1, 30).Trim
        t.BlockNumber = ReadInt32(data, 160)
        t.LinkNumber = ReadInt32(data, 164)
        ' The first byte serves both as Sequence and as the type code looked up through
        ' HeaderData.sdoIntegerToType.
        t.Sequence = CInt(data(0))
        Dim trType As TransactionTypeLabel = HeaderData.sdoIntegerToType(t.Sequence())
        t.Code = trType.type
        t.Title = trType.name
        t.Checksum = CInt(ReadInt16(data, 152))
        t.Memo = ReadCp1252String(data, 93, 32).Trim
        Return t
    End Function

    Friend Function ParseTrimmedText(ByVal data() As Byte) As String
        ' Returns the first 30 bytes of a record as trimmed text.
        Return ReadCp1252String(data, 0, 30).Trim()
    End Function

    'function for extracting stock update fields from byte array
    Friend Function ParseStockTransaction(ByVal stockcode As String, ByVal data() As Byte) As StockTransaction
        ' Builds a stock movement for the caller's stock code in one initializer. The type byte is
        ' at 163 and the quantity and prices are doubles from 123 to 155. The project, cost code,
        ' ISP, GDN and GRN links are integers from 236 to 255.
        Return New StockTransaction With {.ARTEFACT_TYPE = data(250), .COST_PRICE = ReadDouble(data, 131), .DATE = ReadDate(data, 165), .DETAILS = ReadCp1252String(data, 31, 60).Trim, .DISCOUNT_COST_PRICE = ReadDouble(data, 139), .GDN_NUMBER = ReadInt32(data, 251), .GRN_NUMBER = ReadInt32(data, 255), .ISP_REFERENCE = ReadInt32(data, 246), .NEXT_ITEM = ReadInt32(data, 167), .PREV_ITEM = ReadInt32(data, 171), .QTY_USED = ReadDouble(data, 155), .QUANTITY = ReadDouble(data, 123), .REFERENCE = ReadCp1252String(data, 92, 30).Trim, .SALES_PRICE = ReadDouble(data, 147), .STOCK_CODE = stockcode, .TYPE = data(163), .costCodeId = ReadInt32(data, 240), .projectId = ReadInt32(data, 236)}
    End Function

    'function for extracting supplier code fields from a byte array
    Friend Function ParseSupplier(ByVal data() As Byte, ByVal account_ref As String) As SupplierCode
        ' Builds a supplier account for the caller's reference. Every field it shares with
        ' ParseCustomer comes from the same offset, including the AccountBaseOffset block, and it
        ' adds bank, payment and fund details.
        Dim a As New SupplierCode
        a.ACCOUNT_REF = account_ref
        ' The same reference check as ParseBankCode: character 255 or the string-table entry
        ' throws InvalidRecordException before any field is read.
        If a.ACCOUNT_REF.Contains(Chr(255)) Or a.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        a.ACCOUNT_ON_HOLD = data(1118)
        a.ACCOUNT_STATUS = ReadInt16(data, 1687)
        a.ADDRESS_1 = ReadCp1252String(data, 70, 60).Trim
        a.ADDRESS_2 = ReadCp1252String(data, 131, 60).Trim
        a.ADDRESS_3 = ReadCp1252String(data, 192, 60).Trim
        a.ADDRESS_4 = ReadCp1252String(data, 253, 60).Trim
        a.ADDRESS_5 = ReadCp1252String(data, 314, 60).Trim
        a.ANALYSIS_1 = ReadCp1252String(data, 927, 30).Trim
        a.ANALYSIS_2 = ReadCp1252String(data, 958, 30).Trim
        a.ANALYSIS_3 = ReadCp1252String(data, 989, 30).Trim
        a.BALANCE = ReadDouble(data, AccountBaseOffset)

        ' The bank details occupy 60-character slots: account name 1120, bank name 1181, bank
        ' address lines from 1242 to 1486, and account number 1558. The ten-character sort code is
        ' at 1547. IBAN, BIC, roll number and the extra references lie between 2650 and 2955.
        a.BANK_ACCOUNT_NAME = ReadCp1252String(data, 1120, 60).Trim
        a.BANK_ACCOUNT_NUMBER = ReadCp1252String(data, 1558, 60).Trim
        a.BANK_ADDITIONAL_REF1 = ReadCp1252String(data, 2833, 60).Trim
        a.BANK_ADDITIONAL_REF2 = ReadCp1252String(data, 2894, 60).Trim
        a.BANK_ADDITIONAL_REF3 = ReadCp1252String(data, 2955, 60).Trim
        a.BANK_ADDRESS_1 = ReadCp1252String(data, 1242, 60).Trim
        a.BANK_ADDRESS_2 = ReadCp1252String(data, 1303, 60).Trim
        a.BANK_ADDRESS_3 = ReadCp1252String(data, 1364, 60).Trim
        a.BANK_ADDRESS_4 = ReadCp1252String(data, 1425, 60).Trim
        a.BANK_ADDRESS_5 = ReadCp1252String(data, 1486, 60).Trim
        a.BANK_BICSWIFT = ReadCp1252String(data, 2711, 60).Trim
        a.BANK_IBAN = ReadCp1252String(data, 2650, 60).Trim
        a.BANK_NAME = ReadCp1252String(data, 1181, 60).Trim
        a.BANK_ROLL_NUMBER = ReadCp1252String(data, 2772, 60).Trim
        a.BANK_SORT_CODE = ReadCp1252String(data, 1547, 10).Trim
        a.BUILD_SOCIETY_REF = ReadCp1252String(data, 2301, 60).Trim
        a.CONTACT_NAME = ReadCp1252String(data, 375, 30).Trim
        a.COUNTRY_CODE = ReadCp1252String(data, 2622, 2).Trim
        a.CURRENCY = data(1116)
        a.DEF_FUND_NUMBER = ReadInt32(data, 2642)
        a.DEF_NOM_CODE = ReadCp1252String(data, 1051, 8).Trim
        a.DEF_TAX_CODE = ReadInt16(data, 1673)
        a.DEPT_NUMBER = ReadInt16(data, 1671)
        a.DISCOUNT_RATE = ReadDouble(data, 1659)
        a.E_MAIL = ReadCp1252String(data, 1693, 255).Trim
        a.E_MAIL2 = ReadCp1252String(data, 3162, 255).Trim
        a.E_MAIL3 = ReadCp1252String(data, 3418, 255).Trim
        a.INACTIVE_FLAG = data(3751)
        a.FIRST_HEADER = ReadInt32(data, AccountBaseOffset + 356)
        a.LAST_HEADER = ReadInt32(data, AccountBaseOffset + 360)
        a.LAST_INV_DATE = ReadDate(data, AccountBaseOffset + 8)
        a.LAST_PAY_DATE = ReadDate(data, AccountBaseOffset + 10)
        a.NAME = ReadCp1252String(data, 9, 60).Trim
        a.NO_OF_HEADER = ReadInt32(data, 5187)
        a.OVERRIDE_PRODUCT_NOMINAL = data(2641)
        a.OVERRIDE_PRODUCT_TAX = data(1119)
        a.PRICE_LIST_REF = ReadCp1252String(data, 2598, 8).Trim
        a.SETTLEMENT_DISC_RATE = ReadDouble(data, 1619)
        a.SETTLEMENT_DUE_DAYS = ReadInt16(data, 1669)
        a.TELEPHONE = ReadCp1252String(data, 406, 30).Trim
        a.TELEPHONE_2 = ReadCp1252String(data, 2205, 30).Trim
        a.VAT_REG_NUMBER = ReadCp1252String(data, 1060, 20).Trim

        a.ACCOUNT_MANAGER = ReadCp1252String(data, 2500, 60).Trim
        a.CREDIT_LIMIT = ReadDouble(data, 1627)
        a.CREDIT_MTH1 = ReadDouble(data, AccountBaseOffset + 132)
        a.CREDIT_MTH2 = ReadDouble(data, AccountBaseOffset + 140)
        a.CREDIT_MTH3 = ReadDouble(data, AccountBaseOffset + 148)
        a.CREDIT_MTH4 = ReadDouble(data, AccountBaseOffset + 156)
        a.CREDIT_MTH5 = ReadDouble(data, AccountBaseOffset + 164)
        a.CREDIT_MTH6 = ReadDouble(data, AccountBaseOffset + 172)
        a.CREDIT_MTH7 = ReadDouble(data, AccountBaseOffset + 180)
        a.CREDIT_MTH8 = ReadDouble(data, AccountBaseOffset + 188)
        a.CREDIT_MTH9 = ReadDouble(data, AccountBaseOffset + 196)
        a.CREDIT_MTH10 = ReadDouble(data, AccountBaseOffset + 204)
        a.CREDIT_MTH11 = ReadDouble(data, AccountBaseOffset + 212)
        a.CREDIT_MTH12 = ReadDouble(data, AccountBaseOffset + 220)
        a.CREDIT_POSITION = ReadInt16(data, 2625)
        a.INVOICE_MTH1 = ReadDouble(data, AccountBaseOffset + 20)
        a.INVOICE_MTH2 = ReadDouble(data, AccountBaseOffset + 28)
        a.INVOICE_MTH3 = ReadDouble(data, AccountBaseOffset + 36)
        a.INVOICE_MTH4 = ReadDouble(data, AccountBaseOffset + 44)
        a.INVOICE_MTH5 = ReadDouble(data, AccountBaseOffset + 52)
        a.INVOICE_MTH6 = ReadDouble(data, AccountBaseOffset + 60)
        a.INVOICE_MTH7 = ReadDouble(data, AccountBaseOffset + 68)
        a.INVOICE_MTH8 = ReadDouble(data, AccountBaseOffset + 76)
        a.INVOICE_MTH9 = ReadDouble(data, AccountBaseOffset + 84)
        a.INVOICE_MTH10 = ReadDouble(data, AccountBaseOffset + 92)
        a.INVOICE_MTH11 = ReadDouble(data, AccountBaseOffset + 100)
        a.INVOICE_MTH12 = ReadDouble(data, AccountBaseOffset + 108)
        a.PAYMENT_CF = ReadDouble(data, 5179)
        a.PAYMENT_DUE_DAYS = ReadInt16(data, 1667)
        a.PAYMENT_DUE_FROM = ReadUInt16(data, 4325)
        a.PAYMENT_MTH1 = ReadDouble(data, AccountBaseOffset + 244)
        a.PAYMENT_MTH2 = ReadDouble(data, AccountBaseOffset + 252)
        a.PAYMENT_MTH3 = ReadDouble(data, AccountBaseOffset + 260)
        a.PAYMENT_MTH4 = ReadDouble(data, AccountBaseOffset + 268)
        a.PAYMENT_MTH5 = ReadDouble(data, AccountBaseOffset + 276)
        a.PAYMENT_MTH6 = ReadDouble(data, AccountBaseOffset + 284)
        a.PAYMENT_MTH7 = ReadDouble(data, AccountBaseOffset + 292)
        a.PAYMENT_MTH8 = ReadDouble(data, AccountBaseOffset + 300)
        a.PAYMENT_MTH9 = ReadDouble(data, AccountBaseOffset + 308)
        a.PAYMENT_MTH10 = ReadDouble(data, AccountBaseOffset + 316)
        a.PAYMENT_MTH11 = ReadDouble(data, AccountBaseOffset + 324)
        a.PAYMENT_MTH12 = ReadDouble(data, AccountBaseOffset + 332)
        a.RECEIPT_MTH1 = ReadDouble(data, AccountBaseOffset + 372)
        a.RECEIPT_MTH2 = ReadDouble(data, AccountBaseOffset + 380)
        a.RECEIPT_MTH3 = ReadDouble(data, AccountBaseOffset + 388)
        a.RECEIPT_MTH4 = ReadDouble(data, AccountBaseOffset + 396)
        a.RECEIPT_MTH5 = ReadDouble(data, AccountBaseOffset + 404)
        a.RECEIPT_MTH6 = ReadDouble(data, AccountBaseOffset + 412)
        a.RECEIPT_MTH7 = ReadDouble(data, AccountBaseOffset + 420)
        a.RECEIPT_MTH8 = ReadDouble(data, AccountBaseOffset + 428)
        a.RECEIPT_MTH9 = ReadDouble(data, AccountBaseOffset + 436)
        a.RECEIPT_MTH10 = ReadDouble(data, AccountBaseOffset + 444)
        a.RECEIPT_MTH11 = ReadDouble(data, AccountBaseOffset + 452)
        a.RECEIPT_MTH12 = ReadDouble(data, AccountBaseOffset + 460)
        a.SALES_REP = ReadCp1252String(data, 2439, 60).Trim
        a.SETTLEMENT_DUE_DAYS = ReadInt16(data, 1669)

        ' BACS is a raw byte and PAYMENT_TYPE an unsigned 16-bit value. TRADE_CONTACT is not
        ' trimmed, so it keeps its slot padding.
        a.BACS = data(2236)
        a.PAYMENT_TYPE = ReadUInt16(data, 3122)
        a.TRADE_CONTACT = ReadCp1252String(data, 2561, 30)

        ' The new_ fields start equal to the values read.
        a.new_ACCOUNT_REF = a.ACCOUNT_REF
        a.new_NAME = a.NAME
        a.new_INACTIVE_FLAG = a.INACTIVE_FLAG
        Return a
    End Function

    'function for extracting tax rate data from the Sage files and updating 
    'static variables on the Tax Rate objects
    Friend Sub LoadTaxCodes()
        ' Reads the single control record and publishes the control account numbers through
        ' ControlData.setControlData. It then builds the tax code list and publishes it with
        ' TaxCode.setTaxCodes. Log entries 25000 to 25002 bracket the work, and 25006 is written
        ' on failure.
        Dim tl As New List(Of TaxCode)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102433), 25000, 25, 0)
        Dim sageDtaFileData As List(Of Byte()) = RecordFile.OpenRecords(StringTable.GetString(-54347828), Sage50FileLayout.Sage50AccountsDtaFile.ACCOUNT, -1, -1)
        ' Anything other than exactly one record, including Nothing or an empty list, logs a
        ' warning and throws RecoverableException before either store is touched.
        If sageDtaFileData Is Nothing OrElse sageDtaFileData.Count <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54102337), 25006, 25, 0)
            Throw New AdvantageCommonCode.RecoverableException
        End If
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102382), 25001, 25, 0)
        Dim b() As Byte = sageDtaFileData.Item(0)
        ' The control account numbers are integers packed from offset 0 to 68 in steps of four,
        ' plus LAST_GRN at 12408. They are published before the tax loop runs, so if that loop
        ' throws, the control data has already been replaced while the tax codes have not.
        ControlData.setControlData(New ControlData With {.ACCRUALS_NO = ReadInt32(b, 36), .BADDEBTS_NO = ReadInt32(b, 44), .CREDITORS_NO = ReadInt32(b, 4), .DEBTORS_NO = ReadInt32(b, 0), .DEFBANK_NO = ReadInt32(b, 8), .DEFFINANCE_NO = ReadInt32(b, 56), .DEFREVALUE_NO = ReadInt32(b, 60), .DEFSALES_NO = ReadInt32(b, 32), .LAST_GRN = ReadInt32(b, 12408), .MANUALADJUSTMENTS_NO = ReadInt32(b, 68), .MISPOSTINGS_NO = ReadInt32(b, 48), .PDISCOUNT_NO = ReadInt32(b, 24), .PLYEARAC_NO = ReadInt32(b, 28), .PREPAYMENTS_NO = ReadInt32(b, 40), .PTAX_NO = ReadInt32(b, 16), .SDISCOUNT_NO = ReadInt32(b, 20), .STAX_NO = ReadInt32(b, 12), .SUSPENSE_NO = ReadInt32(b, 52), .VATLIABILITY_NO = ReadInt32(b, 64)})
        Dim i As Integer
        ' Tax slot i spans 123 bytes: a rate double at 92 + 123i, an in-use byte at 100 + 123i and
        ' a 60-character description at 104 + 123i. Slot 2 therefore reads 338, 346 and 350. The
        ' last slot, 99, ends its description at 12341, before LAST_GRN.
        For i = 0 To 99
            Dim inUsePos As Integer = 100 + (i * 123)
            Dim descPos As Integer = 104 + (i * 123)
            Dim ratePos As Integer = 92 + (i * 123)
            Dim toBeAdded As New TaxCode
            toBeAdded.taxRateNumber = i
            ' Any nonzero byte counts as in use.
            toBeAdded.IN_USE = (b(inUsePos) <> 0)
            toBeAdded.DESCRIPTION = ReadCp1252String(b, descPos, 60).Trim
            toBeAdded.RATE = ReadDouble(b, ratePos)
            tl.Add(toBeAdded)
        Next
        ' The published list holds all 100 codes, numbered 0 to 99, whether in use or not. Each
        ' code's taxRateNumber equals its position in the list.
        TaxCode.setTaxCodes(tl)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102285), 25002, 25, 0)
    End Sub

    'function for extracting generic record fields from a byte array
    Friend Function ParseGenericRecord(ByVal data As Object) As RecordHelpers.GenericRecord
        ' Builds a GenericRecord through its setter methods from a byte array passed as Object.
        Dim g As New RecordHelpers.GenericRecord
        ' CType throws InvalidCastException if data is anything other than a Byte array.
        Dim b() As Byte = CType(data, Byte())

        ' The Int16 fields run from 296 to 304 (department, tax code, status, category, method).
        ' The doubles run from 306 to 338 (opening value, amount, rate, percentage, balance), and
        ' amount and balance are converted to Decimal.
        g.SetStatus(ReadInt16(b, 300))
        g.SetReference(ReadCp1252String(b, 0, 8).Trim)
        g.SetSecondaryReference(ReadCp1252String(b, 278, 8).Trim)
        g.SetAmount(CDec(ReadDouble(b, 314)))
        g.SetDepartment(ReadInt16(b, 296))
        g.SetRate(ReadDouble(b, 322))
        g.SetOpeningValue(ReadDouble(b, 306))
        g.SetPercentage(ReadDouble(b, 330))
        g.SetCategory(ReadInt16(b, 302))
        g.SetName(ReadCp1252String(b, 9, 60).Trim)
        g.SetLine1(ReadCp1252String(b, 70, 60).Trim)
        g.SetLine2(ReadCp1252String(b, 131, 60).Trim)
        g.SetShortCode(ReadCp1252String(b, 192, 15).Trim)
        g.SetBalance(CDec(ReadDouble(b, 338)))
        g.SetMethod(ReadInt16(b, 304))
        g.SetTertiaryReference(ReadCp1252String(b, 287, 8).Trim)
        g.SetTaxCode(ReadInt16(b, 298))
        g.SetNotes(ReadCp1252String(b, 208, 60).Trim)
        g.SetNominalCode(ReadCp1252String(b, 269, 8).Trim)
        Return g
    End Function

End Module
