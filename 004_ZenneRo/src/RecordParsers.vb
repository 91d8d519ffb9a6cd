''' <summary>
''' Every parser reads fields at fixed byte offsets from the start of one record. A buffer shorter
''' than the highest offset makes direct indexing such as data(832) throw IndexOutOfRangeException.
''' CDec throws OverflowException for NaN, infinity or magnitudes beyond Decimal, so one corrupt
''' double fails the whole record.
''' </summary>
Friend Module RecordParsers

    ''' <summary>
    ''' Builds one address of the given kind from a single address record. addressType decides which
    ''' account-specific fields are filled.
    ''' </summary>
    Friend Function ParseSageAddress(addressType As AddressFunctions.SageAddressTypes, data As Byte()) As AddressFunctions.SageAddress
        ' A new object is created and sageAddressType is set before any read, because the Select
        ' Case further down branches on the value stored in the object rather than on the
        ' parameter. Every text field goes through read-then-Trim, so leading and trailing white
        ' space in each fixed-width field is removed before it is stored.
        Dim address As New AddressFunctions.SageAddress()
        address.sageAddressType = addressType
        ' The key takes bytes 0 to 11, and the Int32 address number read at 13 covers bytes 13 to
        ' 16. Byte 12 and bytes 17 to 20 lie between fields and are not read. The name starts at
        ' 21.
        address.addressKey = Sage50FileLayout.ReadCp1252String(data, 0, 12).Trim()
        address.addressLine1 = Sage50FileLayout.ReadCp1252String(data, 152, 60).Trim()
        address.addressLine2 = Sage50FileLayout.ReadCp1252String(data, 213, 60).Trim()
        address.addressLine3 = Sage50FileLayout.ReadCp1252String(data, 274, 60).Trim()
        address.addressLine4 = Sage50FileLayout.ReadCp1252String(data, 335, 60).Trim()
        address.addressLine5 = Sage50FileLayout.ReadCp1252String(data, 396, 60).Trim()
        address.addressNumber = Sage50FileLayout.ReadInt32(data, 13)
        ' addressType is the raw byte at 832, so it ranges from 0 to 255. It is a different value
        ' from sageAddressType, which the caller supplies. The role text starts right after it, at
        ' 833.
        address.addressType = data(832)
        address.contact = Sage50FileLayout.ReadCp1252String(data, 519, 30).Trim()
        address.country = Sage50FileLayout.ReadCp1252String(data, 808, 2).Trim()
        address.description = Sage50FileLayout.ReadCp1252String(data, 82, 30).Trim()
        address.email = Sage50FileLayout.ReadCp1252String(data, 550, 255).Trim()
        address.fax = Sage50FileLayout.ReadCp1252String(data, 488, 30).Trim()
        address.name = Sage50FileLayout.ReadCp1252String(data, 21, 60).Trim()
        address.notes = Sage50FileLayout.ReadCp1252String(data, 864, 200).Trim()
        address.role = Sage50FileLayout.ReadCp1252String(data, 833, 30).Trim()
        address.telephone = Sage50FileLayout.ReadCp1252String(data, 457, 30).Trim()
        ' telephone2 is the field read furthest into the record: 30 bytes from 1065 end at byte
        ' 1094, so this parser needs a buffer of at least 1095 bytes. Notes, 200 bytes from 864,
        ' end at 1063.
        address.telephone2 = Sage50FileLayout.ReadCp1252String(data, 1065, 30).Trim()
        ' Only customer and supplier addresses get the account code, tax code and VAT number.
        ' Company addresses leave those fields unset.
        Select Case address.sageAddressType
            ' The customer and supplier branches read the same 8 bytes at 143 and differ only in
            ' which property receives them. The tax code byte at 806 and the 20-byte VAT number at
            ' 811 are read by both branches.
            Case AddressFunctions.SageAddressTypes.CUSTOMER
                address.customer = Sage50FileLayout.ReadCp1252String(data, 143, 8).Trim()
                ' The tax code is a single byte, 0 to 255, and is looked up by its decimal text,
                ' so byte 1 looks up "1".
                address.taxCodeNumber = data(806)
                ' The name is the DESCRIPTION of the entry that getTaxCodeFromList returns for the
                ' text key, so byte 20 looks up "20". The byte can hold 0 to 255, while
                ' LoadTaxCodes builds codes 0 to 99.
                address.taxCodeName = TaxFunctions.TaxCode.getTaxCodeFromList(CStr(address.taxCodeNumber)).DESCRIPTION
                address.vatNumber = Sage50FileLayout.ReadCp1252String(data, 811, 20).Trim()
            ' The supplier branch repeats the customer branch line for line; only the target
            ' property differs. A change to the tax or VAT offsets must therefore be made in both
            ' branches.
            Case AddressFunctions.SageAddressTypes.SUPPLIER
                address.supplier = Sage50FileLayout.ReadCp1252String(data, 143, 8).Trim()
                address.taxCodeNumber = data(806)
                address.taxCodeName = TaxFunctions.TaxCode.getTaxCodeFromList(CStr(address.taxCodeNumber)).DESCRIPTION
                address.vatNumber = Sage50FileLayout.ReadCp1252String(data, 811, 20).Trim()
            ' COMPANY is listed with no statements. Any sageAddressType value not named in the
            ' Select falls through the same way, leaving the customer, supplier, tax and VAT
            ' fields at their defaults.
            Case AddressFunctions.SageAddressTypes.COMPANY
        End Select
        ' fullyLoaded is set only after every read above has succeeded.
        address.fullyLoaded = True
        ' The object is returned even when every text field has trimmed to empty; no field is
        ' checked for content.
        Return address
    End Function

    ''' <summary>
    ''' The account reference comes from the caller and is not read from this record.
    ''' </summary>
    Friend Function ParseBankCode(data As Byte(), accountRef As String) As BankFunctions.BankCode
        ' ACCOUNT_REF is stored first so that the guard below can test it before any byte of data
        ' is touched.
        Dim bank As New BankFunctions.BankCode()
        bank.ACCOUNT_REF = accountRef
        ' References that contain Chr(255) or equal the string-table sentinel are rejected before
        ' any field is read. Or evaluates both sides, and accountRef is used directly, so a
        ' Nothing reference throws NullReferenceException instead.
        If bank.ACCOUNT_REF.Contains(Chr(255)) Or bank.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then
            ' Every rejecting guard in this module throws InvalidRecordException with the same
            ' string-table message. Callers cannot tell from the message which parser or which
            ' test rejected the record.
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        ' ACCOUNT_TYPE and CURRENCY are single raw bytes, so each holds 0 to 255 with no mapping
        ' applied here.
        bank.ACCOUNT_TYPE = data(534)
        bank.CURRENCY = data(497)
        ' FOREIGN_BALANCE is the only amount in this record. CDec rounds the double to at most 15
        ' significant digits, so a stored 0.1 comes back as exactly 0.1 rather than as the
        ' double's binary approximation.
        bank.FOREIGN_BALANCE = CDec(Sage50FileLayout.ReadDouble(data, 1164))
        bank.NAME = Sage50FileLayout.ReadCp1252String(data, 9, 60).Trim()
        ' The four Int32 counters form one block: NO_OF_TRAN at 1785, then NO_OF_SPLIT at 1793,
        ' FIRST_SPLIT at 1797 and LAST_SPLIT at 1801. LAST_SPLIT ends at byte 1804, so this parser
        ' needs a buffer of at least 1805 bytes.
        bank.FIRST_SPLIT = Sage50FileLayout.ReadInt32(data, 1797)
        bank.LAST_SPLIT = Sage50FileLayout.ReadInt32(data, 1801)
        bank.NO_OF_SPLIT = Sage50FileLayout.ReadInt32(data, 1793)
        bank.NO_OF_TRAN = Sage50FileLayout.ReadInt32(data, 1785)
        Return bank
    End Function

    ''' <summary>
    ''' The first four text fields are 8 bytes at a 9-byte stride: URN at 0, INDEX at 9, BANK at 18
    ''' and ACCOUNT_REF at 27. The amounts are doubles 8 bytes apart from 174 to 206, in the order
    ''' gross, payment, net, VAT and foreign rate. The three Int16 flags follow at 214, 216 and 218.
    ''' Every field is set in one object initializer, so any failed read throws out of it and no
    ''' partly filled object reaches the caller.
    ''' </summary>
    Friend Function ParseBankRemittance(data As Byte()) As BankRemittanceData
        ' Text fields here are returned untrimmed and keep any padding from their fixed widths.
        Return New BankRemittanceData() With {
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
            .FOREIGN_RATE = CDec(Sage50FileLayout.ReadDouble(data, 206)),
            .GROSS_AMOUNT = CDec(Sage50FileLayout.ReadDouble(data, 174)),
            .INDEX = Sage50FileLayout.ReadCp1252String(data, 9, 8),
            .INV_REF = Sage50FileLayout.ReadCp1252String(data, 78, 30),
            .LASTLINE_FLAG = Sage50FileLayout.ReadInt16(data, 218),
            .NAME = Sage50FileLayout.ReadCp1252String(data, 222, 60),
            .NET_AMOUNT = CDec(Sage50FileLayout.ReadDouble(data, 190)),
            .PAYMENT_AMOUNT = CDec(Sage50FileLayout.ReadDouble(data, 182)),
            .PAYMENT_DATE = Sage50FileLayout.ReadDate(data, 67),
            .PAYMENT_FLAG = Sage50FileLayout.ReadInt16(data, 216),
            .PAYMENT_NO = Sage50FileLayout.ReadInt32(data, 69),
            .PRINTED_FLAG = Sage50FileLayout.ReadInt16(data, 214),
            .TAX_CODE = Sage50FileLayout.ReadCp1252String(data, 170, 3),
            .TELEPHONE = Sage50FileLayout.ReadCp1252String(data, 588, 30),
            .TRAN_TYPE = Sage50FileLayout.ReadCp1252String(data, 73, 2),
            .URN = Sage50FileLayout.ReadCp1252String(data, 0, 8),
            .VAT_AMOUNT = CDec(Sage50FileLayout.ReadDouble(data, 198))
        }
    End Function

    ''' <summary>
    ''' The category name takes bytes 0 to 59. LOW sits at 61 and HIGH at 70, and both are 8-byte
    ''' text fields that are parsed as numbers rather than read as binary integers.
    ''' </summary>
    Friend Function ParseCategory(data As Byte()) As CategoryFunctions.Category
        Dim categoryRecord As New CategoryFunctions.Category()
        ' HIGH is read and converted before LOW. The order does not change the result, but a
        ' FormatException from HIGH means LOW is never read.
        Dim high As String = Sage50FileLayout.ReadCp1252String(data, 70, 8).Trim()
        ' A blank field becomes 0. Any other text goes to Convert.ToInt32, which throws
        ' FormatException for non-digits. Eight digits reach at most 99999999, which fits in
        ' Int32, so digits alone cannot overflow.
        If high = String.Empty Then
            categoryRecord.HIGH = 0
        Else
            categoryRecord.HIGH = Convert.ToInt32(high)
        End If
        ' LOW follows the same blank-to-zero rule. Convert.ToInt32 accepts a leading sign and
        ' drops leading zeros, so "-0000042" becomes -42 and "00000120" becomes 120. No ordering
        ' between LOW and HIGH is enforced; both are stored as parsed.
        Dim low As String = Sage50FileLayout.ReadCp1252String(data, 61, 8).Trim()
        If low = String.Empty Then
            categoryRecord.LOW = 0
        Else
            categoryRecord.LOW = Convert.ToInt32(low)
        End If
        categoryRecord.NAME = Sage50FileLayout.ReadCp1252String(data, 0, 60).Trim()
        Return categoryRecord
    End Function

    ''' <summary>
    ''' The fund id comes from the caller, and bytes 0 to 3 of the record are not read. The record's
    ''' own fields start with FUNDTYPE, an Int32 at 4.
    ''' </summary>
    Friend Function ParseCharityFund(data As Byte(), fundId As Integer) As CharityFundFunctions.CharityFund
        Dim fund As New CharityFundFunctions.CharityFund() With {.FUNDID = fundId}
        ' A fund id of -1 is rejected before any field is read.
        If fund.FUNDID = -1 Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        fund.FUNDTYPE = Sage50FileLayout.ReadInt32(data, 4)
        ' Field widths here are irregular: DESCRIPTION is 63 bytes from 8, CONTACT 30 from 72,
        ' HELDBY 62 from 103 and NOMINAL 8 from 166. One unread byte lies between each field and
        ' the next. The two balances at 175 and 183 end at byte 190, so this parser needs a buffer
        ' of at least 191 bytes.
        fund.DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 8, 63).Trim()
        fund.CONTACT = Sage50FileLayout.ReadCp1252String(data, 72, 30).Trim()
        fund.HELDBY = Sage50FileLayout.ReadCp1252String(data, 103, 62).Trim()
        fund.NOMINAL = Sage50FileLayout.ReadCp1252String(data, 166, 8).Trim()
        fund.BALANCE = CDec(Sage50FileLayout.ReadDouble(data, 175))
        fund.OPENING_BALANCE = CDec(Sage50FileLayout.ReadDouble(data, 183))
        Return fund
    End Function

    ''' <summary>
    ''' Reads section names and index bytes for the chart. Only the two record dates are guarded
    ''' against failed reads.
    ''' </summary>
    Friend Function ParseChartOfAccounts(data As Byte()) As ChartOfAccountsFunctions.ChartData
        ' ChartData is filled from a single record, and the chart name has no guard. A blank name
        ' is stored as an empty string.
        Dim chart As New ChartOfAccountsFunctions.ChartData()
        ' By offset, the ten section names run sales 61, purchase 157, expense 253, overheads 349,
        ' fixed assets 445, current assets 541, current liabilities 637, long-term liabilities
        ' 733, capital reserves 829 and taxation 925. The assignments below are in alphabetical
        ' order, not offset order.
        chart.CHART_NAME = Sage50FileLayout.ReadCp1252String(data, 0, 60).Trim()
        chart.NAME_CAPITAL_RESERVES = Sage50FileLayout.ReadCp1252String(data, 829, 60).Trim()
        chart.NAME_CURRENT_ASSETS = Sage50FileLayout.ReadCp1252String(data, 541, 60).Trim()
        chart.NAME_CURRENT_LIABILITIES = Sage50FileLayout.ReadCp1252String(data, 637, 60).Trim()
        chart.NAME_EXPENSE = Sage50FileLayout.ReadCp1252String(data, 253, 60).Trim()
        chart.NAME_FIXED_ASSETS = Sage50FileLayout.ReadCp1252String(data, 445, 60).Trim()
        chart.NAME_LONG_TERM_LIABILITIES = Sage50FileLayout.ReadCp1252String(data, 733, 60).Trim()
        chart.NAME_OVERHEADS = Sage50FileLayout.ReadCp1252String(data, 349, 60).Trim()
        chart.NAME_PURCHASE = Sage50FileLayout.ReadCp1252String(data, 157, 60).Trim()
        chart.NAME_SALES = Sage50FileLayout.ReadCp1252String(data, 61, 60).Trim()
        chart.NAME_TAXATION = Sage50FileLayout.ReadCp1252String(data, 925, 60).Trim()
        ' Each section name is 60 bytes, and its index byte sits 61 bytes after the name's start.
        ' The sales name is at 61 with its index at 122; the purchase name is at 157 with its
        ' index at 218. Sections are 96 bytes apart.
        chart.SALES_INDEX = data(122)
        ' Capital reserves follows the same rule: its name starts at 829, so its index is at 829 +
        ' 61 = 890. For expense the index is at 253 + 61 = 314.
        chart.CAPITAL_RESERVES_INDEX = data(890)
        chart.CURRENT_ASSETS_INDEX = data(602)
        chart.CURRENT_LIABILITIES_INDEX = data(698)
        chart.EXPENSE_INDEX = data(314)
        chart.FIXED_ASSETS_INDEX = data(506)
        chart.LONG_TERM_LIABILITIES_INDEX = data(794)
        chart.OVERHEADS_INDEX = data(410)
        chart.PURCHASE_INDEX = data(218)
        ' A failed date read falls back to 30 Dec 1899, which is OLE Automation day zero. Callers
        ' cannot tell a failed read from a stored zero date.
        Try
            ' Catch ex As Exception takes any exception ReadOADate raises, including one from a
            ' buffer too short to reach 1021, so this read cannot fail the chart.
            chart.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 1021)
        Catch ex As Exception
            chart.RECORD_CREATE_DATE = New DateTime(1899, 12, 30)
        End Try
        ' RECORD_DELETED sits between the two guarded dates but has no handler. A buffer shorter
        ' than 1039 bytes therefore throws here, even though both date reads around it would fall
        ' back.
        chart.RECORD_DELETED = Sage50FileLayout.ReadInt16(data, 1037)
        Try
            chart.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 1029)
        Catch ex As Exception
            chart.RECORD_MODIFY_DATE = New DateTime(1899, 12, 30)
        End Try
        Return chart
    End Function

    ''' <summary>
    ''' Cost codes keep the numeric id in bytes 0 to 3, an 8-byte reference from 4 and a 60-byte
    ''' description from 13, so the last byte read is 72.
    ''' </summary>
    Friend Function ParseCostCode(data As Byte()) As CostCodeFunctions.CostCode
        Return New CostCodeFunctions.CostCode() With {
            .Reference = Sage50FileLayout.ReadCp1252String(data, 4, 8).Trim(),
            .Description = Sage50FileLayout.ReadCp1252String(data, 13, 60).Trim(),
            .CostCodeID = Sage50FileLayout.ReadInt32(data, 0)
        }
    End Function

    ''' <summary>
    ''' The 30-byte name comes first and the 2-byte code follows at 31. A 100-byte VAT format comes
    ''' next, from 34 to 133. EU_MEMBER is the Int16 at 135 and is kept as a number, not converted
    ''' to Boolean.
    ''' </summary>
    Friend Function ParseCountry(data As Byte()) As CountryFunctions.Country
        Return New CountryFunctions.Country() With {
            .COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(data, 31, 2).Trim(),
            .COUNTRY_NAME = Sage50FileLayout.ReadCp1252String(data, 0, 30).Trim(),
            .EU_MEMBER = Sage50FileLayout.ReadInt16(data, 135),
            .VAT_FORMAT = Sage50FileLayout.ReadCp1252String(data, 34, 100).Trim()
        }
    End Function

    ''' <summary>
    ''' Name, code and symbol are 30, 3 and 3 bytes at 0, 31 and 35. The exchange-rate double starts
    ''' at 39 and ends at 46, and it is the only field here that goes through CDec.
    ''' </summary>
    Friend Function ParseCurrency(data As Byte()) As CurrencyFunctions.Currency
        Return New CurrencyFunctions.Currency() With {
            .CODE = Sage50FileLayout.ReadCp1252String(data, 31, 3).Trim(),
            .EXCHANGE_RATE = CDec(Sage50FileLayout.ReadDouble(data, 39)),
            .NAME = Sage50FileLayout.ReadCp1252String(data, 0, 30).Trim(),
            .SYMBOL = Sage50FileLayout.ReadCp1252String(data, 35, 3).Trim()
        }
    End Function

    ''' <summary>
    ''' Parses a full customer record. Both record dates are guarded against failed reads; every
    ''' other failed read throws.
    ''' </summary>
    Friend Function ParseCustomer(data As Byte()) As CustomerFunctions.Customer
        ' The reference is read and checked before any other field, so a rejected record costs
        ' only one 8-byte read.
        Dim account As New CustomerFunctions.Customer()
        account.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 0, 8).Trim()
        ' Here the checked reference is read from the record itself, not passed in by the caller.
        If account.ACCOUNT_REF.Contains(Chr(255)) Or account.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        ' Four single-byte fields sit side by side: CURRENCY at 1116, DISCOUNT_TYPE at 1117,
        ' ACCOUNT_ON_HOLD at 1118 and OVERRIDE_PRODUCT_TAX at 1119. Each is a raw byte from 0 to
        ' 255, with no mapping applied.
        account.ACCOUNT_ON_HOLD = data(1118)
        account.ACCOUNT_STATUS = Sage50FileLayout.ReadInt16(data, 1687)
        ' Address lines are 60 bytes at a 61-byte stride from 70. ADDRESS_5 starts at 70 + 4 * 61
        ' = 314. ParseSupplierCode uses the same layout.
        account.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 70, 60).Trim()
        account.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 131, 60).Trim()
        account.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 192, 60).Trim()
        account.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 253, 60).Trim()
        account.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 314, 60).Trim()
        ' BALANCE at 4661 lies in the block of trading figures. PAYMENT_DUE_FROM sits just before
        ' it at 4659, and LAST_INV_DATE and LAST_PAY_DATE follow two bytes apart at 4669 and 4671,
        ' ahead of the monthly invoice run at 4681.
        account.BALANCE = CDec(Sage50FileLayout.ReadDouble(data, 4661))
        account.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(data, 927, 30).Trim()
        account.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(data, 958, 30).Trim()
        account.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(data, 989, 30).Trim()
        ' CONTACT_NAME and TELEPHONE continue after the address block. ADDRESS_5 ends at 373, the
        ' contact takes 30 bytes from 375 to 404, and the telephone starts at 406.
        account.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 375, 30).Trim()
        account.COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(data, 2622, 2).Trim()
        account.CURRENCY = data(1116)
        account.DEF_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1051, 8).Trim()
        ' Four Int16 fields are packed 2 bytes apart: PAYMENT_DUE_DAYS at 1667,
        ' SETTLEMENT_DUE_DAYS at 1669, DEPT_NUMBER at 1671 and DEF_TAX_CODE at 1673.
        ' ACCOUNT_STATUS at 1687 comes after a gap.
        account.DEF_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1673)
        ' The delivery name and the five delivery lines are six 60-byte fields at a 61-byte stride
        ' from 468: 468, 529, 590, 651, 712 and 773. The last one ends at byte 832.
        account.DEL_NAME = Sage50FileLayout.ReadCp1252String(data, 468, 60).Trim()
        account.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 529, 60).Trim()
        account.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 590, 60).Trim()
        account.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 651, 60).Trim()
        account.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 712, 60).Trim()
        account.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 773, 60).Trim()
        account.DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1671)
        ' DISCOUNT_RATE and SETTLEMENT_DISC_RATE are converted with CDec here, so a NaN in either
        ' fails the customer. ParseSupplierCode keeps the same two fields as plain doubles.
        account.DISCOUNT_RATE = CDec(Sage50FileLayout.ReadDouble(data, 1659))
        account.DISCOUNT_TYPE = data(1117)
        ' The 255-byte fields are spaced 256 bytes apart. WWW is at 1949 = 1693 + 256, after
        ' E_MAIL, and E_MAIL3 is at 3418 = 3162 + 256, after E_MAIL2.
        account.E_MAIL = Sage50FileLayout.ReadCp1252String(data, 1693, 255).Trim()
        account.E_MAIL2 = Sage50FileLayout.ReadCp1252String(data, 3162, 255).Trim()
        account.E_MAIL3 = Sage50FileLayout.ReadCp1252String(data, 3418, 255).Trim()
        ' The header links are Int32 values: NO_OF_HEADER at 5009, FIRST_HEADER at 5017 and
        ' LAST_HEADER at 5021, each stored as read.
        account.FIRST_HEADER = Sage50FileLayout.ReadInt32(data, 5017)
        account.LAST_HEADER = Sage50FileLayout.ReadInt32(data, 5021)
        account.LAST_INV_DATE = Sage50FileLayout.ReadDate(data, 4669)
        account.LAST_PAY_DATE = Sage50FileLayout.ReadDate(data, 4671)
        account.NAME = Sage50FileLayout.ReadCp1252String(data, 9, 60).Trim()
        account.NO_OF_HEADER = Sage50FileLayout.ReadInt32(data, 5009)
        account.OVERRIDE_PRODUCT_NOMINAL = data(2641)
        account.OVERRIDE_PRODUCT_TAX = data(1119)
        account.PAYMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1667)
        account.PRICE_LIST_REF = Sage50FileLayout.ReadCp1252String(data, 2598, 8).Trim()
        Try
            ' Both record dates fall back to day zero on a failed read, so a bad date does not
            ' fail the customer.
            account.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 5143)
        Catch ex As Exception
            account.RECORD_CREATE_DATE = New DateTime(1899, 12, 30)
        End Try
        Try
            account.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 5151)
        Catch ex As Exception
            account.RECORD_MODIFY_DATE = New DateTime(1899, 12, 30)
        End Try
        account.SETTLEMENT_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(data, 1619))
        account.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1669)
        account.TELEPHONE = Sage50FileLayout.ReadCp1252String(data, 406, 30).Trim()
        account.TELEPHONE_2 = Sage50FileLayout.ReadCp1252String(data, 2205, 30).Trim()
        account.TRADER_FOREIGN_BALANCE = CDec(Sage50FileLayout.ReadDouble(data, 5143))
        account.VAT_REG_NUMBER = Sage50FileLayout.ReadCp1252String(data, 1060, 20).Trim()
        account.WWW = Sage50FileLayout.ReadCp1252String(data, 1949, 255).Trim()
        account.ACCOUNT_MANAGER = Sage50FileLayout.ReadCp1252String(data, 2500, 60).Trim()
        account.CREDIT_LIMIT = CDec(Sage50FileLayout.ReadDouble(data, 1627))
        ' The credit run mirrors the invoice run. CREDIT_MTH1 is at 4793 and CREDIT_MTH12 at 4793
        ' + 11 * 8 = 4881, ending at byte 4888. Payments run from 4905 to 4993 and receipts from
        ' 5033 to 5121.
        account.CREDIT_MTH1 = CDec(Sage50FileLayout.ReadDouble(data, 4793))
        account.CREDIT_MTH2 = CDec(Sage50FileLayout.ReadDouble(data, 4801))
        account.CREDIT_MTH3 = CDec(Sage50FileLayout.ReadDouble(data, 4809))
        account.CREDIT_MTH4 = CDec(Sage50FileLayout.ReadDouble(data, 4817))
        account.CREDIT_MTH5 = CDec(Sage50FileLayout.ReadDouble(data, 4825))
        account.CREDIT_MTH6 = CDec(Sage50FileLayout.ReadDouble(data, 4833))
        account.CREDIT_MTH7 = CDec(Sage50FileLayout.ReadDouble(data, 4841))
        account.CREDIT_MTH8 = CDec(Sage50FileLayout.ReadDouble(data, 4849))
        account.CREDIT_MTH9 = CDec(Sage50FileLayout.ReadDouble(data, 4857))
        account.CREDIT_MTH10 = CDec(Sage50FileLayout.ReadDouble(data, 4865))
        account.CREDIT_MTH11 = CDec(Sage50FileLayout.ReadDouble(data, 4873))
        account.CREDIT_MTH12 = CDec(Sage50FileLayout.ReadDouble(data, 4881))
        ' CREDIT_POSITION is the Int16 at 2625. The 2-byte country code before it ends at 2623,
        ' and byte 2624 between them is not read.
        account.CREDIT_POSITION = Sage50FileLayout.ReadInt16(data, 2625)
        ' Monthly totals are doubles 8 bytes apart. INVOICE_MTH1 is at 4681 and INVOICE_MTH12 is
        ' at 4681 + 11 * 8 = 4769. The credit, payment and receipt runs follow the same 8-byte
        ' stride.
        account.INVOICE_MTH1 = CDec(Sage50FileLayout.ReadDouble(data, 4681))
        account.INVOICE_MTH2 = CDec(Sage50FileLayout.ReadDouble(data, 4689))
        account.INVOICE_MTH3 = CDec(Sage50FileLayout.ReadDouble(data, 4697))
        account.INVOICE_MTH4 = CDec(Sage50FileLayout.ReadDouble(data, 4705))
        account.INVOICE_MTH5 = CDec(Sage50FileLayout.ReadDouble(data, 4713))
        account.INVOICE_MTH6 = CDec(Sage50FileLayout.ReadDouble(data, 4721))
        account.INVOICE_MTH7 = CDec(Sage50FileLayout.ReadDouble(data, 4729))
        account.INVOICE_MTH8 = CDec(Sage50FileLayout.ReadDouble(data, 4737))
        account.INVOICE_MTH9 = CDec(Sage50FileLayout.ReadDouble(data, 4745))
        account.INVOICE_MTH10 = CDec(Sage50FileLayout.ReadDouble(data, 4753))
        account.INVOICE_MTH11 = CDec(Sage50FileLayout.ReadDouble(data, 4761))
        account.INVOICE_MTH12 = CDec(Sage50FileLayout.ReadDouble(data, 4769))
        account.PAYMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1667)
        ' PAYMENT_DUE_FROM is read unsigned, so it ranges from 0 to 65535. The neighbouring day
        ' counts are signed Int16 values and range from -32768 to 32767.
        account.PAYMENT_DUE_FROM = Sage50FileLayout.ReadUInt16(data, 4659)
        account.PAYMENT_MTH1 = CDec(Sage50FileLayout.ReadDouble(data, 4905))
        account.PAYMENT_MTH2 = CDec(Sage50FileLayout.ReadDouble(data, 4913))
        account.PAYMENT_MTH3 = CDec(Sage50FileLayout.ReadDouble(data, 4921))
        account.PAYMENT_MTH4 = CDec(Sage50FileLayout.ReadDouble(data, 4929))
        account.PAYMENT_MTH5 = CDec(Sage50FileLayout.ReadDouble(data, 4937))
        account.PAYMENT_MTH6 = CDec(Sage50FileLayout.ReadDouble(data, 4945))
        account.PAYMENT_MTH7 = CDec(Sage50FileLayout.ReadDouble(data, 4953))
        account.PAYMENT_MTH8 = CDec(Sage50FileLayout.ReadDouble(data, 4961))
        account.PAYMENT_MTH9 = CDec(Sage50FileLayout.ReadDouble(data, 4969))
        account.PAYMENT_MTH10 = CDec(Sage50FileLayout.ReadDouble(data, 4977))
        account.PAYMENT_MTH11 = CDec(Sage50FileLayout.ReadDouble(data, 4985))
        account.PAYMENT_MTH12 = CDec(Sage50FileLayout.ReadDouble(data, 4993))
        account.RECEIPT_MTH1 = CDec(Sage50FileLayout.ReadDouble(data, 5033))
        account.RECEIPT_MTH2 = CDec(Sage50FileLayout.ReadDouble(data, 5041))
        account.RECEIPT_MTH3 = CDec(Sage50FileLayout.ReadDouble(data, 5049))
        account.RECEIPT_MTH4 = CDec(Sage50FileLayout.ReadDouble(data, 5057))
        account.RECEIPT_MTH5 = CDec(Sage50FileLayout.ReadDouble(data, 5065))
        account.RECEIPT_MTH6 = CDec(Sage50FileLayout.ReadDouble(data, 5073))
        account.RECEIPT_MTH7 = CDec(Sage50FileLayout.ReadDouble(data, 5081))
        account.RECEIPT_MTH8 = CDec(Sage50FileLayout.ReadDouble(data, 5089))
        account.RECEIPT_MTH9 = CDec(Sage50FileLayout.ReadDouble(data, 5097))
        account.RECEIPT_MTH10 = CDec(Sage50FileLayout.ReadDouble(data, 5105))
        account.RECEIPT_MTH11 = CDec(Sage50FileLayout.ReadDouble(data, 5113))
        account.RECEIPT_MTH12 = CDec(Sage50FileLayout.ReadDouble(data, 5121))
        ' SALES_REP at 2439 and ACCOUNT_MANAGER at 2500 are 60-byte fields 61 bytes apart.
        account.SALES_REP = Sage50FileLayout.ReadCp1252String(data, 2439, 60).Trim()
        account.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1669)
        ' The new_ fields start equal to the values just read. They are copied after every read,
        ' so they match the final values, and a caller comparing new_ACCOUNT_REF with ACCOUNT_REF
        ' sees them equal until one is changed.
        account.new_ACCOUNT_REF = account.ACCOUNT_REF
        account.new_NAME = account.NAME
        account.new_INACTIVE_FLAG = account.INACTIVE_FLAG
        ' fullyLoaded is the last assignment, so it is True only on an object that came through
        ' every read above without an exception.
        account.fullyLoaded = True
        Return account
    End Function

    ''' <summary>
    ''' Bytes 0 to 3 are not read. NAME takes 60 bytes from 4, and DEPT_REF takes 8 bytes from 65.
    ''' </summary>
    Friend Function ParseDepartment(data As Byte()) As DepartmentFunctions.DepartmentCode
        Dim department As New DepartmentFunctions.DepartmentCode() With {
            .NAME = Sage50FileLayout.ReadCp1252String(data, 4, 60).Trim(),
            .DEPT_REF = Sage50FileLayout.ReadCp1252String(data, 65, 8).Trim()
        }
        ' new_DEPT_REF starts equal to the trimmed DEPT_REF, so both hold the same text on return.
        department.new_DEPT_REF = department.DEPT_REF
        Return department
    End Function

    ''' <summary>
    ''' The budget record is packed tightly: DepartmentID is an Int32 at 9, Year an Int16 at 13,
    ''' PersistedBudget a double at 15, Period an Int16 at 23, PersistedActual a double at 25, and
    ''' NomCategory the byte at 41. The nominal reference comes from the caller and is not read from
    ''' the record.
    ''' </summary>
    Friend Function ParseFinancialBudget(data As Byte(), nominalRef As String) As FinancialBudgetFunctions.FinancialBudget
        Dim budget As New FinancialBudgetFunctions.FinancialBudget() With {
            .PersistedActual = CDec(Sage50FileLayout.ReadDouble(data, 25)),
            .PersistedBudget = CDec(Sage50FileLayout.ReadDouble(data, 15)),
            .DepartmentID = Sage50FileLayout.ReadInt32(data, 9),
            .NomCategory = data(41),
            .NominalRefn = nominalRef,
            .Period = Sage50FileLayout.ReadInt16(data, 23),
            .Year = Sage50FileLayout.ReadInt16(data, 13)
        }
        ' The Persisted fields keep the stored sign. Actual and Budget are always non-negative.
        budget.Actual = Math.Abs(budget.PersistedActual)
        ' Budget gets the same treatment as Actual, so a persisted budget of -500.00 and one of
        ' 500.00 both give Budget 500.00. Only PersistedBudget keeps the sign.
        budget.Budget = Math.Abs(budget.PersistedBudget)
        ' Math.Round on Decimal rounds half to even. A persisted -1234.565 becomes Actual 1234.56,
        ' while 1234.575 becomes 1234.58.
        budget.Actual = Math.Round(budget.Actual, 2)
        ' Rounding comes after Abs, so a persisted -0.005 first becomes 0.005 and then rounds half
        ' to even to 0.00.
        budget.Budget = Math.Round(budget.Budget, 2)
        Return budget
    End Function

    ''' <summary>
    ''' The quantity fields here are doubles 8 bytes apart, from 138 to 170.
    ''' </summary>
    Friend Function ParseGoodsReceivedNote(reference As String, data As Byte(), headerOnly As Boolean) As GoodsNoteFunctions.GoodsReceivedNote
        ' REFERENCE is set from the argument first, but the last step replaces it with a key built
        ' from the record's own numbers. The returned REFERENCE is therefore that key, not the
        ' argument.
        Dim grn As New GoodsNoteFunctions.GoodsReceivedNote()
        grn.REFERENCE = reference
        grn.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 12, 8).Trim()
        ' ORDER_NO, GOODS_NO and ITEM_NO are consecutive Int32 values at 0, 4 and 8, and
        ' ACCOUNT_REF follows at 12. All three numbers feed the key built at the end.
        grn.GOODS_NO = Sage50FileLayout.ReadInt32(data, 4)
        grn.GRN_NEXT = Sage50FileLayout.ReadInt32(data, 178)
        grn.GRN_PREV = Sage50FileLayout.ReadInt32(data, 182)
        grn.ITEM_NO = Sage50FileLayout.ReadInt32(data, 8)
        grn.ORDER_NO = Sage50FileLayout.ReadInt32(data, 0)
        ' POP_ITEM_NO is read unsigned from 21. It lies between the 8-byte account reference,
        ' which ends at 19, and the stock code at 23.
        grn.POP_ITEM_NO = Sage50FileLayout.ReadUInt16(data, 21)
        Try
            ' POSTED_DATE is guarded like the record dates, so a failed read stores day zero. It
            ' sits at 136, two bytes before the quantity doubles start at 138.
            grn.POSTED_DATE = Sage50FileLayout.ReadDate(data, 136)
        Catch ex As Exception
            grn.POSTED_DATE = New DateTime(1899, 12, 30)
        End Try
        ' In offset order the quantities are QTY_AMOUNT at 138, QTY_ORDERED at 146, QTY_TO_DELIVER
        ' at 154, QTY_RECEIVED at 162 and QTY_BALANCE at 170, which ends at 177. GRN_NEXT and
        ' GRN_PREV follow at 178 and 182.
        grn.QTY_AMOUNT = CDec(Sage50FileLayout.ReadDouble(data, 138))
        grn.QTY_BALANCE = CDec(Sage50FileLayout.ReadDouble(data, 170))
        grn.QTY_ORDERED = CDec(Sage50FileLayout.ReadDouble(data, 146))
        grn.QTY_RECEIVED = CDec(Sage50FileLayout.ReadDouble(data, 162))
        grn.QTY_TO_DELIVER = CDec(Sage50FileLayout.ReadDouble(data, 154))
        ' The stock code, description and supplier GRN are 30, 60 and 20 bytes at 23, 54 and 115.
        ' The last of them ends at 134.
        grn.STOCK_CODE = Sage50FileLayout.ReadCp1252String(data, 23, 30).Trim()
        grn.STOCK_DESC = Sage50FileLayout.ReadCp1252String(data, 54, 60).Trim()
        grn.SUPPLIER_GRN = Sage50FileLayout.ReadCp1252String(data, 115, 20).Trim()
        Try
            ' The two record dates at 206 and 214 are 8 bytes apart. Both fall back to day zero,
            ' so neither can fail the GRN.
            grn.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 206)
        Catch ex As Exception
            grn.RECORD_CREATE_DATE = New DateTime(1899, 12, 30)
        End Try
        Try
            grn.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 214)
        Catch ex As Exception
            grn.RECORD_MODIFY_DATE = New DateTime(1899, 12, 30)
        End Try
        ' The reference is built from ORDER_NO padded to 7 digits, GOODS_NO padded to 8 and
        ' ITEM_NO minus one padded to 8. ORDER_NO 12, GOODS_NO 3 and ITEM_NO 1 give "0000012" &
        ' "00000003" & "00000000", 23 characters. PadLeft never truncates, so larger numbers
        ' lengthen the key. ITEM_NO 0 makes the last part "000000-1".
        grn.REFERENCE = CStr(grn.ORDER_NO).PadLeft(7, "0"c) & CStr(grn.GOODS_NO).PadLeft(8, "0"c) & CStr(grn.ITEM_NO - 1).PadLeft(8, "0"c)
        Return grn
    End Function

    ''' <summary>
    ''' Parses one transaction header. accountRef is taken as given, and derived amounts and ages
    ''' are computed after all raw fields are read.
    ''' </summary>
    Friend Function ParseHeaderData(accountRef As String, data As Byte()) As HeaderData
        ' HeaderData carries the caller's account reference instead of one read from the record,
        ' and no Chr(255) or sentinel guard is applied to it here, unlike the account parsers.
        Dim header As New HeaderData()
        header.ACCOUNT_REF = accountRef
        ' The six amounts are doubles 8 bytes apart from 152: NET_AMOUNT at 152, TAX_AMOUNT at
        ' 160, AMOUNT_PAID at 168, FOREIGN_NET_AMOUNT at 176, FOREIGN_TAX_AMOUNT at 184 and
        ' FOREIGN_AMOUNT_PAID at 192. UNIQUE_REF follows at 200.
        header.AMOUNT_PAID = CDec(Sage50FileLayout.ReadDouble(data, 168))
        ' Each text field starts one byte after the previous one ends: BANK_CODE is 8 bytes at 10,
        ' INV_REF 30 bytes at 19 and DETAILS 60 bytes at 50. Byte 0 holds the type code, which is
        ' read near the end.
        header.BANK_CODE = Sage50FileLayout.ReadCp1252String(data, 10, 8).Trim()
        ' DATE at 148 and POSTED_DATE at 150 are two bytes apart. The due date is further on, at
        ' 241.
        header.DATE = Sage50FileLayout.ReadDate(data, 148)
        header.DATE_DUE = Sage50FileLayout.ReadDate(data, 241)
        header.DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 236)
        header.DETAILS = Sage50FileLayout.ReadCp1252String(data, 50, 60).Trim()
        ' EURO_GROSS at 321, FOREIGN_GROSS at 337 and FOREIGN_RATE at 345 are stored as read. None
        ' of them feeds the outstanding figures computed below.
        header.EURO_GROSS = CDec(Sage50FileLayout.ReadDouble(data, 321))
        ' The link fields are Int32 values 4 bytes apart: FIRST_SPLIT at 204, LAST_SPLIT at 208,
        ' NO_OF_SPLIT at 212, NEXT_ACCOUNT at 216, PREV_ACCOUNT at 220, NEXT_BANK at 224 and
        ' PREV_BANK at 228.
        header.FIRST_SPLIT = Sage50FileLayout.ReadInt32(data, 204)
        header.FOREIGN_AMOUNT_PAID = CDec(Sage50FileLayout.ReadDouble(data, 192))
        header.FOREIGN_GROSS = CDec(Sage50FileLayout.ReadDouble(data, 337))
        header.FOREIGN_NET_AMOUNT = CDec(Sage50FileLayout.ReadDouble(data, 176))
        header.FOREIGN_RATE = CDec(Sage50FileLayout.ReadDouble(data, 345))
        header.FOREIGN_TAX_AMOUNT = CDec(Sage50FileLayout.ReadDouble(data, 184))
        header.INV_REF = Sage50FileLayout.ReadCp1252String(data, 19, 30).Trim()
        header.ISP_REFERENCE = Sage50FileLayout.ReadInt32(data, 769)
        header.LAST_SPLIT = Sage50FileLayout.ReadInt32(data, 208)
        header.NET_AMOUNT = CDec(Sage50FileLayout.ReadDouble(data, 152))
        header.NEXT_ACCOUNT = Sage50FileLayout.ReadInt32(data, 216)
        header.NEXT_BANK = Sage50FileLayout.ReadInt32(data, 224)
        header.NO_OF_SPLIT = Sage50FileLayout.ReadInt32(data, 212)
        ' CUShort of a negative Int16 throws OverflowException under default overflow checking, so
        ' only stored flag values 0 to 32767 parse.
        header.PAID_FLAG = CUShort(Sage50FileLayout.ReadInt16(data, 113))
        header.POSTED_DATE = Sage50FileLayout.ReadDate(data, 150)
        header.PREV_ACCOUNT = Sage50FileLayout.ReadInt32(data, 220)
        header.PREV_BANK = Sage50FileLayout.ReadInt32(data, 228)
        ' This date read has no fallback, unlike the invoice parser. A failed read aborts the
        ' whole header.
        header.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 868)
        header.TAX_AMOUNT = CDec(Sage50FileLayout.ReadDouble(data, 160))
        header.UNIQUE_REF = Sage50FileLayout.ReadInt32(data, 200)
        ' username is 32 bytes from 115, directly after the Int16 PAID_FLAG at 113 and 114.
        header.username = Sage50FileLayout.ReadCp1252String(data, 115, 32).Trim()
        ' The type byte is looked up once, and type and typeName both come from the single label
        ' returned, so they always describe the same code. ParseSplitData and
        ' ParseTransactionRecord use the same HeaderData.sdoIntegerToType lookup.
        header.typeAsSdoInteger = data(0)
        Dim typeLabel As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(header.typeAsSdoInteger)
        header.type = typeLabel.type
        header.typeName = typeLabel.name
        ' Outstanding is net plus tax minus paid: net 100, tax 20 and paid 50 give 70. An
        ' overpayment gives a negative amount. The foreign figure below is computed the same way
        ' from the foreign fields.
        header.outstandingAmount = header.NET_AMOUNT + header.TAX_AMOUNT - header.AMOUNT_PAID
        header.outstandingAmountForeign = header.FOREIGN_NET_AMOUNT + header.FOREIGN_TAX_AMOUNT - header.FOREIGN_AMOUNT_PAID
        ' Days are counted from local DateTime.Now, so the value depends on when the record was
        ' parsed and is negative for future dates. CInt rounds half to even, so 2.5 days gives 2
        ' and 3.5 gives 4.
        header.numberOfDaysOutstanding = CInt((DateTime.Now - header.DATE).TotalDays)
        ' numberOfDaysOutstanding is set even when outstandingAmount is 0, so a fully paid header
        ' still carries a day count.
        Return header
    End Function

    ''' <summary>
    ''' invoiceNumber is kept both as text and as an integer.
    ''' </summary>
    Friend Function ParseSalesInvoice(invoiceNumber As Integer, data As Byte(), headerOnly As Boolean) As SalesInvoiceFunctions.Invoice
        Dim salesInvoice As New SalesInvoiceFunctions.Invoice()
        ' CStr adds no padding, so 42 becomes "42" and -1 becomes "-1".
        salesInvoice.INVOICE_NUMBER = CStr(invoiceNumber)
        salesInvoice.INVOICE_NUMBER_FOR_INVOICES = invoiceNumber
        ' Sales invoice, sales order and purchase order headers share offsets for their common
        ' fields: account at 4, address lines from 74, items net at 1253, dates at 1365 and 2187.
        ' A layout change therefore touches all three parsers.
        salesInvoice.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 4, 8).Trim()
        salesInvoice.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 74, 60).Trim()
        salesInvoice.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 135, 60).Trim()
        salesInvoice.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 196, 60).Trim()
        salesInvoice.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 257, 60).Trim()
        salesInvoice.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 318, 60).Trim()
        ' The money fields form one run of 13 doubles 8 bytes apart, from ITEMS_NET at 1253 to
        ' BASE_CARR_TAX at 1253 + 12 * 8 = 1349. In order they are items net, items tax,
        ' settlement rate, prepaid, carriage net, carriage tax, customer discount, base totals,
        ' base settlement rate, base paid and the base carriage figures.
        salesInvoice.AMOUNT_PREPAID = CDec(Sage50FileLayout.ReadDouble(data, 1277))
        ' The analysis fields are 30 bytes at a 31-byte stride: 1943, 1974 and 2005. The last ends
        ' at 2034, just before PAYMENT_DUE_DATE at 2036.
        salesInvoice.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(data, 1943, 30).Trim()
        salesInvoice.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(data, 1974, 30).Trim()
        salesInvoice.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(data, 2005, 30).Trim()
        ' BANK_CODE at 1171 and CARR_NOM_CODE at 1162 are 8-byte fields 9 bytes apart, and both
        ' follow the 30-byte PAYMENT_REF at 1131.
        salesInvoice.BANK_CODE = Sage50FileLayout.ReadCp1252String(data, 1171, 8).Trim()
        salesInvoice.BASE_AMOUNT_PAID = CDec(Sage50FileLayout.ReadDouble(data, 1333))
        salesInvoice.BASE_CARR_NET = CDec(Sage50FileLayout.ReadDouble(data, 1341))
        salesInvoice.BASE_CARR_TAX = CDec(Sage50FileLayout.ReadDouble(data, 1349))
        salesInvoice.BASE_NETVALUE_DISCOUNT = CDec(Sage50FileLayout.ReadDouble(data, 1785))
        salesInvoice.BASE_SETT_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(data, 1325))
        salesInvoice.BASE_TOT_NET = CDec(Sage50FileLayout.ReadDouble(data, 1309))
        salesInvoice.BASE_TOT_TAX = CDec(Sage50FileLayout.ReadDouble(data, 1317))
        ' Just after the money run come packed 2-byte fields: INVOICE_DATE at 1365,
        ' SETTLEMENT_DUE_DAYS at 1367, CARR_TAX_CODE at 1371, CARR_DEPT_NUMBER at 1373 and
        ' GLOBAL_DEPT_NUMBER at 1377. FIRST_ITEM follows at 1383.
        salesInvoice.CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1373)
        salesInvoice.CARR_NET = CDec(Sage50FileLayout.ReadDouble(data, 1285))
        salesInvoice.CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1162, 8).Trim()
        salesInvoice.CARR_TAX = CDec(Sage50FileLayout.ReadDouble(data, 1293))
        salesInvoice.CARR_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1371)
        salesInvoice.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 745, 30).Trim()
        ' CURRENCYID is the byte at 1420. Four doubles follow it: EURO_GROSS at 1422, EURO_RATE at
        ' 1430, FOREIGN_GROSS at 1438 and FOREIGN_RATE at 1446. EXTERNAL_USAGE at 1454 and
        ' DELETED_FLAG at 1458 come next.
        salesInvoice.CURRENCYID = data(1420)
        salesInvoice.CUST_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(data, 1301))
        salesInvoice.CUST_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(data, 856, 60).Trim()
        salesInvoice.CUST_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(data, 917, 30).Trim()
        salesInvoice.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 440, 60).Trim()
        salesInvoice.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 501, 60).Trim()
        salesInvoice.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 562, 60).Trim()
        salesInvoice.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 623, 60).Trim()
        salesInvoice.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 684, 60).Trim()
        salesInvoice.DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 1458)
        salesInvoice.DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(data, 379, 60).Trim()
        salesInvoice.DISCOUNT_COMMENT1 = Sage50FileLayout.ReadCp1252String(data, 1663, 60).Trim()
        salesInvoice.DISCOUNT_COMMENT2 = Sage50FileLayout.ReadCp1252String(data, 1724, 60).Trim()
        ' Three single-byte codes sit just before the money run: INVOICE_TYPE_CODE at 1250,
        ' DISCOUNT_TYPE at 1251 and PAYMENT_TYPE at 1252.
        salesInvoice.DISCOUNT_TYPE = data(1251)
        salesInvoice.EURO_GROSS = CDec(Sage50FileLayout.ReadDouble(data, 1422))
        salesInvoice.EURO_RATE = CDec(Sage50FileLayout.ReadDouble(data, 1430))
        salesInvoice.EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(data, 1454)
        salesInvoice.FIRST_ITEM = Sage50FileLayout.ReadInt32(data, 1383)
        salesInvoice.FOREIGN_GROSS = CDec(Sage50FileLayout.ReadDouble(data, 1438))
        salesInvoice.FOREIGN_RATE = CDec(Sage50FileLayout.ReadDouble(data, 1446))
        salesInvoice.GDN_NUMBER = Sage50FileLayout.ReadInt32(data, 1939)
        salesInvoice.GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1377)
        salesInvoice.INVOICE_DATE = Sage50FileLayout.ReadDate(data, 1365)
        salesInvoice.INVOICE_TYPE_CODE = data(1250)
        salesInvoice.ITEMS_NET = CDec(Sage50FileLayout.ReadDouble(data, 1253))
        salesInvoice.ITEMS_TAX = CDec(Sage50FileLayout.ReadDouble(data, 1261))
        ' The net-value discount fields are spread out. UNALLOCATED is at 1530 and LAST at 1538,
        ' the amount and percent at 1586 and 1594, the description at 1602, the two comments at
        ' 1663 and 1724, and the base amount at 1785.
        salesInvoice.LAST_NETVALUE_DISCOUNT = CDec(Sage50FileLayout.ReadDouble(data, 1538))
        salesInvoice.NAME = Sage50FileLayout.ReadCp1252String(data, 13, 60).Trim()
        salesInvoice.NETVALUE_DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 1602, 60).Trim()
        salesInvoice.NETVALUE_DISCOUNT = CDec(Sage50FileLayout.ReadDouble(data, 1586))
        salesInvoice.NETVALUE_DISCOUNT_PERCENT = CDec(Sage50FileLayout.ReadDouble(data, 1594))
        ' Notes are 60 bytes at a 61-byte stride: 948, 1009 and 1070. PAYMENT_REF follows at 1131,
        ' which is 1070 + 61.
        salesInvoice.NOTES_1 = Sage50FileLayout.ReadCp1252String(data, 948, 60).Trim()
        salesInvoice.NOTES_2 = Sage50FileLayout.ReadCp1252String(data, 1009, 60).Trim()
        salesInvoice.NOTES_3 = Sage50FileLayout.ReadCp1252String(data, 1070, 60).Trim()
        ' ORDER_NUMBER is only 7 bytes, at 787. TAKEN_BY follows at 795, then the customer order
        ' number at 856 and the customer telephone at 917.
        salesInvoice.ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(data, 787, 7).Trim()
        salesInvoice.PAYMENT_DUE_DATE = Sage50FileLayout.ReadDate(data, 2036)
        salesInvoice.PAYMENT_REF = Sage50FileLayout.ReadCp1252String(data, 1131, 30).Trim()
        salesInvoice.PAYMENT_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1526)
        salesInvoice.PAYMENT_TYPE = data(1252)
        ' PRINTED_CODE, POSTED_CODE and STATUS are consecutive bytes at 2166, 2167 and 2168, kept
        ' as raw numbers.
        salesInvoice.POSTED_CODE = data(2167)
        salesInvoice.PRINTED_CODE = data(2166)
        Try
            ' The two record dates at 2187 and 2195 lie beyond every other field of the invoice.
            ' Both fall back to day zero here, while the order parsers let the same reads throw.
            salesInvoice.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 2187)
        Catch ex As Exception
            salesInvoice.RECORD_CREATE_DATE = New DateTime(1899, 12, 30)
        End Try
        Try
            salesInvoice.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 2195)
        Catch ex As Exception
            salesInvoice.RECORD_MODIFY_DATE = New DateTime(1899, 12, 30)
        End Try
        ' SEND_VIA_EMAIL is the raw byte at 1574 and is not converted to Boolean, so any value
        ' from 0 to 255 passes through.
        salesInvoice.SEND_VIA_EMAIL = data(1574)
        salesInvoice.SETTLEMENT_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(data, 1269))
        salesInvoice.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1367)
        salesInvoice.STATUS = data(2168)
        salesInvoice.TAKEN_BY = Sage50FileLayout.ReadCp1252String(data, 795, 60).Trim()
        salesInvoice.UNALLOCATED_NETVALUE_DISCOUNT = CDec(Sage50FileLayout.ReadDouble(data, 1530))
        ' Line items are loaded only when headerOnly is False. The loader receives this invoice,
        ' so the call comes after every header field is set.
        If Not headerOnly Then
            ' The second argument is Nothing here and in both order parsers. Whatever the loader
            ' throws propagates, so a line-item failure fails the whole invoice even though its
            ' header was read.
            salesInvoice.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(salesInvoice, Nothing)
        End If
        Return salesInvoice
    End Function

    ''' <summary>
    ''' Parses one line item. Some fields are read only for certain document types.
    ''' </summary>
    Friend Function ParseLineItem(data As Byte(), documentType As LedgerDocumentFunctions.SageDocumentType) As LineItemFunctions.LineItem
        ' A line item is built from one record plus the document type the caller passes. The type
        ' is stored on the line first and decides the two optional reads below.
        Dim line As New LineItemFunctions.LineItem()
        line.documentType = documentType
        ' Eight doubles run 8 bytes apart from TAX_RATE at 316 to BASE_TAX at 372: tax rate, full
        ' net, net, tax, additional discount rate, base full net, base net and base tax.
        line.ADD_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(data, 348))
        line.BASE_FULL_NET = CDec(Sage50FileLayout.ReadDouble(data, 356))
        line.BASE_NET = CDec(Sage50FileLayout.ReadDouble(data, 364))
        line.BASE_NETVALUE_DISCOUNT = CDec(Sage50FileLayout.ReadDouble(data, 556))
        line.BASE_TAX = CDec(Sage50FileLayout.ReadDouble(data, 372))
        ' The text fields at the start are STOCK_CODE (30 bytes at 0), DESCRIPTION (60 at 31),
        ' COMMENT_1 (60 at 92), COMMENT_2 (60 at 153) and UNIT_OF_SALE (8 at 214). Each one after
        ' the first starts two bytes after the previous one ends.
        line.COMMENT_1 = Sage50FileLayout.ReadCp1252String(data, 92, 60).Trim()
        line.COMMENT_2 = Sage50FileLayout.ReadCp1252String(data, 153, 60).Trim()
        line.COST_CODE_ID = Sage50FileLayout.ReadInt32(data, 510)
        line.DELIVERY_DATE = Sage50FileLayout.ReadDate(data, 287)
        line.DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 390)
        line.DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 31, 60).Trim()
        line.DISCOUNT_AMOUNT = CDec(Sage50FileLayout.ReadDouble(data, 279))
        line.DISCOUNT_RATE = CDec(Sage50FileLayout.ReadDouble(data, 271))
        line.DUE_DATE = Sage50FileLayout.ReadDate(data, 538)
        line.EXT_ORDER_LINE_REF = Sage50FileLayout.ReadInt32(data, 502)
        line.EXT_ORDER_REF = Sage50FileLayout.ReadCp1252String(data, 471, 30).Trim()
        line.FULL_NET_AMOUNT = CDec(Sage50FileLayout.ReadDouble(data, 324))
        line.FUND_NUMBER = Sage50FileLayout.ReadInt32(data, 534)
        ' INVOICE_NUMBER is an Int32 at 305, ITEM_NUMBER an Int16 at 309, SERVICE_FLAG the byte at
        ' 311 and OFFSET an Int32 at 312. These four fields are packed with no gaps.
        line.INVOICE_NUMBER = Sage50FileLayout.ReadInt32(data, 305)
        ' IS_NEGATIVE_LINE is read only when documentType has the enum value 0. For other document
        ' types it keeps its default.
        If documentType = 0 Then
            line.IS_NEGATIVE_LINE = Sage50FileLayout.ReadUInt16(data, 576)
        End If
        line.ITEM_NUMBER = Sage50FileLayout.ReadInt16(data, 309)
        line.ITEMID = Sage50FileLayout.ReadInt32(data, 540)
        ' JOB_REFERENCE takes 60 bytes from 402. The purchase-only QTY_INVOICED follows at 463,
        ' and EXT_ORDER_REF at 471.
        line.JOB_REFERENCE = Sage50FileLayout.ReadCp1252String(data, 402, 60).Trim()
        line.NET_AMOUNT = CDec(Sage50FileLayout.ReadDouble(data, 332))
        line.NETVALUE_DISCOUNT = CDec(Sage50FileLayout.ReadDouble(data, 544))
        ' The coding and link fields from 380 to 401 are packed: NOMINAL_CODE is 8 bytes at 380,
        ' TAX_FLAG the byte at 389, DEPT_NUMBER an Int16 at 390, TAX_CODE an Int16 at 392, and
        ' PREV_ITEM and NEXT_ITEM are Int32 values at 394 and 398.
        line.NEXT_ITEM = Sage50FileLayout.ReadInt32(data, 398)
        line.NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(data, 380, 8).Trim()
        line.OFFSET = Sage50FileLayout.ReadInt32(data, 312)
        line.PREV_ITEM = Sage50FileLayout.ReadInt32(data, 394)
        line.PROJECT_ID = Sage50FileLayout.ReadInt32(data, 506)
        line.QTY_ALLOCATED = CDec(Sage50FileLayout.ReadDouble(data, 231))
        line.QTY_DELIVERED = CDec(Sage50FileLayout.ReadDouble(data, 239))
        line.QTY_DESPATCH = CDec(Sage50FileLayout.ReadDouble(data, 247))
        line.QTY_INTRASTAT_CONFIRMED = CDec(Sage50FileLayout.ReadDouble(data, 289))
        ' QTY_INVOICED is read only for purchase orders. For other documents it keeps its default.
        If documentType = LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER Then
            line.QTY_INVOICED = CDec(Sage50FileLayout.ReadDouble(data, 463))
        End If
        ' QTY_ORDER at 223 heads a run of four quantity doubles: ORDER, ALLOCATED, DELIVERED and
        ' DESPATCH at 223, 231, 239 and 247. UNIT_PRICE follows at 255.
        line.QTY_ORDER = CDec(Sage50FileLayout.ReadDouble(data, 223))
        line.SERVICE_FLAG = data(311)
        line.SERVICE_ITEM_LINES = Sage50FileLayout.ReadInt32(data, 287)
        line.STOCK_CODE = Sage50FileLayout.ReadCp1252String(data, 0, 30).Trim()
        line.TAX_AMOUNT = CDec(Sage50FileLayout.ReadDouble(data, 340))
        line.TAX_CODE = Sage50FileLayout.ReadInt16(data, 392)
        line.TAX_FLAG = data(389)
        line.TAX_RATE = CDec(Sage50FileLayout.ReadDouble(data, 316))
        line.UNIT_OF_SALE = Sage50FileLayout.ReadCp1252String(data, 214, 8).Trim()
        line.UNIT_PRICE = CDec(Sage50FileLayout.ReadDouble(data, 255))
        ' Service item text is fetched only for a positive OFFSET. Zero or a negative OFFSET
        ' leaves serviceItemText unset.
        If line.OFFSET > 0 Then
            ' The OFFSET value read at 312 is passed unchanged to getServiceItemText. A failure
            ' there propagates, and the line is not returned.
            line.serviceItemText = LineItemFunctions.LineItem.getServiceItemText(line.OFFSET)
        End If
        ' Gross is rounded to 2 places, half to even. Net 10.00 with tax 2.005 gives 12.00, while
        ' tax 2.015 gives 12.02.
        line.grossAmount = Math.Round(line.NET_AMOUNT + line.TAX_AMOUNT, 2)
        ' existsInAccounts is assigned only after every read and the service text lookup, so every
        ' line this parser returns carries True.
        line.existsInAccounts = True
        Return line
    End Function

    ''' <summary>
    ''' Parses a nominal record. For bank-type accounts this also loads the matching bank record.
    ''' </summary>
    Friend Function ParseNominalCode(data As Byte(), accountRef As String, connectionMode As ZenneRo.Constants.ConnectionMode) As NominalFunctions.NominalCode
        ' accountRef must not be Nothing, because Contains is called on it directly. The argument
        ' is used only by the guard.
        Dim nominal As New NominalFunctions.NominalCode()
        nominal.ACCOUNT_REF = accountRef
        If nominal.ACCOUNT_REF.Contains(Chr(255)) Or nominal.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        ' The guard above tests the accountRef argument. From this line on, ACCOUNT_REF holds the
        ' reference read from the record, and that is what the bank lookup and new_ACCOUNT_REF
        ' use.
        nominal.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 0, 8).Trim()
        ' CType from a byte to an enum never throws. A value with no matching member passes
        ' through as a plain number and fails the sdoTypeBank test below.
        nominal.ACCOUNT_TYPE = CType(data(91), NominalFunctions.NominalAccountType)
        ' The balance run is 15 doubles, 8 bytes apart: current, brought forward, months 1 to 12
        ' and future. That is 120 bytes, so CREDIT_BF lands at 1039 + 120 = 1159. The credit and
        ' debit runs have 14 doubles each, so DEBIT_BF is at 1159 + 112 = 1271.
        nominal.BALANCE = CDec(Sage50FileLayout.ReadDouble(data, 1039))
        nominal.BALANCE_BF = CDec(Sage50FileLayout.ReadDouble(data, 1047))
        nominal.BALANCE_MTH1 = CDec(Sage50FileLayout.ReadDouble(data, 1055))
        nominal.BALANCE_MTH2 = CDec(Sage50FileLayout.ReadDouble(data, 1063))
        nominal.BALANCE_MTH3 = CDec(Sage50FileLayout.ReadDouble(data, 1071))
        nominal.BALANCE_MTH4 = CDec(Sage50FileLayout.ReadDouble(data, 1079))
        nominal.BALANCE_MTH5 = CDec(Sage50FileLayout.ReadDouble(data, 1087))
        nominal.BALANCE_MTH6 = CDec(Sage50FileLayout.ReadDouble(data, 1095))
        nominal.BALANCE_MTH7 = CDec(Sage50FileLayout.ReadDouble(data, 1103))
        nominal.BALANCE_MTH8 = CDec(Sage50FileLayout.ReadDouble(data, 1111))
        nominal.BALANCE_MTH9 = CDec(Sage50FileLayout.ReadDouble(data, 1119))
        nominal.BALANCE_MTH10 = CDec(Sage50FileLayout.ReadDouble(data, 1127))
        nominal.BALANCE_MTH11 = CDec(Sage50FileLayout.ReadDouble(data, 1135))
        nominal.BALANCE_MTH12 = CDec(Sage50FileLayout.ReadDouble(data, 1143))
        ' BALANCE_FUTURE closes the balance run at 1039 + 14 * 8 = 1151 and ends at 1158, right
        ' before CREDIT_BF.
        nominal.BALANCE_FUTURE = CDec(Sage50FileLayout.ReadDouble(data, 1151))
        nominal.CREDIT_BF = CDec(Sage50FileLayout.ReadDouble(data, 1159))
        nominal.CREDIT_MTH1 = CDec(Sage50FileLayout.ReadDouble(data, 1167))
        nominal.CREDIT_MTH2 = CDec(Sage50FileLayout.ReadDouble(data, 1175))
        nominal.CREDIT_MTH3 = CDec(Sage50FileLayout.ReadDouble(data, 1183))
        nominal.CREDIT_MTH4 = CDec(Sage50FileLayout.ReadDouble(data, 1191))
        nominal.CREDIT_MTH5 = CDec(Sage50FileLayout.ReadDouble(data, 1199))
        nominal.CREDIT_MTH6 = CDec(Sage50FileLayout.ReadDouble(data, 1207))
        nominal.CREDIT_MTH7 = CDec(Sage50FileLayout.ReadDouble(data, 1215))
        nominal.CREDIT_MTH8 = CDec(Sage50FileLayout.ReadDouble(data, 1223))
        nominal.CREDIT_MTH9 = CDec(Sage50FileLayout.ReadDouble(data, 1231))
        nominal.CREDIT_MTH10 = CDec(Sage50FileLayout.ReadDouble(data, 1239))
        nominal.CREDIT_MTH11 = CDec(Sage50FileLayout.ReadDouble(data, 1247))
        nominal.CREDIT_MTH12 = CDec(Sage50FileLayout.ReadDouble(data, 1255))
        ' CREDIT_FUTURE at 1263 = 1159 + 13 * 8 closes the credit run. DEBIT_FUTURE at 1375 closes
        ' the debit run the same way and ends at 1382.
        nominal.CREDIT_FUTURE = CDec(Sage50FileLayout.ReadDouble(data, 1263))
        nominal.DEBIT_BF = CDec(Sage50FileLayout.ReadDouble(data, 1271))
        nominal.DEBIT_MTH1 = CDec(Sage50FileLayout.ReadDouble(data, 1279))
        nominal.DEBIT_MTH2 = CDec(Sage50FileLayout.ReadDouble(data, 1287))
        nominal.DEBIT_MTH3 = CDec(Sage50FileLayout.ReadDouble(data, 1295))
        nominal.DEBIT_MTH4 = CDec(Sage50FileLayout.ReadDouble(data, 1303))
        nominal.DEBIT_MTH5 = CDec(Sage50FileLayout.ReadDouble(data, 1311))
        nominal.DEBIT_MTH6 = CDec(Sage50FileLayout.ReadDouble(data, 1319))
        nominal.DEBIT_MTH7 = CDec(Sage50FileLayout.ReadDouble(data, 1327))
        nominal.DEBIT_MTH8 = CDec(Sage50FileLayout.ReadDouble(data, 1335))
        nominal.DEBIT_MTH9 = CDec(Sage50FileLayout.ReadDouble(data, 1343))
        nominal.DEBIT_MTH10 = CDec(Sage50FileLayout.ReadDouble(data, 1351))
        nominal.DEBIT_MTH11 = CDec(Sage50FileLayout.ReadDouble(data, 1359))
        nominal.DEBIT_MTH12 = CDec(Sage50FileLayout.ReadDouble(data, 1367))
        nominal.DEBIT_FUTURE = CDec(Sage50FileLayout.ReadDouble(data, 1375))
        ' NO_OF_SPLIT at 1383 follows DEBIT_FUTURE with no gap. FIRST_SPLIT and LAST_SPLIT come at
        ' 1387 and 1391 and are read further down.
        nominal.NO_OF_SPLIT = Sage50FileLayout.ReadInt32(data, 1383)
        ' Prior years one to five are 96-byte blocks of 12 monthly doubles. Year 1 starts at 93
        ' and year 2 at 189. The budget months follow at 573 = 93 + 5 * 96.
        nominal.PRIOR_YR_MTH1 = CDec(Sage50FileLayout.ReadDouble(data, 93))
        nominal.PRIOR_YR_MTH2 = CDec(Sage50FileLayout.ReadDouble(data, 101))
        nominal.PRIOR_YR_MTH3 = CDec(Sage50FileLayout.ReadDouble(data, 109))
        nominal.PRIOR_YR_MTH4 = CDec(Sage50FileLayout.ReadDouble(data, 117))
        nominal.PRIOR_YR_MTH5 = CDec(Sage50FileLayout.ReadDouble(data, 125))
        nominal.PRIOR_YR_MTH6 = CDec(Sage50FileLayout.ReadDouble(data, 133))
        nominal.PRIOR_YR_MTH7 = CDec(Sage50FileLayout.ReadDouble(data, 141))
        nominal.PRIOR_YR_MTH8 = CDec(Sage50FileLayout.ReadDouble(data, 149))
        nominal.PRIOR_YR_MTH9 = CDec(Sage50FileLayout.ReadDouble(data, 157))
        nominal.PRIOR_YR_MTH10 = CDec(Sage50FileLayout.ReadDouble(data, 165))
        nominal.PRIOR_YR_MTH11 = CDec(Sage50FileLayout.ReadDouble(data, 173))
        nominal.PRIOR_YR_MTH12 = CDec(Sage50FileLayout.ReadDouble(data, 181))
        nominal.PRIOR_YR2_MTH1 = CDec(Sage50FileLayout.ReadDouble(data, 189))
        nominal.PRIOR_YR2_MTH2 = CDec(Sage50FileLayout.ReadDouble(data, 197))
        nominal.PRIOR_YR2_MTH3 = CDec(Sage50FileLayout.ReadDouble(data, 205))
        nominal.PRIOR_YR2_MTH4 = CDec(Sage50FileLayout.ReadDouble(data, 213))
        nominal.PRIOR_YR2_MTH5 = CDec(Sage50FileLayout.ReadDouble(data, 221))
        nominal.PRIOR_YR2_MTH6 = CDec(Sage50FileLayout.ReadDouble(data, 229))
        nominal.PRIOR_YR2_MTH7 = CDec(Sage50FileLayout.ReadDouble(data, 237))
        nominal.PRIOR_YR2_MTH8 = CDec(Sage50FileLayout.ReadDouble(data, 245))
        nominal.PRIOR_YR2_MTH9 = CDec(Sage50FileLayout.ReadDouble(data, 253))
        nominal.PRIOR_YR2_MTH10 = CDec(Sage50FileLayout.ReadDouble(data, 261))
        nominal.PRIOR_YR2_MTH11 = CDec(Sage50FileLayout.ReadDouble(data, 269))
        nominal.PRIOR_YR2_MTH12 = CDec(Sage50FileLayout.ReadDouble(data, 277))
        nominal.PRIOR_YR3_MTH1 = CDec(Sage50FileLayout.ReadDouble(data, 285))
        nominal.PRIOR_YR3_MTH2 = CDec(Sage50FileLayout.ReadDouble(data, 293))
        nominal.PRIOR_YR3_MTH3 = CDec(Sage50FileLayout.ReadDouble(data, 301))
        nominal.PRIOR_YR3_MTH4 = CDec(Sage50FileLayout.ReadDouble(data, 309))
        nominal.PRIOR_YR3_MTH5 = CDec(Sage50FileLayout.ReadDouble(data, 317))
        nominal.PRIOR_YR3_MTH6 = CDec(Sage50FileLayout.ReadDouble(data, 325))
        nominal.PRIOR_YR3_MTH7 = CDec(Sage50FileLayout.ReadDouble(data, 333))
        nominal.PRIOR_YR3_MTH8 = CDec(Sage50FileLayout.ReadDouble(data, 341))
        nominal.PRIOR_YR3_MTH9 = CDec(Sage50FileLayout.ReadDouble(data, 349))
        nominal.PRIOR_YR3_MTH10 = CDec(Sage50FileLayout.ReadDouble(data, 357))
        nominal.PRIOR_YR3_MTH11 = CDec(Sage50FileLayout.ReadDouble(data, 365))
        nominal.PRIOR_YR3_MTH12 = CDec(Sage50FileLayout.ReadDouble(data, 373))
        nominal.PRIOR_YR4_MTH1 = CDec(Sage50FileLayout.ReadDouble(data, 381))
        nominal.PRIOR_YR4_MTH2 = CDec(Sage50FileLayout.ReadDouble(data, 389))
        nominal.PRIOR_YR4_MTH3 = CDec(Sage50FileLayout.ReadDouble(data, 397))
        nominal.PRIOR_YR4_MTH4 = CDec(Sage50FileLayout.ReadDouble(data, 405))
        nominal.PRIOR_YR4_MTH5 = CDec(Sage50FileLayout.ReadDouble(data, 413))
        nominal.PRIOR_YR4_MTH6 = CDec(Sage50FileLayout.ReadDouble(data, 421))
        nominal.PRIOR_YR4_MTH7 = CDec(Sage50FileLayout.ReadDouble(data, 429))
        nominal.PRIOR_YR4_MTH8 = CDec(Sage50FileLayout.ReadDouble(data, 437))
        nominal.PRIOR_YR4_MTH9 = CDec(Sage50FileLayout.ReadDouble(data, 445))
        nominal.PRIOR_YR4_MTH10 = CDec(Sage50FileLayout.ReadDouble(data, 453))
        nominal.PRIOR_YR4_MTH11 = CDec(Sage50FileLayout.ReadDouble(data, 461))
        nominal.PRIOR_YR4_MTH12 = CDec(Sage50FileLayout.ReadDouble(data, 469))
        nominal.PRIOR_YR5_MTH1 = CDec(Sage50FileLayout.ReadDouble(data, 477))
        nominal.PRIOR_YR5_MTH2 = CDec(Sage50FileLayout.ReadDouble(data, 485))
        nominal.PRIOR_YR5_MTH3 = CDec(Sage50FileLayout.ReadDouble(data, 493))
        nominal.PRIOR_YR5_MTH4 = CDec(Sage50FileLayout.ReadDouble(data, 501))
        nominal.PRIOR_YR5_MTH5 = CDec(Sage50FileLayout.ReadDouble(data, 509))
        nominal.PRIOR_YR5_MTH6 = CDec(Sage50FileLayout.ReadDouble(data, 517))
        nominal.PRIOR_YR5_MTH7 = CDec(Sage50FileLayout.ReadDouble(data, 525))
        nominal.PRIOR_YR5_MTH8 = CDec(Sage50FileLayout.ReadDouble(data, 533))
        nominal.PRIOR_YR5_MTH9 = CDec(Sage50FileLayout.ReadDouble(data, 541))
        nominal.PRIOR_YR5_MTH10 = CDec(Sage50FileLayout.ReadDouble(data, 549))
        nominal.PRIOR_YR5_MTH11 = CDec(Sage50FileLayout.ReadDouble(data, 557))
        ' PRIOR_YR5_MTH12 at 565 = 477 + 11 * 8 is the last prior-year double and ends at 572, so
        ' the budget run begins at 573 with no gap.
        nominal.PRIOR_YR5_MTH12 = CDec(Sage50FileLayout.ReadDouble(data, 565))
        nominal.BUDGET_MTH1 = CDec(Sage50FileLayout.ReadDouble(data, 573))
        nominal.BUDGET_MTH2 = CDec(Sage50FileLayout.ReadDouble(data, 581))
        nominal.BUDGET_MTH3 = CDec(Sage50FileLayout.ReadDouble(data, 589))
        nominal.BUDGET_MTH4 = CDec(Sage50FileLayout.ReadDouble(data, 597))
        nominal.BUDGET_MTH5 = CDec(Sage50FileLayout.ReadDouble(data, 605))
        nominal.BUDGET_MTH6 = CDec(Sage50FileLayout.ReadDouble(data, 613))
        nominal.BUDGET_MTH7 = CDec(Sage50FileLayout.ReadDouble(data, 621))
        nominal.BUDGET_MTH8 = CDec(Sage50FileLayout.ReadDouble(data, 629))
        nominal.BUDGET_MTH9 = CDec(Sage50FileLayout.ReadDouble(data, 637))
        nominal.BUDGET_MTH10 = CDec(Sage50FileLayout.ReadDouble(data, 645))
        nominal.BUDGET_MTH11 = CDec(Sage50FileLayout.ReadDouble(data, 653))
        ' BUDGET_MTH12 at 661 ends the budget run at byte 668.
        nominal.BUDGET_MTH12 = CDec(Sage50FileLayout.ReadDouble(data, 661))
        nominal.FIRST_SPLIT = Sage50FileLayout.ReadInt32(data, 1387)
        nominal.LAST_SPLIT = Sage50FileLayout.ReadInt32(data, 1391)
        ' NAME is 60 bytes from 9. The account type byte at 91 sits between the name and the
        ' prior-year run at 93, and INACTIVE_FLAG is the raw byte at 779.
        nominal.NAME = Sage50FileLayout.ReadCp1252String(data, 9, 60).Trim()
        nominal.INACTIVE_FLAG = data(779)
        ' Only bank-type nominals cause the extra bank record lookup.
        If nominal.ACCOUNT_TYPE = NominalFunctions.NominalAccountType.sdoTypeBank Then
            ' The lookup uses the reference read from the record and the caller's connectionMode.
            ' Any exception from findByAccountRef fails the whole nominal after all its fields
            ' were read.
            nominal.bankRecord = BankFunctions.BankCode.findByAccountRef(nominal.ACCOUNT_REF, connectionMode, True)
        End If
        ' The new_ values are copied after the bank lookup. They therefore match the record's own
        ' reference and name, not the accountRef argument.
        nominal.new_ACCOUNT_REF = nominal.ACCOUNT_REF
        nominal.new_NAME = nominal.NAME
        nominal.new_INACTIVE_FLAG = nominal.INACTIVE_FLAG
        Return nominal
    End Function

    ''' <summary>
    ''' The price reference comes from the caller, and bytes 0 to 39 are not read. The PriceListType
    ''' byte is at 40, extRef is 8 bytes at 41 and stockCode is 30 bytes at 50.
    ''' </summary>
    Friend Function ParsePrice(data As Byte(), reference As String) As Price
        Dim priceRecord As New Price()
        priceRecord.reference = reference
        ' The checked reference is the argument. A Nothing reference throws
        ' NullReferenceException.
        If priceRecord.reference.Contains(Chr(255)) Or priceRecord.reference.Equals(StringTable.GetString(-54304482)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        ' These bytes are cast straight to enums. An unmatched value is kept as an undefined enum
        ' value rather than raising an error.
        priceRecord.discountType = CType(data(81), Price.DiscountAppType)
        priceRecord.extRef = Sage50FileLayout.ReadCp1252String(data, 41, 8).Trim()
        ' The amount fields come before the rounder settings: value is at 85 and storedPrice at
        ' 93. The rounder settings are packed after them: method byte at 101, direction byte at
        ' 102, multiple-of double at 103 and adjustment double at 111.
        priceRecord.rounderAdjustment = CDec(Sage50FileLayout.ReadDouble(data, 111))
        priceRecord.rounderDirection = CType(data(102), PriceFunctions.RounderDirection)
        priceRecord.rounderMethod = CType(data(101), PriceFunctions.RounderMethod)
        priceRecord.rounderMultipleOf = CDec(Sage50FileLayout.ReadDouble(data, 103))
        priceRecord.stockCode = Sage50FileLayout.ReadCp1252String(data, 50, 30).Trim()
        priceRecord.storedPrice = CDec(Sage50FileLayout.ReadDouble(data, 93))
        priceRecord.type = CType(data(40), PriceFunctions.PriceListType)
        priceRecord.value = CDec(Sage50FileLayout.ReadDouble(data, 85))
        Return priceRecord
    End Function

    ''' <summary>
    ''' Four fields are read: the type from byte 0, the name as 60 bytes from 10, the currency byte
    ''' at 71 and the static-prices byte at 72.
    ''' </summary>
    Friend Function ParsePriceList(data As Byte(), reference As String) As PriceList
        Dim listRecord As New PriceList()
        listRecord.reference = reference
        ' The same guard as ParsePrice, applied to the list reference argument.
        If listRecord.reference.Contains(Chr(255)) Or listRecord.reference.Equals(StringTable.GetString(-54304482)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        listRecord.currency = data(71)
        ' Only a byte of exactly 1 means static prices. Any other non-zero value reads as False.
        listRecord.hasStaticPrices = data(72) = 1
        listRecord.name = Sage50FileLayout.ReadCp1252String(data, 10, 60).Trim()
        ' The type byte is cast to PriceListType in the same way that ParsePrice casts byte 40.
        listRecord.type = CType(data(0), PriceFunctions.PriceListType)
        Return listRecord
    End Function

    ''' <summary>
    ''' Parses a product together with its bill-of-materials components and five discount tables.
    ''' </summary>
    Friend Function ParseProductCode(data As Byte(), stockCode As String) As ProductFunctions.ProductCode
        Dim product As New ProductFunctions.ProductCode()
        ' STOCK_CODE takes the argument, and no stock code is read from the record here. The guard
        ' below tests the argument.
        product.STOCK_CODE = stockCode
        ' Stock codes are compared against a different string-table entry from the one used for
        ' account references.
        If product.STOCK_CODE.Contains(Chr(255)) Or product.STOCK_CODE.Equals(StringTable.GetString(-54524460)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        product.ASSEMBLY_LEVEL = Sage50FileLayout.ReadInt16(data, 3875)
        product.AVERAGE_COST_PRICE = CDec(Sage50FileLayout.ReadDouble(data, 5648))
        ' The custom fields are 60 bytes at a 61-byte stride: 4149, 4210 and 4271.
        product.CUSTOM_1 = Sage50FileLayout.ReadCp1252String(data, 4149, 60).Trim()
        product.CUSTOM_2 = Sage50FileLayout.ReadCp1252String(data, 4210, 60).Trim()
        product.CUSTOM_3 = Sage50FileLayout.ReadCp1252String(data, 4271, 60).Trim()
        product.DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 3871)
        ' The short text fields near the start each begin two bytes after the previous one ends:
        ' DESCRIPTION (60 at 31), UNIT_OF_SALE (8 at 92), NOMINAL_CODE (8 at 101), PURCHASE_REF (8
        ' at 110), SUPPLIER_PART_NUMBER (16 at 119) and LOCATION (16 at 136).
        product.DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 31, 60).Trim()
        product.INACTIVE_FLAG = data(5514)
        ' ITEM_TYPE is the byte at 3870 turned into decimal text, so byte 2 becomes "2". The Int16
        ' fields after it are packed: DEPT_NUMBER at 3871, TAX_CODE at 3873, ASSEMBLY_LEVEL at
        ' 3875, LINK_LEVEL at 3877 and STOCK_CAT at 3879.
        product.ITEM_TYPE = CStr(data(3870))
        product.LINK_LEVEL = Sage50FileLayout.ReadInt16(data, 3877)
        product.LAST_PURCHASE_PRICE = CDec(Sage50FileLayout.ReadDouble(data, 5648))
        product.LOCATION = Sage50FileLayout.ReadCp1252String(data, 136, 16).Trim()
        product.NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(data, 101, 8).Trim()
        product.PURCHASE_NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(data, 5426, 8).Trim()
        product.PURCHASE_REF = Sage50FileLayout.ReadCp1252String(data, 110, 8).Trim()
        ' Stock quantities and SALES_PRICE stay as doubles with no CDec, so extreme values do not
        ' throw here as the Decimal fields do.
        product.QTY_ALLOCATED = Sage50FileLayout.ReadDouble(data, 5680)
        ' QTY_IN_STOCK, QTY_ON_ORDER and QTY_ALLOCATED are doubles at 5664, 5672 and 5680.
        product.QTY_IN_STOCK = Sage50FileLayout.ReadDouble(data, 5664)
        product.QTY_ON_ORDER = Sage50FileLayout.ReadDouble(data, 5672)
        product.SALES_PRICE = Sage50FileLayout.ReadDouble(data, 1734)
        product.STOCK_CAT = Sage50FileLayout.ReadInt16(data, 3879)
        product.SUPPLIER_PART_NUMBER = Sage50FileLayout.ReadCp1252String(data, 119, 16).Trim()
        product.TAX_CODE = Sage50FileLayout.ReadInt16(data, 3873)
        product.UNIT_OF_SALE = Sage50FileLayout.ReadCp1252String(data, 92, 8).Trim()
        ' components is created only when it is Nothing. If the constructor already supplies a
        ' dictionary, that dictionary is kept and the loop adds to it.
        If product.components Is Nothing Then
            product.components = New Dictionary(Of Integer, ProductFunctions.BomComponent)()
        End If
        ' isBom is reset before the loop, so the loop alone decides its final value.
        product.isBom = False
        Dim componentIndex As Integer
        Dim tableIndex As Integer
        Dim breakIndex As Integer
        Dim componentCode As String
        Dim tableName As String
        Dim breakOffset As Integer
        ' The component codes fill 50 slots from 153. The last slot is at 153 + 49 * 31 = 1672 and
        ' ends at 1701, and SALES_PRICE at 1734 and the discount quantities at 1750 follow.
        For componentIndex = 1 To 50
            ' Component n (1 to 50) has a 30-byte code at 153 + 31(n - 1) and a quantity double at
            ' 2550 + 8(n - 1). Component 3 therefore has its code at 215 and its quantity at 2566.
            ' The loop stops at the first blank code, so slots after a gap are never read.
            componentCode = Sage50FileLayout.ReadCp1252String(data, 153 + (componentIndex - 1) * 31, 30).Trim()
            If componentCode = String.Empty Then
                Exit For
            End If
            ' A quantity is read only for a non-blank code, so a quantity slot after the first
            ' blank code is never converted and cannot throw.
            Dim componentQuantity As Decimal = CDec(Sage50FileLayout.ReadDouble(data, 2550 + (componentIndex - 1) * 8))
            ' Dictionary.Add throws ArgumentException for a key already present. This relies on
            ' components holding no entries for these 1-based indexes when parsing starts.
            product.components.Add(componentIndex, New ProductFunctions.BomComponent(componentCode, componentQuantity))
            ' isBom ends True exactly when at least one component was read.
            If Not product.isBom AndAlso componentCode <> String.Empty Then
                product.isBom = True
            End If
        Next
        ' Tables are added in order from A to E, and all 50 breaks are read on every call, whether
        ' or not any component was found.
        For tableIndex = 1 To 5
            ' Table names run "A" to "E", since Chr(65) to Chr(69) are those letters.
            tableName = Chr(64 + tableIndex)
            ' addDiscountTable runs before that table's ten breaks are set, because
            ' setDiscountBreak is given the name of the table just added.
            product.addDiscountTable(tableName)
            For breakIndex = 1 To 10
                ' Break b of table t uses slot (t - 1) * 10 + b - 1, which ranges from 0 to 49.
                ' Table C break 4 is slot 23, with its quantity at 1750 + 184 = 1934 and its rate
                ' at 2150 + 184 = 2334. The 50 quantities end at 2149 where the rates begin, and
                ' the rates end at 2549, just before the component quantities.
                breakOffset = (tableIndex - 1) * 10 + breakIndex - 1
                Dim breakQuantity As Double = Sage50FileLayout.ReadDouble(data, 1750 + 8 * breakOffset)
                Dim breakRate As Double = Sage50FileLayout.ReadDouble(data, 2150 + 8 * breakOffset)
                ' breakIndex is passed 1-based, from 1 to 10, while the byte offset uses the
                ' 0-based slot. Quantity and rate are passed as doubles with no CDec.
                product.setDiscountBreak(tableName, breakIndex, breakQuantity, breakRate)
            Next
        Next
        ' The new_ values are copied after all reads, so they match the caller's stock code and
        ' the record's description and inactive flag.
        product.new_STOCK_CODE = product.STOCK_CODE
        product.new_DESCRIPTION = product.DESCRIPTION
        product.new_INACTIVE_FLAG = product.INACTIVE_FLAG
        ' fullyLoaded is set last. A failure anywhere above, including in the component or
        ' discount loops, means no product is returned.
        product.fullyLoaded = True
        Return product
    End Function

    ''' <summary>
    ''' ProjectID is an Int32 at 0, Reference 12 bytes at 4 and Name 60 bytes at 17. The status id
    ''' is at 78 and the dates at 82 and 84. Description takes 255 bytes from 86 to 340,
    ''' CustomerReference 8 bytes at 342 and OrderNumber 30 bytes at 351.
    ''' </summary>
    Friend Function ParseProject(data As Byte()) As ProjectFunctions.Project
        Dim projectRecord As New ProjectFunctions.Project()
        projectRecord.Reference = Sage50FileLayout.ReadCp1252String(data, 4, 12).Trim()
        projectRecord.Name = Sage50FileLayout.ReadCp1252String(data, 17, 60).Trim()
        projectRecord.ProjectID = Sage50FileLayout.ReadInt32(data, 0)
        projectRecord.CustomerReference = Sage50FileLayout.ReadCp1252String(data, 342, 8).Trim()
        projectRecord.Description = Sage50FileLayout.ReadCp1252String(data, 86, 255).Trim()
        projectRecord.OrderNumber = Sage50FileLayout.ReadCp1252String(data, 351, 30).Trim()
        projectRecord.StartDate = Sage50FileLayout.ReadDate(data, 82)
        projectRecord.EndDate = Sage50FileLayout.ReadDate(data, 84)
        ' The cost figures are doubles at scattered offsets: BilledNet at 1172, BilledVAT at 1180,
        ' TotalBudget at 1212, ActualCost at 1230 and CommittedCost at 1258.
        projectRecord.ActualCost = CDec(Sage50FileLayout.ReadDouble(data, 1230))
        projectRecord.CommittedCost = CDec(Sage50FileLayout.ReadDouble(data, 1258))
        projectRecord.TotalBudget = CDec(Sage50FileLayout.ReadDouble(data, 1212))
        projectRecord.BilledNet = CDec(Sage50FileLayout.ReadDouble(data, 1172))
        projectRecord.BilledVAT = CDec(Sage50FileLayout.ReadDouble(data, 1180))
        Dim statusId As Integer = Sage50FileLayout.ReadInt32(data, 78)
        ' A negative status id skips the lookup and leaves StatusName, StatusReference and
        ' StatusPostings at their defaults.
        If statusId >= 0 Then
            ' Status id 0 is looked up like any other non-negative id; only ids below 0 skip the
            ' lookup. The name, reference and posting flag are all copied from the one status
            ' returned.
            Dim status As ProjectStatus = ProjectStatus.getProjectStatusById(statusId)
            projectRecord.StatusName = status.name
            projectRecord.StatusReference = status.reference
            projectRecord.StatusPostings = status.allowPostings
        End If
        Return projectRecord
    End Function

    ''' <summary>
    ''' Status records hold the id as an Int32 at 0, a 15-byte reference at 4, a 30-byte name from
    ''' 20 to 49, and the postings flag at 53.
    ''' </summary>
    Friend Function ParseProjectStatus(data As Byte()) As ProjectStatus
        ' allowPostings is True for any non-zero 16-bit value, not only 1.
        Return New ProjectStatus() With {
            .id = Sage50FileLayout.ReadInt32(data, 0),
            .reference = Sage50FileLayout.ReadCp1252String(data, 4, 15).Trim(),
            .name = Sage50FileLayout.ReadCp1252String(data, 20, 30).Trim(),
            .allowPostings = Sage50FileLayout.ReadUInt16(data, 53) <> 0
        }
    End Function

    Friend Function ParseDirectoryRecord(data As Byte()) As SageTransaction
        ' The same bytes go unchanged to SageRecordParser2.ParseJournalLine, and its result is
        ' returned with no checks added here.
        Return SageRecordParser2.ParseJournalLine(data)
    End Function

    Friend Function ParseProjectTransaction(data As Byte()) As ProjectTransaction
        ' As with ParseDirectoryRecord, the bytes go unchanged to
        ' SageRecordParser2.ParseProjectTransaction.
        Return SageRecordParser2.ParseProjectTransaction(data)
    End Function

    ''' <summary>
    ''' ORDER_NUMBER is stored as text here. The header layout is the one shared with the sales
    ''' documents.
    ''' </summary>
    Friend Function ParsePurchaseOrder(orderNumber As Integer, data As Byte(), headerOnly As Boolean) As PurchaseOrderFunctions.PurchaseOrder
        ' documentType is set before any read. ORDER_NUMBER becomes text through CStr, so order
        ' 1007 becomes "1007", whereas ParseSalesOrder stores the integer directly.
        Dim order As New PurchaseOrderFunctions.PurchaseOrder()
        order.documentType = LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER
        order.ORDER_NUMBER = CStr(orderNumber)
        order.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 4, 8).Trim()
        order.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 74, 60).Trim()
        order.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 135, 60).Trim()
        order.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 196, 60).Trim()
        order.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 257, 60).Trim()
        order.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 318, 60).Trim()
        order.AMOUNT_PREPAID = CDec(Sage50FileLayout.ReadDouble(data, 1277))
        order.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(data, 1943, 30).Trim()
        order.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(data, 1974, 30).Trim()
        order.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(data, 2005, 30).Trim()
        order.BASE_AMOUNT_PAID = CDec(Sage50FileLayout.ReadDouble(data, 1333))
        order.BASE_CARR_NET = CDec(Sage50FileLayout.ReadDouble(data, 1341))
        order.BASE_CARR_TAX = CDec(Sage50FileLayout.ReadDouble(data, 1349))
        order.BASE_SETT_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(data, 1325))
        order.BASE_TOT_NET = CDec(Sage50FileLayout.ReadDouble(data, 1309))
        order.BASE_TOT_TAX = CDec(Sage50FileLayout.ReadDouble(data, 1317))
        order.CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1373)
        order.CARR_NET = CDec(Sage50FileLayout.ReadDouble(data, 1285))
        order.CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1162, 8).Trim()
        order.CARR_TAX = CDec(Sage50FileLayout.ReadDouble(data, 1293))
        order.CARR_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1371)
        ' CONSIGNMENT_REF is not trimmed, unlike the fields around it, and keeps its padding.
        order.CONSIGNMENT_REF = Sage50FileLayout.ReadCp1252String(data, 1387, 30)
        order.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 745, 30).Trim()
        ' PROJECT_ID and COST_CODE_ID are Int32 values at 1548 and 1552. The sales invoice and
        ' sales order parsers do not read these offsets.
        order.COST_CODE_ID = Sage50FileLayout.ReadInt32(data, 1552)
        ' COURIER is the Int16 at 1418, just before the CURRENCYID byte at 1420. Only this parser
        ' reads offset 1418.
        order.COURIER = Sage50FileLayout.ReadInt16(data, 1418)
        order.CURRENCYID = data(1420)
        order.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 440, 60).Trim()
        order.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 501, 60).Trim()
        order.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 562, 60).Trim()
        order.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 623, 60).Trim()
        order.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 684, 60).Trim()
        order.DELIVERY_DATE = Sage50FileLayout.ReadDate(data, 1369)
        order.DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 1458)
        order.DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(data, 379, 60).Trim()
        order.DISCOUNT_TYPE = data(1251)
        order.DUE_DATE = Sage50FileLayout.ReadDate(data, 1369)
        ' DUNS_NUMBER is 9 bytes from 1576, and only this parser reads it.
        order.DUNS_NUMBER = Sage50FileLayout.ReadCp1252String(data, 1576, 9).Trim()
        order.EURO_GROSS = CDec(Sage50FileLayout.ReadDouble(data, 1422))
        order.EURO_RATE = CDec(Sage50FileLayout.ReadDouble(data, 1430))
        order.EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(data, 1454)
        order.FIRST_ITEM = Sage50FileLayout.ReadInt32(data, 1383)
        order.FOREIGN_GROSS = CDec(Sage50FileLayout.ReadDouble(data, 1438))
        order.FOREIGN_RATE = CDec(Sage50FileLayout.ReadDouble(data, 1446))
        order.GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1377)
        ' INTRASTAT_STATUS is the Int16 at 2169, right after the STATUS byte at 2168.
        order.INTRASTAT_STATUS = Sage50FileLayout.ReadInt16(data, 2169)
        ' The 7-byte text at 787 is INVOICE_NUMBER here. The sales invoice parser reads the same
        ' slot as ORDER_NUMBER.
        order.INVOICE_NUMBER = Sage50FileLayout.ReadCp1252String(data, 787, 7).Trim()
        order.ITEMS_NET = CDec(Sage50FileLayout.ReadDouble(data, 1253))
        order.ITEMS_TAX = CDec(Sage50FileLayout.ReadDouble(data, 1261))
        order.NAME = Sage50FileLayout.ReadCp1252String(data, 13, 60).Trim()
        order.NOTES_1 = Sage50FileLayout.ReadCp1252String(data, 948, 60).Trim()
        order.NOTES_2 = Sage50FileLayout.ReadCp1252String(data, 1009, 60).Trim()
        order.NOTES_3 = Sage50FileLayout.ReadCp1252String(data, 1070, 60).Trim()
        order.ORDER_DATE = Sage50FileLayout.ReadDate(data, 1365)
        order.ORDER_TYPE = data(1250)
        order.PAYMENT_REF = Sage50FileLayout.ReadCp1252String(data, 1131, 30).Trim()
        order.PAYMENT_TYPE = data(1252)
        order.POSTED_CODE = data(2167)
        order.PRINTED_CODE = data(2166)
        order.PROJECT_ID = Sage50FileLayout.ReadInt32(data, 1548)
        ' These two date reads have no fallback, unlike the sales invoice. A failed read aborts
        ' the whole order.
        order.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 2187)
        order.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 2195)
        order.SETTLEMENT_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(data, 1269))
        order.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1367)
        order.STATUS = data(2168)
        ' SUPP_DISC_RATE reads the double at 1301 that the sales parsers store as CUST_DISC_RATE.
        ' The supplier order number and telephone likewise reuse offsets 856 and 917.
        order.SUPP_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(data, 1301))
        order.SUPP_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(data, 856, 60).Trim()
        order.SUPP_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(data, 917, 30).Trim()
        ' Line items are loaded only when headerOnly is False. The call comes after the header
        ' fields and grossTotal are set, because the loader receives this order.
        order.TAKEN_BY = Sage50FileLayout.ReadCp1252String(data, 795, 60).Trim()
        ' grossTotal covers line items only and excludes carriage. Items net 100, tax 20 and
        ' carriage 10 give a grossTotal of 120.
        order.grossTotal = order.ITEMS_NET + order.ITEMS_TAX
        If Not headerOnly Then
            ' As in the invoice parser, a failure in the line-item loader propagates, and no order
            ' is returned.
            order.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(order, Nothing)
        End If
        Return order
    End Function

    ''' <summary>
    ''' The ImportRecord is filled from one contact record. Name is read as only 8 bytes from 97.
    ''' </summary>
    Friend Function ParseContact(data As Byte()) As ImportHelpers.ImportRecord
        Dim contact As New ImportHelpers.ImportRecord()
        ' Contact references are 11 bytes wide and are checked against yet another string-table
        ' entry.
        contact.AccountReference = Sage50FileLayout.ReadCp1252String(data, 0, 11).Trim()
        If contact.AccountReference.Contains(Chr(255)) Or contact.AccountReference.Equals(StringTable.GetString(-54102024)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        contact.Name = Sage50FileLayout.ReadCp1252String(data, 97, 8).Trim()
        contact.Analysis2 = Sage50FileLayout.ReadCp1252String(data, 949, 60).Trim()
        ' From 106, twelve 60-byte fields run at a 61-byte stride: five address lines, Analysis1,
        ' Analysis3, Analysis4, Analysis5, StockCode, JobReference and TakenBy. The last is at 106
        ' + 11 * 61 = 777. Analysis2 lies outside that run, at 949.
        contact.Address1 = Sage50FileLayout.ReadCp1252String(data, 106, 60).Trim()
        contact.Address2 = Sage50FileLayout.ReadCp1252String(data, 167, 60).Trim()
        contact.Address3 = Sage50FileLayout.ReadCp1252String(data, 228, 60).Trim()
        contact.Address4 = Sage50FileLayout.ReadCp1252String(data, 289, 60).Trim()
        contact.Address5 = Sage50FileLayout.ReadCp1252String(data, 350, 60).Trim()
        contact.Analysis1 = Sage50FileLayout.ReadCp1252String(data, 411, 60).Trim()
        contact.Analysis3 = Sage50FileLayout.ReadCp1252String(data, 472, 60).Trim()
        contact.Analysis4 = Sage50FileLayout.ReadCp1252String(data, 533, 60).Trim()
        contact.Analysis5 = Sage50FileLayout.ReadCp1252String(data, 594, 60).Trim()
        contact.StockCode = Sage50FileLayout.ReadCp1252String(data, 655, 60).Trim()
        contact.JobReference = Sage50FileLayout.ReadCp1252String(data, 716, 60).Trim()
        contact.TakenBy = Sage50FileLayout.ReadCp1252String(data, 777, 60).Trim()
        ' The record number is the Int32 at 1476. It is handed to SetRecordNumber rather than
        ' assigned directly.
        contact.SetRecordNumber(Sage50FileLayout.ReadInt32(data, 1476))
        Return contact
    End Function

    ''' <summary>
    ''' The quote expiry at 1556 and the quote status at 1558 are read only by this parser.
    ''' </summary>
    Friend Function ParseSalesOrder(orderNumber As Integer, data As Byte(), headerOnly As Boolean) As SalesOrderFunctions.SalesOrder
        ' documentType is set before any read. ORDER_NUMBER receives the integer orderNumber
        ' without CStr, unlike ParsePurchaseOrder.
        Dim order As New SalesOrderFunctions.SalesOrder()
        order.documentType = LedgerDocumentFunctions.SageDocumentType.SALES_ORDER
        order.ORDER_NUMBER = orderNumber
        order.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 4, 8).Trim()
        order.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 74, 60).Trim()
        order.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 135, 60).Trim()
        order.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 196, 60).Trim()
        order.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 257, 60).Trim()
        order.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 318, 60).Trim()
        order.AMOUNT_PREPAID = CDec(Sage50FileLayout.ReadDouble(data, 1277))
        order.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(data, 1943, 30).Trim()
        order.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(data, 1974, 30).Trim()
        order.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(data, 2005, 30).Trim()
        order.BANK_CODE = Sage50FileLayout.ReadCp1252String(data, 1171, 8).Trim()
        order.BASE_AMOUNT_PAID = CDec(Sage50FileLayout.ReadDouble(data, 1333))
        order.BASE_CARR_NET = CDec(Sage50FileLayout.ReadDouble(data, 1341))
        order.BASE_CARR_TAX = CDec(Sage50FileLayout.ReadDouble(data, 1349))
        order.BASE_NETVALUE_DISCOUNT = CDec(Sage50FileLayout.ReadDouble(data, 1785))
        order.BASE_SETT_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(data, 1325))
        order.BASE_TOT_NET = CDec(Sage50FileLayout.ReadDouble(data, 1309))
        order.BASE_TOT_TAX = CDec(Sage50FileLayout.ReadDouble(data, 1317))
        order.CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1373)
        order.CARR_NET = CDec(Sage50FileLayout.ReadDouble(data, 1285))
        order.CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1162, 8).Trim()
        order.CARR_TAX = CDec(Sage50FileLayout.ReadDouble(data, 1293))
        order.CARR_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1371)
        order.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 745, 30).Trim()
        order.CURRENCYID = data(1420)
        order.CUST_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(data, 1301))
        order.CUST_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(data, 856, 60).Trim()
        order.CUST_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(data, 917, 30).Trim()
        order.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 440, 60).Trim()
        order.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 501, 60).Trim()
        order.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 562, 60).Trim()
        order.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 623, 60).Trim()
        order.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 684, 60).Trim()
        order.DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 1458)
        order.DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(data, 379, 60).Trim()
        order.DISCOUNT_COMMENT1 = Sage50FileLayout.ReadCp1252String(data, 1663, 60).Trim()
        order.DISCOUNT_COMMENT2 = Sage50FileLayout.ReadCp1252String(data, 1724, 60).Trim()
        order.DISCOUNT_TYPE = data(1251)
        order.EURO_GROSS = CDec(Sage50FileLayout.ReadDouble(data, 1422))
        order.EURO_RATE = CDec(Sage50FileLayout.ReadDouble(data, 1430))
        order.EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(data, 1454)
        order.FIRST_ITEM = Sage50FileLayout.ReadInt32(data, 1383)
        order.FOREIGN_GROSS = CDec(Sage50FileLayout.ReadDouble(data, 1438))
        order.FOREIGN_RATE = CDec(Sage50FileLayout.ReadDouble(data, 1446))
        order.INTRASTAT_STATUS = Sage50FileLayout.ReadInt16(data, 2169)
        order.INVOICE_NUMBER = Sage50FileLayout.ReadCp1252String(data, 787, 7).Trim()
        order.GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1377)
        order.ITEMS_NET = CDec(Sage50FileLayout.ReadDouble(data, 1253))
        order.ITEMS_TAX = CDec(Sage50FileLayout.ReadDouble(data, 1261))
        order.LAST_NETVALUE_DISCOUNT = CDec(Sage50FileLayout.ReadDouble(data, 1538))
        order.NAME = Sage50FileLayout.ReadCp1252String(data, 13, 60).Trim()
        order.NETVALUE_DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 1602, 60).Trim()
        order.NETVALUE_DISCOUNT = CDec(Sage50FileLayout.ReadDouble(data, 1586))
        order.NETVALUE_DISCOUNT_PERCENT = CDec(Sage50FileLayout.ReadDouble(data, 1594))
        order.NOTES_1 = Sage50FileLayout.ReadCp1252String(data, 948, 60).Trim()
        order.NOTES_2 = Sage50FileLayout.ReadCp1252String(data, 1009, 60).Trim()
        order.NOTES_3 = Sage50FileLayout.ReadCp1252String(data, 1070, 60).Trim()
        order.ORDER_DATE = Sage50FileLayout.ReadDate(data, 1365)
        order.ORDER_TYPE = data(1250)
        order.PAYMENT_REF = Sage50FileLayout.ReadCp1252String(data, 1131, 30).Trim()
        order.PAYMENT_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1526)
        order.PAYMENT_TYPE = data(1252)
        order.PRINTED_CODE = data(2166)
        ' QUOTE_EXPIRY at 1556 is two bytes before QUOTE_STATUS at 1558.
        order.QUOTE_EXPIRY = Sage50FileLayout.ReadDate(data, 1556)
        order.QUOTE_STATUS = Sage50FileLayout.ReadInt16(data, 1558)
        ' These two date reads have no fallback, so a failed read aborts the whole order.
        order.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 2187)
        order.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 2195)
        order.SEND_VIA_EMAIL = data(1574)
        order.SETTLEMENT_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(data, 1269))
        order.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1367)
        order.STATUS = data(2168)
        order.TAKEN_BY = Sage50FileLayout.ReadCp1252String(data, 795, 60).Trim()
        order.UNALLOCATED_NETVALUE_DISCOUNT = CDec(Sage50FileLayout.ReadDouble(data, 1530))
        ' grossTotal is items net plus items tax, the same rule as in the purchase order, so items
        ' net 250, tax 50 and carriage 15 give 300.
        order.grossTotal = order.ITEMS_NET + order.ITEMS_TAX
        If Not headerOnly Then
            order.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(order, Nothing)
        End If
        Return order
    End Function

    ''' <summary>
    ''' Reads the single setup record and publishes it as the current setup data.
    ''' </summary>
    Friend Sub LoadSetupData()
        ' The setup object stays local until every field has been read.
        Dim setup As New SetupDataFunctions.SetupData()
        ' Events 26000, 26001 and 26002 are logged in that order around opening the file and
        ' publishing the setup.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102038), 26000, 26, 0)
        ' RecordFile.OpenRecords returns the records for the SETUP file. Event 26001 is logged as
        ' soon as the call returns, before the list is used.
        Dim records As List(Of Byte()) = RecordFile.OpenRecords(StringTable.GetString(-54349602), Sage50FileLayout.Sage50AccountsDtaFile.SETUP, -1, -1)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102072), 26001, 26, 0)
        ' Only the first record is used, and the list is not checked first. An empty list throws
        ' ArgumentOutOfRangeException, and Nothing throws NullReferenceException.
        Dim data As Byte() = records(0)
        ' The company name is 60 bytes from 3, after MAJOR_VERSION at byte 0. The five address
        ' lines follow at a 61-byte stride from 64: 64, 125, 186, 247 and 308.
        setup.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 64, 60).Trim()
        setup.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 125, 60).Trim()
        setup.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 186, 60).Trim()
        setup.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 247, 60).Trim()
        setup.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 308, 60).Trim()
        ' CShort of an unsigned 16-bit value throws OverflowException above 32767 under default
        ' overflow checking.
        setup.ALLOW_NEGATIVE_STOCK = CShort(Sage50FileLayout.ReadUInt16(data, 4770))
        ' BASE_CURRENCY is the Int16 at 4768, just before the ALLOW_NEGATIVE_STOCK value at 4770
        ' that goes through CShort.
        setup.BASE_CURRENCY = Sage50FileLayout.ReadInt16(data, 4768)
        setup.BUDGETING_TYPE = Sage50FileLayout.ReadInt16(data, 10792)
        setup.CHARITY_ENABLED = data(10686)
        ' CLOSED_LEDGER_CHECK_DATE at 11723 is the furthest read in the setup record.
        ' CLOSED_LEDGER_DATE_CONTROL_ENABLED is the byte at 11719.
        setup.CLOSED_LEDGER_CHECK_DATE = Sage50FileLayout.ReadDate(data, 11723)
        setup.CLOSED_LEDGER_DATE_CONTROL_ENABLED = data(11719)
        setup.COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(data, 6369, 2).Trim()
        setup.DEFAULT_CHART = Sage50FileLayout.ReadInt16(data, 1057)
        setup.DEPARTMENTS_LABEL = Sage50FileLayout.ReadCp1252String(data, 4927, 10).Trim()
        setup.E_MAIL = Sage50FileLayout.ReadCp1252String(data, 4190, 255).Trim()
        ' FINYEAR_MONTH is a single byte at 1059, and FINYEAR_YEAR is the Int16 at 1060. The month
        ' is stored as 0 to 255 with no range check here.
        setup.FINYEAR_MONTH = data(1059)
        setup.FINYEAR_YEAR = Sage50FileLayout.ReadInt16(data, 1060)
        setup.FLAT_RATE_VAT_PERCENT = CDec(Sage50FileLayout.ReadDouble(data, 11612))
        ' Six 10-byte labels run at an 11-byte stride from 3828: three invoice analysis labels at
        ' 3828, 3839 and 3850, then three purchase order labels at 3861, 3872 and 3883.
        setup.INVOICE_ANALYSIS_1_LABEL = Sage50FileLayout.ReadCp1252String(data, 3828, 10).Trim()
        setup.INVOICE_ANALYSIS_2_LABEL = Sage50FileLayout.ReadCp1252String(data, 3839, 10).Trim()
        setup.INVOICE_ANALYSIS_3_LABEL = Sage50FileLayout.ReadCp1252String(data, 3850, 10).Trim()
        setup.ITEM_AMENDABLE = Sage50FileLayout.ReadInt16(data, 1053)
        setup.MAJOR_VERSION = data(0)
        ' PROGRAM_TYPE casts the Int16 at 4758 to an enum. As with the other enum casts here, a
        ' value that matches no member is kept as a plain number.
        setup.PROGRAM_TYPE = CType(Sage50FileLayout.ReadInt16(data, 4758), ZenneRo.Constants.SdoProgramType)
        setup.NAME = Sage50FileLayout.ReadCp1252String(data, 3, 60).Trim()
        setup.NON_VATABLE_TAX_CODE = Sage50FileLayout.ReadInt16(data, 3910)
        setup.PO_ANALYSIS_1_LABEL = Sage50FileLayout.ReadCp1252String(data, 3861, 10).Trim()
        setup.PO_ANALYSIS_2_LABEL = Sage50FileLayout.ReadCp1252String(data, 3872, 10).Trim()
        setup.PO_ANALYSIS_3_LABEL = Sage50FileLayout.ReadCp1252String(data, 3883, 10).Trim()
        ' The purchase defaults are PURCHASE_NOMINAL (8 bytes at 810), PURCHASE_DEPARTMENT (the
        ' Int16 at 885) and PURCHASE_TAXCODE at 891. SALES_NOMINAL is at 457.
        setup.PURCHASE_DEPARTMENT = Sage50FileLayout.ReadInt16(data, 885)
        setup.PURCHASE_NOMINAL = Sage50FileLayout.ReadCp1252String(data, 810, 8).Trim()
        ' Subject to the same 32767 limit as ALLOW_NEGATIVE_STOCK.
        setup.PURCHASE_TAXCODE = CShort(Sage50FileLayout.ReadUInt16(data, 891))
        setup.SALES_NOMINAL = Sage50FileLayout.ReadCp1252String(data, 457, 8).Trim()
        ' The stock defaults are packed: STOCK_NOMINAL (8 bytes at 991), STOCK_UNITS (8 at 1000),
        ' STOCK_DEPARTMENT at 1009, STOCK_TAXCODE at 1011, STOCK_CATEGORY at 1013,
        ' STOCK_PURCHASE_NOMINAL (8 at 1015), STOCK_UNITDP at 1049 and STOCK_QTYDP at 1051.
        setup.STOCK_CATEGORY = Sage50FileLayout.ReadInt16(data, 1013)
        setup.STOCK_DEPARTMENT = Sage50FileLayout.ReadInt16(data, 1009)
        setup.STOCK_NOMINAL = Sage50FileLayout.ReadCp1252String(data, 991, 8).Trim()
        setup.STOCK_PURCHASE_NOMINAL = Sage50FileLayout.ReadCp1252String(data, 1015, 8).Trim()
        setup.STOCK_QTYDP = Sage50FileLayout.ReadInt16(data, 1051)
        setup.STOCK_TAXCODE = Sage50FileLayout.ReadInt16(data, 1011)
        setup.STOCK_UNITDP = Sage50FileLayout.ReadInt16(data, 1049)
        setup.STOCK_UNITS = Sage50FileLayout.ReadCp1252String(data, 1000, 8).Trim()
        setup.TELEPHONE = Sage50FileLayout.ReadCp1252String(data, 3942, 30).Trim()
        setup.VAT_CASH_FLAG = data(1066)
        setup.VAT_REG_NUMBER = Sage50FileLayout.ReadCp1252String(data, 4004, 20).Trim()
        setup.VAT_REGISTERED_FLAG = data(3913)
        setup.VAT_SCHEME_FLAG = data(1066)
        ' The three S tax codes are Int16 values at 3822, 3824 and 3826, directly before the first
        ' analysis label at 3828.
        setup.S1_TAX_CODE = Sage50FileLayout.ReadInt16(data, 3822)
        setup.S2_TAX_CODE = Sage50FileLayout.ReadInt16(data, 3824)
        setup.S3_TAX_CODE = Sage50FileLayout.ReadInt16(data, 3826)
        ' Setup is published only after every field above has been read. An exception earlier in
        ' this sub therefore publishes nothing.
        SetupDataFunctions.SetupData.setSetupData(setup)
        ' Event 26002 is written only after setSetupData returns, so its presence in the log shows
        ' that publication completed.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102521), 26002, 26, 0)
    End Sub

    ''' <summary>
    ''' Parses one split. Derived amounts are computed after every raw field is read.
    ''' </summary>
    Friend Function ParseSplitData(data As Byte()) As SplitData
        ' The type byte is at 0, the 8-byte nominal at 1 and the 60-byte details at 10. PAID_FLAG
        ' is at 104, the dates at 107 and 109, the department at 111 and the tax code at 115.
        Dim split As New SplitData()
        ' Six money doubles run 8 bytes apart from 119: net at 119, tax at 127, paid at 135,
        ' foreign net at 143, foreign tax at 151 and foreign paid at 159, ending at 166.
        split.amountPaid = CDec(Sage50FileLayout.ReadDouble(data, 135))
        split.transactionDate = Sage50FileLayout.ReadDate(data, 107)
        ' These CUShort conversions throw OverflowException for a negative stored Int16 under
        ' default overflow checking.
        split.DELETED_FLAG = CUShort(Sage50FileLayout.ReadInt16(data, 207))
        split.departmentCode = CUShort(Sage50FileLayout.ReadInt16(data, 111))
        split.details = Sage50FileLayout.ReadCp1252String(data, 10, 60).Trim()
        split.extraRef = Sage50FileLayout.ReadCp1252String(data, 212, 30).Trim()
        ' The link Int32 values are 4 bytes apart from 171: NO_OF_USAGE at 171, HEADER_NUMBER at
        ' 175, NEXT_SPLIT at 179, PREV_SPLIT at 183, FIRST_USAGE at 187, LAST_USAGE at 191,
        ' NEXT_NOMINAL at 195 and PREV_NOMINAL at 199. The last ends at 202.
        split.FIRST_USAGE = Sage50FileLayout.ReadInt32(data, 187)
        split.foreignNetAmount = CDec(Sage50FileLayout.ReadDouble(data, 143))
        split.foreignTaxAmount = CDec(Sage50FileLayout.ReadDouble(data, 151))
        split.foreignAmountPaid = CDec(Sage50FileLayout.ReadDouble(data, 159))
        split.fundNumber = Sage50FileLayout.ReadInt32(data, 293)
        split.GIFT_AID = Sage50FileLayout.ReadUInt16(data, 317)
        split.HEADER_NUMBER = Sage50FileLayout.ReadInt32(data, 175)
        split.netAmount = CDec(Sage50FileLayout.ReadDouble(data, 119))
        split.LAST_USAGE = Sage50FileLayout.ReadInt32(data, 191)
        split.NO_OF_USAGE = Sage50FileLayout.ReadInt32(data, 171)
        split.NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(data, 1, 8).Trim()
        split.NEXT_NOMINAL = Sage50FileLayout.ReadInt32(data, 195)
        split.NEXT_SPLIT = Sage50FileLayout.ReadInt32(data, 179)
        split.PAID_FLAG = Sage50FileLayout.ReadUInt16(data, 104)
        split.POSTED_DATE = Sage50FileLayout.ReadDate(data, 109)
        split.PREV_NOMINAL = Sage50FileLayout.ReadInt32(data, 199)
        split.PREV_SPLIT = Sage50FileLayout.ReadInt32(data, 183)
        split.PROJECT_ID = Sage50FileLayout.ReadUInt16(data, 281)
        ' This date read has no fallback, so a failure aborts the split.
        split.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 584)
        split.taxAmount = CDec(Sage50FileLayout.ReadDouble(data, 127))
        ' taxCode follows the same CUShort rule as DELETED_FLAG, so a stored -1 throws and a
        ' stored 20 becomes 20.
        split.taxCode = CUShort(Sage50FileLayout.ReadInt16(data, 115))
        split.TRAN_NUMBER = Sage50FileLayout.ReadInt32(data, 277)
        ' Byte 0 is the type code. It is looked up through HeaderData.sdoIntegerToType as in
        ' ParseHeaderData, so splits and headers share one mapping.
        split.typeAsSdoInteger = data(0)
        Dim typeLabel As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(split.typeAsSdoInteger)
        split.type = typeLabel.type
        split.typeName = typeLabel.name
        split.projectId = Sage50FileLayout.ReadInt32(data, 281)
        split.costCodeId = Sage50FileLayout.ReadInt32(data, 285)
        ' Outstanding is net plus tax minus paid, worked out separately in base and foreign
        ' currency. Net 80, tax 16 and paid 96 give 0.
        split.outstandingAmount = split.netAmount + split.taxAmount - split.amountPaid
        ' The base and foreign figures are computed independently from their own fields. Foreign
        ' net 50, tax 10 and paid 0 give 60, whatever the base figure is.
        split.foreignOutstandingAmount = split.foreignNetAmount + split.foreignTaxAmount - split.foreignAmountPaid
        Return split
    End Function

    Friend Function ParseTransactionRecord(data As Byte()) As LedgerRecord
        ' Note is 30 bytes from 1, Description 60 bytes from 32 and Memo 32 bytes from 93.
        ' PostDate follows at 126 and Amount at 128.
        Dim record As New LedgerRecord()
        record.Amount = CDec(Sage50FileLayout.ReadDouble(data, 128))
        record.PostDate = Sage50FileLayout.ReadDate(data, 126)
        ' Period is the Int16 at 180 widened with CInt, which cannot overflow, so any stored value
        ' from -32768 to 32767 is kept.
        record.Period = CInt(Sage50FileLayout.ReadInt16(data, 180))
        record.Description = Sage50FileLayout.ReadCp1252String(data, 32, 60).Trim()
        record.Flags = Sage50FileLayout.ReadInt32(data, 176)
        ' Balance stays a Double with no CDec, so unlike Amount at 128, a NaN or infinite value
        ' here does not throw.
        record.Balance = Sage50FileLayout.ReadDouble(data, 136)
        ' The Int32 fields from 156 are 4 bytes apart: Department at 156, BlockNumber at 160,
        ' LinkNumber at 164, Project at 168, Category at 172 and Flags at 176. Checksum is the
        ' Int16 at 152, just before them.
        record.Department = Sage50FileLayout.ReadInt32(data, 156)
        record.Project = Sage50FileLayout.ReadInt32(data, 168)
        record.Category = Sage50FileLayout.ReadInt32(data, 172)
        record.DueDate = Sage50FileLayout.ReadDate(data, 325)
        ' DueDate at 325 and CreatedDate at 333 are 8 bytes apart and are read without a fallback,
        ' so a failed read fails the record.
        record.CreatedDate = Sage50FileLayout.ReadDate(data, 333)
        record.Note = Sage50FileLayout.ReadCp1252String(data, 1, 30).Trim()
        record.BlockNumber = Sage50FileLayout.ReadInt32(data, 160)
        record.LinkNumber = Sage50FileLayout.ReadInt32(data, 164)
        ' Byte 0 is used both as Sequence and as the transaction type code looked up below.
        record.Sequence = CInt(data(0))
        Dim typeLabel As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(record.Sequence)
        record.Code = typeLabel.type
        record.Title = typeLabel.name
        record.Checksum = CInt(Sage50FileLayout.ReadInt16(data, 152))
        record.Memo = Sage50FileLayout.ReadCp1252String(data, 93, 32).Trim()
        Return record
    End Function

    ''' <summary>
    ''' Returns the first 30 bytes of the record as trimmed text.
    ''' </summary>
    Friend Function ParseTrimmedText(data As Byte()) As String
        ' Trim removes leading and trailing white space, so a field holding only spaces returns
        ' String.Empty.
        Return Sage50FileLayout.ReadCp1252String(data, 0, 30).Trim()
    End Function

    Friend Function ParseStockTransaction(stockCode As String, data As Byte()) As StockUpdateFunctions.StockTransaction
        ' The stock code comes from the caller. Five doubles run 8 bytes apart from 123: QUANTITY,
        ' COST_PRICE, DISCOUNT_COST_PRICE, SALES_PRICE and QTY_USED, the last at 155. TYPE is the
        ' byte at 163, DATE is at 165, and NEXT_ITEM and PREV_ITEM are at 167 and 171. Further on
        ' come projectId at 236, costCodeId at 240, ISP_REFERENCE at 246, the ARTEFACT_TYPE byte
        ' at 250, GDN_NUMBER at 251 and GRN_NUMBER at 255.
        Return New StockUpdateFunctions.StockTransaction() With {
            .ARTEFACT_TYPE = data(250),
            .COST_PRICE = CDec(Sage50FileLayout.ReadDouble(data, 131)),
            .DATE = Sage50FileLayout.ReadDate(data, 165),
            .DETAILS = Sage50FileLayout.ReadCp1252String(data, 31, 60).Trim(),
            .DISCOUNT_COST_PRICE = CDec(Sage50FileLayout.ReadDouble(data, 139)),
            .GDN_NUMBER = Sage50FileLayout.ReadInt32(data, 251),
            .GRN_NUMBER = Sage50FileLayout.ReadInt32(data, 255),
            .ISP_REFERENCE = Sage50FileLayout.ReadInt32(data, 246),
            .NEXT_ITEM = Sage50FileLayout.ReadInt32(data, 167),
            .PREV_ITEM = Sage50FileLayout.ReadInt32(data, 171),
            .QTY_USED = CDec(Sage50FileLayout.ReadDouble(data, 155)),
            .QUANTITY = CDec(Sage50FileLayout.ReadDouble(data, 123)),
            .REFERENCE = Sage50FileLayout.ReadCp1252String(data, 92, 30).Trim(),
            .SALES_PRICE = CDec(Sage50FileLayout.ReadDouble(data, 147)),
            .STOCK_CODE = stockCode,
            .TYPE = data(163),
            .costCodeId = Sage50FileLayout.ReadInt32(data, 240),
            .projectId = Sage50FileLayout.ReadInt32(data, 236)
        }
    End Function

    Friend Function ParseSupplierCode(data As Byte(), accountRef As String) As SupplierFunctions.SupplierCode
        ' The supplier layout matches ParseCustomer for the shared fields: address lines from 70,
        ' BALANCE at 4661, the monthly runs from 4681, and the header links from 5009 to 5021. A
        ' change to one of those offsets concerns both parsers.
        Dim supplier As New SupplierFunctions.SupplierCode()
        supplier.ACCOUNT_REF = accountRef
        ' The checked reference is the accountRef argument. It must not be Nothing, because
        ' Contains is called on it directly.
        If supplier.ACCOUNT_REF.Contains(Chr(255)) Or supplier.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        supplier.ACCOUNT_ON_HOLD = data(1118)
        supplier.ACCOUNT_STATUS = Sage50FileLayout.ReadInt16(data, 1687)
        supplier.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 70, 60).Trim()
        supplier.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 131, 60).Trim()
        supplier.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 192, 60).Trim()
        supplier.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 253, 60).Trim()
        supplier.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 314, 60).Trim()
        supplier.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(data, 927, 30).Trim()
        supplier.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(data, 958, 30).Trim()
        supplier.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(data, 989, 30).Trim()
        supplier.BALANCE = CDec(Sage50FileLayout.ReadDouble(data, 4661))
        ' The bank details form a run of 60-byte fields at a 61-byte stride from 1120:
        ' BANK_ACCOUNT_NAME at 1120, BANK_NAME at 1181 and the five bank address lines from 1242
        ' to 1486. BANK_SORT_CODE (10 bytes at 1547) and BANK_ACCOUNT_NUMBER (60 bytes at 1558)
        ' follow.
        supplier.BANK_ACCOUNT_NAME = Sage50FileLayout.ReadCp1252String(data, 1120, 60).Trim()
        supplier.BANK_ACCOUNT_NUMBER = Sage50FileLayout.ReadCp1252String(data, 1558, 60).Trim()
        supplier.BANK_ADDITIONAL_REF1 = Sage50FileLayout.ReadCp1252String(data, 2833, 60).Trim()
        supplier.BANK_ADDITIONAL_REF2 = Sage50FileLayout.ReadCp1252String(data, 2894, 60).Trim()
        supplier.BANK_ADDITIONAL_REF3 = Sage50FileLayout.ReadCp1252String(data, 2955, 60).Trim()
        supplier.BANK_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 1242, 60).Trim()
        supplier.BANK_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 1303, 60).Trim()
        supplier.BANK_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 1364, 60).Trim()
        supplier.BANK_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 1425, 60).Trim()
        supplier.BANK_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 1486, 60).Trim()
        supplier.BANK_BICSWIFT = Sage50FileLayout.ReadCp1252String(data, 2711, 60).Trim()
        ' A second 61-byte run from 2650 holds BANK_IBAN at 2650, BANK_BICSWIFT at 2711,
        ' BANK_ROLL_NUMBER at 2772 and the three additional references at 2833, 2894 and 2955.
        supplier.BANK_IBAN = Sage50FileLayout.ReadCp1252String(data, 2650, 60).Trim()
        supplier.BANK_NAME = Sage50FileLayout.ReadCp1252String(data, 1181, 60).Trim()
        supplier.BANK_ROLL_NUMBER = Sage50FileLayout.ReadCp1252String(data, 2772, 60).Trim()
        supplier.BANK_SORT_CODE = Sage50FileLayout.ReadCp1252String(data, 1547, 10).Trim()
        ' BUILD_SOCIETY_REF is 60 bytes at 2301, after the BACS byte at 2236.
        supplier.BUILD_SOCIETY_REF = Sage50FileLayout.ReadCp1252String(data, 2301, 60).Trim()
        supplier.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 375, 30).Trim()
        supplier.COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(data, 2622, 2).Trim()
        supplier.CURRENCY = data(1116)
        ' The fund number is a 32-bit value read from byte 2642, directly after the
        ' product-nominal override byte at 2641.
        supplier.DEF_FUND_NUMBER = Sage50FileLayout.ReadInt32(data, 2642)
        supplier.DEF_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1051, 8).Trim()
        supplier.DEF_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1673)
        supplier.DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1671)
        ' DISCOUNT_RATE, and SETTLEMENT_DISC_RATE below, are stored as doubles without CDec, so a
        ' NaN in either does not throw here. ParseCustomer converts the same two fields.
        supplier.DISCOUNT_RATE = Sage50FileLayout.ReadDouble(data, 1659)
        supplier.E_MAIL = Sage50FileLayout.ReadCp1252String(data, 1693, 255).Trim()
        supplier.E_MAIL2 = Sage50FileLayout.ReadCp1252String(data, 3162, 255).Trim()
        supplier.E_MAIL3 = Sage50FileLayout.ReadCp1252String(data, 3418, 255).Trim()
        ' INACTIVE_FLAG is the raw byte at 3751, and it feeds new_INACTIVE_FLAG at the end.
        supplier.INACTIVE_FLAG = data(3751)
        supplier.FIRST_HEADER = Sage50FileLayout.ReadInt32(data, 5017)
        supplier.LAST_HEADER = Sage50FileLayout.ReadInt32(data, 5021)
        supplier.LAST_INV_DATE = Sage50FileLayout.ReadDate(data, 4669)
        supplier.LAST_PAY_DATE = Sage50FileLayout.ReadDate(data, 4671)
        supplier.NAME = Sage50FileLayout.ReadCp1252String(data, 9, 60).Trim()
        supplier.NO_OF_HEADER = Sage50FileLayout.ReadInt32(data, 5009)
        supplier.OVERRIDE_PRODUCT_NOMINAL = data(2641)
        supplier.OVERRIDE_PRODUCT_TAX = data(1119)
        supplier.PRICE_LIST_REF = Sage50FileLayout.ReadCp1252String(data, 2598, 8).Trim()
        supplier.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1619)
        supplier.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1669)
        supplier.TELEPHONE = Sage50FileLayout.ReadCp1252String(data, 406, 30).Trim()
        supplier.TELEPHONE_2 = Sage50FileLayout.ReadCp1252String(data, 2205, 30).Trim()
        supplier.VAT_REG_NUMBER = Sage50FileLayout.ReadCp1252String(data, 1060, 20).Trim()
        supplier.ACCOUNT_MANAGER = Sage50FileLayout.ReadCp1252String(data, 2500, 60).Trim()
        supplier.CREDIT_LIMIT = CDec(Sage50FileLayout.ReadDouble(data, 1627))
        supplier.CREDIT_MTH1 = CDec(Sage50FileLayout.ReadDouble(data, 4793))
        supplier.CREDIT_MTH2 = CDec(Sage50FileLayout.ReadDouble(data, 4801))
        supplier.CREDIT_MTH3 = CDec(Sage50FileLayout.ReadDouble(data, 4809))
        supplier.CREDIT_MTH4 = CDec(Sage50FileLayout.ReadDouble(data, 4817))
        supplier.CREDIT_MTH5 = CDec(Sage50FileLayout.ReadDouble(data, 4825))
        supplier.CREDIT_MTH6 = CDec(Sage50FileLayout.ReadDouble(data, 4833))
        supplier.CREDIT_MTH7 = CDec(Sage50FileLayout.ReadDouble(data, 4841))
        supplier.CREDIT_MTH8 = CDec(Sage50FileLayout.ReadDouble(data, 4849))
        supplier.CREDIT_MTH9 = CDec(Sage50FileLayout.ReadDouble(data, 4857))
        supplier.CREDIT_MTH10 = CDec(Sage50FileLayout.ReadDouble(data, 4865))
        supplier.CREDIT_MTH11 = CDec(Sage50FileLayout.ReadDouble(data, 4873))
        supplier.CREDIT_MTH12 = CDec(Sage50FileLayout.ReadDouble(data, 4881))
        supplier.CREDIT_POSITION = Sage50FileLayout.ReadInt16(data, 2625)
        supplier.INVOICE_MTH1 = CDec(Sage50FileLayout.ReadDouble(data, 4681))
        supplier.INVOICE_MTH2 = CDec(Sage50FileLayout.ReadDouble(data, 4689))
        supplier.INVOICE_MTH3 = CDec(Sage50FileLayout.ReadDouble(data, 4697))
        supplier.INVOICE_MTH4 = CDec(Sage50FileLayout.ReadDouble(data, 4705))
        supplier.INVOICE_MTH5 = CDec(Sage50FileLayout.ReadDouble(data, 4713))
        supplier.INVOICE_MTH6 = CDec(Sage50FileLayout.ReadDouble(data, 4721))
        supplier.INVOICE_MTH7 = CDec(Sage50FileLayout.ReadDouble(data, 4729))
        supplier.INVOICE_MTH8 = CDec(Sage50FileLayout.ReadDouble(data, 4737))
        supplier.INVOICE_MTH9 = CDec(Sage50FileLayout.ReadDouble(data, 4745))
        supplier.INVOICE_MTH10 = CDec(Sage50FileLayout.ReadDouble(data, 4753))
        supplier.INVOICE_MTH11 = CDec(Sage50FileLayout.ReadDouble(data, 4761))
        supplier.INVOICE_MTH12 = CDec(Sage50FileLayout.ReadDouble(data, 4769))
        supplier.PAYMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1667)
        supplier.PAYMENT_DUE_FROM = Sage50FileLayout.ReadUInt16(data, 4659)
        supplier.PAYMENT_MTH1 = CDec(Sage50FileLayout.ReadDouble(data, 4905))
        supplier.PAYMENT_MTH2 = CDec(Sage50FileLayout.ReadDouble(data, 4913))
        supplier.PAYMENT_MTH3 = CDec(Sage50FileLayout.ReadDouble(data, 4921))
        supplier.PAYMENT_MTH4 = CDec(Sage50FileLayout.ReadDouble(data, 4929))
        supplier.PAYMENT_MTH5 = CDec(Sage50FileLayout.ReadDouble(data, 4937))
        supplier.PAYMENT_MTH6 = CDec(Sage50FileLayout.ReadDouble(data, 4945))
        supplier.PAYMENT_MTH7 = CDec(Sage50FileLayout.ReadDouble(data, 4953))
        supplier.PAYMENT_MTH8 = CDec(Sage50FileLayout.ReadDouble(data, 4961))
        supplier.PAYMENT_MTH9 = CDec(Sage50FileLayout.ReadDouble(data, 4969))
        supplier.PAYMENT_MTH10 = CDec(Sage50FileLayout.ReadDouble(data, 4977))
        supplier.PAYMENT_MTH11 = CDec(Sage50FileLayout.ReadDouble(data, 4985))
        supplier.PAYMENT_MTH12 = CDec(Sage50FileLayout.ReadDouble(data, 4993))
        supplier.RECEIPT_MTH1 = CDec(Sage50FileLayout.ReadDouble(data, 5033))
        supplier.RECEIPT_MTH2 = CDec(Sage50FileLayout.ReadDouble(data, 5041))
        supplier.RECEIPT_MTH3 = CDec(Sage50FileLayout.ReadDouble(data, 5049))
        supplier.RECEIPT_MTH4 = CDec(Sage50FileLayout.ReadDouble(data, 5057))
        supplier.RECEIPT_MTH5 = CDec(Sage50FileLayout.ReadDouble(data, 5065))
        supplier.RECEIPT_MTH6 = CDec(Sage50FileLayout.ReadDouble(data, 5073))
        supplier.RECEIPT_MTH7 = CDec(Sage50FileLayout.ReadDouble(data, 5081))
        supplier.RECEIPT_MTH8 = CDec(Sage50FileLayout.ReadDouble(data, 5089))
        supplier.RECEIPT_MTH9 = CDec(Sage50FileLayout.ReadDouble(data, 5097))
        supplier.RECEIPT_MTH10 = CDec(Sage50FileLayout.ReadDouble(data, 5105))
        supplier.RECEIPT_MTH11 = CDec(Sage50FileLayout.ReadDouble(data, 5113))
        supplier.RECEIPT_MTH12 = CDec(Sage50FileLayout.ReadDouble(data, 5121))
        supplier.SALES_REP = Sage50FileLayout.ReadCp1252String(data, 2439, 60).Trim()
        supplier.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1669)
        supplier.BACS = data(2236)
        ' PAYMENT_TYPE is read unsigned from 3122, so it ranges from 0 to 65535.
        supplier.PAYMENT_TYPE = Sage50FileLayout.ReadUInt16(data, 3122)
        ' TRADE_CONTACT is not trimmed and keeps its padding.
        supplier.TRADE_CONTACT = Sage50FileLayout.ReadCp1252String(data, 2561, 30)
        ' new_ACCOUNT_REF copies the caller's reference, while new_NAME and new_INACTIVE_FLAG copy
        ' values read from the record.
        supplier.new_ACCOUNT_REF = supplier.ACCOUNT_REF
        supplier.new_NAME = supplier.NAME
        supplier.new_INACTIVE_FLAG = supplier.INACTIVE_FLAG
        Return supplier
    End Function

    ''' <summary>
    ''' Reads the single account record, publishes control data, then publishes all 100 tax codes.
    ''' </summary>
    Friend Sub LoadTaxCodes()
        Dim data As Byte()
        Dim index As Integer
        Dim code As TaxFunctions.TaxCode
        Dim records As List(Of Byte())
        Dim codes As New List(Of TaxFunctions.TaxCode)()
        ' Events 25000, 25001 and 25002 are logged in that order. Event 25006 replaces the later
        ' ones when the record count is wrong.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102433), 25000, 25, 0)
        ' The ACCOUNT file is opened through RecordFile.OpenRecords, and the result is tested
        ' before any byte is read from it.
        records = RecordFile.OpenRecords(StringTable.GetString(-54347828), Sage50FileLayout.Sage50AccountsDtaFile.ACCOUNT, -1, -1)
        ' The account file must yield exactly one record. Nothing, no records or several records
        ' are logged as event 25006 and raised as RecoverableException before anything is
        ' published.
        If records Is Nothing OrElse records.Count <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54102337), 25006, 25, 0)
            Throw New AdvantageCommonCode.RecoverableException()
        End If
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102382), 25001, 25, 0)
        ' After the count check, index 0 holds the one and only record.
        data = records(0)
        ' Control data is published before the tax code loop runs. If a read in the loop throws,
        ' the new control data is already in place but setTaxCodes is never reached.
        TaxFunctions.ControlData.setControlData(New TaxFunctions.ControlData() With {
            .ACCRUALS_NO = Sage50FileLayout.ReadInt32(data, 36),
            .BADDEBTS_NO = Sage50FileLayout.ReadInt32(data, 44),
            .CREDITORS_NO = Sage50FileLayout.ReadInt32(data, 4),
            .DEBTORS_NO = Sage50FileLayout.ReadInt32(data, 0),
            .DEFBANK_NO = Sage50FileLayout.ReadInt32(data, 8),
            .DEFFINANCE_NO = Sage50FileLayout.ReadInt32(data, 56),
            .DEFREVALUE_NO = Sage50FileLayout.ReadInt32(data, 60),
            .DEFSALES_NO = Sage50FileLayout.ReadInt32(data, 32),
            .LAST_GRN = Sage50FileLayout.ReadInt32(data, 12408),
            .MANUALADJUSTMENTS_NO = Sage50FileLayout.ReadInt32(data, 68),
            .MISPOSTINGS_NO = Sage50FileLayout.ReadInt32(data, 48),
            .PDISCOUNT_NO = Sage50FileLayout.ReadInt32(data, 24),
            .PLYEARAC_NO = Sage50FileLayout.ReadInt32(data, 28),
            .PREPAYMENTS_NO = Sage50FileLayout.ReadInt32(data, 40),
            .PTAX_NO = Sage50FileLayout.ReadInt32(data, 16),
            .SDISCOUNT_NO = Sage50FileLayout.ReadInt32(data, 20),
            .STAX_NO = Sage50FileLayout.ReadInt32(data, 12),
            .SUSPENSE_NO = Sage50FileLayout.ReadInt32(data, 52),
            .VATLIABILITY_NO = Sage50FileLayout.ReadInt32(data, 64)
        })
        ' Tax codes 0 to 99 sit in 123-byte slots. The rate double is at 92 + 123n, the in-use
        ' byte follows it at 100 + 123n, and the 60-byte description starts at 104 + 123n. For
        ' code 2 that puts the rate at 338, the flag at 346 and the description at 350 to 409.
        ' Code 99's description ends at byte 12340, before LAST_GRN at 12408.
        For index = 0 To 99
            ' All three offsets are computed from the same 123 * index base, so code 10 gives rate
            ' 1322, in-use 1330 and description 1334. The control Int32 values other than LAST_GRN
            ' occupy bytes 0 to 71, so code 0's rate at 92 does not overlap them.
            Dim inUseOffset As Integer = 100 + index * 123
            Dim descriptionOffset As Integer = 104 + index * 123
            Dim rateOffset As Integer = 92 + index * 123
            code = New TaxFunctions.TaxCode()
            code.taxRateNumber = index
            ' IN_USE is True for any non-zero byte, so 1 and 255 both mark a code as in use.
            code.IN_USE = data(inUseOffset) <> 0
            code.DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, descriptionOffset, 60).Trim()
            ' RATE is converted for every slot, in use or not. A NaN in an unused slot still
            ' throws and stops the load before setTaxCodes.
            code.RATE = CDec(Sage50FileLayout.ReadDouble(data, rateOffset))
            ' Codes not in use are added too. The list therefore always holds 100 entries, and a
            ' code's position equals its taxRateNumber.
            codes.Add(code)
        Next
        ' setTaxCodes receives the whole list at once, and only after all 100 codes are built.
        TaxFunctions.TaxCode.setTaxCodes(codes)
        ' Event 25002 follows publication, so it is absent whenever the loop or setTaxCodes
        ' throws.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102285), 25002, 25, 0)
    End Sub

End Module
