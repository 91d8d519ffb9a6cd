''' <summary>
''' Maps fixed-width records from the accounts data files into business objects. Every offset is a
''' zero-based byte position within one record, and every string length is a byte count decoded
''' through code page 1252. Values read with ReadDouble and passed through CDec are rounded to 15
''' significant digits. CDec throws OverflowException for NaN, infinity or anything outside the
''' Decimal range. Direct indexing such as fileRecord(832) throws IndexOutOfRangeException when a
''' record is shorter than the offset.
''' </summary>
Friend Module SageRecordMapper

    ''' <summary>
    ''' BalanceOffset is computed once, when the module is first used, and anchors the
    ''' trading-history block of customer and supplier records. Every balance, monthly total,
    ''' two-byte date and header link in that block is addressed relative to it, so a layout change
    ''' moves the whole block together. Monthly doubles sit 8 bytes apart: INVOICE_MTH1 is at
    ''' BalanceOffset + 20 and INVOICE_MTH12 at BalanceOffset + 20 + 11 * 8 = BalanceOffset + 108.
    ''' </summary>
    Friend BalanceOffset As Integer = Sage50FileLayout.GetVersionSizeAdjust(27)

    ''' <summary>
    ''' Builds one address object from a single fixed-width record. The addressType argument comes
    ''' from the caller and alone decides which owner property is filled; nothing in the bytes is
    ''' consulted for that. Every text field is read at its own offset and trimmed. The furthest
    ''' read is telephone2 at 1065 + 30 - 1 = byte 1094.
    ''' </summary>
    Friend Function MapSageAddress(addressType As AddressFunctions.SageAddressTypes, fileRecord As Byte()) As AddressFunctions.SageAddress
        Dim address As New AddressFunctions.SageAddress
        address.sageAddressType = addressType
        ' The key occupies bytes 0 to 11. Byte 12 is skipped, the address number takes 13 to 16,
        ' and bytes 17 to 20 are not read. Text fields in this record leave one byte after each
        ' field, so name (21 to 80) is followed by description at 82 rather than 81.
        address.addressKey = Sage50FileLayout.ReadCp1252String(fileRecord, 0, 12).Trim
        ' Five address lines of 60 bytes each start 61 bytes apart, at 152, 213, 274, 335 and 396,
        ' and the last one ends at 455. Telephone follows at 457 after the usual one-byte gap.
        address.addressLine1 = Sage50FileLayout.ReadCp1252String(fileRecord, 152, 60).Trim
        address.addressLine2 = Sage50FileLayout.ReadCp1252String(fileRecord, 213, 60).Trim
        address.addressLine3 = Sage50FileLayout.ReadCp1252String(fileRecord, 274, 60).Trim
        address.addressLine4 = Sage50FileLayout.ReadCp1252String(fileRecord, 335, 60).Trim
        address.addressLine5 = Sage50FileLayout.ReadCp1252String(fileRecord, 396, 60).Trim
        ' The address number is a 4-byte integer placed between the 12-byte key and the name.
        address.addressNumber = Sage50FileLayout.ReadInt32(fileRecord, 13)
        ' Read as one raw byte at 832, between the VAT number (811 to 830) and role (833 onward).
        ' The assignments here are not in offset order. With a short record, the first read to
        ' fail is whichever comes first in the code, not the one with the lowest offset.
        address.addressType = fileRecord(832)
        address.contact = Sage50FileLayout.ReadCp1252String(fileRecord, 519, 30).Trim
        address.country = Sage50FileLayout.ReadCp1252String(fileRecord, 808, 2).Trim
        address.description = Sage50FileLayout.ReadCp1252String(fileRecord, 82, 30).Trim
        ' At 255 bytes, from 550 to 804, email is the widest field in the record. The tax-code
        ' byte sits at 806 and the two-byte country code at 808, both inside the gap before the
        ' VAT number.
        address.email = Sage50FileLayout.ReadCp1252String(fileRecord, 550, 255).Trim
        address.fax = Sage50FileLayout.ReadCp1252String(fileRecord, 488, 30).Trim
        address.name = Sage50FileLayout.ReadCp1252String(fileRecord, 21, 60).Trim
        ' Notes take 200 bytes, from 864 to 1063. The second telephone follows at 1065 after the
        ' one-byte gap.
        address.notes = Sage50FileLayout.ReadCp1252String(fileRecord, 864, 200).Trim
        address.role = Sage50FileLayout.ReadCp1252String(fileRecord, 833, 30).Trim
        address.telephone = Sage50FileLayout.ReadCp1252String(fileRecord, 457, 30).Trim
        address.telephone2 = Sage50FileLayout.ReadCp1252String(fileRecord, 1065, 30).Trim
        ' Customers and suppliers hold the owner reference in the same 8 bytes at 143; only the
        ' property it lands in differs. Any other address type leaves the owner, tax and VAT
        ' fields at their defaults.
        Select Case address.sageAddressType
            Case AddressFunctions.SageAddressTypes.CUSTOMER
                address.customer = Sage50FileLayout.ReadCp1252String(fileRecord, 143, 8).Trim
                ' The tax code is a single byte, 0 to 255, passed to the lookup as text, so byte 1
                ' becomes "1". ImportTaxCodes stores codes numbered 0 to 99.
                address.taxCodeNumber = fileRecord(806)
                ' The lookup key is the decimal text of the byte, so code 12 is looked up as "12",
                ' not "012". taxCodeNumber is assigned first and then read back, so the key always
                ' matches the number stored on the object.
                address.taxCodeName = TaxFunctions.TaxCode.getTaxCodeFromList(CStr(address.taxCodeNumber)).DESCRIPTION
                ' The VAT number runs from 811 to 830 and ends one byte before the addressType
                ' byte at 832.
                address.vatNumber = Sage50FileLayout.ReadCp1252String(fileRecord, 811, 20).Trim
            Case AddressFunctions.SageAddressTypes.SUPPLIER
                address.supplier = Sage50FileLayout.ReadCp1252String(fileRecord, 143, 8).Trim
                address.taxCodeNumber = fileRecord(806)
                address.taxCodeName = TaxFunctions.TaxCode.getTaxCodeFromList(CStr(address.taxCodeNumber)).DESCRIPTION
                address.vatNumber = Sage50FileLayout.ReadCp1252String(fileRecord, 811, 20).Trim
        End Select
        ' Set after the type-specific fields, so it is True only once every field is assigned.
        address.fullyLoaded = True
        ' The object carries two separate type values: sageAddressType from the caller and
        ' addressType from byte 832. Neither is checked against the other.
        Return address
    End Function

    ''' <summary>
    ''' The account reference comes from the caller and is the only value checked. Everything else
    ''' is read from the record at fixed offsets. The split and transaction counters are four-byte
    ''' integers taken as stored, so a zero or negative count passes through unchanged.
    ''' </summary>
    Friend Function MapBankCode(fileRecord As Byte(), accountRef As String) As BankFunctions.BankCode
        Dim bank As New BankFunctions.BankCode
        bank.ACCOUNT_REF = accountRef
        ' A reference containing Chr(255), which is what 0xFF bytes decode to under code page
        ' 1252, is rejected with InvalidRecordException. So is a reference equal to the
        ' string-table value. The check runs before any field is read, so no partly filled object
        ' is returned. Or evaluates both tests, and a Nothing reference throws
        ' NullReferenceException at Contains.
        If bank.ACCOUNT_REF.Contains(CStr(Chr(255))) Or bank.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        ' ACCOUNT_TYPE and CURRENCY are raw single bytes at 534 and 497, in the range 0 to 255.
        ' Neither goes through a lookup or an enum conversion, so callers see the stored number.
        bank.ACCOUNT_TYPE = fileRecord(534)
        bank.CURRENCY = fileRecord(497)
        ' A bad double here stops the method before NAME and the split counters are assigned. A
        ' stored 1234.5 simply becomes 1234.5D.
        bank.FOREIGN_BALANCE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1164))
        bank.NAME = Sage50FileLayout.ReadCp1252String(fileRecord, 9, 60).Trim
        ' The counters form a run of four-byte integers: NO_OF_TRAN at 1785, an unread integer at
        ' 1789, then NO_OF_SPLIT at 1793, FIRST_SPLIT at 1797 and LAST_SPLIT at 1801. The run ends
        ' at byte 1804.
        bank.FIRST_SPLIT = Sage50FileLayout.ReadInt32(fileRecord, 1797)
        bank.LAST_SPLIT = Sage50FileLayout.ReadInt32(fileRecord, 1801)
        bank.NO_OF_SPLIT = Sage50FileLayout.ReadInt32(fileRecord, 1793)
        bank.NO_OF_TRAN = Sage50FileLayout.ReadInt32(fileRecord, 1785)
        Return bank
    End Function

    ''' <summary>
    ''' Builds the remittance in one object initializer, so fields are read in the order written and
    ''' a failing read means no object is returned. Gross 174, payment 182, net 190, VAT 198 and
    ''' rate 206 are consecutive doubles, followed by three two-byte flags at 214, 216 and 218. No
    ''' total is recomputed here, so gross, net and VAT stay exactly as the record holds them.
    ''' </summary>
    Friend Function MapBankRemittance(fileRecord As Byte()) As BankRemittanceData
        ' Unlike the other mappers, these strings are not trimmed, so values keep any padding held
        ' in their fixed-width fields.
        Return New BankRemittanceData With {
            .ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(fileRecord, 27, 8),
            .ADDRESS_1 = Sage50FileLayout.ReadCp1252String(fileRecord, 283, 60),
            .ADDRESS_2 = Sage50FileLayout.ReadCp1252String(fileRecord, 344, 60),
            .ADDRESS_3 = Sage50FileLayout.ReadCp1252String(fileRecord, 405, 60),
            .ADDRESS_4 = Sage50FileLayout.ReadCp1252String(fileRecord, 466, 60),
            .ADDRESS_5 = Sage50FileLayout.ReadCp1252String(fileRecord, 527, 60),
            .BANK = Sage50FileLayout.ReadCp1252String(fileRecord, 18, 8),
            .CHEQUE_NO = Sage50FileLayout.ReadCp1252String(fileRecord, 36, 30),
            .DATE = Sage50FileLayout.ReadDate(fileRecord, 76),
            .DETAILS = Sage50FileLayout.ReadCp1252String(fileRecord, 109, 60),
            .FAX = Sage50FileLayout.ReadCp1252String(fileRecord, 619, 30),
            .FOREIGN_RATE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 206)),
            .GROSS_AMOUNT = CDec(Sage50FileLayout.ReadDouble(fileRecord, 174)),
            .INDEX = Sage50FileLayout.ReadCp1252String(fileRecord, 9, 8),
            .INV_REF = Sage50FileLayout.ReadCp1252String(fileRecord, 78, 30),
            .LASTLINE_FLAG = Sage50FileLayout.ReadInt16(fileRecord, 218),
            .NAME = Sage50FileLayout.ReadCp1252String(fileRecord, 222, 60),
            .NET_AMOUNT = CDec(Sage50FileLayout.ReadDouble(fileRecord, 190)),
            .PAYMENT_AMOUNT = CDec(Sage50FileLayout.ReadDouble(fileRecord, 182)),
            .PAYMENT_DATE = Sage50FileLayout.ReadDate(fileRecord, 67),
            .PAYMENT_FLAG = Sage50FileLayout.ReadInt16(fileRecord, 216),
            .PAYMENT_NO = Sage50FileLayout.ReadInt32(fileRecord, 69),
            .PRINTED_FLAG = Sage50FileLayout.ReadInt16(fileRecord, 214),
            .TAX_CODE = Sage50FileLayout.ReadCp1252String(fileRecord, 170, 3),
            .TELEPHONE = Sage50FileLayout.ReadCp1252String(fileRecord, 588, 30),
            .TRAN_TYPE = Sage50FileLayout.ReadCp1252String(fileRecord, 73, 2),
            .URN = Sage50FileLayout.ReadCp1252String(fileRecord, 0, 8),
            .VAT_AMOUNT = CDec(Sage50FileLayout.ReadDouble(fileRecord, 198))
        }
    End Function

    ''' <summary>
    ''' Converts a category record that holds a name and a numeric range stored as text. LOW (bytes
    ''' 61 to 68) and HIGH (bytes 70 to 77) are parsed independently and returned as stored. A
    ''' record with low 500 and high 100 keeps those values.
    ''' </summary>
    Friend Function MapCategory(fileRecord As Byte()) As CategoryFunctions.Category
        Dim category As New CategoryFunctions.Category
        ' The text is trimmed before parsing, so "  4000  " becomes "4000" and then 4000.
        ' Convert.ToInt32 also accepts a leading sign, so "-10" gives -10. A thousands separator,
        ' as in "1,000", throws FormatException.
        Dim highText As String = Sage50FileLayout.ReadCp1252String(fileRecord, 70, 8).Trim
        ' A blank field becomes 0. Convert.ToInt32 throws FormatException for non-numeric text,
        ' and an 8-byte field holds at most 99999999, which fits in Int32.
        If highText = String.Empty Then
            category.HIGH = 0
        Else
            category.HIGH = Convert.ToInt32(highText)
        End If
        ' Same rule as HIGH: blank becomes 0 and non-numeric text throws FormatException.
        Dim lowText As String = Sage50FileLayout.ReadCp1252String(fileRecord, 61, 8).Trim
        If lowText = String.Empty Then
            category.LOW = 0
        Else
            category.LOW = Convert.ToInt32(lowText)
        End If
        ' The name occupies bytes 0 to 59 and is read last. A FormatException from either numeric
        ' field means the name is never read.
        category.NAME = Sage50FileLayout.ReadCp1252String(fileRecord, 0, 60).Trim
        Return category
    End Function

    ''' <summary>
    ''' The fund id comes from the caller, and bytes 0 to 3 of the record are not read. FUNDTYPE is
    ''' the integer at 4. The text fields follow with one-byte gaps: description 8 to 70, contact 72
    ''' to 101, held-by 103 to 164 and nominal 166 to 173. The two balances are consecutive doubles
    ''' at 175 and 183.
    ''' </summary>
    Friend Function MapCharityFund(fileRecord As Byte(), fundId As Integer) As CharityFundFunctions.CharityFund
        Dim fund As New CharityFundFunctions.CharityFund With {.FUNDID = fundId}
        ' A fund id of -1 is rejected before any bytes are read. The id comes from the caller, not
        ' from the record.
        If fund.FUNDID = -1 Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        fund.FUNDTYPE = Sage50FileLayout.ReadInt32(fileRecord, 4)
        fund.DESCRIPTION = Sage50FileLayout.ReadCp1252String(fileRecord, 8, 63).Trim
        fund.CONTACT = Sage50FileLayout.ReadCp1252String(fileRecord, 72, 30).Trim
        fund.HELDBY = Sage50FileLayout.ReadCp1252String(fileRecord, 103, 62).Trim
        fund.NOMINAL = Sage50FileLayout.ReadCp1252String(fileRecord, 166, 8).Trim
        ' Each balance passes through CDec, so it keeps at most 15 significant digits of the
        ' double. A stored 1234567.891234567 comes back as 1234567.89123457.
        fund.BALANCE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 175))
        fund.OPENING_BALANCE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 183))
        Return fund
    End Function

    ''' <summary>
    ''' Reads the chart name plus ten category names. The names are 60-byte fields on a 96-byte
    ''' stride, so category k (counting from 0) has its name at 61 + 96k. Sales (k = 0) is at 61,
    ''' capital reserves (k = 8) at 829 and taxation (k = 9) at 925.
    ''' </summary>
    Friend Function MapChartOfAccounts(fileRecord As Byte()) As ChartOfAccountsFunctions.ChartData
        Dim chart As New ChartOfAccountsFunctions.ChartData
        ' The chart's own name is bytes 0 to 59, and the first category name starts after a
        ' one-byte gap at 61.
        chart.CHART_NAME = Sage50FileLayout.ReadCp1252String(fileRecord, 0, 60).Trim
        chart.NAME_CAPITAL_RESERVES = Sage50FileLayout.ReadCp1252String(fileRecord, 829, 60).Trim
        chart.NAME_CURRENT_ASSETS = Sage50FileLayout.ReadCp1252String(fileRecord, 541, 60).Trim
        chart.NAME_CURRENT_LIABILITIES = Sage50FileLayout.ReadCp1252String(fileRecord, 637, 60).Trim
        chart.NAME_EXPENSE = Sage50FileLayout.ReadCp1252String(fileRecord, 253, 60).Trim
        chart.NAME_FIXED_ASSETS = Sage50FileLayout.ReadCp1252String(fileRecord, 445, 60).Trim
        chart.NAME_LONG_TERM_LIABILITIES = Sage50FileLayout.ReadCp1252String(fileRecord, 733, 60).Trim
        chart.NAME_OVERHEADS = Sage50FileLayout.ReadCp1252String(fileRecord, 349, 60).Trim
        chart.NAME_PURCHASE = Sage50FileLayout.ReadCp1252String(fileRecord, 157, 60).Trim
        chart.NAME_SALES = Sage50FileLayout.ReadCp1252String(fileRecord, 61, 60).Trim
        chart.NAME_TAXATION = Sage50FileLayout.ReadCp1252String(fileRecord, 925, 60).Trim
        ' Each category's index byte sits 61 bytes after its 60-byte name. For example, the sales
        ' name is at 61 and its index at 122, and the purchase name is at 157 and its index at
        ' 218.
        chart.SALES_INDEX = fileRecord(122)
        ' The index bytes follow the same 96-byte stride from 122, at 122 + 96k. Capital reserves
        ' (k = 8) is at 890 and current assets (k = 5) at 602. Each is a single raw byte, 0 to
        ' 255.
        chart.CAPITAL_RESERVES_INDEX = fileRecord(890)
        chart.CURRENT_ASSETS_INDEX = fileRecord(602)
        chart.CURRENT_LIABILITIES_INDEX = fileRecord(698)
        chart.EXPENSE_INDEX = fileRecord(314)
        chart.FIXED_ASSETS_INDEX = fileRecord(506)
        chart.LONG_TERM_LIABILITIES_INDEX = fileRecord(794)
        chart.OVERHEADS_INDEX = fileRecord(410)
        chart.PURCHASE_INDEX = fileRecord(218)
        ' An unreadable date falls back to 30 December 1899. That is the value an OLE Automation
        ' date of zero gives, so a bad date and an unset date look the same.
        Try
            ' The creation and modification dates are 8-byte OA dates at 1021 and 1029. The
            ' two-byte deleted flag follows immediately at 1037.
            chart.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(fileRecord, 1021)
        Catch ex As Exception
            chart.RECORD_CREATE_DATE = New Date(1899, 12, 30)
        End Try
        ' The deleted flag is read between the two guarded date reads but sits outside any Try. A
        ' failure here propagates even though the dates on either side fall back.
        chart.RECORD_DELETED = Sage50FileLayout.ReadInt16(fileRecord, 1037)
        Try
            chart.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(fileRecord, 1029)
        Catch ex As Exception
            chart.RECORD_MODIFY_DATE = New Date(1899, 12, 30)
        End Try
        Return chart
    End Function

    ''' <summary>
    ''' Built in one initializer from three fields: the integer id at 0 to 3, the 8-byte reference
    ''' at 4 to 11 and the 60-byte description at 13 to 72. If any read throws, the caller gets no
    ''' object.
    ''' </summary>
    Friend Function MapCostCode(fileRecord As Byte()) As CostCodeFunctions.CostCode
        Return New CostCodeFunctions.CostCode With {
            .Reference = Sage50FileLayout.ReadCp1252String(fileRecord, 4, 8).Trim,
            .Description = Sage50FileLayout.ReadCp1252String(fileRecord, 13, 60).Trim,
            .CostCodeID = Sage50FileLayout.ReadInt32(fileRecord, 0)
        }
    End Function

    ''' <summary>
    ''' The two-byte country code at 31 follows the 30-byte name (0 to 29). The 100-byte VAT format
    ''' runs from 34 to 133. The EU flag is a two-byte integer at 135, kept as read.
    ''' </summary>
    Friend Function MapCountry(fileRecord As Byte()) As CountryFunctions.Country
        Return New CountryFunctions.Country With {
            .COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(fileRecord, 31, 2).Trim,
            .COUNTRY_NAME = Sage50FileLayout.ReadCp1252String(fileRecord, 0, 30).Trim,
            .EU_MEMBER = Sage50FileLayout.ReadInt16(fileRecord, 135),
            .VAT_FORMAT = Sage50FileLayout.ReadCp1252String(fileRecord, 34, 100).Trim
        }
    End Function

    ''' <summary>
    ''' The code at 31 and the symbol at 35 are both 3-byte fields, and the exchange rate is the
    ''' double at 39. A rate stored as the double 1.17 comes back as 1.17D after CDec.
    ''' </summary>
    Friend Function MapCurrency(fileRecord As Byte()) As CurrencyFunctions.Currency
        Return New CurrencyFunctions.Currency With {
            .CODE = Sage50FileLayout.ReadCp1252String(fileRecord, 31, 3).Trim,
            .EXCHANGE_RATE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 39)),
            .NAME = Sage50FileLayout.ReadCp1252String(fileRecord, 0, 30).Trim,
            .SYMBOL = Sage50FileLayout.ReadCp1252String(fileRecord, 35, 3).Trim
        }
    End Function

    ''' <summary>
    ''' Maps a customer record. Unlike MapSupplier, the account reference is read from bytes 0 to 7
    ''' of the record and then checked, so the guard applies to stored data. Fields fall into
    ''' fixed-offset text and flags, the BalanceOffset-relative trading block, and the new_ copies.
    ''' The highest read outside a Try is NO_OF_HEADER at 5187.
    ''' </summary>
    Friend Function MapCustomer(fileRecord As Byte()) As CustomerFunctions.Customer
        Dim customer As New CustomerFunctions.Customer
        customer.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(fileRecord, 0, 8).Trim
        ' Rejects the record before any other field is read; see MapBankCode for the rule.
        If customer.ACCOUNT_REF.Contains(CStr(Chr(255))) Or customer.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        ' Four single bytes sit in a row: CURRENCY 1116, DISCOUNT_TYPE 1117, ACCOUNT_ON_HOLD 1118
        ' and OVERRIDE_PRODUCT_TAX 1119. Each is kept as its raw value.
        customer.ACCOUNT_ON_HOLD = fileRecord(1118)
        customer.ACCOUNT_STATUS = Sage50FileLayout.ReadInt16(fileRecord, 1687)
        ' Address lines are 60-byte fields, each followed by one unread byte, so consecutive lines
        ' start 61 bytes apart.
        customer.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(fileRecord, 70, 60).Trim
        customer.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(fileRecord, 131, 60).Trim
        customer.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(fileRecord, 192, 60).Trim
        customer.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(fileRecord, 253, 60).Trim
        customer.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(fileRecord, 314, 60).Trim
        ' The balance and every monthly figure below are read relative to BalanceOffset. The
        ' remaining fields use fixed offsets.
        customer.BALANCE = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset))
        ' The analysis fields are 30 bytes wide and start 31 apart, at 927, 958 and 989. The last
        ' ends at 1018.
        customer.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(fileRecord, 927, 30).Trim
        customer.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(fileRecord, 958, 30).Trim
        customer.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(fileRecord, 989, 30).Trim
        ' Contact name (375 to 404) and telephone (406 to 435) follow the fifth address line,
        ' which ends at 373.
        customer.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(fileRecord, 375, 30).Trim
        customer.COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(fileRecord, 2622, 2).Trim
        customer.CURRENCY = fileRecord(1116)
        ' DEF_NOM_CODE (1051 to 1058) and VAT_REG_NUMBER (1060 to 1079) sit just before the run of
        ' single-byte flags that starts at 1116.
        customer.DEF_NOM_CODE = Sage50FileLayout.ReadCp1252String(fileRecord, 1051, 8).Trim
        customer.DEF_TAX_CODE = Sage50FileLayout.ReadInt16(fileRecord, 1673)
        ' The delivery name is at 468, and the five delivery lines are at 529, 590, 651, 712 and
        ' 773, 61 apart. The last line ends at 832.
        customer.DEL_NAME = Sage50FileLayout.ReadCp1252String(fileRecord, 468, 60).Trim
        customer.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(fileRecord, 529, 60).Trim
        customer.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(fileRecord, 590, 60).Trim
        customer.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(fileRecord, 651, 60).Trim
        customer.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(fileRecord, 712, 60).Trim
        customer.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(fileRecord, 773, 60).Trim
        ' The terms fields form a packed block. The settlement discount rate double is at 1619,
        ' the credit limit double at 1627 and the discount rate double at 1659. Two-byte integers
        ' follow: payment due days 1667, settlement due days 1669, department 1671 and default tax
        ' code 1673.
        customer.DEPT_NUMBER = Sage50FileLayout.ReadInt16(fileRecord, 1671)
        customer.DISCOUNT_RATE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1659))
        customer.DISCOUNT_TYPE = fileRecord(1117)
        ' The three email fields are 255 bytes each. The first runs from 1693 to 1947; the other
        ' two sit much later, at 3162 and 3418, 256 bytes apart.
        customer.E_MAIL = Sage50FileLayout.ReadCp1252String(fileRecord, 1693, 255).Trim
        customer.E_MAIL2 = Sage50FileLayout.ReadCp1252String(fileRecord, 3162, 255).Trim
        customer.E_MAIL3 = Sage50FileLayout.ReadCp1252String(fileRecord, 3418, 255).Trim
        ' Header links are 4-byte integers at BalanceOffset + 356 and + 360, read before the
        ' two-byte dates at + 8 and + 10.
        customer.FIRST_HEADER = Sage50FileLayout.ReadInt32(fileRecord, BalanceOffset + 356)
        customer.INACTIVE_FLAG = fileRecord(3751)
        customer.LAST_HEADER = Sage50FileLayout.ReadInt32(fileRecord, BalanceOffset + 360)
        ' Dates read with ReadDate take two bytes, which is why LAST_INV_DATE and LAST_PAY_DATE
        ' are only 2 apart.
        customer.LAST_INV_DATE = Sage50FileLayout.ReadDate(fileRecord, BalanceOffset + 8)
        customer.LAST_PAY_DATE = Sage50FileLayout.ReadDate(fileRecord, BalanceOffset + 10)
        customer.NAME = Sage50FileLayout.ReadCp1252String(fileRecord, 9, 60).Trim
        ' NO_OF_HEADER is a fixed-offset integer at 5187, directly after PAYMENT_CF (5179 to
        ' 5186). It does not move with BalanceOffset.
        customer.NO_OF_HEADER = Sage50FileLayout.ReadInt32(fileRecord, 5187)
        customer.OVERRIDE_PRODUCT_NOMINAL = fileRecord(2641)
        customer.OVERRIDE_PRODUCT_TAX = fileRecord(1119)
        ' The price-list reference is 8 bytes at 2598. The country code at 2622 and the two-byte
        ' credit position at 2625 come after it.
        customer.PRICE_LIST_REF = Sage50FileLayout.ReadCp1252String(fileRecord, 2598, 8).Trim
        ' Same fallback as the chart dates; an unreadable date becomes 30 December 1899.
        Try
            customer.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(fileRecord, 5321)
        Catch ex As Exception
            customer.RECORD_CREATE_DATE = New Date(1899, 12, 30)
        End Try
        Try
            customer.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(fileRecord, 5329)
        Catch ex As Exception
            customer.RECORD_MODIFY_DATE = New Date(1899, 12, 30)
        End Try
        ' SETTLEMENT_DISC_RATE and CREDIT_LIMIT are adjacent doubles at 1619 and 1627, and both
        ' pass through CDec.
        customer.SETTLEMENT_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1619))
        customer.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(fileRecord, 1669)
        customer.TELEPHONE = Sage50FileLayout.ReadCp1252String(fileRecord, 406, 30).Trim
        customer.TELEPHONE_2 = Sage50FileLayout.ReadCp1252String(fileRecord, 2205, 30).Trim
        ' This is the highest BalanceOffset-relative read: a double from + 482 to + 489. The bytes
        ' from + 468 to + 481, after the last receipt month, are not read.
        customer.TRADER_FOREIGN_BALANCE = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 482))
        customer.VAT_REG_NUMBER = Sage50FileLayout.ReadCp1252String(fileRecord, 1060, 20).Trim
        ' The website field is 255 bytes, from 1949 to 2203, and TELEPHONE_2 follows at 2205.
        customer.WWW = Sage50FileLayout.ReadCp1252String(fileRecord, 1949, 255).Trim
        customer.ACCOUNT_MANAGER = Sage50FileLayout.ReadCp1252String(fileRecord, 2500, 60).Trim
        customer.CREDIT_LIMIT = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1627))
        ' Credit months run from BalanceOffset + 132 to + 220 in steps of 8. Payments run from +
        ' 244 and receipts from + 372 in the same pattern.
        customer.CREDIT_MTH1 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 132))
        customer.CREDIT_MTH2 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 140))
        customer.CREDIT_MTH3 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 148))
        customer.CREDIT_MTH4 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 156))
        customer.CREDIT_MTH5 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 164))
        customer.CREDIT_MTH6 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 172))
        customer.CREDIT_MTH7 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 180))
        customer.CREDIT_MTH8 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 188))
        customer.CREDIT_MTH9 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 196))
        customer.CREDIT_MTH10 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 204))
        customer.CREDIT_MTH11 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 212))
        customer.CREDIT_MTH12 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 220))
        customer.CREDIT_POSITION = Sage50FileLayout.ReadInt16(fileRecord, 2625)
        ' Invoice month m sits at + 20 + 8(m - 1). Between BALANCE at + 0 (8 bytes) and
        ' INVOICE_MTH1 sit the two 2-byte dates at + 8 and + 10. The bytes from + 12 to + 19 are
        ' not read.
        customer.INVOICE_MTH1 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 20))
        customer.INVOICE_MTH2 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 28))
        customer.INVOICE_MTH3 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 36))
        customer.INVOICE_MTH4 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 44))
        customer.INVOICE_MTH5 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 52))
        customer.INVOICE_MTH6 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 60))
        customer.INVOICE_MTH7 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 68))
        customer.INVOICE_MTH8 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 76))
        customer.INVOICE_MTH9 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 84))
        customer.INVOICE_MTH10 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 92))
        customer.INVOICE_MTH11 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 100))
        customer.INVOICE_MTH12 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 108))
        ' PAYMENT_CF is a fixed-offset double at 5179, outside the BalanceOffset block, so it does
        ' not shift with the monthly payment figures.
        customer.PAYMENT_CF = CDec(Sage50FileLayout.ReadDouble(fileRecord, 5179))
        customer.PAYMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(fileRecord, 1667)
        ' PAYMENT_DUE_FROM is read as an unsigned 16-bit value, 0 to 65535. Other two-byte terms
        ' fields, such as PAYMENT_DUE_DAYS, are read as signed.
        customer.PAYMENT_DUE_FROM = Sage50FileLayout.ReadUInt16(fileRecord, 4325)
        ' Payment month m sits at + 244 + 8(m - 1), so PAYMENT_MTH9 is at + 308.
        customer.PAYMENT_MTH1 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 244))
        customer.PAYMENT_MTH2 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 252))
        customer.PAYMENT_MTH3 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 260))
        customer.PAYMENT_MTH4 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 268))
        customer.PAYMENT_MTH5 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 276))
        customer.PAYMENT_MTH6 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 284))
        customer.PAYMENT_MTH7 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 292))
        customer.PAYMENT_MTH8 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 300))
        customer.PAYMENT_MTH9 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 308))
        customer.PAYMENT_MTH10 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 316))
        customer.PAYMENT_MTH11 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 324))
        customer.PAYMENT_MTH12 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 332))
        ' Receipt month m sits at + 372 + 8(m - 1). The run ends with RECEIPT_MTH12 at + 460,
        ' whose last byte is + 467.
        customer.RECEIPT_MTH1 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 372))
        customer.RECEIPT_MTH2 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 380))
        customer.RECEIPT_MTH3 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 388))
        customer.RECEIPT_MTH4 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 396))
        customer.RECEIPT_MTH5 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 404))
        customer.RECEIPT_MTH6 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 412))
        customer.RECEIPT_MTH7 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 420))
        customer.RECEIPT_MTH8 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 428))
        customer.RECEIPT_MTH9 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 436))
        customer.RECEIPT_MTH10 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 444))
        customer.RECEIPT_MTH11 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 452))
        customer.RECEIPT_MTH12 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 460))
        ' Sales representative (2439 to 2498) and account manager (2500 to 2559) are adjacent
        ' 60-byte fields with the usual one-byte gap between them.
        customer.SALES_REP = Sage50FileLayout.ReadCp1252String(fileRecord, 2439, 60).Trim
        customer.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(fileRecord, 1669)
        ' The new_ fields are copied after the trimmed originals are set, so they start equal to
        ' the loaded values.
        customer.new_ACCOUNT_REF = customer.ACCOUNT_REF
        customer.new_NAME = customer.NAME
        customer.new_INACTIVE_FLAG = customer.INACTIVE_FLAG
        ' Set last, after every field is filled.
        customer.fullyLoaded = True
        Return customer
    End Function

    ''' <summary>
    ''' The department name is bytes 4 to 63 and the reference bytes 65 to 72. Bytes 0 to 3 are not
    ''' read here.
    ''' </summary>
    Friend Function MapDepartment(fileRecord As Byte()) As DepartmentFunctions.DepartmentCode
        Dim department As New DepartmentFunctions.DepartmentCode With {
            .NAME = Sage50FileLayout.ReadCp1252String(fileRecord, 4, 60).Trim,
            .DEPT_REF = Sage50FileLayout.ReadCp1252String(fileRecord, 65, 8).Trim
        }
        ' new_DEPT_REF starts equal to the loaded reference.
        department.new_DEPT_REF = department.DEPT_REF
        Return department
    End Function

    ''' <summary>
    ''' Reads one budget row for a nominal reference supplied by the caller. The record packs the
    ''' department id (integer at 9), the year (two bytes at 13), the budget double (15), the period
    ''' (two bytes at 23), the actual double (25) and a category byte at 41. Both the signed
    ''' persisted values and the unsigned rounded values are kept on the object.
    ''' </summary>
    Friend Function MapFinancialBudget(fileRecord As Byte(), nominalRef As String) As FinancialBudgetFunctions.FinancialBudget
        Dim budget As New FinancialBudgetFunctions.FinancialBudget With {
            .PersistedActual = CDec(Sage50FileLayout.ReadDouble(fileRecord, 25)),
            .PersistedBudget = CDec(Sage50FileLayout.ReadDouble(fileRecord, 15)),
            .DepartmentID = Sage50FileLayout.ReadInt32(fileRecord, 9),
            .NomCategory = fileRecord(41),
            .NominalRefn = nominalRef,
            .Period = Sage50FileLayout.ReadInt16(fileRecord, 23),
            .Year = Sage50FileLayout.ReadInt16(fileRecord, 13)
        }
        ' Half-to-even rounding is symmetric about zero, so taking Abs before Round gives the same
        ' magnitude as rounding first. For example, -2.345 becomes 2.34 either way.
        budget.Actual = Math.Abs(budget.PersistedActual)
        budget.Budget = Math.Abs(budget.PersistedBudget)
        ' Sign is dropped before rounding, while PersistedActual and PersistedBudget keep the
        ' signed values. Math.Round on Decimal rounds half to even: -1234.565 becomes 1234.565,
        ' then 1234.56, while 1234.575 becomes 1234.58.
        budget.Actual = Math.Round(budget.Actual, 2)
        budget.Budget = Math.Round(budget.Budget, 2)
        Return budget
    End Function

    ''' <summary>
    ''' Builds a goods received note. It starts with three integers, ORDER_NO at 0, GOODS_NO at 4
    ''' and ITEM_NO at 8, which later form the composite reference. Five quantity doubles run from
    ''' 138 to 177, followed by the next and previous note links at 178 and 182.
    ''' </summary>
    Friend Function MapGoodsReceivedNote(reference As String, fileRecord As Byte(), headerOnly As Boolean) As GoodsNoteFunctions.GoodsReceivedNote
        Dim note As New GoodsNoteFunctions.GoodsReceivedNote
        note.REFERENCE = reference
        note.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(fileRecord, 12, 8).Trim
        note.GOODS_NO = Sage50FileLayout.ReadInt32(fileRecord, 4)
        note.GRN_NEXT = Sage50FileLayout.ReadInt32(fileRecord, 178)
        note.GRN_PREV = Sage50FileLayout.ReadInt32(fileRecord, 182)
        note.ITEM_NO = Sage50FileLayout.ReadInt32(fileRecord, 8)
        note.ORDER_NO = Sage50FileLayout.ReadInt32(fileRecord, 0)
        ' POP_ITEM_NO is an unsigned two-byte value at 21 and 22, between the account reference
        ' (12 to 19) and the stock code (23 to 52).
        note.POP_ITEM_NO = Sage50FileLayout.ReadUInt16(fileRecord, 21)
        ' Same 30 December 1899 fallback for the posted date and the two record dates below.
        Try
            note.POSTED_DATE = Sage50FileLayout.ReadDate(fileRecord, 136)
        Catch ex As Exception
            note.POSTED_DATE = New Date(1899, 12, 30)
        End Try
        ' QTY_AMOUNT 138, QTY_ORDERED 146, QTY_TO_DELIVER 154, QTY_RECEIVED 162 and QTY_BALANCE
        ' 170 are each read on their own. None is derived from another, so a stored balance that
        ' differs from ordered minus received is kept as stored.
        note.QTY_AMOUNT = CDec(Sage50FileLayout.ReadDouble(fileRecord, 138))
        note.QTY_BALANCE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 170))
        note.QTY_ORDERED = CDec(Sage50FileLayout.ReadDouble(fileRecord, 146))
        note.QTY_RECEIVED = CDec(Sage50FileLayout.ReadDouble(fileRecord, 162))
        note.QTY_TO_DELIVER = CDec(Sage50FileLayout.ReadDouble(fileRecord, 154))
        ' Stock code (23 to 52), description (54 to 113) and the supplier's note number (115 to
        ' 134) follow each other with one-byte gaps. The posted date starts at 136.
        note.STOCK_CODE = Sage50FileLayout.ReadCp1252String(fileRecord, 23, 30).Trim
        note.STOCK_DESC = Sage50FileLayout.ReadCp1252String(fileRecord, 54, 60).Trim
        note.SUPPLIER_GRN = Sage50FileLayout.ReadCp1252String(fileRecord, 115, 20).Trim
        Try
            note.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(fileRecord, 206)
        Catch ex As Exception
            note.RECORD_CREATE_DATE = New Date(1899, 12, 30)
        End Try
        Try
            note.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(fileRecord, 214)
        Catch ex As Exception
            note.RECORD_MODIFY_DATE = New Date(1899, 12, 30)
        End Try
        ' The reference passed in is replaced by a composite key of zero-padded order, goods and
        ' item numbers, with the item number made zero-based. For example, ORDER_NO 42, GOODS_NO 7
        ' and ITEM_NO 3 give "0000042" & "00000007" & "00000002" = "00000420000000700000002".
        ' PadLeft never truncates, so wider numbers lengthen the key. ITEM_NO 0 gives "-1", padded
        ' to "000000-1".
        note.REFERENCE = CStr(note.ORDER_NO).PadLeft(7, "0"c) & CStr(note.GOODS_NO).PadLeft(8, "0"c) & CStr(note.ITEM_NO - 1).PadLeft(8, "0"c)
        Return note
    End Function

    ''' <summary>
    ''' Maps a transaction header for an account reference supplied by the caller. The amounts are
    ''' consecutive doubles: net 152, tax 160, paid 168, foreign net 176, foreign tax 184 and
    ''' foreign paid 192. Integer links follow from 200 to 228: unique reference, split first, last
    ''' and count, then the next and previous account and bank links.
    ''' </summary>
    Friend Function MapHeader(accountRef As String, fileRecord As Byte()) As HeaderData
        Dim header As New HeaderData
        header.ACCOUNT_REF = accountRef
        header.AMOUNT_PAID = CDec(Sage50FileLayout.ReadDouble(fileRecord, 168))
        header.BANK_CODE = Sage50FileLayout.ReadCp1252String(fileRecord, 10, 8).Trim
        ' DATE (148) and POSTED_DATE (150) are adjacent two-byte dates. DATE is the one used later
        ' for the day count.
        header.DATE = Sage50FileLayout.ReadDate(fileRecord, 148)
        header.DATE_DUE = Sage50FileLayout.ReadDate(fileRecord, 241)
        header.DELETED_FLAG = Sage50FileLayout.ReadInt16(fileRecord, 236)
        header.DETAILS = Sage50FileLayout.ReadCp1252String(fileRecord, 50, 60).Trim
        header.EURO_GROSS = CDec(Sage50FileLayout.ReadDouble(fileRecord, 321))
        ' FIRST_SPLIT, LAST_SPLIT and NO_OF_SPLIT are consecutive integers at 204, 208 and 212.
        ' They are stored only and not followed here.
        header.FIRST_SPLIT = Sage50FileLayout.ReadInt32(fileRecord, 204)
        header.FOREIGN_AMOUNT_PAID = CDec(Sage50FileLayout.ReadDouble(fileRecord, 192))
        header.FOREIGN_GROSS = CDec(Sage50FileLayout.ReadDouble(fileRecord, 337))
        header.FOREIGN_NET_AMOUNT = CDec(Sage50FileLayout.ReadDouble(fileRecord, 176))
        header.FOREIGN_RATE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 345))
        header.FOREIGN_TAX_AMOUNT = CDec(Sage50FileLayout.ReadDouble(fileRecord, 184))
        header.INV_REF = Sage50FileLayout.ReadCp1252String(fileRecord, 19, 30).Trim
        ' ISP_REFERENCE at 728 lies well beyond the main block, which ends with FOREIGN_RATE at
        ' 345 to 352.
        header.ISP_REFERENCE = Sage50FileLayout.ReadInt32(fileRecord, 728)
        header.LAST_SPLIT = Sage50FileLayout.ReadInt32(fileRecord, 208)
        header.NET_AMOUNT = CDec(Sage50FileLayout.ReadDouble(fileRecord, 152))
        header.NEXT_ACCOUNT = Sage50FileLayout.ReadInt32(fileRecord, 216)
        header.NEXT_BANK = Sage50FileLayout.ReadInt32(fileRecord, 224)
        header.NO_OF_SPLIT = Sage50FileLayout.ReadInt32(fileRecord, 212)
        ' CUShort throws OverflowException for a negative stored value while integer overflow
        ' checks are on, which is the Visual Basic default.
        header.PAID_FLAG = CUShort(Sage50FileLayout.ReadInt16(fileRecord, 113))
        header.POSTED_DATE = Sage50FileLayout.ReadDate(fileRecord, 150)
        header.PREV_ACCOUNT = Sage50FileLayout.ReadInt32(fileRecord, 220)
        header.PREV_BANK = Sage50FileLayout.ReadInt32(fileRecord, 228)
        ' This modify date is read without a Try, so an unreadable value at 961 makes the whole
        ' header fail. The chart, customer and invoice mappers fall back to 30 December 1899
        ' instead.
        header.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(fileRecord, 961)
        header.TAX_AMOUNT = CDec(Sage50FileLayout.ReadDouble(fileRecord, 160))
        header.UNIQUE_REF = Sage50FileLayout.ReadInt32(fileRecord, 200)
        ' The username is 32 bytes, from 115 to 146. It follows the two-byte PAID_FLAG at 113 and
        ' ends just before DATE at 148.
        header.username = Sage50FileLayout.ReadCp1252String(fileRecord, 115, 32).Trim
        ' Byte 0 holds the transaction type. It is mapped to a mnemonic and display name through
        ' the shared type table.
        header.typeAsSdoInteger = fileRecord(0)
        ' The byte read just above is passed to sdoIntegerToType. The returned label supplies both
        ' the mnemonic and the display name, so the two always come from the same table entry.
        Dim typeLabel As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(header.typeAsSdoInteger)
        header.type = typeLabel.type
        header.typeName = typeLabel.name
        ' Outstanding is net plus tax minus paid. For example, 100.00 + 20.00 - 50.00 = 70.00. The
        ' foreign figure on the next line uses the same formula in the document currency.
        header.outstandingAmount = header.NET_AMOUNT + header.TAX_AMOUNT - header.AMOUNT_PAID
        header.outstandingAmountForeign = header.FOREIGN_NET_AMOUNT + header.FOREIGN_TAX_AMOUNT - header.FOREIGN_AMOUNT_PAID
        ' Measured from the moment of the call, so the same record gives different values over
        ' time. A future DATE gives a negative count. CInt rounds half to even, so 2.5 days
        ' becomes 2 and 3.5 becomes 4.
        header.numberOfDaysOutstanding = CInt((Date.Now - header.DATE).TotalDays)
        Return header
    End Function

    ''' <summary>
    ''' Builds a sales invoice header and, unless headerOnly is True, its line items. The invoice,
    ''' purchase order and sales order mappers read their shared header fields at identical offsets:
    ''' account reference 4, name 13, addresses from 74, notes from 948 and money doubles from 1253.
    ''' A change to one layout position should be checked against all three.
    ''' </summary>
    Friend Function MapSalesInvoice(invoiceNumber As Integer, fileRecord As Byte(), headerOnly As Boolean) As SalesInvoiceFunctions.Invoice
        Dim invoice As New SalesInvoiceFunctions.Invoice
        ' The invoice number is kept both as text and as an integer for callers that need either
        ' form.
        invoice.INVOICE_NUMBER = CStr(invoiceNumber)
        invoice.INVOICE_NUMBER_FOR_INVOICES = invoiceNumber
        invoice.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(fileRecord, 4, 8).Trim
        invoice.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(fileRecord, 74, 60).Trim
        invoice.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(fileRecord, 135, 60).Trim
        invoice.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(fileRecord, 196, 60).Trim
        invoice.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(fileRecord, 257, 60).Trim
        invoice.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(fileRecord, 318, 60).Trim
        ' The money fields are consecutive doubles: ITEMS_NET 1253, ITEMS_TAX 1261,
        ' SETTLEMENT_DISC_RATE 1269, AMOUNT_PREPAID 1277, CARR_NET 1285, CARR_TAX 1293 and
        ' CUST_DISC_RATE 1301. The base-currency figures follow from 1309 to 1356.
        invoice.AMOUNT_PREPAID = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1277))
        invoice.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(fileRecord, 1943, 30).Trim
        invoice.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(fileRecord, 1974, 30).Trim
        invoice.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(fileRecord, 2005, 30).Trim
        ' BANK_CODE (1171 to 1178) follows CARR_NOM_CODE (1162 to 1169) after a one-byte gap.
        invoice.BANK_CODE = Sage50FileLayout.ReadCp1252String(fileRecord, 1171, 8).Trim
        invoice.BASE_AMOUNT_PAID = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1333))
        invoice.BASE_CARR_NET = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1341))
        invoice.BASE_CARR_TAX = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1349))
        invoice.BASE_NETVALUE_DISCOUNT = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1785))
        invoice.BASE_SETT_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1325))
        invoice.BASE_TOT_NET = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1309))
        invoice.BASE_TOT_TAX = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1317))
        invoice.CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(fileRecord, 1373)
        invoice.CARR_NET = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1285))
        invoice.CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(fileRecord, 1162, 8).Trim
        invoice.CARR_TAX = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1293))
        invoice.CARR_TAX_CODE = Sage50FileLayout.ReadInt16(fileRecord, 1371)
        invoice.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(fileRecord, 745, 30).Trim
        ' CURRENCYID is one byte at 1420, directly before the euro and foreign doubles at 1422,
        ' 1430, 1438 and 1446.
        invoice.CURRENCYID = fileRecord(1420)
        invoice.CUST_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1301))
        invoice.CUST_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(fileRecord, 856, 60).Trim
        invoice.CUST_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(fileRecord, 917, 30).Trim
        invoice.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(fileRecord, 440, 60).Trim
        invoice.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(fileRecord, 501, 60).Trim
        invoice.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(fileRecord, 562, 60).Trim
        invoice.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(fileRecord, 623, 60).Trim
        invoice.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(fileRecord, 684, 60).Trim
        invoice.DELETED_FLAG = Sage50FileLayout.ReadInt16(fileRecord, 1458)
        invoice.DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(fileRecord, 379, 60).Trim
        invoice.DISCOUNT_COMMENT1 = Sage50FileLayout.ReadCp1252String(fileRecord, 1663, 60).Trim
        invoice.DISCOUNT_COMMENT2 = Sage50FileLayout.ReadCp1252String(fileRecord, 1724, 60).Trim
        ' INVOICE_TYPE_CODE, DISCOUNT_TYPE and PAYMENT_TYPE are single bytes at 1250, 1251 and
        ' 1252, right before ITEMS_NET at 1253.
        invoice.DISCOUNT_TYPE = fileRecord(1251)
        invoice.EURO_GROSS = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1422))
        invoice.EURO_RATE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1430))
        invoice.EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(fileRecord, 1454)
        invoice.FIRST_ITEM = Sage50FileLayout.ReadInt32(fileRecord, 1383)
        invoice.FOREIGN_GROSS = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1438))
        invoice.FOREIGN_RATE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1446))
        invoice.GDN_NUMBER = Sage50FileLayout.ReadInt32(fileRecord, 1939)
        invoice.GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(fileRecord, 1377)
        ' INVOICE_DATE at 1365 and SETTLEMENT_DUE_DAYS at 1367 are two bytes each. CARR_TAX_CODE
        ' at 1371, CARR_DEPT_NUMBER at 1373 and GLOBAL_DEPT_NUMBER at 1377 follow.
        invoice.INVOICE_DATE = Sage50FileLayout.ReadDate(fileRecord, 1365)
        invoice.INTRASTAT_STATUS = Sage50FileLayout.ReadInt16(fileRecord, 2210)
        invoice.INVOICE_TYPE_CODE = fileRecord(1250)
        invoice.ITEMS_NET = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1253))
        invoice.ITEMS_TAX = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1261))
        invoice.LAST_NETVALUE_DISCOUNT = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1538))
        invoice.NAME = Sage50FileLayout.ReadCp1252String(fileRecord, 13, 60).Trim
        invoice.NETVALUE_DESCRIPTION = Sage50FileLayout.ReadCp1252String(fileRecord, 1602, 60).Trim
        invoice.NETVALUE_DISCOUNT = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1586))
        invoice.NETVALUE_DISCOUNT_PERCENT = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1594))
        invoice.NOTES_1 = Sage50FileLayout.ReadCp1252String(fileRecord, 948, 60).Trim
        invoice.NOTES_2 = Sage50FileLayout.ReadCp1252String(fileRecord, 1009, 60).Trim
        invoice.NOTES_3 = Sage50FileLayout.ReadCp1252String(fileRecord, 1070, 60).Trim
        ' ORDER_NUMBER is only 7 bytes (787 to 793), so it holds at most seven characters.
        ' TAKEN_BY starts at 795.
        invoice.ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(fileRecord, 787, 7).Trim
        invoice.PAYMENT_DUE_DATE = Sage50FileLayout.ReadDate(fileRecord, 2036)
        invoice.PAYMENT_REF = Sage50FileLayout.ReadCp1252String(fileRecord, 1131, 30).Trim
        invoice.PAYMENT_TAX_CODE = Sage50FileLayout.ReadInt16(fileRecord, 1526)
        invoice.PAYMENT_TYPE = fileRecord(1252)
        ' PRINTED_CODE, POSTED_CODE and STATUS are consecutive bytes at 2207, 2208 and 2209. The
        ' two-byte INTRASTAT_STATUS follows at 2210.
        invoice.POSTED_CODE = fileRecord(2208)
        invoice.PRINTED_CODE = fileRecord(2207)
        ' Same 30 December 1899 fallback as the other mappers.
        Try
            invoice.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(fileRecord, 2228)
        Catch ex As Exception
            invoice.RECORD_CREATE_DATE = New Date(1899, 12, 30)
        End Try
        Try
            invoice.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(fileRecord, 2236)
        Catch ex As Exception
            invoice.RECORD_MODIFY_DATE = New Date(1899, 12, 30)
        End Try
        invoice.SEND_VIA_EMAIL = fileRecord(1574)
        invoice.SETTLEMENT_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1269))
        invoice.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(fileRecord, 1367)
        invoice.STATUS = fileRecord(2209)
        invoice.TAKEN_BY = Sage50FileLayout.ReadCp1252String(fileRecord, 795, 60).Trim
        ' UNALLOCATED_NETVALUE_DISCOUNT at 1530 and LAST_NETVALUE_DISCOUNT at 1538 are adjacent
        ' doubles. They are separate from NETVALUE_DISCOUNT at 1586 and its percentage at 1594.
        invoice.UNALLOCATED_NETVALUE_DISCOUNT = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1530))
        ' Line items are loaded last, so the loader receives a header with every field, FIRST_ITEM
        ' included, already set. With headerOnly the lineItems property is left untouched.
        If Not headerOnly Then
            invoice.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(invoice, Nothing)
        End If
        Return invoice
    End Function

    ''' <summary>
    ''' Maps one line of a ledger document. documentType comes from the caller and controls two
    ''' optional reads, so the same bytes can give different objects for different document types.
    ''' The money fields are consecutive doubles from 316 (tax rate) to 372 (base tax). The links to
    ''' neighbouring lines are the integers PREV_ITEM at 394 and NEXT_ITEM at 398.
    ''' </summary>
    Friend Function MapLineItem(fileRecord As Byte(), documentType As LedgerDocumentFunctions.SageDocumentType) As LineItemFunctions.LineItem
        Dim lineItem As New LineItemFunctions.LineItem
        lineItem.documentType = documentType
        lineItem.ADD_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 348))
        lineItem.BASE_FULL_NET = CDec(Sage50FileLayout.ReadDouble(fileRecord, 356))
        lineItem.BASE_NET = CDec(Sage50FileLayout.ReadDouble(fileRecord, 364))
        lineItem.BASE_NETVALUE_DISCOUNT = CDec(Sage50FileLayout.ReadDouble(fileRecord, 556))
        lineItem.BASE_TAX = CDec(Sage50FileLayout.ReadDouble(fileRecord, 372))
        lineItem.COMMENT_1 = Sage50FileLayout.ReadCp1252String(fileRecord, 92, 60).Trim
        lineItem.COMMENT_2 = Sage50FileLayout.ReadCp1252String(fileRecord, 153, 60).Trim
        lineItem.COST_CODE_ID = Sage50FileLayout.ReadInt32(fileRecord, 510)
        lineItem.DELIVERY_DATE = Sage50FileLayout.ReadDate(fileRecord, 287)
        lineItem.DEPT_NUMBER = Sage50FileLayout.ReadInt16(fileRecord, 390)
        lineItem.DESCRIPTION = Sage50FileLayout.ReadCp1252String(fileRecord, 31, 60).Trim
        ' DISCOUNT_RATE (271) and DISCOUNT_AMOUNT (279) are separate stored doubles. The amount is
        ' not recomputed from rate, price and quantity.
        lineItem.DISCOUNT_AMOUNT = CDec(Sage50FileLayout.ReadDouble(fileRecord, 279))
        lineItem.DISCOUNT_RATE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 271))
        lineItem.DUE_DATE = Sage50FileLayout.ReadDate(fileRecord, 538)
        lineItem.EXT_ORDER_LINE_REF = Sage50FileLayout.ReadInt32(fileRecord, 502)
        lineItem.EXT_ORDER_REF = Sage50FileLayout.ReadCp1252String(fileRecord, 471, 30).Trim
        ' FULL_NET_AMOUNT (324) and NET_AMOUNT (332) are both kept, but only NET_AMOUNT feeds
        ' grossAmount further down.
        lineItem.FULL_NET_AMOUNT = CDec(Sage50FileLayout.ReadDouble(fileRecord, 324))
        lineItem.FUND_NUMBER = Sage50FileLayout.ReadInt32(fileRecord, 534)
        lineItem.INVOICE_NUMBER = Sage50FileLayout.ReadInt32(fileRecord, 305)
        ' The negative-line flag is read only when the document type's enum value is 0. Other
        ' types leave it at its default.
        If documentType = 0 Then
            lineItem.IS_NEGATIVE_LINE = Sage50FileLayout.ReadUInt16(fileRecord, 576)
        End If
        ' ITEM_NUMBER is two bytes at 309 and 310, SERVICE_FLAG the byte at 311 and OFFSET the
        ' integer at 312. OFFSET decides whether service text is fetched.
        lineItem.ITEM_NUMBER = Sage50FileLayout.ReadInt16(fileRecord, 309)
        lineItem.ITEMID = Sage50FileLayout.ReadInt32(fileRecord, 540)
        lineItem.JOB_REFERENCE = Sage50FileLayout.ReadCp1252String(fileRecord, 402, 60).Trim
        lineItem.NET_AMOUNT = CDec(Sage50FileLayout.ReadDouble(fileRecord, 332))
        lineItem.NETVALUE_DISCOUNT = CDec(Sage50FileLayout.ReadDouble(fileRecord, 544))
        lineItem.NEXT_ITEM = Sage50FileLayout.ReadInt32(fileRecord, 398)
        lineItem.NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(fileRecord, 380, 8).Trim
        lineItem.OFFSET = Sage50FileLayout.ReadInt32(fileRecord, 312)
        lineItem.PREV_ITEM = Sage50FileLayout.ReadInt32(fileRecord, 394)
        lineItem.PROJECT_ID = Sage50FileLayout.ReadInt32(fileRecord, 506)
        ' The quantities are consecutive doubles: QTY_ORDER 223, QTY_ALLOCATED 231, QTY_DELIVERED
        ' 239 and QTY_DESPATCH 247, followed by UNIT_PRICE at 255.
        lineItem.QTY_ALLOCATED = CDec(Sage50FileLayout.ReadDouble(fileRecord, 231))
        lineItem.QTY_DELIVERED = CDec(Sage50FileLayout.ReadDouble(fileRecord, 239))
        lineItem.QTY_DESPATCH = CDec(Sage50FileLayout.ReadDouble(fileRecord, 247))
        lineItem.QTY_INTRASTAT_CONFIRMED = CDec(Sage50FileLayout.ReadDouble(fileRecord, 289))
        ' QTY_INVOICED is read only for purchase orders. Other document types leave it at its
        ' default.
        If documentType = LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER Then
            lineItem.QTY_INVOICED = CDec(Sage50FileLayout.ReadDouble(fileRecord, 463))
        End If
        lineItem.QTY_ORDER = CDec(Sage50FileLayout.ReadDouble(fileRecord, 223))
        lineItem.SERVICE_FLAG = fileRecord(311)
        lineItem.SERVICE_ITEM_LINES = Sage50FileLayout.ReadInt32(fileRecord, 287)
        lineItem.STOCK_CODE = Sage50FileLayout.ReadCp1252String(fileRecord, 0, 30).Trim
        lineItem.TAX_AMOUNT = CDec(Sage50FileLayout.ReadDouble(fileRecord, 340))
        lineItem.TAX_CODE = Sage50FileLayout.ReadInt16(fileRecord, 392)
        lineItem.TAX_FLAG = fileRecord(389)
        lineItem.TAX_RATE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 316))
        lineItem.UNIT_OF_SALE = Sage50FileLayout.ReadCp1252String(fileRecord, 214, 8).Trim
        lineItem.UNIT_PRICE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 255))
        ' Service item text is fetched only for a positive offset. Zero or a negative value leaves
        ' serviceItemText unset.
        If lineItem.OFFSET > 0 Then
            ' getServiceItemText is called once for each mapped line with a positive OFFSET, so
            ' mapping many service lines makes that many lookups.
            lineItem.serviceItemText = LineItemFunctions.LineItem.getServiceItemText(lineItem.OFFSET)
        End If
        ' Gross is rounded half to even on the Decimal sum. For example, 10.00 net + 2.005 tax
        ' gives 12.005, which rounds to 12.00.
        lineItem.grossAmount = Math.Round(lineItem.NET_AMOUNT + lineItem.TAX_AMOUNT, 2)
        ' Set unconditionally after grossAmount, so every object this method returns is marked
        ' True.
        lineItem.existsInAccounts = True
        Return lineItem
    End Function

    ''' <summary>
    ''' Maps a nominal account. accountRef serves only the guard; the stored reference then replaces
    ''' it. connectionMode is used only by the bank lookup near the end. The balance block has 15
    ''' doubles from 1039 (current, brought forward, twelve months, future). The credit and debit
    ''' blocks each have 14, and the prior years and budgets sit lower, from 93 to 668.
    ''' </summary>
    Friend Function MapNominalCode(fileRecord As Byte(), accountRef As String, connectionMode As ZenneRo.Constants.ConnectionMode) As NominalFunctions.NominalCode
        Dim nominal As New NominalFunctions.NominalCode
        nominal.ACCOUNT_REF = accountRef
        ' The guard checks the reference passed in. The next line then replaces it with the 8-byte
        ' reference stored in the record itself.
        If nominal.ACCOUNT_REF.Contains(CStr(Chr(255))) Or nominal.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        nominal.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(fileRecord, 0, 8).Trim
        ' CType from a byte to an enum does no validation. A stored value with no named member is
        ' kept as that number, not rejected.
        nominal.ACCOUNT_TYPE = CType(fileRecord(91), NominalFunctions.NominalAccountType)
        nominal.BALANCE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1039))
        nominal.BALANCE_BF = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1047))
        ' The twelve period balances are consecutive doubles from 1055. Credits start at 1167 and
        ' debits at 1279, each preceded by a brought-forward value and followed by a future value.
        nominal.BALANCE_MTH1 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1055))
        nominal.BALANCE_MTH2 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1063))
        nominal.BALANCE_MTH3 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1071))
        nominal.BALANCE_MTH4 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1079))
        nominal.BALANCE_MTH5 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1087))
        nominal.BALANCE_MTH6 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1095))
        nominal.BALANCE_MTH7 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1103))
        nominal.BALANCE_MTH8 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1111))
        nominal.BALANCE_MTH9 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1119))
        nominal.BALANCE_MTH10 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1127))
        nominal.BALANCE_MTH11 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1135))
        nominal.BALANCE_MTH12 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1143))
        nominal.BALANCE_FUTURE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1151))
        ' CREDIT_BF at 1159 is 112 bytes (14 doubles) after BALANCE_BF at 1047, and DEBIT_BF at
        ' 1271 is another 112 bytes on. So debit month m sits at 1279 + 8(m - 1), and DEBIT_MTH6
        ' is at 1319.
        nominal.CREDIT_BF = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1159))
        nominal.CREDIT_MTH1 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1167))
        nominal.CREDIT_MTH2 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1175))
        nominal.CREDIT_MTH3 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1183))
        nominal.CREDIT_MTH4 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1191))
        nominal.CREDIT_MTH5 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1199))
        nominal.CREDIT_MTH6 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1207))
        nominal.CREDIT_MTH7 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1215))
        nominal.CREDIT_MTH8 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1223))
        nominal.CREDIT_MTH9 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1231))
        nominal.CREDIT_MTH10 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1239))
        nominal.CREDIT_MTH11 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1247))
        nominal.CREDIT_MTH12 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1255))
        nominal.CREDIT_FUTURE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1263))
        nominal.DEBIT_BF = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1271))
        nominal.DEBIT_MTH1 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1279))
        nominal.DEBIT_MTH2 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1287))
        nominal.DEBIT_MTH3 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1295))
        nominal.DEBIT_MTH4 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1303))
        nominal.DEBIT_MTH5 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1311))
        nominal.DEBIT_MTH6 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1319))
        nominal.DEBIT_MTH7 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1327))
        nominal.DEBIT_MTH8 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1335))
        nominal.DEBIT_MTH9 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1343))
        nominal.DEBIT_MTH10 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1351))
        nominal.DEBIT_MTH11 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1359))
        nominal.DEBIT_MTH12 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1367))
        nominal.DEBIT_FUTURE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1375))
        ' NO_OF_SPLIT, FIRST_SPLIT and LAST_SPLIT are consecutive integers at 1383, 1387 and 1391,
        ' directly after DEBIT_FUTURE ends at 1382.
        nominal.NO_OF_SPLIT = Sage50FileLayout.ReadInt32(fileRecord, 1383)
        ' Prior-year months form five blocks of twelve doubles from offset 93. Month m of prior
        ' year y is at 93 + 96 * (y - 1) + 8 * (m - 1), so PRIOR_YR3_MTH1 is at 285. The budget
        ' months follow at 573.
        nominal.PRIOR_YR_MTH1 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 93))
        nominal.PRIOR_YR_MTH2 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 101))
        nominal.PRIOR_YR_MTH3 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 109))
        nominal.PRIOR_YR_MTH4 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 117))
        nominal.PRIOR_YR_MTH5 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 125))
        nominal.PRIOR_YR_MTH6 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 133))
        nominal.PRIOR_YR_MTH7 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 141))
        nominal.PRIOR_YR_MTH8 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 149))
        nominal.PRIOR_YR_MTH9 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 157))
        nominal.PRIOR_YR_MTH10 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 165))
        nominal.PRIOR_YR_MTH11 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 173))
        nominal.PRIOR_YR_MTH12 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 181))
        nominal.PRIOR_YR2_MTH1 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 189))
        nominal.PRIOR_YR2_MTH2 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 197))
        nominal.PRIOR_YR2_MTH3 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 205))
        nominal.PRIOR_YR2_MTH4 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 213))
        nominal.PRIOR_YR2_MTH5 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 221))
        nominal.PRIOR_YR2_MTH6 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 229))
        nominal.PRIOR_YR2_MTH7 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 237))
        nominal.PRIOR_YR2_MTH8 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 245))
        nominal.PRIOR_YR2_MTH9 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 253))
        nominal.PRIOR_YR2_MTH10 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 261))
        nominal.PRIOR_YR2_MTH11 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 269))
        nominal.PRIOR_YR2_MTH12 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 277))
        nominal.PRIOR_YR3_MTH1 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 285))
        nominal.PRIOR_YR3_MTH2 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 293))
        nominal.PRIOR_YR3_MTH3 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 301))
        nominal.PRIOR_YR3_MTH4 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 309))
        nominal.PRIOR_YR3_MTH5 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 317))
        nominal.PRIOR_YR3_MTH6 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 325))
        nominal.PRIOR_YR3_MTH7 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 333))
        nominal.PRIOR_YR3_MTH8 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 341))
        nominal.PRIOR_YR3_MTH9 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 349))
        nominal.PRIOR_YR3_MTH10 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 357))
        nominal.PRIOR_YR3_MTH11 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 365))
        nominal.PRIOR_YR3_MTH12 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 373))
        nominal.PRIOR_YR4_MTH1 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 381))
        nominal.PRIOR_YR4_MTH2 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 389))
        nominal.PRIOR_YR4_MTH3 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 397))
        nominal.PRIOR_YR4_MTH4 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 405))
        nominal.PRIOR_YR4_MTH5 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 413))
        nominal.PRIOR_YR4_MTH6 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 421))
        nominal.PRIOR_YR4_MTH7 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 429))
        nominal.PRIOR_YR4_MTH8 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 437))
        nominal.PRIOR_YR4_MTH9 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 445))
        nominal.PRIOR_YR4_MTH10 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 453))
        nominal.PRIOR_YR4_MTH11 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 461))
        nominal.PRIOR_YR4_MTH12 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 469))
        nominal.PRIOR_YR5_MTH1 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 477))
        nominal.PRIOR_YR5_MTH2 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 485))
        nominal.PRIOR_YR5_MTH3 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 493))
        nominal.PRIOR_YR5_MTH4 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 501))
        nominal.PRIOR_YR5_MTH5 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 509))
        nominal.PRIOR_YR5_MTH6 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 517))
        nominal.PRIOR_YR5_MTH7 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 525))
        nominal.PRIOR_YR5_MTH8 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 533))
        nominal.PRIOR_YR5_MTH9 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 541))
        nominal.PRIOR_YR5_MTH10 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 549))
        nominal.PRIOR_YR5_MTH11 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 557))
        nominal.PRIOR_YR5_MTH12 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 565))
        ' Budget month m sits at 573 + 8(m - 1), straight after PRIOR_YR5_MTH12 (565 to 572).
        ' BUDGET_MTH12 ends at 668.
        nominal.BUDGET_MTH1 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 573))
        nominal.BUDGET_MTH2 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 581))
        nominal.BUDGET_MTH3 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 589))
        nominal.BUDGET_MTH4 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 597))
        nominal.BUDGET_MTH5 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 605))
        nominal.BUDGET_MTH6 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 613))
        nominal.BUDGET_MTH7 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 621))
        nominal.BUDGET_MTH8 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 629))
        nominal.BUDGET_MTH9 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 637))
        nominal.BUDGET_MTH10 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 645))
        nominal.BUDGET_MTH11 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 653))
        nominal.BUDGET_MTH12 = CDec(Sage50FileLayout.ReadDouble(fileRecord, 661))
        nominal.FIRST_SPLIT = Sage50FileLayout.ReadInt32(fileRecord, 1387)
        nominal.LAST_SPLIT = Sage50FileLayout.ReadInt32(fileRecord, 1391)
        ' NAME is bytes 9 to 68. INACTIVE_FLAG is the single byte at 779, past the end of the
        ' budget block.
        nominal.NAME = Sage50FileLayout.ReadCp1252String(fileRecord, 9, 60).Trim
        nominal.INACTIVE_FLAG = fileRecord(779)
        ' The bank record is looked up only for bank-type accounts. It is keyed on the reference
        ' read from the record and uses the caller's connection mode.
        If nominal.ACCOUNT_TYPE = NominalFunctions.NominalAccountType.sdoTypeBank Then
            ' findByAccountRef receives the reference read from the record, not accountRef, plus
            ' True as its third argument. Any exception it throws propagates, and no nominal is
            ' returned.
            nominal.bankRecord = BankFunctions.BankCode.findByAccountRef(nominal.ACCOUNT_REF, connectionMode, True)
        End If
        ' The new_ fields are copied from values already set, including the reference read from
        ' the record.
        nominal.new_ACCOUNT_REF = nominal.ACCOUNT_REF
        nominal.new_NAME = nominal.NAME
        nominal.new_INACTIVE_FLAG = nominal.INACTIVE_FLAG
        Return nominal
    End Function

    ''' <summary>
    ''' Maps one price entry for a reference supplied by the caller. value (85) and storedPrice (93)
    ''' are separate doubles and both are kept. The rounder settings are stored but not applied
    ''' here: method byte 101, direction byte 102, multiple-of double 103 and adjustment double 111.
    ''' </summary>
    Friend Function MapPrice(fileRecord As Byte(), reference As String) As Price
        Dim priceRecord As New Price
        priceRecord.reference = reference
        If priceRecord.reference.Contains(CStr(Chr(255))) Or priceRecord.reference.Equals(StringTable.GetString(-54304482)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        ' The three enum casts in this method accept any byte value unchecked, including values
        ' with no named member.
        priceRecord.discountType = CType(fileRecord(81), Price.DiscountAppType)
        ' extRef is 8 bytes (41 to 48) and stockCode 30 bytes (50 to 79). The price type byte at
        ' 40 sits just before them.
        priceRecord.extRef = Sage50FileLayout.ReadCp1252String(fileRecord, 41, 8).Trim
        priceRecord.rounderAdjustment = CDec(Sage50FileLayout.ReadDouble(fileRecord, 111))
        priceRecord.rounderDirection = CType(fileRecord(102), PriceFunctions.RounderDirection)
        priceRecord.rounderMethod = CType(fileRecord(101), PriceFunctions.RounderMethod)
        priceRecord.rounderMultipleOf = CDec(Sage50FileLayout.ReadDouble(fileRecord, 103))
        priceRecord.stockCode = Sage50FileLayout.ReadCp1252String(fileRecord, 50, 30).Trim
        priceRecord.storedPrice = CDec(Sage50FileLayout.ReadDouble(fileRecord, 93))
        priceRecord.type = CType(fileRecord(40), PriceFunctions.PriceListType)
        priceRecord.value = CDec(Sage50FileLayout.ReadDouble(fileRecord, 85))
        Return priceRecord
    End Function

    ''' <summary>
    ''' Maps a price list header: type byte 0, name 10 to 69, currency byte 71 and the static-price
    ''' flag byte 72. The reference comes from the caller and is only checked, never read from the
    ''' record.
    ''' </summary>
    Friend Function MapPriceList(fileRecord As Byte(), reference As String) As PriceList
        Dim priceListRecord As New PriceList
        priceListRecord.reference = reference
        If priceListRecord.reference.Contains(CStr(Chr(255))) Or priceListRecord.reference.Equals(StringTable.GetString(-54304482)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        priceListRecord.currency = fileRecord(71)
        ' Only a byte of exactly 1 counts as true; 2 or any other nonzero value gives False.
        priceListRecord.hasStaticPrices = fileRecord(72) = 1
        priceListRecord.name = Sage50FileLayout.ReadCp1252String(fileRecord, 10, 60).Trim
        priceListRecord.type = CType(fileRecord(0), PriceFunctions.PriceListType)
        Return priceListRecord
    End Function

    ''' <summary>
    ''' Maps a product, then fills its bill-of-materials components and five discount tables. The
    ''' stock code comes from the caller. Fixed fields are read first, then the component loop, then
    ''' the discount loop, and fullyLoaded is set last. After the item-type byte at 3870, two-byte
    ''' integers pack from 3871: department, tax code 3873, assembly level 3875, link level 3877 and
    ''' category 3879.
    ''' </summary>
    Friend Function MapProduct(fileRecord As Byte(), stockCode As String) As ProductFunctions.ProductCode
        Dim product As New ProductFunctions.ProductCode
        product.STOCK_CODE = stockCode
        ' Same guard as the account mappers, but it compares against a different string-table
        ' entry.
        If product.STOCK_CODE.Contains(CStr(Chr(255))) Or product.STOCK_CODE.Equals(StringTable.GetString(-54524460)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        product.ASSEMBLY_LEVEL = Sage50FileLayout.ReadInt16(fileRecord, 3875)
        product.AVERAGE_COST_PRICE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 5648))
        product.CUSTOM_1 = Sage50FileLayout.ReadCp1252String(fileRecord, 4149, 60).Trim
        product.CUSTOM_2 = Sage50FileLayout.ReadCp1252String(fileRecord, 4210, 60).Trim
        product.CUSTOM_3 = Sage50FileLayout.ReadCp1252String(fileRecord, 4271, 60).Trim
        product.DEPT_NUMBER = Sage50FileLayout.ReadInt16(fileRecord, 3871)
        product.DESCRIPTION = Sage50FileLayout.ReadCp1252String(fileRecord, 31, 60).Trim
        product.INACTIVE_FLAG = fileRecord(5514)
        ' The item type byte is stored as decimal text; byte 3 becomes "3".
        product.ITEM_TYPE = CStr(fileRecord(3870))
        product.LINK_LEVEL = Sage50FileLayout.ReadInt16(fileRecord, 3877)
        product.LAST_PURCHASE_PRICE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 5648))
        product.LOCATION = Sage50FileLayout.ReadCp1252String(fileRecord, 136, 16).Trim
        product.NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(fileRecord, 101, 8).Trim
        product.PURCHASE_NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(fileRecord, 5426, 8).Trim
        product.PURCHASE_REF = Sage50FileLayout.ReadCp1252String(fileRecord, 110, 8).Trim
        ' The stock quantities and sales price are assigned from the doubles without CDec.
        ' QTY_IN_STOCK 5664, QTY_ON_ORDER 5672 and QTY_ALLOCATED 5680 are consecutive.
        product.QTY_ALLOCATED = Sage50FileLayout.ReadDouble(fileRecord, 5680)
        product.QTY_IN_STOCK = Sage50FileLayout.ReadDouble(fileRecord, 5664)
        product.QTY_ON_ORDER = Sage50FileLayout.ReadDouble(fileRecord, 5672)
        product.SALES_PRICE = Sage50FileLayout.ReadDouble(fileRecord, 1734)
        product.STOCK_CAT = Sage50FileLayout.ReadInt16(fileRecord, 3879)
        product.SUPPLIER_PART_NUMBER = Sage50FileLayout.ReadCp1252String(fileRecord, 119, 16).Trim
        product.TAX_CODE = Sage50FileLayout.ReadInt16(fileRecord, 3873)
        product.UNIT_OF_SALE = Sage50FileLayout.ReadCp1252String(fileRecord, 92, 8).Trim
        If product.components Is Nothing Then
            product.components = New Dictionary(Of Integer, ProductFunctions.BomComponent)
        End If
        ' isBom is reset to False before the loop, so its final value reflects only the slots read
        ' in this call.
        product.isBom = False
        Dim componentCode As String
        ' Up to 50 component slots are read. The code for slot i is 30 bytes at 153 + 31 * (i -
        ' 1), and its quantity double is at 2550 + 8 * (i - 1), so slot 3 reads its code at 215
        ' and its quantity at 2566. The loop stops at the first blank code, so slots after a gap
        ' are never read.
        For componentIndex As Integer = 1 To 50
            ' For slot 50, the code is read at 153 + 49 * 31 = 1672 and ends at 1701, and its
            ' quantity is at 2550 + 49 * 8 = 2942.
            componentCode = Sage50FileLayout.ReadCp1252String(fileRecord, 153 + (componentIndex - 1) * 31, 30).Trim
            If componentCode = String.Empty Then
                Exit For
            End If
            ' A slot's quantity is read only after its code is found non-blank, so a blank code
            ' stops both reads for that slot.
            Dim componentQuantity As Decimal = CDec(Sage50FileLayout.ReadDouble(fileRecord, 2550 + (componentIndex - 1) * 8))
            ' Dictionary.Add throws ArgumentException if the index is already present, so
            ' components must not already hold entries keyed 1 to 50.
            product.components.Add(componentIndex, New ProductFunctions.BomComponent(componentCode, componentQuantity))
            ' isBom becomes True once any component is found. A product whose first slot is blank
            ' stays False.
            If Not product.isBom AndAlso componentCode <> String.Empty Then
                product.isBom = True
            End If
        Next
        Dim tableName As String
        Dim breakIndex As Integer
        ' Five discount tables named "A" to "E" (Chr(65) to Chr(69)), each with ten breaks. Break
        ' b of table t uses index (t - 1) * 10 + b - 1, with its quantity at 1750 + 8 * index and
        ' its value at 2150 + 8 * index. Table C break 4 is index 23, so the quantity is at 1934
        ' and the value at 2334. The 50 quantities end exactly where the values begin, and the
        ' values end at 2550, where component quantities start.
        For tableIndex As Integer = 1 To 5
            ' Chr(64 + 1) is "A" and Chr(64 + 5) is "E". Each table is added before its ten breaks
            ' are set under the same name.
            tableName = CStr(Chr(64 + tableIndex))
            product.addDiscountTable(tableName)
            For breakNumber As Integer = 1 To 10
                breakIndex = (tableIndex - 1) * 10 + breakNumber - 1
                ' Break quantities and values stay as Double. Unlike most amounts in this module,
                ' they do not pass through CDec, so NaN or infinity here does not throw.
                Dim breakQuantity As Double = Sage50FileLayout.ReadDouble(fileRecord, 1750 + 8 * breakIndex)
                Dim breakValue As Double = Sage50FileLayout.ReadDouble(fileRecord, 2150 + 8 * breakIndex)
                ' Each break is passed with its 1-based number within its table, not the flat
                ' index. Table B break 1 is index 10 in the file but break 1 in this call.
                product.setDiscountBreak(tableName, breakNumber, breakQuantity, breakValue)
            Next
        Next
        ' The new_ fields are copied only after the originals are set, so they start equal to the
        ' loaded values.
        product.new_STOCK_CODE = product.STOCK_CODE
        product.new_DESCRIPTION = product.DESCRIPTION
        product.new_INACTIVE_FLAG = product.INACTIVE_FLAG
        ' Set last, after the component and discount tables are filled.
        product.fullyLoaded = True
        Return product
    End Function

    ''' <summary>
    ''' Maps a project record and resolves its status through a separate lookup. The text fields are
    ''' reference 4 to 15, name 17 to 76, description 86 to 340, customer reference 342 to 349,
    ''' order number 351 to 380, addresses from 505 and contact 810 to 839. The status id is the
    ''' integer at 78, followed directly by the two-byte start and end dates at 82 and 84.
    ''' </summary>
    Friend Function MapProject(fileRecord As Byte()) As ProjectFunctions.Project
        Dim project As New ProjectFunctions.Project
        project.Reference = Sage50FileLayout.ReadCp1252String(fileRecord, 4, 12).Trim
        project.Name = Sage50FileLayout.ReadCp1252String(fileRecord, 17, 60).Trim
        project.ProjectID = Sage50FileLayout.ReadInt32(fileRecord, 0)
        project.CustomerReference = Sage50FileLayout.ReadCp1252String(fileRecord, 342, 8).Trim
        project.Description = Sage50FileLayout.ReadCp1252String(fileRecord, 86, 255).Trim
        project.OrderNumber = Sage50FileLayout.ReadCp1252String(fileRecord, 351, 30).Trim
        project.StartDate = Sage50FileLayout.ReadDate(fileRecord, 82)
        project.EndDate = Sage50FileLayout.ReadDate(fileRecord, 84)
        ' The cost and billing figures are separate doubles: billed net 1172, billed VAT 1180,
        ' total budget 1212, actual cost 1230 and committed cost 1258. None is derived from
        ' another here.
        project.ActualCost = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1230))
        project.CommittedCost = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1258))
        project.TotalBudget = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1212))
        project.BilledNet = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1172))
        project.BilledVAT = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1180))
        project.Address1 = Sage50FileLayout.ReadCp1252String(fileRecord, 505, 60).Trim
        project.Address2 = Sage50FileLayout.ReadCp1252String(fileRecord, 566, 60).Trim
        project.Address3 = Sage50FileLayout.ReadCp1252String(fileRecord, 627, 60).Trim
        project.Address4 = Sage50FileLayout.ReadCp1252String(fileRecord, 688, 60).Trim
        project.Address5 = Sage50FileLayout.ReadCp1252String(fileRecord, 749, 60).Trim
        project.Contact = Sage50FileLayout.ReadCp1252String(fileRecord, 810, 30).Trim
        Dim statusId As Integer = Sage50FileLayout.ReadInt32(fileRecord, 78)
        ' A negative status id skips the lookup and leaves the three status fields at their
        ' defaults.
        If statusId >= 0 Then
            ' The lookup runs for every project with a status id of zero or above, so id 0 is
            ' looked up like any other.
            Dim status As ProjectStatus = ProjectStatus.getProjectStatusById(statusId)
            project.StatusName = status.name
            project.StatusReference = status.reference
            project.StatusPostings = status.allowPostings
        End If
        Return project
    End Function

    ''' <summary>
    ''' Maps a status record: integer id at 0, 15-byte reference at 4 to 18, 30-byte name at 20 to
    ''' 49 and a two-byte posting flag at 53. It is read in one initializer, so a failure leaves no
    ''' partial object.
    ''' </summary>
    Friend Function MapProjectStatus(fileRecord As Byte()) As ProjectStatus
        ' allowPostings is True for any nonzero stored value.
        Return New ProjectStatus With {
            .id = Sage50FileLayout.ReadInt32(fileRecord, 0),
            .reference = Sage50FileLayout.ReadCp1252String(fileRecord, 4, 15).Trim,
            .name = Sage50FileLayout.ReadCp1252String(fileRecord, 20, 30).Trim,
            .allowPostings = Sage50FileLayout.ReadUInt16(fileRecord, 53) <> 0
        }
    End Function

    ''' <summary>
    ''' Maps a time entry into a transaction object. Bytes 0 to 3 are not read. The layout is type
    ''' byte 4, reference 5 to 34, details 36 to 95 and the resource integer 97 to 100, then
    ''' quantity and rate doubles at 101 and 109.
    ''' </summary>
    Friend Function MapTimeEntry(fileRecord As Byte()) As SageTransaction
        Dim entry As New SageTransaction
        entry.Details = Sage50FileLayout.ReadCp1252String(fileRecord, 36, 60).Trim
        entry.Quantity = CDec(Sage50FileLayout.ReadDouble(fileRecord, 101))
        entry.Rate = CDec(Sage50FileLayout.ReadDouble(fileRecord, 109))
        entry.Reference = Sage50FileLayout.ReadCp1252String(fileRecord, 5, 30).Trim
        entry.Resource = Sage50FileLayout.ReadInt32(fileRecord, 97)
        ' Byte 4 holds the type, which is mapped through the same table as header and split
        ' records.
        entry.Type = fileRecord(4)
        Dim typeLabel As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(entry.Type)
        entry.TypeMnemonic = typeLabel.type
        entry.typeName = typeLabel.name
        ' Amount is computed here, not read from the record. For example, 7.5 hours at 40.00 gives
        ' 300.00, exact in Decimal.
        entry.Amount = entry.Quantity * entry.Rate
        Return entry
    End Function

    ''' <summary>
    ''' Reads integers at 4 (audit trail id), 8 (stock transaction id), 12 (project) and 16 (cost
    ''' code), and a two-byte date at 24. Bytes 0 to 3 and 20 to 23 are not read.
    ''' </summary>
    Friend Function MapProjectTransaction(fileRecord As Byte()) As ProjectTransaction
        Return New ProjectTransaction With {
            .AuditTrailID = Sage50FileLayout.ReadInt32(fileRecord, 4),
            .StockTranID = Sage50FileLayout.ReadInt32(fileRecord, 8),
            .CostCode = Sage50FileLayout.ReadInt32(fileRecord, 16),
            .transactionDate = Sage50FileLayout.ReadDate(fileRecord, 24),
            .Project = Sage50FileLayout.ReadInt32(fileRecord, 12)
        }
    End Function

    ''' <summary>
    ''' Maps a purchase order header and, unless headerOnly is True, its line items. documentType is
    ''' set first, so the order passed to loadLineItemsForLedgerDocument already carries
    ''' PURCHASE_ORDER; MapLineItem reads QTY_INVOICED only for that type. Most offsets match
    ''' MapSalesInvoice. Fields only this mapper reads include consignment 1387, courier 1418,
    ''' project id 1548 and cost code id 1552.
    ''' </summary>
    Friend Function MapPurchaseOrder(orderNumber As Integer, fileRecord As Byte(), headerOnly As Boolean) As PurchaseOrderFunctions.PurchaseOrder
        Dim order As New PurchaseOrderFunctions.PurchaseOrder
        order.documentType = LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER
        ' The purchase order number is held as text, while MapSalesOrder stores its number as an
        ' integer.
        order.ORDER_NUMBER = CStr(orderNumber)
        order.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(fileRecord, 4, 8).Trim
        order.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(fileRecord, 74, 60).Trim
        order.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(fileRecord, 135, 60).Trim
        order.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(fileRecord, 196, 60).Trim
        order.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(fileRecord, 257, 60).Trim
        order.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(fileRecord, 318, 60).Trim
        order.AMOUNT_PREPAID = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1277))
        order.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(fileRecord, 1943, 30).Trim
        order.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(fileRecord, 1974, 30).Trim
        order.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(fileRecord, 2005, 30).Trim
        order.BASE_AMOUNT_PAID = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1333))
        order.BASE_CARR_NET = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1341))
        order.BASE_CARR_TAX = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1349))
        order.BASE_SETT_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1325))
        order.BASE_TOT_NET = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1309))
        order.BASE_TOT_TAX = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1317))
        order.CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(fileRecord, 1373)
        order.CARR_NET = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1285))
        order.CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(fileRecord, 1162, 8).Trim
        order.CARR_TAX = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1293))
        order.CARR_TAX_CODE = Sage50FileLayout.ReadInt16(fileRecord, 1371)
        ' The consignment field is 30 bytes (1387 to 1416), followed by the two-byte COURIER at
        ' 1418.
        order.CONSIGNMENT_REF = Sage50FileLayout.ReadCp1252String(fileRecord, 1387, 30)
        order.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(fileRecord, 745, 30).Trim
        order.COST_CODE_ID = Sage50FileLayout.ReadInt32(fileRecord, 1552)
        order.COURIER = Sage50FileLayout.ReadInt16(fileRecord, 1418)
        order.CURRENCYID = fileRecord(1420)
        order.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(fileRecord, 440, 60).Trim
        order.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(fileRecord, 501, 60).Trim
        order.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(fileRecord, 562, 60).Trim
        order.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(fileRecord, 623, 60).Trim
        order.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(fileRecord, 684, 60).Trim
        order.DELIVERY_DATE = Sage50FileLayout.ReadDate(fileRecord, 1369)
        order.DELETED_FLAG = Sage50FileLayout.ReadInt16(fileRecord, 1458)
        order.DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(fileRecord, 379, 60).Trim
        order.DISCOUNT_TYPE = fileRecord(1251)
        order.DUE_DATE = Sage50FileLayout.ReadDate(fileRecord, 1369)
        order.EURO_GROSS = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1422))
        order.EURO_RATE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1430))
        order.EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(fileRecord, 1454)
        order.FIRST_ITEM = Sage50FileLayout.ReadInt32(fileRecord, 1383)
        order.FOREIGN_GROSS = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1438))
        order.FOREIGN_RATE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1446))
        order.GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(fileRecord, 1377)
        order.INTRASTAT_STATUS = Sage50FileLayout.ReadInt16(fileRecord, 2210)
        order.INVOICE_NUMBER = Sage50FileLayout.ReadCp1252String(fileRecord, 787, 7).Trim
        order.ITEMS_NET = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1253))
        order.ITEMS_TAX = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1261))
        order.NAME = Sage50FileLayout.ReadCp1252String(fileRecord, 13, 60).Trim
        order.NOTES_1 = Sage50FileLayout.ReadCp1252String(fileRecord, 948, 60).Trim
        order.NOTES_2 = Sage50FileLayout.ReadCp1252String(fileRecord, 1009, 60).Trim
        order.NOTES_3 = Sage50FileLayout.ReadCp1252String(fileRecord, 1070, 60).Trim
        ' ORDER_DATE at 1365 is the same position that MapSalesInvoice reads as INVOICE_DATE.
        order.ORDER_DATE = Sage50FileLayout.ReadDate(fileRecord, 1365)
        order.ORDER_TYPE = fileRecord(1250)
        order.PAYMENT_REF = Sage50FileLayout.ReadCp1252String(fileRecord, 1131, 30).Trim
        order.PAYMENT_TYPE = fileRecord(1252)
        order.POSTED_CODE = fileRecord(2208)
        order.PRINTED_CODE = fileRecord(2207)
        ' PROJECT_ID (1548) and COST_CODE_ID (1552) are adjacent integers.
        order.PROJECT_ID = Sage50FileLayout.ReadInt32(fileRecord, 1548)
        ' These OA dates are not wrapped, so a read failure here propagates to the caller.
        order.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(fileRecord, 2228)
        order.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(fileRecord, 2236)
        order.SETTLEMENT_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1269))
        order.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(fileRecord, 1367)
        order.STATUS = fileRecord(2209)
        order.SUPP_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1301))
        order.SUPP_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(fileRecord, 856, 60).Trim
        order.SUPP_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(fileRecord, 917, 30).Trim
        order.TAKEN_BY = Sage50FileLayout.ReadCp1252String(fileRecord, 795, 60).Trim
        ' The gross total covers item net and tax only; carriage is not added. Items of 100.00 net
        ' and 20.00 tax give 120.00 whatever CARR_NET holds.
        order.grossTotal = order.ITEMS_NET + order.ITEMS_TAX
        ' Lines are loaded only after every header field, including grossTotal, is set.
        If Not headerOnly Then
            order.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(order, Nothing)
        End If
        Return order
    End Function

    ''' <summary>
    ''' Maps an import record keyed by an 11-byte reference (0 to 10) that is read from the record
    ''' and then checked. Address lines run from 106 to 350 in 61-byte steps. Analysis fields 1, 3,
    ''' 4 and 5 continue the same stride from 411, followed by stock code 655, job reference 716 and
    ''' taken-by 777. The record number is the integer at 1476.
    ''' </summary>
    Friend Function MapCompanyRecord(fileRecord As Byte()) As ImportHelpers.ImportRecord
        Dim record As New ImportHelpers.ImportRecord
        record.AccountReference = Sage50FileLayout.ReadCp1252String(fileRecord, 0, 11).Trim
        ' The guard here checks the 11-byte reference read from the record, against a string-table
        ' entry of its own.
        If record.AccountReference.Contains(CStr(Chr(255))) Or record.AccountReference.Equals(StringTable.GetString(-54102024)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        record.Name = Sage50FileLayout.ReadCp1252String(fileRecord, 97, 8).Trim
        record.Analysis2 = Sage50FileLayout.ReadCp1252String(fileRecord, 949, 60).Trim
        record.Address1 = Sage50FileLayout.ReadCp1252String(fileRecord, 106, 60).Trim
        record.Address2 = Sage50FileLayout.ReadCp1252String(fileRecord, 167, 60).Trim
        record.Address3 = Sage50FileLayout.ReadCp1252String(fileRecord, 228, 60).Trim
        record.Address4 = Sage50FileLayout.ReadCp1252String(fileRecord, 289, 60).Trim
        record.Address5 = Sage50FileLayout.ReadCp1252String(fileRecord, 350, 60).Trim
        record.Analysis1 = Sage50FileLayout.ReadCp1252String(fileRecord, 411, 60).Trim
        record.Analysis3 = Sage50FileLayout.ReadCp1252String(fileRecord, 472, 60).Trim
        record.Analysis4 = Sage50FileLayout.ReadCp1252String(fileRecord, 533, 60).Trim
        record.Analysis5 = Sage50FileLayout.ReadCp1252String(fileRecord, 594, 60).Trim
        record.StockCode = Sage50FileLayout.ReadCp1252String(fileRecord, 655, 60).Trim
        record.JobReference = Sage50FileLayout.ReadCp1252String(fileRecord, 716, 60).Trim
        record.TakenBy = Sage50FileLayout.ReadCp1252String(fileRecord, 777, 60).Trim
        ' The record number is a 4-byte integer at 1476, set through SetRecordNumber rather than a
        ' property.
        record.SetRecordNumber(Sage50FileLayout.ReadInt32(fileRecord, 1476))
        Return record
    End Function

    ''' <summary>
    ''' Maps a sales order header on the same layout as MapSalesInvoice and, unless headerOnly is
    ''' True, its line items. Fields only this mapper reads include the two-byte quote expiry date
    ''' at 1556, the two-byte quote status at 1558 and the 9-byte DUNS number at 1576 to 1584.
    ''' </summary>
    Friend Function MapSalesOrder(orderNumber As Integer, fileRecord As Byte(), headerOnly As Boolean) As SalesOrderFunctions.SalesOrder
        Dim order As New SalesOrderFunctions.SalesOrder
        order.documentType = LedgerDocumentFunctions.SageDocumentType.SALES_ORDER
        ' orderNumber is stored exactly as given, and nothing from the record is compared with it.
        order.ORDER_NUMBER = orderNumber
        order.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(fileRecord, 4, 8).Trim
        order.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(fileRecord, 74, 60).Trim
        order.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(fileRecord, 135, 60).Trim
        order.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(fileRecord, 196, 60).Trim
        order.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(fileRecord, 257, 60).Trim
        order.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(fileRecord, 318, 60).Trim
        order.AMOUNT_PREPAID = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1277))
        order.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(fileRecord, 1943, 30).Trim
        order.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(fileRecord, 1974, 30).Trim
        order.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(fileRecord, 2005, 30).Trim
        order.BANK_CODE = Sage50FileLayout.ReadCp1252String(fileRecord, 1171, 8).Trim
        order.BASE_AMOUNT_PAID = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1333))
        order.BASE_CARR_NET = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1341))
        order.BASE_CARR_TAX = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1349))
        order.BASE_NETVALUE_DISCOUNT = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1785))
        order.BASE_SETT_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1325))
        order.BASE_TOT_NET = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1309))
        order.BASE_TOT_TAX = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1317))
        order.CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(fileRecord, 1373)
        order.CARR_NET = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1285))
        order.CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(fileRecord, 1162, 8).Trim
        order.CARR_TAX = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1293))
        order.CARR_TAX_CODE = Sage50FileLayout.ReadInt16(fileRecord, 1371)
        order.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(fileRecord, 745, 30).Trim
        order.CURRENCYID = fileRecord(1420)
        order.CUST_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1301))
        order.CUST_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(fileRecord, 856, 60).Trim
        order.CUST_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(fileRecord, 917, 30).Trim
        order.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(fileRecord, 440, 60).Trim
        order.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(fileRecord, 501, 60).Trim
        order.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(fileRecord, 562, 60).Trim
        order.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(fileRecord, 623, 60).Trim
        order.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(fileRecord, 684, 60).Trim
        order.DELETED_FLAG = Sage50FileLayout.ReadInt16(fileRecord, 1458)
        order.DELIVERY_DATE = Sage50FileLayout.ReadDate(fileRecord, 1369)
        order.DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(fileRecord, 379, 60).Trim
        order.DISCOUNT_COMMENT1 = Sage50FileLayout.ReadCp1252String(fileRecord, 1663, 60).Trim
        order.DISCOUNT_COMMENT2 = Sage50FileLayout.ReadCp1252String(fileRecord, 1724, 60).Trim
        order.DISCOUNT_TYPE = fileRecord(1251)
        order.DUE_DATE = Sage50FileLayout.ReadDate(fileRecord, 1369)
        order.DUNS_NUMBER = Sage50FileLayout.ReadCp1252String(fileRecord, 1576, 9).Trim
        order.EURO_GROSS = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1422))
        order.EURO_RATE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1430))
        order.EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(fileRecord, 1454)
        order.FIRST_ITEM = Sage50FileLayout.ReadInt32(fileRecord, 1383)
        order.FOREIGN_GROSS = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1438))
        order.FOREIGN_RATE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1446))
        order.INTRASTAT_STATUS = Sage50FileLayout.ReadInt16(fileRecord, 2210)
        order.INVOICE_NUMBER = Sage50FileLayout.ReadCp1252String(fileRecord, 787, 7).Trim
        order.GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(fileRecord, 1377)
        order.ITEMS_NET = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1253))
        order.ITEMS_TAX = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1261))
        order.LAST_NETVALUE_DISCOUNT = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1538))
        order.NAME = Sage50FileLayout.ReadCp1252String(fileRecord, 13, 60).Trim
        order.NETVALUE_DESCRIPTION = Sage50FileLayout.ReadCp1252String(fileRecord, 1602, 60).Trim
        order.NETVALUE_DISCOUNT = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1586))
        order.NETVALUE_DISCOUNT_PERCENT = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1594))
        order.NOTES_1 = Sage50FileLayout.ReadCp1252String(fileRecord, 948, 60).Trim
        order.NOTES_2 = Sage50FileLayout.ReadCp1252String(fileRecord, 1009, 60).Trim
        order.NOTES_3 = Sage50FileLayout.ReadCp1252String(fileRecord, 1070, 60).Trim
        order.ORDER_DATE = Sage50FileLayout.ReadDate(fileRecord, 1365)
        order.ORDER_TYPE = fileRecord(1250)
        order.PAYMENT_REF = Sage50FileLayout.ReadCp1252String(fileRecord, 1131, 30).Trim
        order.PAYMENT_TAX_CODE = Sage50FileLayout.ReadInt16(fileRecord, 1526)
        order.PAYMENT_TYPE = fileRecord(1252)
        order.PRINTED_CODE = fileRecord(2207)
        order.QUOTE_EXPIRY = Sage50FileLayout.ReadDate(fileRecord, 1556)
        order.QUOTE_STATUS = Sage50FileLayout.ReadInt16(fileRecord, 1558)
        ' These OA dates are not wrapped, so a read failure propagates to the caller.
        order.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(fileRecord, 2228)
        order.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(fileRecord, 2236)
        order.SEND_VIA_EMAIL = fileRecord(1574)
        order.SETTLEMENT_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1269))
        order.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(fileRecord, 1367)
        order.STATUS = fileRecord(2209)
        order.TAKEN_BY = Sage50FileLayout.ReadCp1252String(fileRecord, 795, 60).Trim
        order.UNALLOCATED_NETVALUE_DISCOUNT = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1530))
        ' As in MapPurchaseOrder, carriage is excluded: 100.00 + 20.00 = 120.00.
        order.grossTotal = order.ITEMS_NET + order.ITEMS_TAX
        ' Lines are loaded only after every header field, including grossTotal, is set.
        If Not headerOnly Then
            order.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(order, Nothing)
        End If
        Return order
    End Function

    ''' <summary>
    ''' Reads the single setup record and publishes it through setSetupData. It opens the SETUP
    ''' file, takes the first record and fills a new SetupData from fixed offsets. Information log
    ''' entries 27000, 27001 and 27002 are written before the open, after the open and after the
    ''' store.
    ''' </summary>
    Friend Sub ImportSetupData()

        Dim setupRecord As New SetupDataFunctions.SetupData

        ' These log entries bracket the file open and the parse, so the last one written shows how
        ' far the import got.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102038), 27000, 27, 0)

        Dim records As List(Of Byte())
        ' If OpenRecords throws, the 27001 entry is never written, so the log stops at 27000.
        records = RecordFile.OpenRecords(StringTable.GetString(-54349602), Sage50FileLayout.Sage50AccountsDtaFile.SETUP, -1, -1)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102072), 27001, 27, 0)

        ' Only the first record is used. An empty list throws ArgumentOutOfRangeException here,
        ' and Nothing throws NullReferenceException.
        Dim fileBytesForSetupDataRecord As Byte() = records(0)

        ' The company name is 60 bytes (3 to 62), after the version byte at 0. The five address
        ' lines follow from 64 to 367, 61 bytes apart.
        setupRecord.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(fileBytesForSetupDataRecord, 64, 60).Trim
        setupRecord.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(fileBytesForSetupDataRecord, 125, 60).Trim
        setupRecord.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(fileBytesForSetupDataRecord, 186, 60).Trim
        setupRecord.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(fileBytesForSetupDataRecord, 247, 60).Trim
        setupRecord.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(fileBytesForSetupDataRecord, 308, 60).Trim
        ' CShort of a UInt16 throws OverflowException for stored values above 32767 while integer
        ' overflow checks are on.
        setupRecord.ALLOW_NEGATIVE_STOCK = CShort(Sage50FileLayout.ReadUInt16(fileBytesForSetupDataRecord, 4768))
        setupRecord.BASE_CURRENCY = Sage50FileLayout.ReadInt16(fileBytesForSetupDataRecord, 4766)
        ' Budgeting type 10790, charity flag 10684, flat-rate VAT double 11610, closed-ledger flag
        ' 11717 and its check date 11721 lie far beyond the other settings. A record shorter than
        ' 11718 bytes fails at the direct read of byte 11717.
        setupRecord.BUDGETING_TYPE = Sage50FileLayout.ReadInt16(fileBytesForSetupDataRecord, 10790)
        setupRecord.CHARITY_ENABLED = fileBytesForSetupDataRecord(10684)
        setupRecord.CLOSED_LEDGER_CHECK_DATE = Sage50FileLayout.ReadDate(fileBytesForSetupDataRecord, 11721)
        setupRecord.CLOSED_LEDGER_DATE_CONTROL_ENABLED = fileBytesForSetupDataRecord(11717)
        setupRecord.COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(fileBytesForSetupDataRecord, 6367, 2).Trim
        setupRecord.DEFAULT_CHART = Sage50FileLayout.ReadInt16(fileBytesForSetupDataRecord, 1055)
        setupRecord.DEPARTMENTS_LABEL = Sage50FileLayout.ReadCp1252String(fileBytesForSetupDataRecord, 4925, 10).Trim
        setupRecord.E_MAIL = Sage50FileLayout.ReadCp1252String(fileBytesForSetupDataRecord, 4188, 255).Trim
        ' FINYEAR_MONTH is one byte at 1057 and FINYEAR_YEAR a two-byte integer at 1058 and 1059.
        ' Both are stored as read, with no range check on the month.
        setupRecord.FINYEAR_MONTH = fileBytesForSetupDataRecord(1057)
        setupRecord.FINYEAR_YEAR = Sage50FileLayout.ReadInt16(fileBytesForSetupDataRecord, 1058)
        setupRecord.FLAT_RATE_VAT_PERCENT = CDec(Sage50FileLayout.ReadDouble(fileBytesForSetupDataRecord, 11610))
        ' The invoice analysis labels are 10 bytes each at 3826, 3837 and 3848. The purchase order
        ' labels continue the 11-byte stride at 3859, 3870 and 3881.
        setupRecord.INVOICE_ANALYSIS_1_LABEL = Sage50FileLayout.ReadCp1252String(fileBytesForSetupDataRecord, 3826, 10).Trim
        setupRecord.INVOICE_ANALYSIS_2_LABEL = Sage50FileLayout.ReadCp1252String(fileBytesForSetupDataRecord, 3837, 10).Trim
        setupRecord.INVOICE_ANALYSIS_3_LABEL = Sage50FileLayout.ReadCp1252String(fileBytesForSetupDataRecord, 3848, 10).Trim
        setupRecord.ITEM_AMENDABLE = Sage50FileLayout.ReadInt16(fileBytesForSetupDataRecord, 1051)
        ' MAJOR_VERSION is the raw first byte of the record.
        setupRecord.MAJOR_VERSION = fileBytesForSetupDataRecord(0)
        setupRecord.PROGRAM_TYPE = CType(Sage50FileLayout.ReadInt16(fileBytesForSetupDataRecord, 4756), ZenneRo.Constants.SdoProgramType)
        setupRecord.NAME = Sage50FileLayout.ReadCp1252String(fileBytesForSetupDataRecord, 3, 60).Trim
        setupRecord.NON_VATABLE_TAX_CODE = Sage50FileLayout.ReadInt16(fileBytesForSetupDataRecord, 3908)
        setupRecord.PO_ANALYSIS_1_LABEL = Sage50FileLayout.ReadCp1252String(fileBytesForSetupDataRecord, 3859, 10).Trim
        setupRecord.PO_ANALYSIS_2_LABEL = Sage50FileLayout.ReadCp1252String(fileBytesForSetupDataRecord, 3870, 10).Trim
        setupRecord.PO_ANALYSIS_3_LABEL = Sage50FileLayout.ReadCp1252String(fileBytesForSetupDataRecord, 3881, 10).Trim
        setupRecord.PURCHASE_DEPARTMENT = Sage50FileLayout.ReadInt16(fileBytesForSetupDataRecord, 885)
        ' The purchase defaults are the nominal at 810 to 817, the department as two bytes at 885
        ' and the tax code as two bytes at 891.
        setupRecord.PURCHASE_NOMINAL = Sage50FileLayout.ReadCp1252String(fileBytesForSetupDataRecord, 810, 8).Trim
        ' Same conversion as ALLOW_NEGATIVE_STOCK; a value above 32767 throws.
        setupRecord.PURCHASE_TAXCODE = CShort(Sage50FileLayout.ReadUInt16(fileBytesForSetupDataRecord, 891))
        setupRecord.SALES_NOMINAL = Sage50FileLayout.ReadCp1252String(fileBytesForSetupDataRecord, 457, 8).Trim
        ' The stock defaults pack together: nominal 991 to 998, units 1000 to 1007, department
        ' 1009, tax code 1011, category 1013, purchase nominal 1015 to 1022, unit decimal places
        ' 1047 and quantity decimal places 1049.
        setupRecord.STOCK_CATEGORY = Sage50FileLayout.ReadInt16(fileBytesForSetupDataRecord, 1013)
        setupRecord.STOCK_DEPARTMENT = Sage50FileLayout.ReadInt16(fileBytesForSetupDataRecord, 1009)
        setupRecord.STOCK_NOMINAL = Sage50FileLayout.ReadCp1252String(fileBytesForSetupDataRecord, 991, 8).Trim
        setupRecord.STOCK_PURCHASE_NOMINAL = Sage50FileLayout.ReadCp1252String(fileBytesForSetupDataRecord, 1015, 8).Trim
        setupRecord.STOCK_QTYDP = Sage50FileLayout.ReadInt16(fileBytesForSetupDataRecord, 1049)
        setupRecord.STOCK_TAXCODE = Sage50FileLayout.ReadInt16(fileBytesForSetupDataRecord, 1011)
        setupRecord.STOCK_UNITDP = Sage50FileLayout.ReadInt16(fileBytesForSetupDataRecord, 1047)
        setupRecord.STOCK_UNITS = Sage50FileLayout.ReadCp1252String(fileBytesForSetupDataRecord, 1000, 8).Trim
        setupRecord.TELEPHONE = Sage50FileLayout.ReadCp1252String(fileBytesForSetupDataRecord, 3940, 30).Trim
        setupRecord.VAT_CASH_FLAG = fileBytesForSetupDataRecord(1064)
        setupRecord.VAT_REG_NUMBER = Sage50FileLayout.ReadCp1252String(fileBytesForSetupDataRecord, 4002, 20).Trim
        setupRecord.VAT_REGISTERED_FLAG = fileBytesForSetupDataRecord(3911)
        setupRecord.VAT_SCHEME_FLAG = fileBytesForSetupDataRecord(1064)

        ' -----------------------------------------------------------------------------------------

        setupRecord.DISCOUNT_THRESHOLD_1 = CDec(Sage50FileLayout.ReadDouble(fileBytesForSetupDataRecord, 524))
        setupRecord.DISCOUNT_THRESHOLD_2 = CDec(Sage50FileLayout.ReadDouble(fileBytesForSetupDataRecord, 532))
        setupRecord.DISCOUNT_THRESHOLD_3 = CDec(Sage50FileLayout.ReadDouble(fileBytesForSetupDataRecord, 540))
        setupRecord.DISCOUNT_THRESHOLD_4 = CDec(Sage50FileLayout.ReadDouble(fileBytesForSetupDataRecord, 548))
        setupRecord.DISCOUNT_THRESHOLD_5 = CDec(Sage50FileLayout.ReadDouble(fileBytesForSetupDataRecord, 556))
        setupRecord.DISCOUNT_THRESHOLD_6 = CDec(Sage50FileLayout.ReadDouble(fileBytesForSetupDataRecord, 564))
        setupRecord.DISCOUNT_THRESHOLD_7 = CDec(Sage50FileLayout.ReadDouble(fileBytesForSetupDataRecord, 572))
        setupRecord.DISCOUNT_THRESHOLD_8 = CDec(Sage50FileLayout.ReadDouble(fileBytesForSetupDataRecord, 580))
        setupRecord.DISCOUNT_THRESHOLD_9 = CDec(Sage50FileLayout.ReadDouble(fileBytesForSetupDataRecord, 588))
        setupRecord.DISCOUNT_THRESHOLD_10 = CDec(Sage50FileLayout.ReadDouble(fileBytesForSetupDataRecord, 596))

        ' -----------------------------------------------------------------------------------------

        setupRecord.DISCOUNT_PERCENTAGE_1 = CDec(Sage50FileLayout.ReadDouble(fileBytesForSetupDataRecord, 604))
        setupRecord.DISCOUNT_PERCENTAGE_2 = CDec(Sage50FileLayout.ReadDouble(fileBytesForSetupDataRecord, 612))
        setupRecord.DISCOUNT_PERCENTAGE_3 = CDec(Sage50FileLayout.ReadDouble(fileBytesForSetupDataRecord, 620))
        setupRecord.DISCOUNT_PERCENTAGE_4 = CDec(Sage50FileLayout.ReadDouble(fileBytesForSetupDataRecord, 628))
        setupRecord.DISCOUNT_PERCENTAGE_5 = CDec(Sage50FileLayout.ReadDouble(fileBytesForSetupDataRecord, 636))
        setupRecord.DISCOUNT_PERCENTAGE_6 = CDec(Sage50FileLayout.ReadDouble(fileBytesForSetupDataRecord, 644))
        setupRecord.DISCOUNT_PERCENTAGE_7 = CDec(Sage50FileLayout.ReadDouble(fileBytesForSetupDataRecord, 652))
        setupRecord.DISCOUNT_PERCENTAGE_8 = CDec(Sage50FileLayout.ReadDouble(fileBytesForSetupDataRecord, 660))
        setupRecord.DISCOUNT_PERCENTAGE_9 = CDec(Sage50FileLayout.ReadDouble(fileBytesForSetupDataRecord, 668))
        setupRecord.DISCOUNT_PERCENTAGE_10 = CDec(Sage50FileLayout.ReadDouble(fileBytesForSetupDataRecord, 676))

        ' -----------------------------------------------------------------------------------------

        setupRecord.S1_TAX_CODE = Sage50FileLayout.ReadInt16(fileBytesForSetupDataRecord, 3820)

        ' The S1, S2 and S3 tax codes are adjacent two-byte integers at 3820, 3822 and 3824. They
        ' end just before the first invoice analysis label at 3826.
        setupRecord.S2_TAX_CODE = Sage50FileLayout.ReadInt16(fileBytesForSetupDataRecord, 3822)
        setupRecord.S3_TAX_CODE = Sage50FileLayout.ReadInt16(fileBytesForSetupDataRecord, 3824)

        ' The setup record is handed over only after every field is read, so a read failure stops
        ' the import before anything is stored.
        SetupDataFunctions.SetupData.setSetupData(setupRecord)

        ' Written only after setSetupData returns. A log with 27001 but no 27002 means a read or
        ' the store failed.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102521), 27002, 27, 0)

    End Sub

    ''' <summary>
    ''' Maps a split. The amount doubles are consecutive: net 119, tax 127, paid 135, foreign net
    ''' 143, foreign tax 151 and foreign paid 159. Link integers follow: usage count 171, header
    ''' number 175, next and previous split 179 and 183, first and last usage 187 and 191, and next
    ''' and previous nominal 195 and 199.
    ''' </summary>
    Friend Function MapSplitData(fileRecord As Byte()) As SplitData
        Dim split As New SplitData
        split.amountPaid = CDec(Sage50FileLayout.ReadDouble(fileRecord, 135))
        ' transactionDate (107) and POSTED_DATE (109) are adjacent two-byte dates. departmentCode
        ' at 111 and taxCode at 115 follow them.
        split.transactionDate = Sage50FileLayout.ReadDate(fileRecord, 107)
        ' The three CUShort conversions below throw OverflowException for negative stored values
        ' while integer overflow checks are on.
        split.DELETED_FLAG = CUShort(Sage50FileLayout.ReadInt16(fileRecord, 207))
        split.departmentCode = CUShort(Sage50FileLayout.ReadInt16(fileRecord, 111))
        split.details = Sage50FileLayout.ReadCp1252String(fileRecord, 10, 60).Trim
        split.extraRef = Sage50FileLayout.ReadCp1252String(fileRecord, 212, 30).Trim
        split.FIRST_USAGE = Sage50FileLayout.ReadInt32(fileRecord, 187)
        split.foreignNetAmount = CDec(Sage50FileLayout.ReadDouble(fileRecord, 143))
        split.foreignTaxAmount = CDec(Sage50FileLayout.ReadDouble(fileRecord, 151))
        split.foreignAmountPaid = CDec(Sage50FileLayout.ReadDouble(fileRecord, 159))
        split.fundNumber = Sage50FileLayout.ReadInt32(fileRecord, 293)
        split.GIFT_AID = Sage50FileLayout.ReadUInt16(fileRecord, 317)
        split.HEADER_NUMBER = Sage50FileLayout.ReadInt32(fileRecord, 175)
        split.netAmount = CDec(Sage50FileLayout.ReadDouble(fileRecord, 119))
        split.LAST_USAGE = Sage50FileLayout.ReadInt32(fileRecord, 191)
        split.NO_OF_USAGE = Sage50FileLayout.ReadInt32(fileRecord, 171)
        split.NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(fileRecord, 1, 8).Trim
        split.NEXT_NOMINAL = Sage50FileLayout.ReadInt32(fileRecord, 195)
        split.NEXT_SPLIT = Sage50FileLayout.ReadInt32(fileRecord, 179)
        split.PAID_FLAG = Sage50FileLayout.ReadUInt16(fileRecord, 104)
        split.POSTED_DATE = Sage50FileLayout.ReadDate(fileRecord, 109)
        split.PREV_NOMINAL = Sage50FileLayout.ReadInt32(fileRecord, 199)
        split.PREV_SPLIT = Sage50FileLayout.ReadInt32(fileRecord, 183)
        split.PROJECT_ID = Sage50FileLayout.ReadUInt16(fileRecord, 281)
        ' The modify date at 584 is read without a Try, so an unreadable value makes the whole
        ' split fail, as in MapHeader.
        split.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(fileRecord, 584)
        split.taxAmount = CDec(Sage50FileLayout.ReadDouble(fileRecord, 127))
        split.taxCode = CUShort(Sage50FileLayout.ReadInt16(fileRecord, 115))
        split.TRAN_NUMBER = Sage50FileLayout.ReadInt32(fileRecord, 277)
        ' Byte 0 holds the transaction type, mapped through the shared type table as in MapHeader.
        split.typeAsSdoInteger = fileRecord(0)
        ' This is the same lookup MapHeader uses, so a header and a split with the same type byte
        ' get the same mnemonic and name.
        Dim typeLabel As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(split.typeAsSdoInteger)
        split.type = typeLabel.type
        split.typeName = typeLabel.name
        split.projectId = Sage50FileLayout.ReadInt32(fileRecord, 281)
        split.costCodeId = Sage50FileLayout.ReadInt32(fileRecord, 285)
        ' Outstanding is net plus tax minus paid. For example, 80.00 + 16.00 - 96.00 = 0.00 for a
        ' fully paid split.
        split.outstandingAmount = split.netAmount + split.taxAmount - split.amountPaid
        ' The foreign figure uses only the foreign fields. The two results are computed
        ' independently, and no rate converts one into the other.
        split.foreignOutstandingAmount = split.foreignNetAmount + split.foreignTaxAmount - split.foreignAmountPaid
        Return split
    End Function

    ''' <summary>
    ''' Maps a ledger record. Note is bytes 1 to 30, description 32 to 91 and memo 93 to 124. The
    ''' post date is two bytes at 126, the amount a double at 128 and the balance a double at 136.
    ''' Integers follow from 156: department, block number 160, link number 164, project 168,
    ''' category 172 and flags 176. The two-byte period is at 180.
    ''' </summary>
    Friend Function MapTransactionRecord(fileRecord As Byte()) As LedgerRecord
        Dim record As New LedgerRecord
        record.Amount = CDec(Sage50FileLayout.ReadDouble(fileRecord, 128))
        record.PostDate = Sage50FileLayout.ReadDate(fileRecord, 126)
        record.Period = Sage50FileLayout.ReadInt16(fileRecord, 180)
        record.Description = Sage50FileLayout.ReadCp1252String(fileRecord, 32, 60).Trim
        record.Flags = Sage50FileLayout.ReadInt32(fileRecord, 176)
        ' Balance is assigned the double as read, without CDec, unlike Amount just above it.
        record.Balance = Sage50FileLayout.ReadDouble(fileRecord, 136)
        record.Department = Sage50FileLayout.ReadInt32(fileRecord, 156)
        record.Project = Sage50FileLayout.ReadInt32(fileRecord, 168)
        record.Category = Sage50FileLayout.ReadInt32(fileRecord, 172)
        record.DueDate = Sage50FileLayout.ReadDate(fileRecord, 325)
        record.CreatedDate = Sage50FileLayout.ReadDate(fileRecord, 333)
        record.Note = Sage50FileLayout.ReadCp1252String(fileRecord, 1, 30).Trim
        record.BlockNumber = Sage50FileLayout.ReadInt32(fileRecord, 160)
        record.LinkNumber = Sage50FileLayout.ReadInt32(fileRecord, 164)
        ' Sequence must be set before the next line reads it back for the type lookup.
        record.Sequence = CInt(fileRecord(0))
        Dim typeLabel As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(record.Sequence())
        record.Code = typeLabel.type
        record.Title = typeLabel.name
        ' Checksum is the two-byte integer at 152 widened with CInt, so its range is -32768 to
        ' 32767.
        record.Checksum = CInt(Sage50FileLayout.ReadInt16(fileRecord, 152))
        record.Memo = Sage50FileLayout.ReadCp1252String(fileRecord, 93, 32).Trim
        Return record
    End Function

    ''' <summary>
    ''' Reads only the first 30 bytes of whatever record it is given.
    ''' </summary>
    Friend Function ReadTrimmedText(fileRecord As Byte()) As String
        ' Bytes beyond 29 are ignored. Trim removes leading and trailing white space, so "ABC"
        ' followed by spaces returns "ABC".
        Return Sage50FileLayout.ReadCp1252String(fileRecord, 0, 30).Trim
    End Function

    ''' <summary>
    ''' The stock code comes from the caller, not from the record bytes.
    ''' </summary>
    Friend Function MapStockTransaction(stockCode As String, fileRecord As Byte()) As StockUpdateFunctions.StockTransaction
        ' Built in one initializer. The doubles are consecutive: quantity 123, cost price 131,
        ' discount cost price 139, sales price 147 and quantity used 155. The type byte at 163 and
        ' the two-byte date at 165 come next, then the next and previous item links at 167 and
        ' 171.
        Return New StockUpdateFunctions.StockTransaction With {
            .ARTEFACT_TYPE = fileRecord(250),
            .COST_PRICE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 131)),
            .DATE = Sage50FileLayout.ReadDate(fileRecord, 165),
            .DETAILS = Sage50FileLayout.ReadCp1252String(fileRecord, 31, 60).Trim,
            .DISCOUNT_COST_PRICE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 139)),
            .GDN_NUMBER = Sage50FileLayout.ReadInt32(fileRecord, 251),
            .GRN_NUMBER = Sage50FileLayout.ReadInt32(fileRecord, 255),
            .ISP_REFERENCE = Sage50FileLayout.ReadInt32(fileRecord, 246),
            .NEXT_ITEM = Sage50FileLayout.ReadInt32(fileRecord, 167),
            .PREV_ITEM = Sage50FileLayout.ReadInt32(fileRecord, 171),
            .QTY_USED = CDec(Sage50FileLayout.ReadDouble(fileRecord, 155)),
            .QUANTITY = CDec(Sage50FileLayout.ReadDouble(fileRecord, 123)),
            .REFERENCE = Sage50FileLayout.ReadCp1252String(fileRecord, 92, 30).Trim,
            .SALES_PRICE = CDec(Sage50FileLayout.ReadDouble(fileRecord, 147)),
            .STOCK_CODE = stockCode,
            .TYPE = fileRecord(163),
            .costCodeId = Sage50FileLayout.ReadInt32(fileRecord, 240),
            .projectId = Sage50FileLayout.ReadInt32(fileRecord, 236)
        }
    End Function

    ''' <summary>
    ''' Maps a supplier. The reference comes from the caller, is checked and is kept; unlike
    ''' MapCustomer, nothing is read from bytes 0 to 7. Most offsets, including the whole
    ''' BalanceOffset block, match MapCustomer. The supplier adds bank details: account name 1120,
    ''' bank name 1181, address lines from 1242 in 61-byte steps, sort code 1547 to 1556 and account
    ''' number 1558.
    ''' </summary>
    Friend Function MapSupplier(fileRecord As Byte(), accountRef As String) As SupplierFunctions.SupplierCode
        Dim supplier As New SupplierFunctions.SupplierCode
        supplier.ACCOUNT_REF = accountRef
        ' Same guard as MapCustomer, but applied to the reference passed in.
        If supplier.ACCOUNT_REF.Contains(CStr(Chr(255))) Or supplier.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        supplier.ACCOUNT_ON_HOLD = fileRecord(1118)
        supplier.ACCOUNT_STATUS = Sage50FileLayout.ReadInt16(fileRecord, 1687)
        supplier.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(fileRecord, 70, 60).Trim
        supplier.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(fileRecord, 131, 60).Trim
        supplier.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(fileRecord, 192, 60).Trim
        supplier.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(fileRecord, 253, 60).Trim
        supplier.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(fileRecord, 314, 60).Trim
        supplier.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(fileRecord, 927, 30).Trim
        supplier.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(fileRecord, 958, 30).Trim
        supplier.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(fileRecord, 989, 30).Trim
        ' The balance and monthly history use the same BalanceOffset-relative layout as
        ' MapCustomer.
        supplier.BALANCE = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset))
        supplier.BANK_ACCOUNT_NAME = Sage50FileLayout.ReadCp1252String(fileRecord, 1120, 60).Trim
        supplier.BANK_ACCOUNT_NUMBER = Sage50FileLayout.ReadCp1252String(fileRecord, 1558, 60).Trim
        supplier.BANK_ADDITIONAL_REF1 = Sage50FileLayout.ReadCp1252String(fileRecord, 2833, 60).Trim
        supplier.BANK_ADDITIONAL_REF2 = Sage50FileLayout.ReadCp1252String(fileRecord, 2894, 60).Trim
        supplier.BANK_ADDITIONAL_REF3 = Sage50FileLayout.ReadCp1252String(fileRecord, 2955, 60).Trim
        supplier.BANK_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(fileRecord, 1242, 60).Trim
        supplier.BANK_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(fileRecord, 1303, 60).Trim
        supplier.BANK_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(fileRecord, 1364, 60).Trim
        supplier.BANK_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(fileRecord, 1425, 60).Trim
        supplier.BANK_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(fileRecord, 1486, 60).Trim
        ' IBAN 2650, BIC/SWIFT 2711, roll number 2772 and the three additional references at 2833,
        ' 2894 and 2955 are all 60-byte fields, 61 apart.
        supplier.BANK_BICSWIFT = Sage50FileLayout.ReadCp1252String(fileRecord, 2711, 60).Trim
        supplier.BANK_IBAN = Sage50FileLayout.ReadCp1252String(fileRecord, 2650, 60).Trim
        supplier.BANK_NAME = Sage50FileLayout.ReadCp1252String(fileRecord, 1181, 60).Trim
        supplier.BANK_ROLL_NUMBER = Sage50FileLayout.ReadCp1252String(fileRecord, 2772, 60).Trim
        supplier.BANK_SORT_CODE = Sage50FileLayout.ReadCp1252String(fileRecord, 1547, 10).Trim
        ' BUILD_SOCIETY_REF is a 60-byte field at 2301.
        supplier.BUILD_SOCIETY_REF = Sage50FileLayout.ReadCp1252String(fileRecord, 2301, 60).Trim
        supplier.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(fileRecord, 375, 30).Trim
        supplier.COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(fileRecord, 2622, 2).Trim
        supplier.CURRENCY = fileRecord(1116)
        ' DEF_FUND_NUMBER is the integer at 2642, directly after the OVERRIDE_PRODUCT_NOMINAL byte
        ' at 2641.
        supplier.DEF_FUND_NUMBER = Sage50FileLayout.ReadInt32(fileRecord, 2642)
        supplier.DEF_NOM_CODE = Sage50FileLayout.ReadCp1252String(fileRecord, 1051, 8).Trim
        supplier.DEF_TAX_CODE = Sage50FileLayout.ReadInt16(fileRecord, 1673)
        supplier.DEPT_NUMBER = Sage50FileLayout.ReadInt16(fileRecord, 1671)
        supplier.DISCOUNT_RATE = Sage50FileLayout.ReadDouble(fileRecord, 1659)
        supplier.E_MAIL = Sage50FileLayout.ReadCp1252String(fileRecord, 1693, 255).Trim
        supplier.E_MAIL2 = Sage50FileLayout.ReadCp1252String(fileRecord, 3162, 255).Trim
        supplier.E_MAIL3 = Sage50FileLayout.ReadCp1252String(fileRecord, 3418, 255).Trim
        supplier.INACTIVE_FLAG = fileRecord(3751)
        supplier.FIRST_HEADER = Sage50FileLayout.ReadInt32(fileRecord, BalanceOffset + 356)
        supplier.LAST_HEADER = Sage50FileLayout.ReadInt32(fileRecord, BalanceOffset + 360)
        supplier.LAST_INV_DATE = Sage50FileLayout.ReadDate(fileRecord, BalanceOffset + 8)
        supplier.LAST_PAY_DATE = Sage50FileLayout.ReadDate(fileRecord, BalanceOffset + 10)
        supplier.NAME = Sage50FileLayout.ReadCp1252String(fileRecord, 9, 60).Trim
        supplier.NO_OF_HEADER = Sage50FileLayout.ReadInt32(fileRecord, 5187)
        supplier.OVERRIDE_PRODUCT_NOMINAL = fileRecord(2641)
        supplier.OVERRIDE_PRODUCT_TAX = fileRecord(1119)
        supplier.PRICE_LIST_REF = Sage50FileLayout.ReadCp1252String(fileRecord, 2598, 8).Trim
        supplier.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(fileRecord, 1619)
        supplier.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(fileRecord, 1669)
        supplier.TELEPHONE = Sage50FileLayout.ReadCp1252String(fileRecord, 406, 30).Trim
        supplier.TELEPHONE_2 = Sage50FileLayout.ReadCp1252String(fileRecord, 2205, 30).Trim
        supplier.VAT_REG_NUMBER = Sage50FileLayout.ReadCp1252String(fileRecord, 1060, 20).Trim
        supplier.WWW = Sage50FileLayout.ReadCp1252String(fileRecord, 1949, 255).Trim
        supplier.ACCOUNT_MANAGER = Sage50FileLayout.ReadCp1252String(fileRecord, 2500, 60).Trim
        supplier.CREDIT_LIMIT = CDec(Sage50FileLayout.ReadDouble(fileRecord, 1627))
        supplier.CREDIT_MTH1 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 132))
        supplier.CREDIT_MTH2 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 140))
        supplier.CREDIT_MTH3 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 148))
        supplier.CREDIT_MTH4 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 156))
        supplier.CREDIT_MTH5 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 164))
        supplier.CREDIT_MTH6 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 172))
        supplier.CREDIT_MTH7 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 180))
        supplier.CREDIT_MTH8 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 188))
        supplier.CREDIT_MTH9 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 196))
        supplier.CREDIT_MTH10 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 204))
        supplier.CREDIT_MTH11 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 212))
        supplier.CREDIT_MTH12 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 220))
        supplier.CREDIT_POSITION = Sage50FileLayout.ReadInt16(fileRecord, 2625)
        supplier.INVOICE_MTH1 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 20))
        supplier.INVOICE_MTH2 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 28))
        supplier.INVOICE_MTH3 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 36))
        supplier.INVOICE_MTH4 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 44))
        supplier.INVOICE_MTH5 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 52))
        supplier.INVOICE_MTH6 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 60))
        supplier.INVOICE_MTH7 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 68))
        supplier.INVOICE_MTH8 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 76))
        supplier.INVOICE_MTH9 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 84))
        supplier.INVOICE_MTH10 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 92))
        supplier.INVOICE_MTH11 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 100))
        supplier.INVOICE_MTH12 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 108))
        supplier.PAYMENT_CF = CDec(Sage50FileLayout.ReadDouble(fileRecord, 5179))
        supplier.PAYMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(fileRecord, 1667)
        supplier.PAYMENT_DUE_FROM = Sage50FileLayout.ReadUInt16(fileRecord, 4325)
        supplier.PAYMENT_MTH1 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 244))
        supplier.PAYMENT_MTH2 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 252))
        supplier.PAYMENT_MTH3 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 260))
        supplier.PAYMENT_MTH4 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 268))
        supplier.PAYMENT_MTH5 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 276))
        supplier.PAYMENT_MTH6 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 284))
        supplier.PAYMENT_MTH7 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 292))
        supplier.PAYMENT_MTH8 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 300))
        supplier.PAYMENT_MTH9 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 308))
        supplier.PAYMENT_MTH10 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 316))
        supplier.PAYMENT_MTH11 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 324))
        supplier.PAYMENT_MTH12 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 332))
        supplier.RECEIPT_MTH1 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 372))
        supplier.RECEIPT_MTH2 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 380))
        supplier.RECEIPT_MTH3 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 388))
        supplier.RECEIPT_MTH4 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 396))
        supplier.RECEIPT_MTH5 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 404))
        supplier.RECEIPT_MTH6 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 412))
        supplier.RECEIPT_MTH7 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 420))
        supplier.RECEIPT_MTH8 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 428))
        supplier.RECEIPT_MTH9 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 436))
        supplier.RECEIPT_MTH10 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 444))
        supplier.RECEIPT_MTH11 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 452))
        supplier.RECEIPT_MTH12 = CDec(Sage50FileLayout.ReadDouble(fileRecord, BalanceOffset + 460))
        supplier.SALES_REP = Sage50FileLayout.ReadCp1252String(fileRecord, 2439, 60).Trim
        supplier.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(fileRecord, 1669)
        ' BACS is one byte at 2236, and PAYMENT_TYPE is an unsigned two-byte value at 3122.
        supplier.BACS = fileRecord(2236)
        supplier.PAYMENT_TYPE = Sage50FileLayout.ReadUInt16(fileRecord, 3122)
        supplier.TRADE_CONTACT = Sage50FileLayout.ReadCp1252String(fileRecord, 2561, 30)
        ' The new_ fields are copied last, from the values already assigned.
        supplier.new_ACCOUNT_REF = supplier.ACCOUNT_REF
        supplier.new_NAME = supplier.NAME
        supplier.new_INACTIVE_FLAG = supplier.INACTIVE_FLAG
        Return supplier
    End Function

    ''' <summary>
    ''' Loads the control numbers and the tax-code table from the ACCOUNT file, which must hold
    ''' exactly one record. The control data is stored first through setControlData. Then a list of
    ''' 100 tax codes is built and stored through setTaxCodes. Log entries 25000, 25001 and 25002
    ''' mark the stages, and 25006 marks a wrong record count.
    ''' </summary>
    Friend Sub ImportTaxCodes()

        ' This function loads the tax codes from the ACCOUNT file.
        Dim taxCodes As New List(Of TaxFunctions.TaxCode)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102433), 25000, 25, 0)

        ' OpenRecords receives a file name from the string table and the ACCOUNT member. A Nothing
        ' result is not handled here but by the check that follows.
        Dim accountFileAsListOfByteArrays As List(Of Byte()) = RecordFile.OpenRecords(StringTable.GetString(-54347828), Sage50FileLayout.Sage50AccountsDtaFile.ACCOUNT, -1, -1)
        ' The control numbers and tax codes come from a single record. A missing file, or any
        ' record count other than one, is logged and raised as RecoverableException before
        ' anything from this call is stored.
        If accountFileAsListOfByteArrays Is Nothing OrElse accountFileAsListOfByteArrays.Count <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54102337), 25006, 25, 0)
            ' The error is logged before the exception is thrown, so the 25006 entry is present
            ' even when a caller catches the exception and recovers.
            Throw New AdvantageCommonCode.RecoverableException
        End If
        ' The control-data integers lie in bytes 0 to 71, except LAST_GRN at 20208. That is beyond
        ' the last tax-code section, which ends at 20062.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102382), 25001, 25, 0)

        ' -----------------------------------------------------------------------------------------
        ' Load the Tax Code control data.

        ' Read the tax codes from the one and only record in the ACCOUNT file.
        Dim fileBytes As Byte() = accountFileAsListOfByteArrays(0)

        ' Control data is stored before the tax code list is built. If a later read fails, the
        ' control data has already been replaced but the tax code list has not.
        TaxFunctions.ControlData.setControlData(New TaxFunctions.ControlData With {
            .ACCRUALS_NO = Sage50FileLayout.ReadInt32(fileBytes, 36),
            .BADDEBTS_NO = Sage50FileLayout.ReadInt32(fileBytes, 44),
            .CREDITORS_NO = Sage50FileLayout.ReadInt32(fileBytes, 4),
            .DEBTORS_NO = Sage50FileLayout.ReadInt32(fileBytes, 0),
            .DEFBANK_NO = Sage50FileLayout.ReadInt32(fileBytes, 8),
            .DEFFINANCE_NO = Sage50FileLayout.ReadInt32(fileBytes, 56),
            .DEFREVALUE_NO = Sage50FileLayout.ReadInt32(fileBytes, 60),
            .DEFSALES_NO = Sage50FileLayout.ReadInt32(fileBytes, 32),
            .LAST_GRN = Sage50FileLayout.ReadInt32(fileBytes, 20208),
            .MANUALADJUSTMENTS_NO = Sage50FileLayout.ReadInt32(fileBytes, 68),
            .MISPOSTINGS_NO = Sage50FileLayout.ReadInt32(fileBytes, 48),
            .PDISCOUNT_NO = Sage50FileLayout.ReadInt32(fileBytes, 24),
            .PLYEARAC_NO = Sage50FileLayout.ReadInt32(fileBytes, 28),
            .PREPAYMENTS_NO = Sage50FileLayout.ReadInt32(fileBytes, 40),
            .PTAX_NO = Sage50FileLayout.ReadInt32(fileBytes, 16),
            .SDISCOUNT_NO = Sage50FileLayout.ReadInt32(fileBytes, 20),
            .STAX_NO = Sage50FileLayout.ReadInt32(fileBytes, 12),
            .SUSPENSE_NO = Sage50FileLayout.ReadInt32(fileBytes, 52),
            .VATLIABILITY_NO = Sage50FileLayout.ReadInt32(fileBytes, 64)
        })

        ' -----------------------------------------------------------------------------------------
        ' Add the tax codes to the collection.

        Dim LENGTH_OF_A_TAXCODE_SECTION_RECORD As Integer = 201
        ' The loop runs with index 0 to 99 inclusive, exactly 100 passes. A new list is built on
        ' each call, so codes from an earlier call are not merged in.
        Dim taxCodeIndex As Integer = 0
        ' Every slot is added whether in use or not, so a code's position in the list always
        ' equals its taxRateNumber. IN_USE is the only marker of a live code.
        While taxCodeIndex <= 99

            ' There are 100 tax code sections numbered 0 to 99, each 201 bytes long. In section n,
            ' the rate double is at 92 + 201n, the in-use byte at 100 + 201n and the 60-byte
            ' description at 104 + 201n. For code 5 these are 1097, 1105 and 1109.
            Dim OFFSET_TO_TAX_CODE_IN_USE As Integer = 100 + taxCodeIndex * LENGTH_OF_A_TAXCODE_SECTION_RECORD
            Dim OFFSET_TO_TAX_CODE_DESCRIPTION As Integer = 104 + taxCodeIndex * LENGTH_OF_A_TAXCODE_SECTION_RECORD
            Dim OFFSET_TO_TAX_CODE_RATE As Integer = 92 + taxCodeIndex * LENGTH_OF_A_TAXCODE_SECTION_RECORD

            ' Each slot's offsets grow by 201 per code. For code 99 the description starts at 104
            ' + 99 * 201 = 20003 and ends at 20062, the highest byte the loop reads. IN_USE is
            ' True for any nonzero byte.
            Dim taxCode As New TaxFunctions.TaxCode With {
                .taxRateNumber = taxCodeIndex,
                .IN_USE = fileBytes(OFFSET_TO_TAX_CODE_IN_USE) <> 0,
                .DESCRIPTION = Sage50FileLayout.ReadCp1252String(fileBytes, OFFSET_TO_TAX_CODE_DESCRIPTION, 60).Trim,
                .RATE = CDec(Sage50FileLayout.ReadDouble(fileBytes, OFFSET_TO_TAX_CODE_RATE))
            }

            ' Add the tax information to the list.
            taxCodes.Add(taxCode)

            taxCodeIndex += 1

        End While

        ' Store the list of taxcodes.
        TaxFunctions.TaxCode.setTaxCodes(taxCodes)

        ' Written only after setTaxCodes returns, so it marks that both the control data and the
        ' list were stored.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102285), 25002, 25, 0)

    End Sub

End Module
