''' <summary>
''' Turns one fixed-layout record into an object by reading each field at a set byte offset.
''' </summary>
Module RecordParser2
    ''' <summary>
    ''' Evaluated once, on first use of the module. Every Customer and Supplier field addressed as
    ''' CustomerBalanceOffset + n moves with it, and the fixed offsets do not.
    ''' </summary>
    Friend CustomerBalanceOffset As Integer = Sage50FileLayout.GetVersionSizeAdjust(31)

    Friend Function ParseSageAddress(ByVal sageAddressType As AddressFunctions.SageAddressTypes, ByVal data As Byte()) As AddressFunctions.SageAddress
        Dim address As AddressFunctions.SageAddress = New AddressFunctions.SageAddress
        address.sageAddressType = sageAddressType
        address.addressKey = Sage50FileLayout.ReadCp1252String(data, 0, 12).Trim()
        ' Address lines are 60 bytes on a 61-byte stride, so each starts one byte past the end of
        ' the previous.
        address.addressLine1 = Sage50FileLayout.ReadCp1252String(data, 152, 60).Trim()
        address.addressLine2 = Sage50FileLayout.ReadCp1252String(data, 213, 60).Trim()
        address.addressLine3 = Sage50FileLayout.ReadCp1252String(data, 274, 60).Trim()
        address.addressLine4 = Sage50FileLayout.ReadCp1252String(data, 335, 60).Trim()
        ' Each address line starts 61 bytes after the previous one: 152, 213, 274, 335, 396.
        ' addressLine5 ends at 455, and telephone starts at 457. Telephone (457), fax (488),
        ' contact (519) and email (550) then follow each other 31 bytes apart.
        address.addressLine5 = Sage50FileLayout.ReadCp1252String(data, 396, 60).Trim()
        address.addressNumber = Sage50FileLayout.ReadInt32(data, 13)
        ' addressType is the raw byte at 832. It is stored as read with no range check, so any
        ' value from 0 to 255 can appear.
        address.addressType = data(832)
        address.contact = Sage50FileLayout.ReadCp1252String(data, 519, 30).Trim()
        ' Country is a 2-byte field, so after trimming it holds at most two characters.
        address.country = Sage50FileLayout.ReadCp1252String(data, 808, 2).Trim()
        address.description = Sage50FileLayout.ReadCp1252String(data, 82, 30).Trim()
        ' The 255-byte email field runs from 550 to 804. That takes the reads up to the tax code
        ' byte at 806, which the customer and supplier cases use.
        address.email = Sage50FileLayout.ReadCp1252String(data, 550, 255).Trim()
        address.fax = Sage50FileLayout.ReadCp1252String(data, 488, 30).Trim()
        ' Name fills 21 to 80, and description starts at 82, leaving one byte between them.
        address.name = Sage50FileLayout.ReadCp1252String(data, 21, 60).Trim()
        ' Notes follow role on the same pattern. Role at 833 plus 31 gives 864 for notes, and
        ' notes at 864 plus 201 gives 1065 for telephone2.
        address.notes = Sage50FileLayout.ReadCp1252String(data, 864, 200).Trim()
        address.role = Sage50FileLayout.ReadCp1252String(data, 833, 30).Trim()
        address.telephone = Sage50FileLayout.ReadCp1252String(data, 457, 30).Trim()
        address.telephone2 = Sage50FileLayout.ReadCp1252String(data, 1065, 30).Trim()
        ' Only customer and supplier addresses carry an account link, tax code and VAT number.
        ' Company addresses keep the common fields only.
        Select Case address.sageAddressType
            ' CUSTOMER and SUPPLIER read the same 8 bytes at 143 into different properties:
            ' customer here, supplier in the next case. So at most one of the two is set on an
            ' address, and a COMPANY address leaves both unset.
            Case AddressFunctions.SageAddressTypes.CUSTOMER
                address.customer = Sage50FileLayout.ReadCp1252String(data, 143, 8).Trim()
                ' The tax code is a single byte at 806, so it ranges from 0 to 255. It is kept as
                ' a number and also turned into a description by the lookup below.
                address.taxCodeNumber = data(806)
                ' The lookup key is the code number as text, so byte 1 is looked up as "1".
                address.taxCodeName = TaxFunctions.TaxCode.getTaxCodeFromList(CStr(address.taxCodeNumber)).DESCRIPTION
                ' The VAT number spans 811 to 830. It sits just past the 2-byte country field at
                ' 808, and the raw addressType byte at 832 follows it.
                address.vatNumber = Sage50FileLayout.ReadCp1252String(data, 811, 20).Trim()
            Case AddressFunctions.SageAddressTypes.SUPPLIER
                address.supplier = Sage50FileLayout.ReadCp1252String(data, 143, 8).Trim()
                address.taxCodeNumber = data(806)
                ' The supplier case repeats the customer lookup. If getTaxCodeFromList returns
                ' Nothing for a code, reading DESCRIPTION throws NullReferenceException, and no
                ' address is returned.
                address.taxCodeName = TaxFunctions.TaxCode.getTaxCodeFromList(CStr(address.taxCodeNumber)).DESCRIPTION
                address.vatNumber = Sage50FileLayout.ReadCp1252String(data, 811, 20).Trim()
            ' COMPANY has no reads of its own. A type value that matches none of the three cases
            ' also falls through with only the common fields set.
            Case AddressFunctions.SageAddressTypes.COMPANY
        End Select
        ' This is set after all reads for the address type, so a partly read address is never
        ' flagged as loaded.
        address.fullyLoaded = True
        Return address

    End Function

    ''' <summary>
    ''' Builds a bank record whose account reference comes from the caller and is never read from
    ''' the record. The reference check runs first, so a rejected reference throws
    ''' InvalidRecordException before data is touched.
    ''' </summary>
    Friend Function ParseBankCode(ByVal data As Byte(), ByVal accountRef As String) As BankFunctions.BankCode
        Dim bank As BankFunctions.BankCode = New BankFunctions.BankCode
        bank.ACCOUNT_REF = accountRef
        ' The reference passed in is checked before any byte is read. It is rejected if it
        ' contains character 0xFF or equals the fixed string from the string table. Or evaluates
        ' both sides, and a Nothing reference throws NullReferenceException.
        If bank.ACCOUNT_REF.Contains(Chr(&HFF)) Or bank.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then Throw New InvalidRecordException(StringTable.GetString(-54333386))
        ' ACCOUNT_TYPE (534) and CURRENCY (497) are single raw bytes. They are stored as read,
        ' with no check against a list of known values.
        bank.ACCOUNT_TYPE = data(534)
        bank.CURRENCY = data(497)
        ' FOREIGN_BALANCE is an 8-byte double at 1164. It is stored as read, with no rounding,
        ' unlike the figures in ParseFinancialBudget.
        bank.FOREIGN_BALANCE = Sage50FileLayout.ReadDouble(data, 1164)
        ' NAME is 60 bytes from 9. ParseCustomer, ParseSupplier and ParseNominalCode read their
        ' names from the same offset.
        bank.NAME = Sage50FileLayout.ReadCp1252String(data, 9, 60).Trim()
        ' The counts and links form one block of 4-byte integers: NO_OF_TRAN at 1785, NO_OF_SPLIT
        ' at 1793, FIRST_SPLIT at 1797 and LAST_SPLIT at 1801. They are read out of record order
        ' here, which does not change the result.
        bank.FIRST_SPLIT = Sage50FileLayout.ReadInt32(data, 1797)
        bank.LAST_SPLIT = Sage50FileLayout.ReadInt32(data, 1801)
        bank.NO_OF_SPLIT = Sage50FileLayout.ReadInt32(data, 1793)
        bank.NO_OF_TRAN = Sage50FileLayout.ReadInt32(data, 1785)
        Return bank
    End Function

    ''' <summary>
    ''' The whole remittance is built in one object initializer, so if any read throws, no object is
    ''' returned at all. The amounts form a run of five doubles from 174: gross, payment, net, VAT
    ''' and foreign rate at 206. Three 16-bit flags follow at 214, 216 and 218. PAYMENT_DATE at 67
    ''' and DATE at 76 take two bytes each, since PAYMENT_NO at 69 and TRAN_TYPE at 73 sit between
    ''' them. Callers comparing these untrimmed strings must allow for trailing padding.
    ''' </summary>
    Friend Function ParseBankRemittance(ByVal data As Byte()) As BankRemittanceData
        ' These strings are not trimmed, unlike the other parsers, so padding stays in every text
        ' field.
        Return New BankRemittanceData() With {.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 27, 8), .ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 283, 60), .ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 344, 60), .ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 405, 60), .ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 466, 60), .ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 527, 60), .BANK = Sage50FileLayout.ReadCp1252String(data, 18, 8), .CHEQUE_NO = Sage50FileLayout.ReadCp1252String(data, 36, 30), .DATE = Sage50FileLayout.ReadDate(data, 76), .DETAILS = Sage50FileLayout.ReadCp1252String(data, 109, 60), .FAX = Sage50FileLayout.ReadCp1252String(data, 619, 30), .FOREIGN_RATE = Sage50FileLayout.ReadDouble(data, 206), .GROSS_AMOUNT = Sage50FileLayout.ReadDouble(data, 174), .INDEX = Sage50FileLayout.ReadCp1252String(data, 9, 8), .INV_REF = Sage50FileLayout.ReadCp1252String(data, 78, 30), .LASTLINE_FLAG = Sage50FileLayout.ReadInt16(data, 218), .NAME = Sage50FileLayout.ReadCp1252String(data, 222, 60), .NET_AMOUNT = Sage50FileLayout.ReadDouble(data, 190), .PAYMENT_AMOUNT = Sage50FileLayout.ReadDouble(data, 182), .PAYMENT_DATE = Sage50FileLayout.ReadDate(data, 67), .PAYMENT_FLAG = Sage50FileLayout.ReadInt16(data, 216), .PAYMENT_NO = Sage50FileLayout.ReadInt32(data, 69), .PRINTED_FLAG = Sage50FileLayout.ReadInt16(data, 214), .TAX_CODE = Sage50FileLayout.ReadCp1252String(data, 170, 3), .TELEPHONE = Sage50FileLayout.ReadCp1252String(data, 588, 30), .TRAN_TYPE = Sage50FileLayout.ReadCp1252String(data, 73, 2), .URN = Sage50FileLayout.ReadCp1252String(data, 0, 8), .VAT_AMOUNT = Sage50FileLayout.ReadDouble(data, 198)}
    End Function

    ''' <summary>
    ''' Reads a category's name and its LOW and HIGH bounds. The bounds are stored as 8-byte text
    ''' rather than binary integers, so they are converted with Convert.ToInt32 after trimming. In
    ''' the record LOW (61) comes before HIGH (70), and the name fills 0 to 59.
    ''' </summary>
    Friend Function ParseCategory(ByVal data As Byte()) As CategoryFunctions.Category
        Dim category As CategoryFunctions.Category = New CategoryFunctions.Category
        ' Trim removes leading and trailing white space before the empty test, so a field of
        ' spaces counts as blank and reads as 0. A trimmed "12" converts to 12, and "-5" converts
        ' to -5.
        Dim highText As String = Sage50FileLayout.ReadCp1252String(data, 70, 8).Trim
        ' A blank field reads as 0. Non-numeric text makes Convert.ToInt32 throw FormatException,
        ' and values beyond Int32 range throw OverflowException.
        If highText = String.Empty Then
            category.HIGH = 0
        Else
            category.HIGH = Convert.ToInt32(highText)
        End If
        Dim lowText As String = Sage50FileLayout.ReadCp1252String(data, 61, 8).Trim

        ' LOW follows the same rule as HIGH. Blank gives 0, numeric text is converted, and
        ' anything else throws, so no category is returned.
        If lowText = String.Empty Then
            category.LOW = 0
        Else
            category.LOW = Convert.ToInt32(lowText)
        End If

        ' The name is read last, after both bounds, so a bound that fails to convert stops the
        ' parse before the name is read.
        category.NAME = Sage50FileLayout.ReadCp1252String(data, 0, 60).Trim

        Return category
    End Function

    ''' <summary>
    ''' Builds a charity fund whose id comes from the caller. Bytes 0 to 3 of the record are not
    ''' read, and the remaining fields run in record order from FUNDTYPE at 4 to OPENING_BALANCE at
    ''' 183.
    ''' </summary>
    Friend Function ParseCharityFund(ByVal data As Byte(), ByVal fundId As Integer) As CharityFundFunctions.CharityFund
        Dim fund As CharityFundFunctions.CharityFund = New CharityFundFunctions.CharityFund() With {.FUNDID = fundId}
        ' The id is checked after it is stored, and -1 rejects the record before any byte is read.
        If fund.FUNDID = -1 Then Throw New InvalidRecordException(StringTable.GetString(-54333386))
        ' The text fields have unusual widths, but each starts at the previous start plus its
        ' width plus one. That gives 8 + 63 + 1 = 72 for CONTACT, 72 + 30 + 1 = 103 for HELDBY,
        ' 103 + 62 + 1 = 166 for NOMINAL and 166 + 8 + 1 = 175 for BALANCE.
        fund.FUNDTYPE = Sage50FileLayout.ReadInt32(data, 4)
        fund.DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 8, 63).Trim
        fund.CONTACT = Sage50FileLayout.ReadCp1252String(data, 72, 30).Trim
        fund.HELDBY = Sage50FileLayout.ReadCp1252String(data, 103, 62).Trim
        fund.NOMINAL = Sage50FileLayout.ReadCp1252String(data, 166, 8).Trim
        ' The two balances are consecutive 8-byte doubles at 175 and 183. They are stored
        ' unrounded and keep their sign.
        fund.BALANCE = Sage50FileLayout.ReadDouble(data, 175)
        fund.OPENING_BALANCE = Sage50FileLayout.ReadDouble(data, 183)
        Return fund
    End Function

    ''' <summary>
    ''' Reads a chart of accounts: its own name, a run of named groups with one-byte indexes, then
    ''' the create date and the deleted flag. Every read uses an absolute offset, and no version
    ''' adjustment applies here.
    ''' </summary>
    Friend Function ParseChartOfAccounts(ByVal data As Byte()) As ChartOfAccountsFunctions.ChartData
        Dim chart As ChartOfAccountsFunctions.ChartData = New ChartOfAccountsFunctions.ChartData
        ' The chart name fills 0 to 59, and the first group begins at 61, one byte after it.
        chart.CHART_NAME = Sage50FileLayout.ReadCp1252String(data, 0, 60).Trim()
        ' Each named group starts 118 bytes after the previous (61, 179, 297 …), and its index
        ' byte is 61 bytes into the group.
        chart.NAME_SALES = Sage50FileLayout.ReadCp1252String(data, 61, 60).Trim()
        ' Index bytes run 122, 240, 358 and so on, on the same 118-byte step as the names. So
        ' group n's index is at 122 + (n - 1) * 118, and the ninth, capital reserves, is at 122 +
        ' 8 * 118 = 1066.
        chart.SALES_INDEX = data(122)
        chart.NAME_PURCHASE = Sage50FileLayout.ReadCp1252String(data, 179, 60).Trim()
        chart.PURCHASE_INDEX = data(240)
        chart.NAME_EXPENSE = Sage50FileLayout.ReadCp1252String(data, 297, 60).Trim()
        chart.EXPENSE_INDEX = data(358)
        chart.NAME_OVERHEADS = Sage50FileLayout.ReadCp1252String(data, 415, 60).Trim()
        chart.OVERHEADS_INDEX = data(476)
        chart.NAME_FIXED_ASSETS = Sage50FileLayout.ReadCp1252String(data, 533, 60).Trim()
        chart.FIXED_ASSETS_INDEX = data(594)
        chart.NAME_CURRENT_ASSETS = Sage50FileLayout.ReadCp1252String(data, 651, 60).Trim()
        chart.CURRENT_ASSETS_INDEX = data(712)
        chart.NAME_CURRENT_LIABILITIES = Sage50FileLayout.ReadCp1252String(data, 769, 60).Trim()
        chart.CURRENT_LIABILITIES_INDEX = data(830)
        chart.NAME_LONG_TERM_LIABILITIES = Sage50FileLayout.ReadCp1252String(data, 887, 60).Trim()
        chart.LONG_TERM_LIABILITIES_INDEX = data(948)
        chart.NAME_CAPITAL_RESERVES = Sage50FileLayout.ReadCp1252String(data, 1005, 60).Trim()
        chart.CAPITAL_RESERVES_INDEX = data(1066)
        ' The create date at 1241 is 1123 + 118, one group step past the last name read. The
        ' deleted flag at 1249 shows that the date takes 8 bytes.
        chart.NAME_TAXATION = Sage50FileLayout.ReadCp1252String(data, 1123, 60).Trim()
        Try
            chart.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 1241)
        Catch
            ' 30 Dec 1899 is OLE Automation date 0, so an unreadable date looks the same as a
            ' stored zero.
            chart.RECORD_CREATE_DATE = New DateTime(1899, 12, 30)
        End Try
        ' RECORD_DELETED is kept as a 16-bit number. This parser does not skip deleted charts; it
        ' returns them like any other.
        chart.RECORD_DELETED = Sage50FileLayout.ReadInt16(data, 1249)
        Return chart
    End Function

    ''' <summary>
    ''' The 32-bit id sits at 0, the 8-byte reference at 4 and the 60-byte description at 13, one
    ''' byte after the reference ends at 11. Both texts are trimmed.
    ''' </summary>
    Friend Function ParseCostCode(ByVal data As Byte()) As CostCodeFunctions.CostCode
        Return New CostCodeFunctions.CostCode() With {.Reference = Sage50FileLayout.ReadCp1252String(data, 4, 8).Trim(), .Description = Sage50FileLayout.ReadCp1252String(data, 13, 60).Trim(), .CostCodeID = Sage50FileLayout.ReadInt32(data, 0)}
    End Function
    ''' <summary>
    ''' In record order: a 30-byte name at 0, a 2-byte code at 31, a 100-byte VAT format at 34 and a
    ''' 16-bit EU flag at 135 (34 + 100 + 1). The flag stays a number and is not converted to
    ''' Boolean.
    ''' </summary>
    Friend Function ParseCountry(ByVal data As Byte()) As CountryFunctions.Country
        Return New CountryFunctions.Country() With {.COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(data, 31, 2).Trim(), .COUNTRY_NAME = Sage50FileLayout.ReadCp1252String(data, 0, 30).Trim(), .EU_MEMBER = Sage50FileLayout.ReadInt16(data, 135), .VAT_FORMAT = Sage50FileLayout.ReadCp1252String(data, 34, 100).Trim()}
    End Function
    ''' <summary>
    ''' The 30-byte name at 0 is followed by a 3-byte code at 31, a 3-byte symbol at 35 and the
    ''' exchange rate, a double at 39 (35 + 3 + 1). The rate is stored as read, without rounding.
    ''' </summary>
    Friend Function ParseCurrency(ByVal data As Byte()) As CurrencyFunctions.Currency
        Return New CurrencyFunctions.Currency() With {.CODE = Sage50FileLayout.ReadCp1252String(data, 31, 3).Trim(), .EXCHANGE_RATE = Sage50FileLayout.ReadDouble(data, 39), .NAME = Sage50FileLayout.ReadCp1252String(data, 0, 30).Trim(), .SYMBOL = Sage50FileLayout.ReadCp1252String(data, 35, 3).Trim()}
    End Function
    ''' <summary>
    ''' The record must be long enough for every offset read, the highest being the create and
    ''' modify dates at 6237 and 6245.
    ''' </summary>
    Friend Function ParseCustomer(ByVal data As Byte()) As CustomerFunctions.Customer
        ' ParseCustomer receives only bytes, so the account reference it checks is the one it
        ' reads. Offsets fall into two groups: fixed ones, and ones relative to
        ' CustomerBalanceOffset for the balance, the monthly runs, the header links and the last
        ' dates. Any exception, including InvalidRecordException from the check, ends the parse
        ' with no customer returned.
        Dim customer As CustomerFunctions.Customer = New CustomerFunctions.Customer
        ' The reference is the first 8 bytes, and the name starts at 9. Trimming runs before the
        ' check below, so the check sees the reference without surrounding white space.
        customer.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 0, 8).Trim()
        ' Unlike the other account parsers, this checks the reference read from the record itself
        ' rather than an argument.
        If customer.ACCOUNT_REF.Contains(Chr(&HFF)) Or customer.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then Throw New InvalidRecordException(StringTable.GetString(-54333386))
        ' Four single-byte fields sit side by side: CURRENCY at 1209, DISCOUNT_TYPE at 1210,
        ' ACCOUNT_ON_HOLD at 1211 and OVERRIDE_PRODUCT_TAX at 1212. Each is stored as read, with
        ' no range check.
        customer.ACCOUNT_ON_HOLD = data(1211)
        ' ACCOUNT_STATUS is a 16-bit value at 1780. It lies past the run of 16-bit settings at
        ' 1760, 1762, 1764 and 1766.
        customer.ACCOUNT_STATUS = Sage50FileLayout.ReadInt16(data, 1780)
        ' Invoice address lines follow the name on a 61-byte step: 70, 131, 192, 253, 314. The
        ' contact name at 375 continues the same step.
        customer.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 70, 60).Trim()
        customer.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 131, 60).Trim()
        customer.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 192, 60).Trim()
        customer.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 253, 60).Trim()
        customer.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 314, 60).Trim()
        ' BALANCE anchors the relative block. If GetVersionSizeAdjust(31) yields a different base,
        ' the balance, the twelve-month runs, FIRST_HEADER, LAST_HEADER, the two last dates and
        ' TRADER_FOREIGN_BALANCE all move together. Fixed fields such as NO_OF_HEADER at 6103 stay
        ' where they are.
        customer.BALANCE = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset)
        ' The six analysis fields are 30 bytes each on a 31-byte step: 927, 958, 989, 1020, 1051,
        ' 1082. The sixth ends at 1111.
        customer.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(data, 927, 30).Trim()
        customer.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(data, 958, 30).Trim()
        customer.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(data, 989, 30).Trim()
        customer.ANALYSIS_4 = Sage50FileLayout.ReadCp1252String(data, 1020, 30).Trim()
        customer.ANALYSIS_5 = Sage50FileLayout.ReadCp1252String(data, 1051, 30).Trim()
        customer.ANALYSIS_6 = Sage50FileLayout.ReadCp1252String(data, 1082, 30).Trim()
        ' Contact and telephone are both 30 bytes, at 375 and 406, one 31-byte step apart.
        customer.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 375, 30).Trim()
        ' COUNTRY_CODE is 2 bytes at 2715, and CREDIT_POSITION follows at 2718 as a 16-bit value.
        customer.COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(data, 2715, 2).Trim()
        customer.CURRENCY = data(1209)
        ' DEF_NOM_CODE is 8 bytes at 1144, and VAT_REG_NUMBER starts one byte after it ends, at
        ' 1153.
        customer.DEF_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1144, 8).Trim()
        ' DEF_TAX_CODE keeps the tax code as a 16-bit number. Unlike ParseSageAddress, this parser
        ' does no description lookup.
        customer.DEF_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1766)
        ' The delivery name is at 468, then five delivery lines run from 529 to 773 on the 61-byte
        ' step. The last one ends at 832.
        customer.DEL_NAME = Sage50FileLayout.ReadCp1252String(data, 468, 60).Trim()
        customer.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 529, 60).Trim()
        customer.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 590, 60).Trim()
        customer.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 651, 60).Trim()
        customer.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 712, 60).Trim()
        customer.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 773, 60).Trim()
        customer.DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1764)
        ' Three doubles cluster here: SETTLEMENT_DISC_RATE at 1712, CREDIT_LIMIT at 1720 and
        ' DISCOUNT_RATE at 1752. All are stored as read, with no rounding or range check.
        customer.DISCOUNT_RATE = Sage50FileLayout.ReadDouble(data, 1752)
        customer.DISCOUNT_TYPE = data(1210)
        ' E_MAIL is 255 bytes from 1786 and ends at 2040, and WWW begins at 2042. The five further
        ' addresses run on a 256-byte step (3255, 3511, 3767, 4023, 4279), so the last ends at
        ' 4533.
        customer.E_MAIL = Sage50FileLayout.ReadCp1252String(data, 1786, 255).Trim()
        customer.E_MAIL2 = Sage50FileLayout.ReadCp1252String(data, 3255, 255).Trim()
        customer.E_MAIL3 = Sage50FileLayout.ReadCp1252String(data, 3511, 255).Trim()
        customer.E_MAIL4 = Sage50FileLayout.ReadCp1252String(data, 3767, 255).Trim()
        customer.E_MAIL5 = Sage50FileLayout.ReadCp1252String(data, 4023, 255).Trim()
        customer.E_MAIL6 = Sage50FileLayout.ReadCp1252String(data, 4279, 255).Trim()
        ' FIRST_HEADER and LAST_HEADER are 32-bit values at +356 and +360. They sit between the
        ' payment run, which ends at +339, and the receipt run, which starts at +372. The header
        ' count itself is at the fixed 6103 and does not move with the base.
        customer.FIRST_HEADER = Sage50FileLayout.ReadInt32(data, CustomerBalanceOffset + 356)
        ' INACTIVE_FLAG is a raw byte at the fixed offset 4612. Any non-zero value is kept as
        ' read, not reduced to 1.
        customer.INACTIVE_FLAG = data(4612)
        customer.LAST_HEADER = Sage50FileLayout.ReadInt32(data, CustomerBalanceOffset + 360)
        ' The two dates sit two bytes apart, at +8 and +10. They fall between BALANCE at +0 and
        ' the invoice run at +20.
        customer.LAST_INV_DATE = Sage50FileLayout.ReadDate(data, CustomerBalanceOffset + 8)
        customer.LAST_PAY_DATE = Sage50FileLayout.ReadDate(data, CustomerBalanceOffset + 10)
        customer.NAME = Sage50FileLayout.ReadCp1252String(data, 9, 60).Trim()
        ' NO_OF_HEADER at 6103 directly follows PAYMENT_CF, an 8-byte double at 6095.
        customer.NO_OF_HEADER = Sage50FileLayout.ReadInt32(data, 6103)
        customer.OVERRIDE_PRODUCT_NOMINAL = data(2734)
        customer.OVERRIDE_PRODUCT_TAX = data(1212)
        ' PRICE_LIST_REF is 8 bytes at 2691. It is stored as trimmed text, and this parser does
        ' not resolve it to a price list.
        customer.PRICE_LIST_REF = Sage50FileLayout.ReadCp1252String(data, 2691, 8).Trim()
        Try
            ' Each date has its own Try, so a bad create date falls back without stopping the
            ' modify-date read at 6245, and the reverse.
            customer.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 6237)
        Catch
            customer.RECORD_CREATE_DATE = New DateTime(1899, 12, 30)
        End Try
        Try
            customer.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 6245)
        Catch
            customer.RECORD_MODIFY_DATE = New DateTime(1899, 12, 30)
        End Try
        customer.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1712)
        ' SETTLEMENT_DUE_DAYS is signed 16-bit at 1762, next to PAYMENT_DUE_DAYS at 1760.
        customer.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1762)
        customer.TELEPHONE = Sage50FileLayout.ReadCp1252String(data, 406, 30).Trim()
        customer.TELEPHONE_2 = Sage50FileLayout.ReadCp1252String(data, 2298, 30).Trim()
        ' TRADER_FOREIGN_BALANCE is at +482, past the end of the receipt run (+460 + 8 = +468). It
        ' is the furthest read in the relative block.
        customer.TRADER_FOREIGN_BALANCE = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 482)
        customer.VAT_REG_NUMBER = Sage50FileLayout.ReadCp1252String(data, 1153, 20).Trim()
        customer.WWW = Sage50FileLayout.ReadCp1252String(data, 2042, 255).Trim()
        ' SALES_REP (2532) and ACCOUNT_MANAGER (2593) are 60-byte text fields, one 61-byte step
        ' apart.
        customer.ACCOUNT_MANAGER = Sage50FileLayout.ReadCp1252String(data, 2593, 60).Trim
        customer.CREDIT_LIMIT = Sage50FileLayout.ReadDouble(data, 1720)
        ' CREDIT_MTHn is read at CustomerBalanceOffset + 132 + (n - 1) * 8, so month 7 falls at
        ' +180.
        customer.CREDIT_MTH1 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 132)
        customer.CREDIT_MTH2 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 140)
        customer.CREDIT_MTH3 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 148)
        customer.CREDIT_MTH4 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 156)
        customer.CREDIT_MTH5 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 164)
        customer.CREDIT_MTH6 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 172)
        customer.CREDIT_MTH7 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 180)
        customer.CREDIT_MTH8 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 188)
        customer.CREDIT_MTH9 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 196)
        customer.CREDIT_MTH10 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 204)
        customer.CREDIT_MTH11 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 212)
        customer.CREDIT_MTH12 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 220)
        ' CREDIT_POSITION is 16-bit at 2718, one byte after the 2-byte country code ends.
        customer.CREDIT_POSITION = Sage50FileLayout.ReadInt16(data, 2718)
        ' Monthly values are 8-byte doubles in a run of twelve: invoices from +20 to +108 (20 + 11
        ' * 8), credits from +132 to +220, payments from +244 to +332 and receipts from +372 to
        ' +460.
        customer.INVOICE_MTH1 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 20)
        customer.INVOICE_MTH2 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 28)
        customer.INVOICE_MTH3 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 36)
        customer.INVOICE_MTH4 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 44)
        customer.INVOICE_MTH5 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 52)
        customer.INVOICE_MTH6 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 60)
        customer.INVOICE_MTH7 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 68)
        customer.INVOICE_MTH8 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 76)
        customer.INVOICE_MTH9 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 84)
        customer.INVOICE_MTH10 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 92)
        customer.INVOICE_MTH11 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 100)
        customer.INVOICE_MTH12 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 108)
        ' PAYMENT_CF is a double at the fixed 6095, not relative to CustomerBalanceOffset, even
        ' though the monthly payments are.
        customer.PAYMENT_CF = Sage50FileLayout.ReadDouble(data, 6095)
        customer.PAYMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1760)
        ' ReadUInt16 is used here, while the neighbouring day counts use ReadInt16, so a stored
        ' 0xFFFF reads as 65535 rather than -1.
        customer.PAYMENT_DUE_FROM = Sage50FileLayout.ReadUInt16(data, 5186)
        ' PAYMENT_MTHn is at +244 + (n - 1) * 8. Month 12 sits at +332 and ends before +340.
        customer.PAYMENT_MTH1 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 244)
        customer.PAYMENT_MTH2 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 252)
        customer.PAYMENT_MTH3 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 260)
        customer.PAYMENT_MTH4 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 268)
        customer.PAYMENT_MTH5 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 276)
        customer.PAYMENT_MTH6 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 284)
        customer.PAYMENT_MTH7 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 292)
        customer.PAYMENT_MTH8 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 300)
        customer.PAYMENT_MTH9 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 308)
        customer.PAYMENT_MTH10 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 316)
        customer.PAYMENT_MTH11 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 324)
        customer.PAYMENT_MTH12 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 332)
        ' RECEIPT_MTHn is at +372 + (n - 1) * 8. The run starts after LAST_HEADER, which ends at
        ' +364.
        customer.RECEIPT_MTH1 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 372)
        customer.RECEIPT_MTH2 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 380)
        customer.RECEIPT_MTH3 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 388)
        customer.RECEIPT_MTH4 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 396)
        customer.RECEIPT_MTH5 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 404)
        customer.RECEIPT_MTH6 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 412)
        customer.RECEIPT_MTH7 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 420)
        customer.RECEIPT_MTH8 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 428)
        customer.RECEIPT_MTH9 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 436)
        customer.RECEIPT_MTH10 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 444)
        customer.RECEIPT_MTH11 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 452)
        customer.RECEIPT_MTH12 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 460)
        customer.SALES_REP = Sage50FileLayout.ReadCp1252String(data, 2532, 60).Trim()

        ' The new_ copies must follow the reads of ACCOUNT_REF, NAME and INACTIVE_FLAG, because
        ' they start equal to those values.
        customer.new_ACCOUNT_REF = customer.ACCOUNT_REF
        customer.new_NAME = customer.NAME
        customer.new_INACTIVE_FLAG = customer.INACTIVE_FLAG
        ' Any exception above ends the method, so a customer that reaches the caller always has
        ' this flag True.
        customer.fullyLoaded = True

        Return customer
    End Function

    ''' <summary>
    ''' Bytes 0 to 3 are skipped. The 60-byte name starts at 4 and the 8-byte reference at 65 (4 +
    ''' 60 + 1), and both are trimmed before the copy below.
    ''' </summary>
    Friend Function ParseDepartment(ByVal data As Byte()) As DepartmentFunctions.DepartmentCode
        Dim department As DepartmentFunctions.DepartmentCode = New DepartmentFunctions.DepartmentCode()
        department.NAME = Sage50FileLayout.ReadCp1252String(data, 4, 60).Trim()
        department.DEPT_REF = Sage50FileLayout.ReadCp1252String(data, 65, 8).Trim()
        ' new_DEPT_REF starts equal to the value just read.
        department.new_DEPT_REF = department.DEPT_REF
        Return department
    End Function


    ''' <summary>
    ''' Builds a budget line whose nominal reference comes from the caller; bytes 0 to 8 of the
    ''' record are not read. The raw figures go into the Persisted fields, and Actual and Budget are
    ''' derived from them, so the Persisted reads must come first.
    ''' </summary>
    Friend Function ParseFinancialBudget(ByVal data As Byte(), ByVal nominalRef As String) As FinancialBudgetFunctions.FinancialBudget
        Dim budget As FinancialBudgetFunctions.FinancialBudget = New FinancialBudgetFunctions.FinancialBudget

        ' In record order: DepartmentID (32-bit at 9), Year (16-bit at 13), PersistedBudget
        ' (double at 15), Period (16-bit at 23), PersistedActual (double at 25) and the
        ' NomCategory byte at 41.
        budget.PersistedActual = Sage50FileLayout.ReadDouble(data, 25)
        budget.PersistedBudget = Sage50FileLayout.ReadDouble(data, 15)
        budget.DepartmentID = Sage50FileLayout.ReadInt32(data, 9)
        ' NomCategory is a raw byte, stored without any check.
        budget.NomCategory = data(41)
        budget.NominalRefn = nominalRef
        budget.Period = Sage50FileLayout.ReadInt16(data, 23)
        budget.Year = Sage50FileLayout.ReadInt16(data, 13)
        ' Actual and Budget always end up non-negative, and the sign survives only in the
        ' Persisted fields. For example, -123.456 becomes 123.46.
        budget.Actual = Math.Abs(budget.PersistedActual)
        budget.Budget = Math.Abs(budget.PersistedBudget)
        ' Math.Round defaults to round-half-to-even, so an exact midpoint goes to the even last
        ' digit.
        budget.Actual = Math.Round(budget.Actual, 2)
        ' For example, 0.125, which a double holds exactly, becomes 0.12, while 0.375 becomes
        ' 0.38. Abs runs before Round, so -0.125 also gives 0.12.
        budget.Budget = Math.Round(budget.Budget, 2)
        Return budget
    End Function

    ''' <summary>
    ''' Builds one goods-received note line. The reference argument is stored first but overwritten
    ''' by the key built near the end. All three date reads (posted, create and modify) fall back to
    ''' 30 Dec 1899 on failure, so no date read can end this parse.
    ''' </summary>
    Friend Function ParseGoodsReceivedNote(ByVal reference As String, ByVal data As Byte(), ByVal headerOnly As Boolean) As GoodsNoteFunctions.GoodsReceivedNote
        Dim note As GoodsNoteFunctions.GoodsReceivedNote = New GoodsNoteFunctions.GoodsReceivedNote

        note.REFERENCE = reference
        note.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 12, 8).Trim
        ' ORDER_NO, GOODS_NO and ITEM_NO are 32-bit integers at 0, 4 and 8. Together they form the
        ' REFERENCE key at the end.
        note.GOODS_NO = Sage50FileLayout.ReadInt32(data, 4)
        ' GRN_NEXT and GRN_PREV are 32-bit values at 178 and 182. They are stored as read, and
        ' this parser does not follow them.
        note.GRN_NEXT = Sage50FileLayout.ReadInt32(data, 178)
        note.GRN_PREV = Sage50FileLayout.ReadInt32(data, 182)
        note.ITEM_NO = Sage50FileLayout.ReadInt32(data, 8)
        note.ORDER_NO = Sage50FileLayout.ReadInt32(data, 0)
        ' POP_ITEM_NO is read unsigned from 21, so it ranges from 0 to 65535. The account
        ' reference occupies 12 to 19 just before it.
        note.POP_ITEM_NO = Sage50FileLayout.ReadUInt16(data, 21)
        Try
            ' POSTED_DATE at 196 takes two bytes, since the quantities begin at 198.
            note.POSTED_DATE = Sage50FileLayout.ReadDate(data, 196)
        Catch
            note.POSTED_DATE = New DateTime(1899, 12, 30)
        End Try
        ' Five quantity doubles run from 198 to 237: amount, ordered, to deliver, received and
        ' balance, at 198, 206, 214, 222 and 230. Each is stored as read, and QTY_BALANCE is not
        ' recomputed from the others.
        note.QTY_AMOUNT = Sage50FileLayout.ReadDouble(data, 198)
        note.QTY_BALANCE = Sage50FileLayout.ReadDouble(data, 230)
        note.QTY_ORDERED = Sage50FileLayout.ReadDouble(data, 206)
        note.QTY_RECEIVED = Sage50FileLayout.ReadDouble(data, 222)
        note.QTY_TO_DELIVER = Sage50FileLayout.ReadDouble(data, 214)
        ' STOCK_CODE is 30 bytes at 23, and STOCK_DESC is 120 bytes at 54 (23 + 30 + 1).
        note.STOCK_CODE = Sage50FileLayout.ReadCp1252String(data, 23, 30).Trim
        note.STOCK_DESC = Sage50FileLayout.ReadCp1252String(data, 54, 120).Trim
        note.SUPPLIER_GRN = Sage50FileLayout.ReadCp1252String(data, 175, 20).Trim
        Try
            ' The create and modify dates are 8 bytes each, at 266 and 274, and each has its own
            ' fallback.
            note.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 266)
        Catch
            note.RECORD_CREATE_DATE = New DateTime(1899, 12, 30)
        End Try
        Try
            note.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 274)
        Catch
            note.RECORD_MODIFY_DATE = New DateTime(1899, 12, 30)
        End Try
        ' The reference argument is replaced here by a key built from the record. Order number is
        ' padded to 7 digits, goods number to 8 and the zero-based item number to 8, so order 42,
        ' goods 3, item 1 gives "0000042" & "00000003" & "00000000". PadLeft never truncates, so
        ' longer numbers make a longer key.
        note.REFERENCE = note.ORDER_NO.ToString().PadLeft(7, "0"c) & note.GOODS_NO.ToString.PadLeft(8, "0"c) & (note.ITEM_NO - 1).ToString.PadLeft(8, "0"c)


        Return note
    End Function

    ''' <summary>
    ''' Builds a transaction header whose account reference comes from the caller. The type label,
    ''' the two outstanding amounts and the day count are derived from values already read, so they
    ''' must stay after those reads. The modify-date read has no fallback, so a failure there
    ''' returns no header.
    ''' </summary>
    Friend Function ParseHeaderData(ByVal accountRef As String, ByVal data As Byte()) As HeaderData
        Dim header As HeaderData = New HeaderData
        header.ACCOUNT_REF = accountRef
        ' Six consecutive doubles from 152 hold the base net, tax and paid amounts (152, 160, 168)
        ' and their foreign counterparts (176, 184, 192). The outstanding figures below use
        ' exactly these six.
        header.AMOUNT_PAID = Sage50FileLayout.ReadDouble(data, 168)
        header.BANK_CODE = Sage50FileLayout.ReadCp1252String(data, 10, 8).Trim
        ' DATE at 148 and POSTED_DATE at 150 are two-byte dates side by side. DATE is the one used
        ' for numberOfDaysOutstanding.
        header.DATE = Sage50FileLayout.ReadDate(data, 148)
        header.DATE_DUE = Sage50FileLayout.ReadDate(data, 241)
        header.DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 236)
        header.DETAILS = Sage50FileLayout.ReadCp1252String(data, 50, 60).Trim
        header.EURO_GROSS = Sage50FileLayout.ReadDouble(data, 321)
        ' UNIQUE_REF (200), FIRST_SPLIT (204), LAST_SPLIT (208) and NO_OF_SPLIT (212) form a run
        ' of 32-bit integers straight after the foreign amounts.
        header.FIRST_SPLIT = Sage50FileLayout.ReadInt32(data, 204)
        header.FOREIGN_AMOUNT_PAID = Sage50FileLayout.ReadDouble(data, 192)
        header.FOREIGN_GROSS = Sage50FileLayout.ReadDouble(data, 337)
        header.FOREIGN_NET_AMOUNT = Sage50FileLayout.ReadDouble(data, 176)
        header.FOREIGN_RATE = Sage50FileLayout.ReadDouble(data, 345)
        header.FOREIGN_TAX_AMOUNT = Sage50FileLayout.ReadDouble(data, 184)
        header.INV_REF = Sage50FileLayout.ReadCp1252String(data, 19, 30).Trim
        header.ISP_REFERENCE = Sage50FileLayout.ReadInt32(data, 728)
        header.LAST_SPLIT = Sage50FileLayout.ReadInt32(data, 208)
        header.NET_AMOUNT = Sage50FileLayout.ReadDouble(data, 152)
        ' Two link pairs follow from 216 to 228: NEXT_ACCOUNT and PREV_ACCOUNT, then NEXT_BANK and
        ' PREV_BANK. They are stored only as numbers.
        header.NEXT_ACCOUNT = Sage50FileLayout.ReadInt32(data, 216)
        header.NEXT_BANK = Sage50FileLayout.ReadInt32(data, 224)
        header.NO_OF_SPLIT = Sage50FileLayout.ReadInt32(data, 212)
        ' PAID_FLAG is a 16-bit value at 113, just before the 32-byte username at 115.
        header.PAID_FLAG = Sage50FileLayout.ReadInt16(data, 113)
        header.POSTED_DATE = Sage50FileLayout.ReadDate(data, 150)
        header.PREV_ACCOUNT = Sage50FileLayout.ReadInt32(data, 220)
        header.PREV_BANK = Sage50FileLayout.ReadInt32(data, 228)
        ' Unlike most record dates in this module, a failed read here has no fallback and ends the
        ' parse.
        header.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 1087)
        header.TAX_AMOUNT = Sage50FileLayout.ReadDouble(data, 160)
        header.UNIQUE_REF = Sage50FileLayout.ReadInt32(data, 200)
        ' The username field is 32 bytes, from 115 to 146, and ends just before DATE at 148.
        header.username = Sage50FileLayout.ReadCp1252String(data, 115, 32).Trim
        '
        header.typeAsSdoInteger = data(0)
        ' The first byte is mapped to a type mnemonic and display name.
        Dim tlabel As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(header.typeAsSdoInteger)
        ' type and typeName both come from the one label returned for byte 0. If sdoIntegerToType
        ' returned Nothing, reading tlabel.type would throw NullReferenceException.
        header.type = tlabel.type
        header.typeName = tlabel.name
        '
        header.outstandingAmount = header.NET_AMOUNT + header.TAX_AMOUNT - header.AMOUNT_PAID
        ' Outstanding is net plus tax less paid, as in the base-currency line above: 100 + 20 - 50
        ' leaves 70.
        header.outstandingAmountForeign = header.FOREIGN_NET_AMOUNT + header.FOREIGN_TAX_AMOUNT - header.FOREIGN_AMOUNT_PAID
        ' This is measured against the clock at parse time in fractional days, and it does not
        ' advance while the object is held.
        header.numberOfDaysOutstanding = (DateTime.Now - header.DATE).TotalDays
        Return header
    End Function

    ''' <summary>
    ''' Sales invoices, sales orders and purchase orders read the same header offsets, for example
    ''' account at 4, addresses from 74 and items net at 1253. A layout change here usually has to
    ''' be matched in the other two parsers.
    ''' </summary>
    Friend Function ParseSalesInvoice(ByVal invoiceNumber As Integer, ByVal data As Byte(), ByVal headerOnly As Boolean) As SalesInvoiceFunctions.Invoice

        ' Builds an invoice header and, unless headerOnly is set, its line items. The invoice
        ' number comes from the caller and is not read from the record. The two record dates have
        ' fallbacks here, but INVOICE_DATE and PAYMENT_DUE_DATE do not, so an exception from
        ' either read ends the parse.
        Dim invoice As SalesInvoiceFunctions.Invoice = New SalesInvoiceFunctions.Invoice()

        ' Both number properties receive the same argument value. Nothing in this method reads
        ' bytes 0 to 3.
        invoice.INVOICE_NUMBER = invoiceNumber
        invoice.INVOICE_NUMBER_FOR_INVOICES = invoiceNumber
        ' ACCOUNT_REF is 8 bytes at 4 and NAME is 60 bytes at 13, one byte after it.
        ' ParseSalesOrder and ParsePurchaseOrder read the same slots.
        invoice.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 4, 8).Trim
        ' Invoice address lines run 74, 135, 196, 257, 318 on a 61-byte step, and DELIVERY_NAME at
        ' 379 continues the same step.
        invoice.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 74, 60).Trim
        invoice.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 135, 60).Trim
        invoice.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 196, 60).Trim
        invoice.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 257, 60).Trim
        invoice.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 318, 60).Trim
        ' AMOUNT_PREPAID (1277), CARR_NET (1285), CARR_TAX (1293) and CUST_DISC_RATE (1301) are
        ' consecutive doubles after SETTLEMENT_DISC_RATE at 1269.
        invoice.AMOUNT_PREPAID = Sage50FileLayout.ReadDouble(data, 1277)
        invoice.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(data, 1943, 30).Trim
        invoice.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(data, 1974, 30).Trim
        invoice.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(data, 2005, 30).Trim
        invoice.BANK_CODE = Sage50FileLayout.ReadCp1252String(data, 1171, 8).Trim
        ' The base-currency block runs in 8-byte steps: BASE_TOT_NET 1309, BASE_TOT_TAX 1317,
        ' BASE_SETT_DISC_RATE 1325, BASE_AMOUNT_PAID 1333, BASE_CARR_NET 1341 and BASE_CARR_TAX
        ' 1349. None of them is recalculated from the other figures.
        invoice.BASE_AMOUNT_PAID = Sage50FileLayout.ReadDouble(data, 1333)
        invoice.BASE_CARR_NET = Sage50FileLayout.ReadDouble(data, 1341)
        invoice.BASE_CARR_TAX = Sage50FileLayout.ReadDouble(data, 1349)
        invoice.BASE_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1785)
        invoice.BASE_SETT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1325)
        invoice.BASE_TOT_NET = Sage50FileLayout.ReadDouble(data, 1309)
        invoice.BASE_TOT_TAX = Sage50FileLayout.ReadDouble(data, 1317)
        ' CARR_TAX_CODE (1371), CARR_DEPT_NUMBER (1373) and GLOBAL_DEPT_NUMBER (1377) are 16-bit
        ' values. They follow the two-byte INVOICE_DATE at 1365 and SETTLEMENT_DUE_DAYS at 1367.
        invoice.CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1373)
        invoice.CARR_NET = Sage50FileLayout.ReadDouble(data, 1285)
        invoice.CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1162, 8).Trim
        invoice.CARR_TAX = Sage50FileLayout.ReadDouble(data, 1293)
        invoice.CARR_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1371)
        invoice.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 745, 30).Trim
        ' CURRENCYID is one byte at 1420. EURO_GROSS, EURO_RATE, FOREIGN_GROSS and FOREIGN_RATE
        ' follow as doubles from 1422 to 1446.
        invoice.CURRENCYID = data(1420)
        invoice.CUST_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1301)
        invoice.CUST_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(data, 856, 60).Trim
        invoice.CUST_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(data, 917, 30).Trim
        invoice.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 440, 60).Trim
        invoice.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 501, 60).Trim
        invoice.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 562, 60).Trim
        invoice.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 623, 60).Trim
        invoice.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 684, 60).Trim
        ' DELETED_FLAG is 16-bit at 1458, right after EXTERNAL_USAGE (32-bit at 1454). Deleted
        ' invoices are parsed and returned like any other.
        invoice.DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 1458)
        invoice.DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(data, 379, 60).Trim
        invoice.DISCOUNT_COMMENT1 = Sage50FileLayout.ReadCp1252String(data, 1663, 60).Trim
        invoice.DISCOUNT_COMMENT2 = Sage50FileLayout.ReadCp1252String(data, 1724, 60).Trim
        ' Three one-byte codes sit together: INVOICE_TYPE_CODE at 1250, DISCOUNT_TYPE at 1251 and
        ' PAYMENT_TYPE at 1252. ITEMS_NET starts at 1253.
        invoice.DISCOUNT_TYPE = data(1251)
        invoice.EURO_GROSS = Sage50FileLayout.ReadDouble(data, 1422)
        invoice.EURO_RATE = Sage50FileLayout.ReadDouble(data, 1430)
        invoice.EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(data, 1454)
        ' FIRST_ITEM at 1383 is stored only as a number. The line items themselves come from the
        ' loader at the end.
        invoice.FIRST_ITEM = Sage50FileLayout.ReadInt32(data, 1383)
        invoice.FOREIGN_GROSS = Sage50FileLayout.ReadDouble(data, 1438)
        invoice.FOREIGN_RATE = Sage50FileLayout.ReadDouble(data, 1446)
        ' GDN_NUMBER is 32-bit at 1939, just before the analysis fields start at 1943.
        invoice.GDN_NUMBER = Sage50FileLayout.ReadInt32(data, 1939)
        invoice.GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1377)
        ' INVOICE_DATE has no Try around it, so an exception from this read leaves the method.
        invoice.INVOICE_DATE = Sage50FileLayout.ReadDate(data, 1365)
        invoice.INTRASTAT_STATUS = Sage50FileLayout.ReadInt16(data, 2503)
        invoice.INVOICE_TYPE_CODE = data(1250)
        ' ITEMS_NET and ITEMS_TAX are doubles at 1253 and 1261. Unlike the two order parsers, this
        ' method derives no gross total from them.
        invoice.ITEMS_NET = Sage50FileLayout.ReadDouble(data, 1253)
        invoice.ITEMS_TAX = Sage50FileLayout.ReadDouble(data, 1261)
        invoice.LAST_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1538)
        invoice.NAME = Sage50FileLayout.ReadCp1252String(data, 13, 60).Trim
        invoice.NETVALUE_DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 1602, 60).Trim
        invoice.NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1586)
        invoice.NETVALUE_DISCOUNT_PERCENT = Sage50FileLayout.ReadDouble(data, 1594)
        invoice.NOTES_1 = Sage50FileLayout.ReadCp1252String(data, 948, 60).Trim
        invoice.NOTES_2 = Sage50FileLayout.ReadCp1252String(data, 1009, 60).Trim
        invoice.NOTES_3 = Sage50FileLayout.ReadCp1252String(data, 1070, 60).Trim
        ' ORDER_NUMBER is a 7-byte text field at 787, not an integer. The order parsers read
        ' INVOICE_NUMBER from the same slot.
        invoice.ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(data, 787, 7).Trim
        invoice.PAYMENT_DUE_DATE = Sage50FileLayout.ReadDate(data, 2129)
        invoice.PAYMENT_REF = Sage50FileLayout.ReadCp1252String(data, 1131, 30).Trim
        invoice.PAYMENT_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1526)
        invoice.PAYMENT_TYPE = data(1252)
        ' The status bytes sit in a row: PRINTED_CODE 2500, POSTED_CODE 2501 and STATUS 2502,
        ' followed by the 16-bit INTRASTAT_STATUS at 2503.
        invoice.POSTED_CODE = data(2501)
        invoice.PRINTED_CODE = data(2500)
        Try
            ' These fallbacks set this parser apart from ParseSalesOrder and ParsePurchaseOrder,
            ' which read the same offsets 2521 and 2529 with no Try.
            invoice.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 2521)
        Catch
            invoice.RECORD_CREATE_DATE = New DateTime(1899, 12, 30)
        End Try
        Try
            invoice.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 2529)
        Catch
            invoice.RECORD_MODIFY_DATE = New DateTime(1899, 12, 30)
        End Try
        ' SEND_VIA_EMAIL is the raw byte at 1574.
        invoice.SEND_VIA_EMAIL = data(1574)
        invoice.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1269)
        invoice.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1367)
        invoice.STATUS = data(2502)
        invoice.TAKEN_BY = Sage50FileLayout.ReadCp1252String(data, 795, 60).Trim
        ' The net-value discount fields: UNALLOCATED at 1530, LAST at 1538, the amount at 1586,
        ' the percent at 1594 and a 60-byte description at 1602. BASE_NETVALUE_DISCOUNT sits apart
        ' at 1785.
        invoice.UNALLOCATED_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1530)

        ' Line items load after every header field is set, since the loader is handed this
        ' invoice. With headerOnly the lineItems property is left untouched.
        If Not headerOnly Then
            ' The second argument is Nothing. An exception from the loader propagates, so with
            ' headerOnly False a line-item failure means no invoice is returned.
            invoice.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(invoice, Nothing)
        End If
        Return invoice
    End Function

    ''' <summary>
    ''' Builds one line item for the given document type. Most offsets are written relative to the
    ''' shift, while the stock code and description are absolute, and two reads depend on the
    ''' document type. The gross amount is derived last from net and tax, and service text is
    ''' fetched only for a positive OFFSET.
    ''' </summary>
    Friend Function ParseLineItem(ByVal data As Byte(), ByVal documentType As LedgerDocumentFunctions.SageDocumentType) As LineItemFunctions.LineItem
        Dim item As LineItemFunctions.LineItem = New LineItemFunctions.LineItem
        ' Set first so that the item reports the type it was parsed as. The type checks below
        ' compare this same argument.
        item.documentType = documentType
        ' Offsets below are written 60 bytes short and corrected by this shift, so that 92 + 60 =
        ' 152 lands on the byte after the 120-byte description that starts at 31. Stock code and
        ' description are read at absolute offsets and do not take the shift.
        Dim shift As Integer = 60
        ' With the shift, ADD_DISC_RATE is at 408, and the base amounts follow in 8-byte steps:
        ' BASE_FULL_NET 416, BASE_NET 424 and BASE_TAX 432.
        item.ADD_DISC_RATE = Sage50FileLayout.ReadDouble(data, 348 + shift)
        item.BASE_FULL_NET = Sage50FileLayout.ReadDouble(data, 356 + shift)
        item.BASE_NET = Sage50FileLayout.ReadDouble(data, 364 + shift)
        item.BASE_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 556 + shift)
        item.BASE_TAX = Sage50FileLayout.ReadDouble(data, 372 + shift)
        ' COMMENT_1 is at 152 and COMMENT_2 at 213 (153 + 60), each 60 bytes, so the second ends
        ' at 272.
        item.COMMENT_1 = Sage50FileLayout.ReadCp1252String(data, 92 + shift, 60).Trim
        item.COMMENT_2 = Sage50FileLayout.ReadCp1252String(data, 153 + shift, 60).Trim
        item.COST_CODE_ID = Sage50FileLayout.ReadInt32(data, 510 + shift)
        item.DELIVERY_DATE = Sage50FileLayout.ReadDate(data, 287 + shift)
        item.DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 390 + shift)
        ' The description runs from 31 to 150, after the 30-byte stock code at 0.
        item.DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 31, 120).Trim
        ' With the shift, the quantity run starts at QTY_ORDER, 223 + 60 = 283. UNIT_PRICE (315),
        ' DISCOUNT_RATE (331) and DISCOUNT_AMOUNT (339) follow it.
        item.DISCOUNT_AMOUNT = Sage50FileLayout.ReadDouble(data, 279 + shift)
        item.DISCOUNT_RATE = Sage50FileLayout.ReadDouble(data, 271 + shift)
        item.DUE_DATE = Sage50FileLayout.ReadDate(data, 538 + shift)
        item.EXT_ORDER_LINE_REF = Sage50FileLayout.ReadInt32(data, 502 + shift)
        item.EXT_ORDER_REF = Sage50FileLayout.ReadCp1252String(data, 471 + shift, 30).Trim
        item.FULL_NET_AMOUNT = Sage50FileLayout.ReadDouble(data, 324 + shift)
        item.FUND_NUMBER = Sage50FileLayout.ReadInt32(data, 534 + shift)
        ' These fields are packed together after the shift: INVOICE_NUMBER (32-bit at 365),
        ' ITEM_NUMBER (16-bit at 369), SERVICE_FLAG (byte at 371), OFFSET (32-bit at 372) and
        ' TAX_RATE (double at 376).
        item.INVOICE_NUMBER = Sage50FileLayout.ReadInt32(data, 305 + shift)
        ' This flag is read only for invoices, and other document types keep the default.
        If documentType = LedgerDocumentFunctions.SageDocumentType.INVOICE Then
            ' IS_NEGATIVE_LINE is read unsigned from 636, the furthest offset this method reads.
            item.IS_NEGATIVE_LINE = Sage50FileLayout.ReadUInt16(data, 576 + shift)
        End If
        item.ITEM_NUMBER = Sage50FileLayout.ReadInt16(data, 309 + shift)
        ' ITEMID is at 600, just after DUE_DATE at 598.
        item.ITEMID = Sage50FileLayout.ReadInt32(data, 540 + shift)
        item.JOB_REFERENCE = Sage50FileLayout.ReadCp1252String(data, 402 + shift, 60).Trim
        item.NET_AMOUNT = Sage50FileLayout.ReadDouble(data, 332 + shift)
        item.NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 544 + shift)
        ' PREV_ITEM (454) and NEXT_ITEM (458) are stored as numbers, and this method does not
        ' follow them.
        item.NEXT_ITEM = Sage50FileLayout.ReadInt32(data, 398 + shift)
        ' NOMINAL_CODE is 8 bytes at 440. TAX_FLAG (byte 449), DEPT_NUMBER (450) and TAX_CODE
        ' (452) come right after it.
        item.NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(data, 380 + shift, 8).Trim
        ' OFFSET is read before the service-text test further down, which depends on it.
        item.OFFSET = Sage50FileLayout.ReadInt32(data, 312 + shift)
        item.PREV_ITEM = Sage50FileLayout.ReadInt32(data, 394 + shift)
        item.PROJECT_ID = Sage50FileLayout.ReadInt32(data, 506 + shift)
        ' QTY_ALLOCATED, QTY_DELIVERED and QTY_DESPATCH are doubles at 291, 299 and 307, directly
        ' after QTY_ORDER at 283.
        item.QTY_ALLOCATED = Sage50FileLayout.ReadDouble(data, 231 + shift)
        item.QTY_DELIVERED = Sage50FileLayout.ReadDouble(data, 239 + shift)
        item.QTY_DESPATCH = Sage50FileLayout.ReadDouble(data, 247 + shift)
        item.QTY_INTRASTAT_CONFIRMED = Sage50FileLayout.ReadDouble(data, 289 + shift)
        ' QTY_INVOICED is read only for purchase orders, and other document types keep the
        ' default.
        If documentType = LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER Then
            ' For purchase orders, QTY_INVOICED comes from 523.
            item.QTY_INVOICED = Sage50FileLayout.ReadDouble(data, 463 + shift)
        End If
        item.QTY_ORDER = Sage50FileLayout.ReadDouble(data, 223 + shift)
        ' SERVICE_FLAG is a raw byte at 371, stored as read. The service-text fetch below depends
        ' on OFFSET, not on this flag.
        item.SERVICE_FLAG = data(311 + shift)
        item.SERVICE_ITEM_LINES = Sage50FileLayout.ReadInt32(data, 287 + shift)
        item.STOCK_CODE = Sage50FileLayout.ReadCp1252String(data, 0, 30).Trim
        item.TAX_AMOUNT = Sage50FileLayout.ReadDouble(data, 340 + shift)
        ' TAX_CODE stays a 16-bit number, and no description lookup is made here.
        item.TAX_CODE = Sage50FileLayout.ReadInt16(data, 392 + shift)
        item.TAX_FLAG = data(389 + shift)
        item.TAX_RATE = Sage50FileLayout.ReadDouble(data, 316 + shift)
        ' UNIT_OF_SALE is 8 bytes at 274, which puts it just before QTY_ORDER at 283.
        item.UNIT_OF_SALE = Sage50FileLayout.ReadCp1252String(data, 214 + shift, 8).Trim
        item.UNIT_PRICE = Sage50FileLayout.ReadDouble(data, 255 + shift)
        ' Service text is fetched only when OFFSET is positive. A zero or negative value leaves
        ' serviceItemText unset.
        If item.OFFSET > 0 Then
            ' getServiceItemText receives the OFFSET value itself.
            item.serviceItemText = LineItemFunctions.LineItem.getServiceItemText(item.OFFSET)
        End If
        ' Rounded to 2 places after adding, so 83.333 + 16.667 gives 100.
        item.grossAmount = Math.Round((item.NET_AMOUNT + item.TAX_AMOUNT), 2)
        ' existsInAccounts is set True for every item this method returns.
        item.existsInAccounts = True

        Return item
    End Function

    ''' <summary>
    ''' mode is used only to fetch the linked bank record for bank-type accounts.
    ''' </summary>
    Friend Function ParseNominalCode(ByVal data As Byte(), ByVal accountRef As String, ByVal mode As ZenneRo.Constants.ConnectionMode) As NominalFunctions.NominalCode
        ' Builds a nominal account. It checks the caller's reference, replaces it with the one
        ' from the record, reads three balance blocks, five prior years and budgets, and finally
        ' fetches a bank record for bank-type accounts. The bank lookup must stay after both
        ' ACCOUNT_REF and ACCOUNT_TYPE are read.
        Dim nominal As NominalFunctions.NominalCode = New NominalFunctions.NominalCode
        nominal.ACCOUNT_REF = accountRef
        ' This check is on the argument. The next line then takes ACCOUNT_REF from the record, and
        ' that value is used for the bank lookup and the new_ fields.
        If nominal.ACCOUNT_REF.Contains(Chr(&HFF)) Or nominal.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then Throw New InvalidRecordException(StringTable.GetString(-54333386))

        ' From here on ACCOUNT_REF holds the record's trimmed first 8 bytes, and the argument's
        ' value is gone.
        nominal.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 0, 8).Trim
        ' ACCOUNT_TYPE is one raw byte at 91, just before the prior-year block at 93.
        nominal.ACCOUNT_TYPE = data(91)
        ' The balance block is a run of 8-byte doubles: balance, brought forward, months 1-12 and
        ' future. Credit and debit repeat that shape at +120 and +232, and the split count follows
        ' at +344.
        Dim balanceOffset As Integer = 1132
        ' With base 1132, BALANCE is at 1132 and BALANCE_BF at 1140. Month n is at 1132 + 8 + 8n,
        ' and BALANCE_FUTURE is at 1244.
        nominal.BALANCE = Sage50FileLayout.ReadDouble(data, balanceOffset)
        nominal.BALANCE_BF = Sage50FileLayout.ReadDouble(data, balanceOffset + 8)
        nominal.BALANCE_MTH1 = Sage50FileLayout.ReadDouble(data, balanceOffset + 16)
        nominal.BALANCE_MTH2 = Sage50FileLayout.ReadDouble(data, balanceOffset + 24)
        nominal.BALANCE_MTH3 = Sage50FileLayout.ReadDouble(data, balanceOffset + 32)
        nominal.BALANCE_MTH4 = Sage50FileLayout.ReadDouble(data, balanceOffset + 40)
        nominal.BALANCE_MTH5 = Sage50FileLayout.ReadDouble(data, balanceOffset + 48)
        nominal.BALANCE_MTH6 = Sage50FileLayout.ReadDouble(data, balanceOffset + 56)
        nominal.BALANCE_MTH7 = Sage50FileLayout.ReadDouble(data, balanceOffset + 64)
        nominal.BALANCE_MTH8 = Sage50FileLayout.ReadDouble(data, balanceOffset + 72)
        nominal.BALANCE_MTH9 = Sage50FileLayout.ReadDouble(data, balanceOffset + 80)
        nominal.BALANCE_MTH10 = Sage50FileLayout.ReadDouble(data, balanceOffset + 88)
        nominal.BALANCE_MTH11 = Sage50FileLayout.ReadDouble(data, balanceOffset + 96)
        nominal.BALANCE_MTH12 = Sage50FileLayout.ReadDouble(data, balanceOffset + 104)
        nominal.BALANCE_FUTURE = Sage50FileLayout.ReadDouble(data, balanceOffset + 112)
        ' The credit block opens with CREDIT_BF at 1252. Month n is at 1252 + 8n, and
        ' CREDIT_FUTURE is at 1356.
        nominal.CREDIT_BF = Sage50FileLayout.ReadDouble(data, balanceOffset + 120)
        nominal.CREDIT_MTH1 = Sage50FileLayout.ReadDouble(data, balanceOffset + 128)
        nominal.CREDIT_MTH2 = Sage50FileLayout.ReadDouble(data, balanceOffset + 136)
        nominal.CREDIT_MTH3 = Sage50FileLayout.ReadDouble(data, balanceOffset + 144)
        nominal.CREDIT_MTH4 = Sage50FileLayout.ReadDouble(data, balanceOffset + 152)
        nominal.CREDIT_MTH5 = Sage50FileLayout.ReadDouble(data, balanceOffset + 160)
        nominal.CREDIT_MTH6 = Sage50FileLayout.ReadDouble(data, balanceOffset + 168)
        nominal.CREDIT_MTH7 = Sage50FileLayout.ReadDouble(data, balanceOffset + 176)
        nominal.CREDIT_MTH8 = Sage50FileLayout.ReadDouble(data, balanceOffset + 184)
        nominal.CREDIT_MTH9 = Sage50FileLayout.ReadDouble(data, balanceOffset + 192)
        nominal.CREDIT_MTH10 = Sage50FileLayout.ReadDouble(data, balanceOffset + 200)
        nominal.CREDIT_MTH11 = Sage50FileLayout.ReadDouble(data, balanceOffset + 208)
        nominal.CREDIT_MTH12 = Sage50FileLayout.ReadDouble(data, balanceOffset + 216)
        nominal.CREDIT_FUTURE = Sage50FileLayout.ReadDouble(data, balanceOffset + 224)
        ' DEBIT_BF opens the debit block at 1364. DEBIT_MTH12 is at 1460 and DEBIT_FUTURE at 1468.
        nominal.DEBIT_BF = Sage50FileLayout.ReadDouble(data, balanceOffset + 232)
        nominal.DEBIT_MTH1 = Sage50FileLayout.ReadDouble(data, balanceOffset + 240)
        nominal.DEBIT_MTH2 = Sage50FileLayout.ReadDouble(data, balanceOffset + 248)
        nominal.DEBIT_MTH3 = Sage50FileLayout.ReadDouble(data, balanceOffset + 256)
        nominal.DEBIT_MTH4 = Sage50FileLayout.ReadDouble(data, balanceOffset + 264)
        nominal.DEBIT_MTH5 = Sage50FileLayout.ReadDouble(data, balanceOffset + 272)
        nominal.DEBIT_MTH6 = Sage50FileLayout.ReadDouble(data, balanceOffset + 280)
        nominal.DEBIT_MTH7 = Sage50FileLayout.ReadDouble(data, balanceOffset + 288)
        nominal.DEBIT_MTH8 = Sage50FileLayout.ReadDouble(data, balanceOffset + 296)
        nominal.DEBIT_MTH9 = Sage50FileLayout.ReadDouble(data, balanceOffset + 304)
        nominal.DEBIT_MTH10 = Sage50FileLayout.ReadDouble(data, balanceOffset + 312)
        nominal.DEBIT_MTH11 = Sage50FileLayout.ReadDouble(data, balanceOffset + 320)
        nominal.DEBIT_MTH12 = Sage50FileLayout.ReadDouble(data, balanceOffset + 328)
        nominal.DEBIT_FUTURE = Sage50FileLayout.ReadDouble(data, balanceOffset + 336)
        ' NO_OF_SPLIT at 1476 (1132 + 344) is a 32-bit integer. FIRST_SPLIT and LAST_SPLIT follow
        ' at 1480 and 1484.
        nominal.NO_OF_SPLIT = Sage50FileLayout.ReadInt32(data, balanceOffset + 344)
        ' Prior-year blocks are 96 bytes each (12 * 8). Year 2 starts at 93 + 96 = 189, and
        ' budgets follow the fifth year at 93 + 5 * 96 = 573.
        nominal.PRIOR_YR_MTH1 = Sage50FileLayout.ReadDouble(data, 93)
        ' Month n of prior year y is read from 93 + (y - 1) * 96 + (n - 1) * 8. Year 1, month 2
        ' gives 101.
        nominal.PRIOR_YR_MTH2 = Sage50FileLayout.ReadDouble(data, 101)
        nominal.PRIOR_YR_MTH3 = Sage50FileLayout.ReadDouble(data, 109)
        nominal.PRIOR_YR_MTH4 = Sage50FileLayout.ReadDouble(data, 117)
        nominal.PRIOR_YR_MTH5 = Sage50FileLayout.ReadDouble(data, 125)
        nominal.PRIOR_YR_MTH6 = Sage50FileLayout.ReadDouble(data, 133)
        nominal.PRIOR_YR_MTH7 = Sage50FileLayout.ReadDouble(data, 141)
        nominal.PRIOR_YR_MTH8 = Sage50FileLayout.ReadDouble(data, 149)
        nominal.PRIOR_YR_MTH9 = Sage50FileLayout.ReadDouble(data, 157)
        nominal.PRIOR_YR_MTH10 = Sage50FileLayout.ReadDouble(data, 165)
        nominal.PRIOR_YR_MTH11 = Sage50FileLayout.ReadDouble(data, 173)
        nominal.PRIOR_YR_MTH12 = Sage50FileLayout.ReadDouble(data, 181)
        nominal.PRIOR_YR2_MTH1 = Sage50FileLayout.ReadDouble(data, 189)
        nominal.PRIOR_YR2_MTH2 = Sage50FileLayout.ReadDouble(data, 197)
        nominal.PRIOR_YR2_MTH3 = Sage50FileLayout.ReadDouble(data, 205)
        nominal.PRIOR_YR2_MTH4 = Sage50FileLayout.ReadDouble(data, 213)
        nominal.PRIOR_YR2_MTH5 = Sage50FileLayout.ReadDouble(data, 221)
        nominal.PRIOR_YR2_MTH6 = Sage50FileLayout.ReadDouble(data, 229)
        nominal.PRIOR_YR2_MTH7 = Sage50FileLayout.ReadDouble(data, 237)
        nominal.PRIOR_YR2_MTH8 = Sage50FileLayout.ReadDouble(data, 245)
        nominal.PRIOR_YR2_MTH9 = Sage50FileLayout.ReadDouble(data, 253)
        nominal.PRIOR_YR2_MTH10 = Sage50FileLayout.ReadDouble(data, 261)
        nominal.PRIOR_YR2_MTH11 = Sage50FileLayout.ReadDouble(data, 269)
        nominal.PRIOR_YR2_MTH12 = Sage50FileLayout.ReadDouble(data, 277)
        ' Year 3 starts at 93 + 2 * 96 = 285.
        nominal.PRIOR_YR3_MTH1 = Sage50FileLayout.ReadDouble(data, 285)
        nominal.PRIOR_YR3_MTH2 = Sage50FileLayout.ReadDouble(data, 293)
        nominal.PRIOR_YR3_MTH3 = Sage50FileLayout.ReadDouble(data, 301)
        nominal.PRIOR_YR3_MTH4 = Sage50FileLayout.ReadDouble(data, 309)
        nominal.PRIOR_YR3_MTH5 = Sage50FileLayout.ReadDouble(data, 317)
        nominal.PRIOR_YR3_MTH6 = Sage50FileLayout.ReadDouble(data, 325)
        nominal.PRIOR_YR3_MTH7 = Sage50FileLayout.ReadDouble(data, 333)
        nominal.PRIOR_YR3_MTH8 = Sage50FileLayout.ReadDouble(data, 341)
        nominal.PRIOR_YR3_MTH9 = Sage50FileLayout.ReadDouble(data, 349)
        nominal.PRIOR_YR3_MTH10 = Sage50FileLayout.ReadDouble(data, 357)
        nominal.PRIOR_YR3_MTH11 = Sage50FileLayout.ReadDouble(data, 365)
        nominal.PRIOR_YR3_MTH12 = Sage50FileLayout.ReadDouble(data, 373)
        ' Year 4 starts at 93 + 3 * 96 = 381.
        nominal.PRIOR_YR4_MTH1 = Sage50FileLayout.ReadDouble(data, 381)
        nominal.PRIOR_YR4_MTH2 = Sage50FileLayout.ReadDouble(data, 389)
        nominal.PRIOR_YR4_MTH3 = Sage50FileLayout.ReadDouble(data, 397)
        nominal.PRIOR_YR4_MTH4 = Sage50FileLayout.ReadDouble(data, 405)
        nominal.PRIOR_YR4_MTH5 = Sage50FileLayout.ReadDouble(data, 413)
        nominal.PRIOR_YR4_MTH6 = Sage50FileLayout.ReadDouble(data, 421)
        nominal.PRIOR_YR4_MTH7 = Sage50FileLayout.ReadDouble(data, 429)
        nominal.PRIOR_YR4_MTH8 = Sage50FileLayout.ReadDouble(data, 437)
        nominal.PRIOR_YR4_MTH9 = Sage50FileLayout.ReadDouble(data, 445)
        nominal.PRIOR_YR4_MTH10 = Sage50FileLayout.ReadDouble(data, 453)
        nominal.PRIOR_YR4_MTH11 = Sage50FileLayout.ReadDouble(data, 461)
        nominal.PRIOR_YR4_MTH12 = Sage50FileLayout.ReadDouble(data, 469)
        ' Year 5 starts at 93 + 4 * 96 = 477, and its month 12 at 565 ends at 572.
        nominal.PRIOR_YR5_MTH1 = Sage50FileLayout.ReadDouble(data, 477)
        nominal.PRIOR_YR5_MTH2 = Sage50FileLayout.ReadDouble(data, 485)
        nominal.PRIOR_YR5_MTH3 = Sage50FileLayout.ReadDouble(data, 493)
        nominal.PRIOR_YR5_MTH4 = Sage50FileLayout.ReadDouble(data, 501)
        nominal.PRIOR_YR5_MTH5 = Sage50FileLayout.ReadDouble(data, 509)
        nominal.PRIOR_YR5_MTH6 = Sage50FileLayout.ReadDouble(data, 517)
        nominal.PRIOR_YR5_MTH7 = Sage50FileLayout.ReadDouble(data, 525)
        nominal.PRIOR_YR5_MTH8 = Sage50FileLayout.ReadDouble(data, 533)
        nominal.PRIOR_YR5_MTH9 = Sage50FileLayout.ReadDouble(data, 541)
        nominal.PRIOR_YR5_MTH10 = Sage50FileLayout.ReadDouble(data, 549)
        nominal.PRIOR_YR5_MTH11 = Sage50FileLayout.ReadDouble(data, 557)
        nominal.PRIOR_YR5_MTH12 = Sage50FileLayout.ReadDouble(data, 565)
        ' Budgets are twelve doubles from 573 to 661, ending at 668. NAME (9 to 68) and
        ' INACTIVE_FLAG (779) lie outside every numeric block.
        nominal.BUDGET_MTH1 = Sage50FileLayout.ReadDouble(data, 573)
        nominal.BUDGET_MTH2 = Sage50FileLayout.ReadDouble(data, 581)
        nominal.BUDGET_MTH3 = Sage50FileLayout.ReadDouble(data, 589)
        nominal.BUDGET_MTH4 = Sage50FileLayout.ReadDouble(data, 597)
        nominal.BUDGET_MTH5 = Sage50FileLayout.ReadDouble(data, 605)
        nominal.BUDGET_MTH6 = Sage50FileLayout.ReadDouble(data, 613)
        nominal.BUDGET_MTH7 = Sage50FileLayout.ReadDouble(data, 621)
        nominal.BUDGET_MTH8 = Sage50FileLayout.ReadDouble(data, 629)
        nominal.BUDGET_MTH9 = Sage50FileLayout.ReadDouble(data, 637)
        nominal.BUDGET_MTH10 = Sage50FileLayout.ReadDouble(data, 645)
        nominal.BUDGET_MTH11 = Sage50FileLayout.ReadDouble(data, 653)
        nominal.BUDGET_MTH12 = Sage50FileLayout.ReadDouble(data, 661)
        nominal.FIRST_SPLIT = Sage50FileLayout.ReadInt32(data, 1480)
        nominal.LAST_SPLIT = Sage50FileLayout.ReadInt32(data, 1484)
        ' NAME is 60 bytes at 9, between the reference at 0 and ACCOUNT_TYPE at 91.
        nominal.NAME = Sage50FileLayout.ReadCp1252String(data, 9, 60).Trim
        ' INACTIVE_FLAG is the raw byte at 779, stored as read.
        nominal.INACTIVE_FLAG = data(779)

        ' Only bank-type nominals fetch their bank record. ACCOUNT_REF must already hold the
        ' record's own reference when this runs.
        If nominal.ACCOUNT_TYPE = NominalFunctions.NominalAccountType.sdoTypeBank Then
            ' mode is passed to the lookup unchanged. An exception from findByAccountRef ends the
            ' parse before the new_ copies are set.
            nominal.bankRecord = BankFunctions.BankCode.findByAccountRef(nominal.ACCOUNT_REF, mode, True)
        End If

        ' These copies start equal to the record's values, including the reference read at 0
        ' rather than the argument.
        nominal.new_ACCOUNT_REF = nominal.ACCOUNT_REF
        nominal.new_NAME = nominal.NAME
        nominal.new_INACTIVE_FLAG = nominal.INACTIVE_FLAG

        Return nominal
    End Function

    ''' <summary>
    ''' Builds one price entry. The reference comes from the caller and is checked before any byte
    ''' is read, and the rest are raw bytes and doubles at fixed offsets.
    ''' </summary>
    Friend Function ParsePrice(ByVal data As Byte(), ByVal reference As String) As Price
        Dim price As Price = New Price
        price.reference = reference
        If price.reference.Contains(Chr(&HFF)) Or price.reference.Equals(StringTable.GetString(-54304482)) Then Throw New InvalidRecordException(StringTable.GetString(-54333386))

        ' discountType (byte 81), value (double 85) and storedPrice (double 93) sit together. The
        ' rounding settings follow: method byte 101, direction byte 102, and doubles at 103 and
        ' 111.
        price.discountType = data(81)
        ' type is the byte at 40, extRef is 8 bytes at 41, and stockCode is 30 bytes at 50 (41 + 8
        ' + 1).
        price.extRef = Sage50FileLayout.ReadCp1252String(data, 41, 8).Trim
        price.rounderAdjustment = Sage50FileLayout.ReadDouble(data, 111)
        price.rounderDirection = data(102)
        price.rounderMethod = data(101)
        price.rounderMultipleOf = Sage50FileLayout.ReadDouble(data, 103)
        price.stockCode = Sage50FileLayout.ReadCp1252String(data, 50, 30).Trim
        price.storedPrice = Sage50FileLayout.ReadDouble(data, 93)
        price.type = data(40)
        ' value and storedPrice are both stored as read. This method does not apply the rounding
        ' settings to either.
        price.value = Sage50FileLayout.ReadDouble(data, 85)

        Return price
    End Function

    ''' <summary>
    ''' Builds a price-list header. As in ParsePrice, the reference comes from the caller and is
    ''' checked first.
    ''' </summary>
    Friend Function ParsePriceList(ByVal data As Byte(), ByVal reference As String) As PriceList
        Dim priceList As PriceList = New PriceList
        priceList.reference = reference
        If priceList.reference.Contains(Chr(&HFF)) Or priceList.reference.Equals(StringTable.GetString(-54304482)) Then Throw New InvalidRecordException(StringTable.GetString(-54333386))

        ' currency is one raw byte at 71, directly after the 60-byte name at 10.
        priceList.currency = data(71)
        ' Only a byte of exactly 1 means static prices, and 2 or 255 read as False.
        priceList.hasStaticPrices = (data(72) = 1)
        priceList.name = Sage50FileLayout.ReadCp1252String(data, 10, 60).Trim
        ' type is the first byte of the record.
        priceList.type = data(0)

        Return priceList
    End Function

    ''' <summary>
    ''' Builds a product. It checks the caller's stock code, reads the fixed fields, then up to 50
    ''' components and five discount tables of ten breaks each. Components stop at the first blank
    ''' code, but discount breaks are always read in full. The new_ copies and fullyLoaded come
    ''' after every read.
    ''' </summary>
    Friend Function ParseProduct(ByVal data As Byte(), ByVal stockCode As String) As ProductFunctions.ProductCode
        Dim product As ProductFunctions.ProductCode = New ProductFunctions.ProductCode
        product.STOCK_CODE = stockCode
        ' This compares against a different string-table entry than the account-reference checks
        ' use.
        If product.STOCK_CODE.Contains(Chr(&HFF)) Or product.STOCK_CODE.Equals(StringTable.GetString(-54524460)) Then Throw New InvalidRecordException(StringTable.GetString(-54333386))

        ' The 120-byte description at 31 is followed by three 8-byte codes on a 9-byte step (152,
        ' 161, 170). Then come the 60-byte supplier part number at 179 and the 16-byte location at
        ' 240, which ends at 255.
        product.DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 31, 120).Trim
        product.UNIT_OF_SALE = Sage50FileLayout.ReadCp1252String(data, 152, 8).Trim
        product.NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(data, 161, 8).Trim
        product.PURCHASE_REF = Sage50FileLayout.ReadCp1252String(data, 170, 8).Trim
        product.SUPPLIER_PART_NUMBER = Sage50FileLayout.ReadCp1252String(data, 179, 60).Trim
        product.LOCATION = Sage50FileLayout.ReadCp1252String(data, 240, 16).Trim
        ' SALES_PRICE is a double at 1838. The discount thresholds begin 16 bytes later, at 1854.
        product.SALES_PRICE = Sage50FileLayout.ReadDouble(data, 1838)
        ' The type is kept as the byte's decimal text, so byte 2 becomes "2".
        product.ITEM_TYPE = CStr(data(3974))
        ' Five 16-bit settings follow the type byte at 3974: DEPT_NUMBER 3975, TAX_CODE 3977,
        ' ASSEMBLY_LEVEL 3979, LINK_LEVEL 3981 and STOCK_CAT 3983.
        product.DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 3975)
        product.TAX_CODE = Sage50FileLayout.ReadInt16(data, 3977)
        product.ASSEMBLY_LEVEL = Sage50FileLayout.ReadInt16(data, 3979)
        product.LINK_LEVEL = Sage50FileLayout.ReadInt16(data, 3981)
        product.STOCK_CAT = Sage50FileLayout.ReadInt16(data, 3983)
        ' The custom fields are 60 bytes on a 61-byte step: 4253, 4314, 4375.
        product.CUSTOM_1 = Sage50FileLayout.ReadCp1252String(data, 4253, 60).Trim
        product.CUSTOM_2 = Sage50FileLayout.ReadCp1252String(data, 4314, 60).Trim
        product.CUSTOM_3 = Sage50FileLayout.ReadCp1252String(data, 4375, 60).Trim
        ' PURCHASE_NOMINAL_CODE is 8 bytes at 5530.
        product.PURCHASE_NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(data, 5530, 8).Trim
        ' INACTIVE_FLAG is the raw byte at 5618, kept as read.
        product.INACTIVE_FLAG = data(5618)
        product.AVERAGE_COST_PRICE = Sage50FileLayout.ReadDouble(data, 5752)
        product.LAST_PURCHASE_PRICE = Sage50FileLayout.ReadDouble(data, 5752)
        ' QTY_IN_STOCK, QTY_ON_ORDER and QTY_ALLOCATED are consecutive doubles at 5768, 5776 and
        ' 5784, stored as read.
        product.QTY_IN_STOCK = Sage50FileLayout.ReadDouble(data, 5768)
        product.QTY_ON_ORDER = Sage50FileLayout.ReadDouble(data, 5776)
        product.QTY_ALLOCATED = Sage50FileLayout.ReadDouble(data, 5784)

        ' Components are per product.
        If product.components Is Nothing Then
            ' The product was created just above, so a dictionary already here can only come from
            ' its construction, and it is reused rather than replaced.
            product.components = New Dictionary(Of Integer, ProductFunctions.BomComponent)
        End If
        ' isBom starts False and is raised by the first component found. A product whose first
        ' slot is blank ends with isBom False and no components added.
        product.isBom = False
        ' Slot i reads its code at 257 + (i - 1) * 31 and its quantity at 2654 + (i - 1) * 8. Slot
        ' 50 gives 1776 and 3046.
        For i As Integer = 1 To 50
            ' Codes are 30 bytes on a 31-byte stride and quantities are 8-byte doubles. Slot 3 has
            ' its code at 257 + 62 = 319 and its quantity at 2654 + 16 = 2670.
            Dim compCode As String = Sage50FileLayout.ReadCp1252String(data, 257 + ((i - 1) * 31), 30).Trim()
            ' The first blank code ends the list, so slots after a gap are never read and
            ' components stay numbered 1..n with no holes.
            If compCode = String.Empty Then Exit For
            ' The double is narrowed to Decimal here. NaN, infinity or values outside Decimal
            ' range throw OverflowException.
            Dim compQty As Decimal = Sage50FileLayout.ReadDouble(data, 2654 + ((i - 1) * 8))
            ' Keys are the 1-based slot numbers, and Dictionary.Add throws if the slot is already
            ' present.
            product.components.Add(i, New ProductFunctions.BomComponent(compCode, compQty))
            ' The flag is set on slot 1, and later slots leave it True.
            If Not product.isBom AndAlso compCode <> String.Empty Then product.isBom = True
        Next

        ' Discount tables are per product.
        For tableIndex As Integer = 1 To 5

            ' Tables are named "A" to "E" (&H41 to &H45). The table is added before its breaks are
            ' set.
            Dim discountTableName As String = Chr(&H40 + tableIndex)
            ' addDiscountTable runs for all five letters on every parse, before any of that
            ' table's ten breaks are set.
            product.addDiscountTable(discountTableName)

            ' All 10 breaks are read for each table, zeros included. The reading does not stop
            ' early the way the components loop does.
            For breakIndex As Integer = 1 To 10
                ' Breaks are stored table by table, 10 per table. Table C break 4 gives 2 * 10 + 3
                ' = 23, so the threshold is at 1854 + 184 = 2038 and the percentage at 2254 + 184
                ' = 2438. The percentage block starts right after the 50 thresholds (1854 + 400 =
                ' 2254).
                Dim breakOffset As Integer = ((tableIndex - 1) * 10) + (breakIndex - 1)
                Dim breakThreshold As Double = Sage50FileLayout.ReadDouble(data, 1854 + (8 * breakOffset))
                Dim breakPercentage As Double = Sage50FileLayout.ReadDouble(data, 2254 + (8 * breakOffset))
                ' breakIndex is passed 1-based, from 1 to 10, while the offset arithmetic uses
                ' breakIndex - 1. Table A, break 1 reads its threshold at 1854 and its percentage
                ' at 2254.
                product.setDiscountBreak(discountTableName, breakIndex, breakThreshold, breakPercentage)
            Next
        Next


        ' The new_ copies must follow the reads they copy, because they start equal to the loaded
        ' values.
        product.new_STOCK_CODE = product.STOCK_CODE
        product.new_DESCRIPTION = product.DESCRIPTION
        product.new_INACTIVE_FLAG = product.INACTIVE_FLAG

        ' fullyLoaded is set after the copies, so a product that reaches the caller has passed
        ' every read above.
        product.fullyLoaded = True

        Return product
    End Function

    ''' <summary>
    ''' Builds a project from fixed offsets. For a non-negative status id, it also copies three
    ''' fields from the status that getProjectStatusById returns.
    ''' </summary>
    Friend Function ParseProject(ByVal data As Byte()) As ProjectFunctions.Project
        Dim project As ProjectFunctions.Project = New ProjectFunctions.Project()
        ' ProjectID is 32-bit at 0, Reference is 12 bytes at 4, and Name is 60 bytes at 17 (4 + 12
        ' + 1).
        project.Reference = Sage50FileLayout.ReadCp1252String(data, 4, 12).Trim
        project.Name = Sage50FileLayout.ReadCp1252String(data, 17, 60).Trim
        project.ProjectID = Sage50FileLayout.ReadInt32(data, 0)

        ' The 255-byte description at 86 ends at 340, so CustomerReference starts at 342 and
        ' OrderNumber at 351 (342 + 8 + 1).
        project.CustomerReference = Sage50FileLayout.ReadCp1252String(data, 342, 8).Trim
        project.Description = Sage50FileLayout.ReadCp1252String(data, 86, 255).Trim
        project.OrderNumber = Sage50FileLayout.ReadCp1252String(data, 351, 30).Trim
        ' The status id at 78 takes 4 bytes, so StartDate at 82 and EndDate at 84 are two bytes
        ' apart.
        project.StartDate = Sage50FileLayout.ReadDate(data, 82)
        project.EndDate = Sage50FileLayout.ReadDate(data, 84)

        ' The money fields are doubles at 1172 (billed net), 1180 (billed VAT), 1212 (budget),
        ' 1230 (actual) and 1258 (committed). They are stored as read, and nothing is totalled
        ' here.
        project.ActualCost = Sage50FileLayout.ReadDouble(data, 1230)
        project.CommittedCost = Sage50FileLayout.ReadDouble(data, 1258)
        project.TotalBudget = Sage50FileLayout.ReadDouble(data, 1212)
        project.BilledNet = Sage50FileLayout.ReadDouble(data, 1172)
        project.BilledVAT = Sage50FileLayout.ReadDouble(data, 1180)

        ' The address lines run from 505 to 749 on a 61-byte step, and Contact at 810 continues
        ' it.
        project.Address1 = Sage50FileLayout.ReadCp1252String(data, 505, 60).Trim
        project.Address2 = Sage50FileLayout.ReadCp1252String(data, 566, 60).Trim
        project.Address3 = Sage50FileLayout.ReadCp1252String(data, 627, 60).Trim
        project.Address4 = Sage50FileLayout.ReadCp1252String(data, 688, 60).Trim
        project.Address5 = Sage50FileLayout.ReadCp1252String(data, 749, 60).Trim
        project.Contact = Sage50FileLayout.ReadCp1252String(data, 810, 30).Trim

        ' statusId is read as signed 32-bit, so a stored 0xFFFFFFFF appears as -1 and skips the
        ' lookup.
        Dim statusId As Integer = Sage50FileLayout.ReadInt32(data, 78)
        ' Only non-negative ids are looked up. A negative id leaves the status name, reference and
        ' postings flag at their defaults.
        If statusId >= 0 Then
            ' If getProjectStatusById returns Nothing, reading status.name throws
            ' NullReferenceException, and no project is returned.
            Dim status As ProjectStatus = ProjectStatus.getProjectStatusById(statusId)
            project.StatusName = status.name
            project.StatusReference = status.reference
            project.StatusPostings = status.allowPostings
        End If

        Return project
    End Function

    ''' <summary>
    ''' id is 32-bit at 0, reference is 15 bytes at 4, name is 30 bytes at 20, and the postings flag
    ''' is read unsigned from 53. Both 1 and 65535 give True.
    ''' </summary>
    Friend Function ParseProjectStatus(ByVal data As Byte()) As ProjectStatus
        ' Any non-zero value allows postings.
        Return New ProjectStatus() With {.id = Sage50FileLayout.ReadInt32(data, 0), .reference = Sage50FileLayout.ReadCp1252String(data, 4, 15).Trim, .name = Sage50FileLayout.ReadCp1252String(data, 20, 30).Trim, .allowPostings = (Sage50FileLayout.ReadUInt16(data, 53) <> 0)}
    End Function

    ''' <summary>
    ''' Builds one transaction line. It maps the type byte to a label and derives Amount from
    ''' Quantity and Rate, so those two reads must come before the multiplication.
    ''' </summary>
    Friend Function ParseTransaction(ByVal data As Byte()) As SageTransaction

        Dim transaction As SageTransaction = New SageTransaction()
        ' Bytes 0 to 3 are not read. Type is the byte at 4, Reference is 30 bytes at 5, and
        ' Details is 60 bytes at 36 (5 + 30 + 1).
        transaction.Details = Sage50FileLayout.ReadCp1252String(data, 36, 60).Trim
        ' Resource (32-bit at 97), Quantity (101) and Rate (109) are consecutive fields.
        transaction.Quantity = Sage50FileLayout.ReadDouble(data, 101)
        transaction.Rate = Sage50FileLayout.ReadDouble(data, 109)
        transaction.Reference = Sage50FileLayout.ReadCp1252String(data, 5, 30).Trim
        transaction.Resource = Sage50FileLayout.ReadInt32(data, 97)
        ' The raw byte is stored before the lookup, so Type keeps the number even though the label
        ' fields hold text.
        transaction.Type = data(4)
        ' The type byte is mapped to a mnemonic and display name.
        Dim tlabel As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(transaction.Type)
        ' If sdoIntegerToType returns Nothing, reading tlabel.type throws NullReferenceException.
        transaction.TypeMnemonic = tlabel.type
        transaction.typeName = tlabel.name
        ' The amount is not rounded, so 2.5 * 40 gives 100 and a fractional rate carries through
        ' unrounded.
        transaction.Amount = transaction.Quantity * transaction.Rate
        Return transaction
    End Function

    ''' <summary>
    ''' Reads four 32-bit ids at 4, 8, 12 and 16 and a date at 24. Bytes 0 to 3 and 20 to 23 are not
    ''' read, and if any read throws, no object is returned.
    ''' </summary>
    Friend Function ParseProjectTransaction(ByVal data As Byte()) As ProjectTransaction
        Return New ProjectTransaction() With {.AuditTrailID = Sage50FileLayout.ReadInt32(data, 4), .StockTranID = Sage50FileLayout.ReadInt32(data, 8), .CostCode = Sage50FileLayout.ReadInt32(data, 16), .transactionDate = Sage50FileLayout.ReadDate(data, 24), .Project = Sage50FileLayout.ReadInt32(data, 12)}
    End Function

    ''' <summary>
    ''' Builds a purchase order from the caller's number and the shared header offsets, derives
    ''' grossTotal, then loads line items unless headerOnly is set. Its create and modify dates have
    ''' no fallback, unlike ParseSalesInvoice.
    ''' </summary>
    Friend Function ParsePurchaseOrder(ByVal orderNumber As Integer, ByVal data As Byte(), ByVal headerOnly As Boolean) As PurchaseOrderFunctions.PurchaseOrder
        Dim order As PurchaseOrderFunctions.PurchaseOrder = New PurchaseOrderFunctions.PurchaseOrder
        ' documentType is set before any read, so it is in place when the order is handed to the
        ' line-item loader at the end.
        order.documentType = LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER
        order.ORDER_NUMBER = orderNumber
        order.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 4, 8).Trim
        order.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 74, 60).Trim
        order.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 135, 60).Trim
        order.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 196, 60).Trim
        order.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 257, 60).Trim
        order.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 318, 60).Trim
        order.AMOUNT_PREPAID = Sage50FileLayout.ReadDouble(data, 1277)
        order.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(data, 1943, 30).Trim
        order.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(data, 1974, 30).Trim
        order.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(data, 2005, 30).Trim
        order.BASE_AMOUNT_PAID = Sage50FileLayout.ReadDouble(data, 1333)
        order.BASE_CARR_NET = Sage50FileLayout.ReadDouble(data, 1341)
        order.BASE_CARR_TAX = Sage50FileLayout.ReadDouble(data, 1349)
        order.BASE_SETT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1325)
        order.BASE_TOT_NET = Sage50FileLayout.ReadDouble(data, 1309)
        order.BASE_TOT_TAX = Sage50FileLayout.ReadDouble(data, 1317)
        order.CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1373)
        order.CARR_NET = Sage50FileLayout.ReadDouble(data, 1285)
        order.CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1162, 8).Trim
        order.CARR_TAX = Sage50FileLayout.ReadDouble(data, 1293)
        order.CARR_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1371)
        ' This one is not trimmed, so the full 30 characters, padding included, are kept.
        order.CONSIGNMENT_REF = Sage50FileLayout.ReadCp1252String(data, 1387, 30)
        order.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 745, 30).Trim
        ' PROJECT_ID (1548) and COST_CODE_ID (1552) are 32-bit values. Neither sales parser reads
        ' them.
        order.COST_CODE_ID = Sage50FileLayout.ReadInt32(data, 1552)
        ' COURIER is a 16-bit value at 1418, just before CURRENCYID at 1420. Only this parser
        ' reads it.
        order.COURIER = Sage50FileLayout.ReadInt16(data, 1418)
        order.CURRENCYID = data(1420)
        order.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 440, 60).Trim
        order.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 501, 60).Trim
        order.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 562, 60).Trim
        order.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 623, 60).Trim
        order.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 684, 60).Trim
        order.DELIVERY_DATE = Sage50FileLayout.ReadDate(data, 1369)
        order.DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 1458)
        order.DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(data, 379, 60).Trim
        order.DISCOUNT_TYPE = data(1251)
        order.DUE_DATE = Sage50FileLayout.ReadDate(data, 1369)
        order.EURO_GROSS = Sage50FileLayout.ReadDouble(data, 1422)
        order.EURO_RATE = Sage50FileLayout.ReadDouble(data, 1430)
        order.EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(data, 1454)
        order.FIRST_ITEM = Sage50FileLayout.ReadInt32(data, 1383)
        order.FOREIGN_GROSS = Sage50FileLayout.ReadDouble(data, 1438)
        order.FOREIGN_RATE = Sage50FileLayout.ReadDouble(data, 1446)
        order.GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1377)
        order.INTRASTAT_STATUS = Sage50FileLayout.ReadInt16(data, 2503)
        ' INVOICE_NUMBER is text from the 7-byte slot at 787, the same slot ParseSalesInvoice
        ' reads as ORDER_NUMBER.
        order.INVOICE_NUMBER = Sage50FileLayout.ReadCp1252String(data, 787, 7).Trim
        order.ITEMS_NET = Sage50FileLayout.ReadDouble(data, 1253)
        order.ITEMS_TAX = Sage50FileLayout.ReadDouble(data, 1261)
        order.NAME = Sage50FileLayout.ReadCp1252String(data, 13, 60).Trim
        order.NOTES_1 = Sage50FileLayout.ReadCp1252String(data, 948, 60).Trim
        order.NOTES_2 = Sage50FileLayout.ReadCp1252String(data, 1009, 60).Trim
        order.NOTES_3 = Sage50FileLayout.ReadCp1252String(data, 1070, 60).Trim
        ' ORDER_DATE at 1365 is the slot ParseSalesInvoice reads as INVOICE_DATE.
        order.ORDER_DATE = Sage50FileLayout.ReadDate(data, 1365)
        order.ORDER_TYPE = data(1250)
        order.PAYMENT_REF = Sage50FileLayout.ReadCp1252String(data, 1131, 30).Trim
        order.PAYMENT_TYPE = data(1252)
        order.POSTED_CODE = data(2501)
        order.PRINTED_CODE = data(2500)
        order.PROJECT_ID = Sage50FileLayout.ReadInt32(data, 1548)
        ' These two dates have no fallback, so an unreadable value throws out of
        ' ParsePurchaseOrder.
        order.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 2521)
        order.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 2529)
        order.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1269)
        order.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1367)
        order.STATUS = data(2502)
        ' The supplier discount rate, order number and telephone share offsets 1301, 856 and 917
        ' with the customer fields of the sales parsers.
        order.SUPP_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1301)
        order.SUPP_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(data, 856, 60).Trim
        order.SUPP_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(data, 917, 30).Trim
        order.TAKEN_BY = Sage50FileLayout.ReadCp1252String(data, 795, 60).Trim
        ' The gross figure covers item net and tax only, so carriage is left out: 100 + 20 gives
        ' 120 whatever CARR_NET holds.
        order.grossTotal = order.ITEMS_NET + order.ITEMS_TAX
        ' Line items load after every header field is set, since the loader is handed this order.
        ' With headerOnly the lineItems property is left untouched.
        If Not headerOnly Then
            ' As with invoices, the second argument is Nothing, and any exception from the loader
            ' leaves the method.
            order.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(order, Nothing)
        End If
        Return order
    End Function

    ''' <summary>
    ''' Builds an import record from a contact record. The reference is read from the record itself
    ''' and checked before anything else. The record number at 1476 is applied last, through
    ''' SetRecordNumber.
    ''' </summary>
    Friend Function ParseContactRecord(ByVal data As Byte()) As ImportHelpers.ImportRecord
        Dim record As ImportHelpers.ImportRecord = New ImportHelpers.ImportRecord

        record.AccountReference = Sage50FileLayout.ReadCp1252String(data, 0, 11).Trim
        ' The reference here is 11 bytes and is compared with its own string-table entry.
        If record.AccountReference.Contains(Chr(&HFF)) Or record.AccountReference.Equals(StringTable.GetString(-54102024)) Then Throw New InvalidRecordException(StringTable.GetString(-54333386))


        ' Name is only 8 bytes at 97, and the address lines start at 106 (97 + 8 + 1).
        record.Name = Sage50FileLayout.ReadCp1252String(data, 97, 8).Trim
        ' Analysis2 comes from 949. That is outside the run of 60-byte fields from 106 to 836 that
        ' holds Analysis1, 3, 4 and 5.
        record.Analysis2 = Sage50FileLayout.ReadCp1252String(data, 949, 60).Trim

        ' Each field in the run starts 61 bytes after the previous one: 106, 167, 228 and so on,
        ' up to TakenBy at 777.
        record.Address1 = Sage50FileLayout.ReadCp1252String(data, 106, 60).Trim
        record.Address2 = Sage50FileLayout.ReadCp1252String(data, 167, 60).Trim
        record.Address3 = Sage50FileLayout.ReadCp1252String(data, 228, 60).Trim
        record.Address4 = Sage50FileLayout.ReadCp1252String(data, 289, 60).Trim
        record.Address5 = Sage50FileLayout.ReadCp1252String(data, 350, 60).Trim
        record.Analysis1 = Sage50FileLayout.ReadCp1252String(data, 411, 60).Trim
        record.Analysis3 = Sage50FileLayout.ReadCp1252String(data, 472, 60).Trim
        record.Analysis4 = Sage50FileLayout.ReadCp1252String(data, 533, 60).Trim
        record.Analysis5 = Sage50FileLayout.ReadCp1252String(data, 594, 60).Trim
        record.StockCode = Sage50FileLayout.ReadCp1252String(data, 655, 60).Trim
        record.JobReference = Sage50FileLayout.ReadCp1252String(data, 716, 60).Trim
        record.TakenBy = Sage50FileLayout.ReadCp1252String(data, 777, 60).Trim

        ' SetRecordNumber receives the signed 32-bit value at 1476 as read.
        record.SetRecordNumber(Sage50FileLayout.ReadInt32(data, 1476))

        Return record
    End Function

    ''' <summary>
    ''' Builds a sales order from the caller's number and the same header offsets as the invoice
    ''' parser. It adds quote fields and a DUNS number, derives grossTotal and loads line items
    ''' unless headerOnly is set.
    ''' </summary>
    Friend Function ParseSalesOrder(ByVal orderNumber As Integer, ByVal data As Byte(), ByVal headerOnly As Boolean) As SalesOrderFunctions.SalesOrder
        Dim order As SalesOrderFunctions.SalesOrder = New SalesOrderFunctions.SalesOrder
        ' documentType is set before the reads, so the loader at the end receives an order already
        ' marked as a sales order.
        order.documentType = LedgerDocumentFunctions.SageDocumentType.SALES_ORDER
        order.ORDER_NUMBER = orderNumber
        order.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 4, 8).Trim
        order.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 74, 60).Trim
        order.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 135, 60).Trim
        order.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 196, 60).Trim
        order.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 257, 60).Trim
        order.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 318, 60).Trim
        order.AMOUNT_PREPAID = Sage50FileLayout.ReadDouble(data, 1277)
        order.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(data, 1943, 30).Trim
        order.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(data, 1974, 30).Trim
        order.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(data, 2005, 30).Trim
        order.BANK_CODE = Sage50FileLayout.ReadCp1252String(data, 1171, 8).Trim
        order.BASE_AMOUNT_PAID = Sage50FileLayout.ReadDouble(data, 1333)
        order.BASE_CARR_NET = Sage50FileLayout.ReadDouble(data, 1341)
        order.BASE_CARR_TAX = Sage50FileLayout.ReadDouble(data, 1349)
        order.BASE_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1785)
        order.BASE_SETT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1325)
        order.BASE_TOT_NET = Sage50FileLayout.ReadDouble(data, 1309)
        order.BASE_TOT_TAX = Sage50FileLayout.ReadDouble(data, 1317)
        order.CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1373)
        order.CARR_NET = Sage50FileLayout.ReadDouble(data, 1285)
        order.CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1162, 8).Trim
        order.CARR_TAX = Sage50FileLayout.ReadDouble(data, 1293)
        order.CARR_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1371)
        order.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 745, 30).Trim
        order.CURRENCYID = data(1420)
        order.CUST_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1301)
        order.CUST_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(data, 856, 60).Trim
        order.CUST_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(data, 917, 30).Trim
        order.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 440, 60).Trim
        order.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 501, 60).Trim
        order.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 562, 60).Trim
        order.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 623, 60).Trim
        order.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 684, 60).Trim
        order.DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 1458)
        order.DELIVERY_DATE = Sage50FileLayout.ReadDate(data, 1369)
        order.DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(data, 379, 60).Trim
        order.DISCOUNT_COMMENT1 = Sage50FileLayout.ReadCp1252String(data, 1663, 60).Trim
        order.DISCOUNT_COMMENT2 = Sage50FileLayout.ReadCp1252String(data, 1724, 60).Trim
        order.DISCOUNT_TYPE = data(1251)
        order.DUE_DATE = Sage50FileLayout.ReadDate(data, 1369)
        ' DUNS_NUMBER is 9 bytes at 1576, one byte past the SEND_VIA_EMAIL byte at 1574.
        order.DUNS_NUMBER = Sage50FileLayout.ReadCp1252String(data, 1576, 9).Trim
        order.EURO_GROSS = Sage50FileLayout.ReadDouble(data, 1422)
        order.EURO_RATE = Sage50FileLayout.ReadDouble(data, 1430)
        order.EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(data, 1454)
        order.FIRST_ITEM = Sage50FileLayout.ReadInt32(data, 1383)
        order.FOREIGN_GROSS = Sage50FileLayout.ReadDouble(data, 1438)
        order.FOREIGN_RATE = Sage50FileLayout.ReadDouble(data, 1446)
        order.INTRASTAT_STATUS = Sage50FileLayout.ReadInt16(data, 2503)
        order.INVOICE_NUMBER = Sage50FileLayout.ReadCp1252String(data, 787, 7).Trim
        order.GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1377)
        order.ITEMS_NET = Sage50FileLayout.ReadDouble(data, 1253)
        order.ITEMS_TAX = Sage50FileLayout.ReadDouble(data, 1261)
        order.LAST_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1538)
        order.NAME = Sage50FileLayout.ReadCp1252String(data, 13, 60).Trim
        order.NETVALUE_DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 1602, 60).Trim
        order.NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1586)
        order.NETVALUE_DISCOUNT_PERCENT = Sage50FileLayout.ReadDouble(data, 1594)
        order.NOTES_1 = Sage50FileLayout.ReadCp1252String(data, 948, 60).Trim
        order.NOTES_2 = Sage50FileLayout.ReadCp1252String(data, 1009, 60).Trim
        order.NOTES_3 = Sage50FileLayout.ReadCp1252String(data, 1070, 60).Trim
        order.ORDER_DATE = Sage50FileLayout.ReadDate(data, 1365)
        order.ORDER_TYPE = data(1250)
        order.PAYMENT_REF = Sage50FileLayout.ReadCp1252String(data, 1131, 30).Trim
        order.PAYMENT_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1526)
        order.PAYMENT_TYPE = data(1252)
        order.PRINTED_CODE = data(2500)
        ' QUOTE_EXPIRY at 1556 takes two bytes, since QUOTE_STATUS follows at 1558 as a 16-bit
        ' value.
        order.QUOTE_EXPIRY = Sage50FileLayout.ReadDate(data, 1556)
        order.QUOTE_STATUS = Sage50FileLayout.ReadInt16(data, 1558)
        ' These two dates have no fallback, so an unreadable value throws out of ParseSalesOrder.
        order.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 2521)
        order.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 2529)
        order.SEND_VIA_EMAIL = data(1574)
        order.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1269)
        order.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1367)
        order.STATUS = data(2502)
        order.TAKEN_BY = Sage50FileLayout.ReadCp1252String(data, 795, 60).Trim
        order.UNALLOCATED_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1530)
        ' The gross figure covers item net and tax only, so carriage is left out: 100 + 20 gives
        ' 120 whatever CARR_NET holds.
        order.grossTotal = order.ITEMS_NET + order.ITEMS_TAX
        ' Line items load after every header field is set, since the loader is handed this order.
        ' With headerOnly the lineItems property is left untouched.
        If Not headerOnly Then
            order.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(order, Nothing)
        End If
        Return order
    End Function

    ''' <summary>
    ''' Reads the single SETUP record into a new SetupData object and publishes it at the end.
    ''' </summary>
    Friend Sub LoadSetupData()
        ' The object is filled locally and handed to setSetupData only at the end. Until then, the
        ' setup already published stays in use.
        Dim setup As SetupDataFunctions.SetupData = New SetupDataFunctions.SetupData
        ' Three log entries bracket the load (27000, 27001, 27002). A log showing 27001 without
        ' 27002 means the records were opened but parsing or publishing did not finish.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102038), 27000, 27, 0)
        ' With -1, -1 all SETUP records are requested, but only the first is parsed below.
        Dim records As List(Of Byte()) = RecordFile.OpenRecords(StringTable.GetString(-54349602), Sage50FileLayout.Sage50AccountsDtaFile.SETUP, -1, -1)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102072), 27001, 27, 0)
        ' If the list is empty, the indexer throws ArgumentOutOfRangeException, and if it is
        ' Nothing a NullReferenceException is thrown.
        Dim data As Byte() = records(0)
        ' MAJOR_VERSION is the first byte, and the company name starts at 3. Bytes 1 and 2 are not
        ' read.
        setup.MAJOR_VERSION = data(0)
        setup.NAME = Sage50FileLayout.ReadCp1252String(data, 3, 60).Trim
        ' The five address lines run from 64 to 308 on a 61-byte step.
        setup.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 64, 60).Trim
        setup.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 125, 60).Trim
        setup.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 186, 60).Trim
        setup.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 247, 60).Trim
        setup.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 308, 60).Trim
        ' SALES_NOMINAL is 8 bytes at 498.
        setup.SALES_NOMINAL = Sage50FileLayout.ReadCp1252String(data, 498, 8).Trim
        ' This is a run of ten 8-byte thresholds from 565 to 637, and the ten percentages follow
        ' at 565 + 80 = 645.
        Dim thresholdOffset As Integer = 565
        setup.DISCOUNT_THRESHOLD_1 = Sage50FileLayout.ReadDouble(data, thresholdOffset)
        setup.DISCOUNT_THRESHOLD_2 = Sage50FileLayout.ReadDouble(data, thresholdOffset + 8)
        setup.DISCOUNT_THRESHOLD_3 = Sage50FileLayout.ReadDouble(data, thresholdOffset + 16)
        setup.DISCOUNT_THRESHOLD_4 = Sage50FileLayout.ReadDouble(data, thresholdOffset + 24)
        setup.DISCOUNT_THRESHOLD_5 = Sage50FileLayout.ReadDouble(data, thresholdOffset + 32)
        setup.DISCOUNT_THRESHOLD_6 = Sage50FileLayout.ReadDouble(data, thresholdOffset + 40)
        setup.DISCOUNT_THRESHOLD_7 = Sage50FileLayout.ReadDouble(data, thresholdOffset + 48)
        setup.DISCOUNT_THRESHOLD_8 = Sage50FileLayout.ReadDouble(data, thresholdOffset + 56)
        setup.DISCOUNT_THRESHOLD_9 = Sage50FileLayout.ReadDouble(data, thresholdOffset + 64)
        setup.DISCOUNT_THRESHOLD_10 = Sage50FileLayout.ReadDouble(data, thresholdOffset + 72)
        ' This gives 645, so percentage n is read at 645 + (n - 1) * 8, and the tenth at 717.
        Dim percentageOffset As Integer = thresholdOffset + 80
        setup.DISCOUNT_PERCENTAGE_1 = Sage50FileLayout.ReadDouble(data, percentageOffset)
        setup.DISCOUNT_PERCENTAGE_2 = Sage50FileLayout.ReadDouble(data, percentageOffset + 8)
        setup.DISCOUNT_PERCENTAGE_3 = Sage50FileLayout.ReadDouble(data, percentageOffset + 16)
        setup.DISCOUNT_PERCENTAGE_4 = Sage50FileLayout.ReadDouble(data, percentageOffset + 24)
        setup.DISCOUNT_PERCENTAGE_5 = Sage50FileLayout.ReadDouble(data, percentageOffset + 32)
        setup.DISCOUNT_PERCENTAGE_6 = Sage50FileLayout.ReadDouble(data, percentageOffset + 40)
        setup.DISCOUNT_PERCENTAGE_7 = Sage50FileLayout.ReadDouble(data, percentageOffset + 48)
        setup.DISCOUNT_PERCENTAGE_8 = Sage50FileLayout.ReadDouble(data, percentageOffset + 56)
        setup.DISCOUNT_PERCENTAGE_9 = Sage50FileLayout.ReadDouble(data, percentageOffset + 64)
        setup.DISCOUNT_PERCENTAGE_10 = Sage50FileLayout.ReadDouble(data, percentageOffset + 72)
        ' PURCHASE_NOMINAL is 8 bytes at 935.
        setup.PURCHASE_NOMINAL = Sage50FileLayout.ReadCp1252String(data, 935, 8).Trim
        ' PURCHASE_DEPARTMENT is read as signed 16-bit at 1010. The tax code at 1016 is instead
        ' read unsigned and then narrowed.
        setup.PURCHASE_DEPARTMENT = Sage50FileLayout.ReadInt16(data, 1010)
        ' CShort is a checked conversion, so a stored value above 32767 throws OverflowException.
        setup.PURCHASE_TAXCODE = CShort(Sage50FileLayout.ReadUInt16(data, 1016))
        ' The stock defaults are the nominal at 1200 and units at 1209, 8 bytes each and 9 apart.
        ' The 16-bit department, tax code and category follow at 1218, 1220 and 1222, with the
        ' stock purchase nominal at 1224.
        setup.STOCK_NOMINAL = Sage50FileLayout.ReadCp1252String(data, 1200, 8).Trim
        setup.STOCK_UNITS = Sage50FileLayout.ReadCp1252String(data, 1209, 8).Trim
        setup.STOCK_DEPARTMENT = Sage50FileLayout.ReadInt16(data, 1218)
        setup.STOCK_TAXCODE = Sage50FileLayout.ReadInt16(data, 1220)
        setup.STOCK_CATEGORY = Sage50FileLayout.ReadInt16(data, 1222)
        setup.STOCK_PURCHASE_NOMINAL = Sage50FileLayout.ReadCp1252String(data, 1224, 8).Trim
        ' STOCK_UNITDP and STOCK_QTYDP are 16-bit values at 1256 and 1258. ITEM_AMENDABLE is at
        ' 1260 and DEFAULT_CHART at 1264.
        setup.STOCK_UNITDP = Sage50FileLayout.ReadInt16(data, 1256)
        setup.STOCK_QTYDP = Sage50FileLayout.ReadInt16(data, 1258)
        setup.ITEM_AMENDABLE = Sage50FileLayout.ReadInt16(data, 1260)
        setup.DEFAULT_CHART = Sage50FileLayout.ReadInt16(data, 1264)
        ' FINYEAR_MONTH is one byte at 1266, and FINYEAR_YEAR is a 16-bit value at 1267 directly
        ' after it.
        setup.FINYEAR_MONTH = data(1266)
        setup.FINYEAR_YEAR = Sage50FileLayout.ReadInt16(data, 1267)
        setup.VAT_CASH_FLAG = data(1273)
        setup.VAT_SCHEME_FLAG = data(1273)
        ' The S1, S2 and S3 tax codes are 16-bit values two bytes apart, at 4029, 4031 and 4033.
        ' The invoice analysis labels follow at 4035.
        setup.S1_TAX_CODE = Sage50FileLayout.ReadInt16(data, 4029)
        setup.S2_TAX_CODE = Sage50FileLayout.ReadInt16(data, 4031)
        setup.S3_TAX_CODE = Sage50FileLayout.ReadInt16(data, 4033)
        ' The labels are 10 bytes on an 11-byte step: 4035, 4046, 4057. The purchase-order labels
        ' use the same step from 4101.
        setup.INVOICE_ANALYSIS_1_LABEL = Sage50FileLayout.ReadCp1252String(data, 4035, 10).Trim
        setup.INVOICE_ANALYSIS_2_LABEL = Sage50FileLayout.ReadCp1252String(data, 4046, 10).Trim
        setup.INVOICE_ANALYSIS_3_LABEL = Sage50FileLayout.ReadCp1252String(data, 4057, 10).Trim
        setup.PO_ANALYSIS_1_LABEL = Sage50FileLayout.ReadCp1252String(data, 4101, 10).Trim
        setup.PO_ANALYSIS_2_LABEL = Sage50FileLayout.ReadCp1252String(data, 4112, 10).Trim
        setup.PO_ANALYSIS_3_LABEL = Sage50FileLayout.ReadCp1252String(data, 4123, 10).Trim
        ' NON_VATABLE_TAX_CODE is 16-bit at 4183, and VAT_REGISTERED_FLAG is the raw byte at 4186.
        setup.NON_VATABLE_TAX_CODE = Sage50FileLayout.ReadInt16(data, 4183)
        setup.VAT_REGISTERED_FLAG = data(4186)
        ' TELEPHONE is 30 bytes at 4215, VAT_REG_NUMBER is 20 bytes at 4277, and E_MAIL is 255
        ' bytes at 4463.
        setup.TELEPHONE = Sage50FileLayout.ReadCp1252String(data, 4215, 30).Trim
        setup.VAT_REG_NUMBER = Sage50FileLayout.ReadCp1252String(data, 4277, 20).Trim
        setup.E_MAIL = Sage50FileLayout.ReadCp1252String(data, 4463, 255).Trim
        ' CType to the enum accepts any Int16, including values with no named member.
        setup.PROGRAM_TYPE = CType(Sage50FileLayout.ReadInt16(data, 5031), ZenneRo.Constants.SdoProgramType)
        ' BASE_CURRENCY is a 16-bit number at 5041. It is stored as read and not resolved to a
        ' currency here.
        setup.BASE_CURRENCY = Sage50FileLayout.ReadInt16(data, 5041)
        ' CShort is a checked conversion, so a stored value above 32767 throws OverflowException.
        setup.ALLOW_NEGATIVE_STOCK = CShort(Sage50FileLayout.ReadUInt16(data, 5043))
        ' DEPARTMENTS_LABEL is 10 bytes at 5200, the same width as the analysis labels.
        setup.DEPARTMENTS_LABEL = Sage50FileLayout.ReadCp1252String(data, 5200, 10).Trim
        setup.COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(data, 6640, 2).Trim
        ' CHARITY_ENABLED is a raw byte at 10947. The reads reach as far as the closed-ledger date
        ' at 11949.
        setup.CHARITY_ENABLED = data(10947)
        ' BUDGETING_TYPE is a 16-bit value at 11018.
        setup.BUDGETING_TYPE = Sage50FileLayout.ReadInt16(data, 11018)
        ' FLAT_RATE_VAT_PERCENT is a double at 11838, stored as read.
        setup.FLAT_RATE_VAT_PERCENT = Sage50FileLayout.ReadDouble(data, 11838)
        setup.CLOSED_LEDGER_DATE_CONTROL_ENABLED = data(11945)
        ' CLOSED_LEDGER_CHECK_DATE is read with ReadDate and no fallback, so an exception here
        ' stops the setup from being published.
        setup.CLOSED_LEDGER_CHECK_DATE = Sage50FileLayout.ReadDate(data, 11949)
        ' The setup is published only after every field is read, so a failed read leaves the
        ' earlier setup in place.
        SetupDataFunctions.SetupData.setSetupData(setup)
        ' The closing log is written only after setSetupData returns.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102521), 27002, 27, 0)
    End Sub

    ''' <summary>
    ''' Builds one split line: raw fields, a type label from byte 0, and outstanding amounts derived
    ''' from the base and foreign figures. The modify date has no fallback, so a failed read there
    ''' returns no split.
    ''' </summary>
    Friend Function ParseSplitData(ByVal data As Byte()) As SplitData
        Dim split As SplitData = New SplitData
        ' Six consecutive doubles: netAmount 119, taxAmount 127 and amountPaid 135, then
        ' foreignNetAmount 143, foreignTaxAmount 151 and foreignAmountPaid 159.
        split.amountPaid = Sage50FileLayout.ReadDouble(data, 135)
        ' transactionDate (107) and POSTED_DATE (109) are two bytes apart. They are followed by
        ' the 16-bit department at 111 and tax code at 115.
        split.transactionDate = Sage50FileLayout.ReadDate(data, 107)
        split.DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 207)
        split.departmentCode = Sage50FileLayout.ReadInt16(data, 111)
        split.details = Sage50FileLayout.ReadCp1252String(data, 10, 60).Trim
        split.extraRef = Sage50FileLayout.ReadCp1252String(data, 212, 30).Trim
        ' The link integers run NO_OF_USAGE 171, HEADER_NUMBER 175, NEXT_SPLIT 179, PREV_SPLIT
        ' 183, FIRST_USAGE 187, LAST_USAGE 191, NEXT_NOMINAL 195 and PREV_NOMINAL 199. All are
        ' stored as read.
        split.FIRST_USAGE = Sage50FileLayout.ReadInt32(data, 187)
        split.foreignNetAmount = Sage50FileLayout.ReadDouble(data, 143)
        split.foreignTaxAmount = Sage50FileLayout.ReadDouble(data, 151)
        split.foreignAmountPaid = Sage50FileLayout.ReadDouble(data, 159)
        split.fundNumber = Sage50FileLayout.ReadInt32(data, 293)
        ' GIFT_AID is read unsigned from 317, so it ranges from 0 to 65535.
        split.GIFT_AID = Sage50FileLayout.ReadUInt16(data, 317)
        split.HEADER_NUMBER = Sage50FileLayout.ReadInt32(data, 175)
        split.netAmount = Sage50FileLayout.ReadDouble(data, 119)
        split.LAST_USAGE = Sage50FileLayout.ReadInt32(data, 191)
        split.NO_OF_USAGE = Sage50FileLayout.ReadInt32(data, 171)
        ' NOMINAL_CODE is 8 bytes at 1, directly after the type byte at 0, and the details start
        ' at 10.
        split.NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(data, 1, 8).Trim
        split.NEXT_NOMINAL = Sage50FileLayout.ReadInt32(data, 195)
        split.NEXT_SPLIT = Sage50FileLayout.ReadInt32(data, 179)
        ' PAID_FLAG is read unsigned from 104.
        split.PAID_FLAG = Sage50FileLayout.ReadUInt16(data, 104)
        split.POSTED_DATE = Sage50FileLayout.ReadDate(data, 109)
        split.PREV_NOMINAL = Sage50FileLayout.ReadInt32(data, 199)
        split.PREV_SPLIT = Sage50FileLayout.ReadInt32(data, 183)
        split.PROJECT_ID = Sage50FileLayout.ReadUInt16(data, 281)
        split.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 593)
        split.taxAmount = Sage50FileLayout.ReadDouble(data, 127)
        split.taxCode = Sage50FileLayout.ReadInt16(data, 115)
        ' TRAN_NUMBER is 32-bit at 277, just before the project and cost code ids at 281 and 285.
        split.TRAN_NUMBER = Sage50FileLayout.ReadInt32(data, 277)
        '
        split.typeAsSdoInteger = data(0)
        ' The first byte is mapped to a type mnemonic and display name.
        Dim tlabel As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(split.typeAsSdoInteger)
        ' If sdoIntegerToType returns Nothing, reading tlabel.type throws NullReferenceException.
        split.type = tlabel.type
        split.typeName = tlabel.name
        split.projectId = Sage50FileLayout.ReadInt32(data, 281)
        split.costCodeId = Sage50FileLayout.ReadInt32(data, 285)

        ' This is the same rule as the header: net 100 plus tax 20 less 120 paid leaves 0.
        split.outstandingAmount = split.netAmount + split.taxAmount - split.amountPaid
        ' The foreign figures follow the same rule on their own values. Net 50 plus tax 10 with
        ' nothing paid leaves 60, whatever the base-currency result is.
        split.foreignOutstandingAmount = split.foreignNetAmount + split.foreignTaxAmount - split.foreignAmountPaid
        Return split
    End Function

    ''' <summary>
    ''' Builds a ledger record. The type code and title come from the label for byte 0, which is
    ''' also stored as Sequence. Two values are widened from 16-bit and one double is converted to
    ''' Decimal; the rest are stored as read.
    ''' </summary>
    Friend Function ParseJournalRecord(ByVal data As Byte()) As LedgerRecord

        Dim record As LedgerRecord = New LedgerRecord()
        ' CDec throws OverflowException for NaN, infinity or values outside the Decimal range.
        ' Balance at 136 stays a Double.
        record.Amount = CDec(Sage50FileLayout.ReadDouble(data, 128))
        record.PostDate = Sage50FileLayout.ReadDate(data, 126)
        ' CInt widens the 16-bit period, so it cannot overflow, and a stored -1 stays -1.
        record.Period = CInt(Sage50FileLayout.ReadInt16(data, 180))
        record.Description = Sage50FileLayout.ReadCp1252String(data, 32, 60).Trim
        record.Flags = Sage50FileLayout.ReadInt32(data, 176)
        record.Balance = Sage50FileLayout.ReadDouble(data, 136)
        ' A run of 32-bit integers: Department 156, BlockNumber 160, LinkNumber 164, Project 168,
        ' Category 172 and Flags 176, then the 16-bit Period at 180.
        record.Department = Sage50FileLayout.ReadInt32(data, 156)
        record.Project = Sage50FileLayout.ReadInt32(data, 168)
        record.Category = Sage50FileLayout.ReadInt32(data, 172)
        ' DueDate at 325 and CreatedDate at 333 are both read with ReadDate and no fallback.
        record.DueDate = Sage50FileLayout.ReadDate(data, 325)
        record.CreatedDate = Sage50FileLayout.ReadDate(data, 333)
        ' Note is 30 bytes at 1, Description is 60 bytes at 32, and Memo is 32 bytes at 93. Each
        ' starts one byte after the previous one ends.
        record.Note = Sage50FileLayout.ReadCp1252String(data, 1, 30).Trim
        record.BlockNumber = Sage50FileLayout.ReadInt32(data, 160)
        record.LinkNumber = Sage50FileLayout.ReadInt32(data, 164)
        ' CInt widens the byte, so Sequence ranges from 0 to 255, and the same value drives the
        ' type lookup.
        record.Sequence = CInt(data(0))
        '
        Dim tlabel As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(record.Sequence())
        record.Code = tlabel.type
        record.Title = tlabel.name
        '
        record.Checksum = CInt(Sage50FileLayout.ReadInt16(data, 152))
        record.Memo = Sage50FileLayout.ReadCp1252String(data, 93, 32).Trim
        Return record
    End Function

    ''' <summary>
    ''' Returns the first 30 bytes with padding removed.
    ''' </summary>
    Friend Function ParseTrimmedText(ByVal data As Byte()) As String
        ' Bytes past the first 30 are ignored, however long the array is.
        Return Sage50FileLayout.ReadCp1252String(data, 0, 30).Trim
    End Function

    ''' <summary>
    ''' The stock code comes from the argument and is not read from the record.
    ''' </summary>
    Friend Function ParseStockTransaction(ByVal stockCode As String, ByVal data As Byte()) As StockUpdateFunctions.StockTransaction
        ' Quantity, cost, discounted cost, sales price and quantity used are consecutive doubles
        ' at 123, 131, 139, 147 and 155. TYPE is the byte at 163, and the date is at 165.
        ' NEXT_ITEM and PREV_ITEM are at 167 and 171. The project, cost code, ISP, GDN and GRN ids
        ' are 32-bit values between 236 and 255, with the artefact byte at 250.
        Return New StockUpdateFunctions.StockTransaction() With {.ARTEFACT_TYPE = data(250), .COST_PRICE = Sage50FileLayout.ReadDouble(data, 131), .DATE = Sage50FileLayout.ReadDate(data, 165), .DETAILS = Sage50FileLayout.ReadCp1252String(data, 31, 60).Trim, .DISCOUNT_COST_PRICE = Sage50FileLayout.ReadDouble(data, 139), .GDN_NUMBER = Sage50FileLayout.ReadInt32(data, 251), .GRN_NUMBER = Sage50FileLayout.ReadInt32(data, 255), .ISP_REFERENCE = Sage50FileLayout.ReadInt32(data, 246), .NEXT_ITEM = Sage50FileLayout.ReadInt32(data, 167), .PREV_ITEM = Sage50FileLayout.ReadInt32(data, 171), .QTY_USED = Sage50FileLayout.ReadDouble(data, 155), .QUANTITY = Sage50FileLayout.ReadDouble(data, 123), .REFERENCE = Sage50FileLayout.ReadCp1252String(data, 92, 30).Trim, .SALES_PRICE = Sage50FileLayout.ReadDouble(data, 147), .STOCK_CODE = stockCode, .TYPE = data(163), .costCodeId = Sage50FileLayout.ReadInt32(data, 240), .projectId = Sage50FileLayout.ReadInt32(data, 236)}
    End Function

    ''' <summary>
    ''' Suppliers are read with the customer offsets, including the CustomerBalanceOffset block. A
    ''' change to one layout usually has to be made to both parsers.
    ''' </summary>
    Friend Function ParseSupplier(ByVal data As Byte(), ByVal accountRef As String) As SupplierFunctions.SupplierCode
        ' Builds a supplier from the caller's reference and the customer layout, plus bank and
        ' payment fields found only here. The reference is checked before any byte is read, and
        ' the new_ copies come last.
        Dim supplier As SupplierFunctions.SupplierCode = New SupplierFunctions.SupplierCode
        supplier.ACCOUNT_REF = accountRef
        ' This check is on the argument. Unlike in ParseNominalCode, the reference is not replaced
        ' later by one read from the record.
        If supplier.ACCOUNT_REF.Contains(Chr(&HFF)) Or supplier.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then Throw New InvalidRecordException(StringTable.GetString(-54333386))

        supplier.ACCOUNT_ON_HOLD = data(1211)
        supplier.ACCOUNT_STATUS = Sage50FileLayout.ReadInt16(data, 1780)
        supplier.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 70, 60).Trim
        supplier.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 131, 60).Trim
        supplier.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 192, 60).Trim
        supplier.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 253, 60).Trim
        supplier.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 314, 60).Trim
        supplier.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(data, 927, 30).Trim
        supplier.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(data, 958, 30).Trim
        supplier.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(data, 989, 30).Trim
        supplier.ANALYSIS_4 = Sage50FileLayout.ReadCp1252String(data, 1020, 30).Trim
        supplier.ANALYSIS_5 = Sage50FileLayout.ReadCp1252String(data, 1051, 30).Trim
        supplier.ANALYSIS_6 = Sage50FileLayout.ReadCp1252String(data, 1082, 30).Trim
        ' This reads the same version-adjusted balance offset as ParseCustomer.
        supplier.BALANCE = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset)
        ' The bank details are the account name at 1213, the bank name at 1274 and bank address
        ' lines from 1335 to 1579 on a 61-byte step. The 10-byte sort code is at 1640, and the
        ' account number at 1651 (1640 + 10 + 1).
        supplier.BANK_ACCOUNT_NAME = Sage50FileLayout.ReadCp1252String(data, 1213, 60).Trim
        supplier.BANK_ACCOUNT_NUMBER = Sage50FileLayout.ReadCp1252String(data, 1651, 60).Trim
        ' IBAN (2743), BIC (2804), roll number (2865) and the three additional references (2926,
        ' 2987, 3048) form one run of six 60-byte fields on a 61-byte step.
        supplier.BANK_ADDITIONAL_REF1 = Sage50FileLayout.ReadCp1252String(data, 2926, 60).Trim
        supplier.BANK_ADDITIONAL_REF2 = Sage50FileLayout.ReadCp1252String(data, 2987, 60).Trim
        supplier.BANK_ADDITIONAL_REF3 = Sage50FileLayout.ReadCp1252String(data, 3048, 60).Trim
        supplier.BANK_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 1335, 60).Trim
        supplier.BANK_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 1396, 60).Trim
        supplier.BANK_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 1457, 60).Trim
        supplier.BANK_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 1518, 60).Trim
        supplier.BANK_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 1579, 60).Trim
        supplier.BANK_BICSWIFT = Sage50FileLayout.ReadCp1252String(data, 2804, 60).Trim
        supplier.BANK_IBAN = Sage50FileLayout.ReadCp1252String(data, 2743, 60).Trim
        supplier.BANK_NAME = Sage50FileLayout.ReadCp1252String(data, 1274, 60).Trim
        supplier.BANK_ROLL_NUMBER = Sage50FileLayout.ReadCp1252String(data, 2865, 60).Trim
        supplier.BANK_SORT_CODE = Sage50FileLayout.ReadCp1252String(data, 1640, 10).Trim
        ' BUILD_SOCIETY_REF is 60 bytes at 2394.
        supplier.BUILD_SOCIETY_REF = Sage50FileLayout.ReadCp1252String(data, 2394, 60).Trim
        supplier.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 375, 30).Trim
        supplier.COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(data, 2715, 2).Trim
        supplier.CURRENCY = data(1209)
        ' DEF_FUND_NUMBER is 32-bit at 2735, straight after the OVERRIDE_PRODUCT_NOMINAL byte at
        ' 2734. ParseCustomer does not read it.
        supplier.DEF_FUND_NUMBER = Sage50FileLayout.ReadInt32(data, 2735)
        supplier.DEF_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1144, 8).Trim
        supplier.DEF_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1766)
        supplier.DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1764)
        supplier.DISCOUNT_RATE = Sage50FileLayout.ReadDouble(data, 1752)
        supplier.E_MAIL = Sage50FileLayout.ReadCp1252String(data, 1786, 255).Trim
        supplier.E_MAIL2 = Sage50FileLayout.ReadCp1252String(data, 3255, 255).Trim
        supplier.E_MAIL3 = Sage50FileLayout.ReadCp1252String(data, 3511, 255).Trim
        supplier.E_MAIL4 = Sage50FileLayout.ReadCp1252String(data, 3767, 255).Trim
        supplier.E_MAIL5 = Sage50FileLayout.ReadCp1252String(data, 4023, 255).Trim
        supplier.E_MAIL6 = Sage50FileLayout.ReadCp1252String(data, 4279, 255).Trim
        supplier.FIRST_HEADER = Sage50FileLayout.ReadInt32(data, CustomerBalanceOffset + 356)
        supplier.INACTIVE_FLAG = data(4612)
        supplier.LAST_HEADER = Sage50FileLayout.ReadInt32(data, CustomerBalanceOffset + 360)
        ' These relative dates have no Try, in this parser as in ParseCustomer, so an exception
        ' from either ends the parse.
        supplier.LAST_INV_DATE = Sage50FileLayout.ReadDate(data, CustomerBalanceOffset + 8)
        supplier.LAST_PAY_DATE = Sage50FileLayout.ReadDate(data, CustomerBalanceOffset + 10)
        supplier.NAME = Sage50FileLayout.ReadCp1252String(data, 9, 60).Trim
        supplier.NO_OF_HEADER = Sage50FileLayout.ReadInt32(data, 6103)
        supplier.OVERRIDE_PRODUCT_NOMINAL = data(2734)
        supplier.OVERRIDE_PRODUCT_TAX = data(1212)
        supplier.PRICE_LIST_REF = Sage50FileLayout.ReadCp1252String(data, 2691, 8).Trim
        supplier.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1712)
        supplier.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1762)
        supplier.TELEPHONE = Sage50FileLayout.ReadCp1252String(data, 406, 30).Trim
        supplier.TELEPHONE_2 = Sage50FileLayout.ReadCp1252String(data, 2298, 30).Trim
        supplier.VAT_REG_NUMBER = Sage50FileLayout.ReadCp1252String(data, 1153, 20).Trim
        supplier.WWW = Sage50FileLayout.ReadCp1252String(data, 2042, 255).Trim
        supplier.ACCOUNT_MANAGER = Sage50FileLayout.ReadCp1252String(data, 2593, 60).Trim
        supplier.CREDIT_LIMIT = Sage50FileLayout.ReadDouble(data, 1720)
        supplier.CREDIT_MTH1 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 132)
        supplier.CREDIT_MTH2 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 140)
        supplier.CREDIT_MTH3 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 148)
        supplier.CREDIT_MTH4 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 156)
        supplier.CREDIT_MTH5 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 164)
        supplier.CREDIT_MTH6 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 172)
        supplier.CREDIT_MTH7 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 180)
        supplier.CREDIT_MTH8 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 188)
        supplier.CREDIT_MTH9 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 196)
        supplier.CREDIT_MTH10 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 204)
        supplier.CREDIT_MTH11 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 212)
        supplier.CREDIT_MTH12 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 220)
        supplier.CREDIT_POSITION = Sage50FileLayout.ReadInt16(data, 2718)
        supplier.INVOICE_MTH1 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 20)
        supplier.INVOICE_MTH2 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 28)
        supplier.INVOICE_MTH3 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 36)
        supplier.INVOICE_MTH4 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 44)
        supplier.INVOICE_MTH5 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 52)
        supplier.INVOICE_MTH6 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 60)
        supplier.INVOICE_MTH7 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 68)
        supplier.INVOICE_MTH8 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 76)
        supplier.INVOICE_MTH9 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 84)
        supplier.INVOICE_MTH10 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 92)
        supplier.INVOICE_MTH11 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 100)
        supplier.INVOICE_MTH12 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 108)
        supplier.PAYMENT_CF = Sage50FileLayout.ReadDouble(data, 6095)
        supplier.PAYMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1760)
        supplier.PAYMENT_DUE_FROM = Sage50FileLayout.ReadUInt16(data, 5186)
        supplier.PAYMENT_MTH1 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 244)
        supplier.PAYMENT_MTH2 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 252)
        supplier.PAYMENT_MTH3 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 260)
        supplier.PAYMENT_MTH4 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 268)
        supplier.PAYMENT_MTH5 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 276)
        supplier.PAYMENT_MTH6 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 284)
        supplier.PAYMENT_MTH7 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 292)
        supplier.PAYMENT_MTH8 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 300)
        supplier.PAYMENT_MTH9 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 308)
        supplier.PAYMENT_MTH10 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 316)
        supplier.PAYMENT_MTH11 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 324)
        supplier.PAYMENT_MTH12 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 332)
        supplier.RECEIPT_MTH1 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 372)
        supplier.RECEIPT_MTH2 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 380)
        supplier.RECEIPT_MTH3 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 388)
        supplier.RECEIPT_MTH4 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 396)
        supplier.RECEIPT_MTH5 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 404)
        supplier.RECEIPT_MTH6 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 412)
        supplier.RECEIPT_MTH7 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 420)
        supplier.RECEIPT_MTH8 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 428)
        supplier.RECEIPT_MTH9 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 436)
        supplier.RECEIPT_MTH10 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 444)
        supplier.RECEIPT_MTH11 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 452)
        supplier.RECEIPT_MTH12 = Sage50FileLayout.ReadDouble(data, CustomerBalanceOffset + 460)
        supplier.SALES_REP = Sage50FileLayout.ReadCp1252String(data, 2532, 60).Trim

        ' BACS is a raw byte at 2329, PAYMENT_TYPE is unsigned 16-bit at 3215, and TRADE_CONTACT
        ' is 30 bytes at 2654. ParseCustomer reads none of them.
        supplier.BACS = data(2329)
        supplier.PAYMENT_TYPE = Sage50FileLayout.ReadUInt16(data, 3215)
        supplier.TRADE_CONTACT = Sage50FileLayout.ReadCp1252String(data, 2654, 30).Trim

        ' The new_ copies must follow the reads they copy, because they start equal to the loaded
        ' values.
        supplier.new_ACCOUNT_REF = supplier.ACCOUNT_REF
        supplier.new_NAME = supplier.NAME
        supplier.new_INACTIVE_FLAG = supplier.INACTIVE_FLAG

        Return supplier
    End Function

    ''' <summary>
    ''' Loads the control record and the 100 tax codes. Both are replaced only after the record
    ''' count check passes.
    ''' </summary>
    Friend Sub LoadTaxCodes()
        ' The list is filled locally and published only after all 100 entries are built.
        Dim taxList As List(Of TaxFunctions.TaxCode) = New List(Of TaxFunctions.TaxCode)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102433), 25000, 25, 0)
        Dim records As List(Of Byte()) = RecordFile.OpenRecords(StringTable.GetString(-54347828), Sage50FileLayout.Sage50AccountsDtaFile.ACCOUNT, -1, -1)
        ' Exactly one ACCOUNT record is accepted. Anything else logs a warning and throws
        ' RecoverableException before control data or tax codes are replaced.
        If (records Is Nothing OrElse records.Count <> 1) Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54102337), 25006, 25, 0)
            Throw New AdvantageCommonCode.RecoverableException()
        End If
        ' 25001 is logged only once exactly one record has been found.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102382), 25001, 25, 0)
        '
        Dim data As Byte() = records.Item(0)
        ' ControlData is published here, before the tax loop. If an exception occurs inside the
        ' loop, the new control data stays in place alongside the previous tax code list. Its
        ' numbers are 32-bit values on a 4-byte step from 0 to 68, plus LAST_GRN at 28708.
        TaxFunctions.ControlData.setControlData(New TaxFunctions.ControlData() With {.ACCRUALS_NO = Sage50FileLayout.ReadInt32(data, 36), .BADDEBTS_NO = Sage50FileLayout.ReadInt32(data, 44), .CREDITORS_NO = Sage50FileLayout.ReadInt32(data, 4), .DEBTORS_NO = Sage50FileLayout.ReadInt32(data, 0), .DEFBANK_NO = Sage50FileLayout.ReadInt32(data, 8), .DEFFINANCE_NO = Sage50FileLayout.ReadInt32(data, 56), .DEFREVALUE_NO = Sage50FileLayout.ReadInt32(data, 60), .DEFSALES_NO = Sage50FileLayout.ReadInt32(data, 32), .LAST_GRN = Sage50FileLayout.ReadInt32(data, 28708), .MANUALADJUSTMENTS_NO = Sage50FileLayout.ReadInt32(data, 68), .MISPOSTINGS_NO = Sage50FileLayout.ReadInt32(data, 48), .PDISCOUNT_NO = Sage50FileLayout.ReadInt32(data, 24), .PLYEARAC_NO = Sage50FileLayout.ReadInt32(data, 28), .PREPAYMENTS_NO = Sage50FileLayout.ReadInt32(data, 40), .PTAX_NO = Sage50FileLayout.ReadInt32(data, 16), .SDISCOUNT_NO = Sage50FileLayout.ReadInt32(data, 20), .STAX_NO = Sage50FileLayout.ReadInt32(data, 12), .SUSPENSE_NO = Sage50FileLayout.ReadInt32(data, 52), .VATLIABILITY_NO = Sage50FileLayout.ReadInt32(data, 64)})

        ' Get the TAXCODES.
        Dim Length As Integer = 286
        ' All 100 slots are kept, used or not, so a code's list position equals its taxRateNumber.
        ' The list is handed to setTaxCodes only after the loop completes.
        For i As Integer = 0 To (100 - 1)
            ' A new TaxCode is made for each slot, so entries share no state.
            Dim taxCode As TaxFunctions.TaxCode
            ' Each of the 100 tax entries takes 286 bytes. For entry 2 the rate is at 92 + 572 =
            ' 664, the flag at 672 and the description at 676. Entry 99's description ends at
            ' 28478, short of LAST_GRN at 28708.
            Dim TAXFLAG_OFFSET As Integer = 100 + (i * Length)
            Dim DESCRIPTION_OFFSET As Integer = 104 + (i * Length)
            Dim RATE_OFFSET As Integer = 92 + (i * Length)
            '
            taxCode = New TaxFunctions.TaxCode()
            ' taxRateNumber is the loop index, from 0 to 99. Entry 0 reads its rate at 92, its
            ' flag at 100 and its description at 104.
            taxCode.taxRateNumber = i
            ' Any non-zero byte counts as in use.
            taxCode.IN_USE = data(TAXFLAG_OFFSET) <> 0
            ' IN_USE comes from the flag byte alone, and the description is read whether or not
            ' the slot is in use.
            taxCode.DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, DESCRIPTION_OFFSET, 60).Trim()
            ' RATE is stored as read, with no rounding.
            taxCode.RATE = Sage50FileLayout.ReadDouble(data, RATE_OFFSET)
            taxList.Add(taxCode)
        Next
        '
        TaxFunctions.TaxCode.setTaxCodes(taxList)
        ' The closing log is written only after setTaxCodes returns.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102285), 25002, 25, 0)
    End Sub
End Module
