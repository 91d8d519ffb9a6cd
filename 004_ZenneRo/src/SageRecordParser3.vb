''' <summary>
''' Turns raw fixed-layout records from Sage 50 data files into the program's domain objects. Each
''' Parse function takes one record's byte buffer and reads every field at a hard-coded byte offset
''' through the Sage50FileLayout readers, then returns a newly built object; the buffer is only
''' read. Several parsers first check a caller-supplied or leading reference and throw
''' InvalidRecordException before reading anything else. Some also reach outward once populated, for
''' line items, bank records, project statuses, service text or transaction-type labels.
''' LoadSetupData and LoadTaxCodes instead open the record file themselves through
''' RecordFile.OpenRecords and hand the result to shared stores (setSetupData, setControlData,
''' setTaxCodes) rather than returning it. ParseSageAddress looks tax descriptions up through
''' TaxCode.getTaxCodeFromList, the same type whose list LoadTaxCodes sets.
''' </summary>
Friend Module SageRecordParser3

    ''' <summary>
    ''' Builds an address for any address kind from one record. The sageAddressType argument is
    ''' stored and drives the Select Case below, while addressType is a separate raw byte read from
    ''' offset 832. String fields are fixed-width slices trimmed of surrounding whitespace; the five
    ''' address lines sit at 152, 213, 274, 335 and 396, a 61-byte stride for each 60-byte field.
    ''' </summary>
    Friend Function ParseSageAddress(addressType As AddressFunctions.SageAddressTypes, ByVal buffer() As Byte) As AddressFunctions.SageAddress
        Dim address As New AddressFunctions.SageAddress

        address.sageAddressType = addressType
        ' addressKey is the 12-byte text at offset 0. It is separate from the Int32 addressNumber
        ' read at 13.
        address.addressKey = Sage50FileLayout.ReadCp1252String(buffer, 0, 12).Trim
        address.addressLine1 = Sage50FileLayout.ReadCp1252String(buffer, 152, 60).Trim
        address.addressLine2 = Sage50FileLayout.ReadCp1252String(buffer, 213, 60).Trim
        address.addressLine3 = Sage50FileLayout.ReadCp1252String(buffer, 274, 60).Trim
        address.addressLine4 = Sage50FileLayout.ReadCp1252String(buffer, 335, 60).Trim
        address.addressLine5 = Sage50FileLayout.ReadCp1252String(buffer, 396, 60).Trim
        address.addressNumber = Sage50FileLayout.ReadInt32(buffer, 13)
        address.addressType = buffer(832)
        address.contact = Sage50FileLayout.ReadCp1252String(buffer, 519, 30).Trim
        address.country = Sage50FileLayout.ReadCp1252String(buffer, 808, 2).Trim
        address.description = Sage50FileLayout.ReadCp1252String(buffer, 82, 30).Trim
        address.email = Sage50FileLayout.ReadCp1252String(buffer, 550, 255).Trim
        address.fax = Sage50FileLayout.ReadCp1252String(buffer, 488, 30).Trim
        address.name = Sage50FileLayout.ReadCp1252String(buffer, 21, 60).Trim
        address.notes = Sage50FileLayout.ReadCp1252String(buffer, 864, 200).Trim
        address.role = Sage50FileLayout.ReadCp1252String(buffer, 833, 30).Trim
        address.telephone = Sage50FileLayout.ReadCp1252String(buffer, 457, 30).Trim
        address.telephone2 = Sage50FileLayout.ReadCp1252String(buffer, 1065, 30).Trim
        ' CUSTOMER and SUPPLIER read the same bytes: an 8-byte reference at 143, a tax byte at 806
        ' and a VAT number at 811. They differ only in whether the reference lands in customer or
        ' supplier. COMPANY, and any other value since there is no Case Else, skips these fields
        ' and leaves them at their defaults.
        Select Case address.sageAddressType
            Case AddressFunctions.SageAddressTypes.CUSTOMER
                address.customer = Sage50FileLayout.ReadCp1252String(buffer, 143, 8).Trim
                address.taxCodeNumber = buffer(806)
                ' The tax description is found by number through
                ' TaxFunctions.TaxCode.getTaxCodeFromList, and DESCRIPTION is read directly off
                ' the result, so the lookup has to yield an object for this byte value.
                ' LoadTaxCodes in this module is what passes codes 0 to 99 to TaxCode.setTaxCodes.
                address.taxCodeName = TaxFunctions.TaxCode.getTaxCodeFromList(address.taxCodeNumber).DESCRIPTION
                address.vatNumber = Sage50FileLayout.ReadCp1252String(buffer, 811, 20).Trim
            Case AddressFunctions.SageAddressTypes.SUPPLIER
                address.supplier = Sage50FileLayout.ReadCp1252String(buffer, 143, 8).Trim
                address.taxCodeNumber = buffer(806)
                address.taxCodeName = TaxFunctions.TaxCode.getTaxCodeFromList(address.taxCodeNumber).DESCRIPTION
                address.vatNumber = Sage50FileLayout.ReadCp1252String(buffer, 811, 20).Trim
            Case AddressFunctions.SageAddressTypes.COMPANY
                ' Any address type specific work goes here; 
                '   nothing comes to mind right now.
        End Select
        ' Flagged as fully loaded last. Any exception from a read or from the tax lookup
        ' propagates before this point, so a caller never receives a half-filled address marked as
        ' loaded.
        address.fullyLoaded = True

        Return address
    End Function

    ''' <summary>
    ''' The account reference comes from the caller, not from the buffer, and is checked before any
    ''' byte is read. A reference containing Chr(255), or equal to one fixed StringTable string,
    ''' throws InvalidRecordException; the same test guards ParseNominalCode, ParseSupplier,
    ''' ParsePrice and ParsePriceList.
    ''' </summary>
    Friend Function ParseBankCode(ByVal buffer() As Byte, ByVal code As String) As BankFunctions.BankCode
        Dim bank As New BankFunctions.BankCode

        bank.ACCOUNT_REF = code
        If bank.ACCOUNT_REF.Contains(Chr(255)) Or bank.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then Throw New InvalidRecordException(StringTable.GetString(-54333386))
        ' Account type and currency are single raw bytes (0 to 255) at 534 and 497, stored without
        ' range checks.
        bank.ACCOUNT_TYPE = buffer(534)
        bank.CURRENCY = buffer(497)
        ' NAME is the 60-byte text at 9, the same offset ParseCustomer, ParseSupplier and
        ' ParseNominalCode use for their names.
        bank.NAME = Sage50FileLayout.ReadCp1252String(buffer, 9, 60).Trim()

        Return bank
    End Function

    ''' <summary>
    ''' Reads a named numeric range whose two bounds are stored as 8-character text, not binary
    ''' integers, so each bound is trimmed and parsed.
    ''' </summary>
    Friend Function ParseCategory(ByVal buffer() As Byte) As CategoryFunctions.Category
        Dim cat As New CategoryFunctions.Category
        Dim temp As String

        temp = Sage50FileLayout.ReadCp1252String(buffer, 70, 8).Trim
        ' A blank bound becomes 0. Anything else goes through Convert.ToInt32, which throws
        ' FormatException for non-numeric text and OverflowException beyond the Int32 range; for
        ' example "  4000  " trims to "4000" and gives 4000.
        If temp = String.Empty Then
            cat.HIGH = 0
        Else
            cat.HIGH = Convert.ToInt32(temp)
        End If

        ' LOW is read from 61, nine bytes before HIGH at 70, and gets the same blank-to-zero
        ' treatment. Nothing here enforces LOW <= HIGH.
        temp = Sage50FileLayout.ReadCp1252String(buffer, 61, 8).Trim
        If temp = String.Empty Then
            cat.LOW = 0
        Else
            cat.LOW = Convert.ToInt32(temp)
        End If

        cat.NAME = Sage50FileLayout.ReadCp1252String(buffer, 0, 60).Trim

        Return cat
    End Function

    ''' <summary>
    ''' The id comes from the caller. Exactly -1 throws InvalidRecordException before the buffer is
    ''' read, while any other value, other negatives included, is accepted as is.
    ''' </summary>
    Friend Function ParseCharityFund(ByVal buffer() As Byte, ByVal fundId As Integer) As CharityFundFunctions.CharityFund
        Dim cf As New CharityFundFunctions.CharityFund
        cf.FUNDID = fundId
        If cf.FUNDID = -1 Then Throw New InvalidRecordException(StringTable.GetString(-54333386))
        cf.DESCRIPTION = Sage50FileLayout.ReadCp1252String(buffer, 8, 63).Trim()
        Return cf
    End Function

    ''' <summary>
    ''' The ten category names are 60-byte fields on a 96-byte stride starting at 61: sales 61,
    ''' purchase 157, expense 253, up to taxation 925. Each index byte below sits 61 bytes after its
    ''' name, e.g. the sales name at 61 and SALES_INDEX at 122, or the expense name at 253 and
    ''' EXPENSE_INDEX at 314.
    ''' </summary>
    Friend Function ParseChartOfAccounts(ByVal buffer() As Byte) As ChartOfAccountsFunctions.ChartData
        Dim chart As New ChartOfAccountsFunctions.ChartData

        chart.CHART_NAME = Sage50FileLayout.ReadCp1252String(buffer, 0, 60).Trim
        chart.NAME_CAPITAL_RESERVES = Sage50FileLayout.ReadCp1252String(buffer, 829, 60).Trim
        chart.NAME_CURRENT_ASSETS = Sage50FileLayout.ReadCp1252String(buffer, 541, 60).Trim
        chart.NAME_CURRENT_LIABILITIES = Sage50FileLayout.ReadCp1252String(buffer, 637, 60).Trim
        chart.NAME_EXPENSE = Sage50FileLayout.ReadCp1252String(buffer, 253, 60).Trim
        chart.NAME_FIXED_ASSETS = Sage50FileLayout.ReadCp1252String(buffer, 445, 60).Trim
        chart.NAME_LONG_TERM_LIABILITIES = Sage50FileLayout.ReadCp1252String(buffer, 733, 60).Trim
        chart.NAME_OVERHEADS = Sage50FileLayout.ReadCp1252String(buffer, 349, 60).Trim
        chart.NAME_PURCHASE = Sage50FileLayout.ReadCp1252String(buffer, 157, 60).Trim
        chart.NAME_SALES = Sage50FileLayout.ReadCp1252String(buffer, 61, 60).Trim
        chart.NAME_TAXATION = Sage50FileLayout.ReadCp1252String(buffer, 925, 60).Trim
        chart.SALES_INDEX = buffer(122)
        chart.CAPITAL_RESERVES_INDEX = buffer(890)
        chart.CURRENT_ASSETS_INDEX = buffer(602)
        chart.CURRENT_LIABILITIES_INDEX = buffer(698)
        chart.EXPENSE_INDEX = buffer(314)
        chart.FIXED_ASSETS_INDEX = buffer(506)
        chart.LONG_TERM_LIABILITIES_INDEX = buffer(794)
        chart.OVERHEADS_INDEX = buffer(410)
        chart.PURCHASE_INDEX = buffer(218)
        ' If ReadOADate throws, the date falls back to 30 Dec 1899, the zero of the OLE Automation
        ' date scale, so a bad date never aborts the parse. The modify date below uses the same
        ' guard.
        Try
            chart.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(buffer, 1021)
        Catch
            chart.RECORD_CREATE_DATE = New Date(1899, 12, 30)
        End Try
        ' The two eight-byte dates at 1021 and 1029 are contiguous, and this Int16 follows
        ' directly at 1037; changing any of the three offsets means checking the other two.
        chart.RECORD_DELETED = Sage50FileLayout.ReadInt16(buffer, 1037)
        Try
            chart.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(buffer, 1029)
        Catch
            chart.RECORD_MODIFY_DATE = New Date(1899, 12, 30)
        End Try

        Return chart
    End Function

    ''' <summary>
    ''' The Int32 id occupies bytes 0 to 3, so the 8-byte reference starts at 4. The 60-byte
    ''' description starts at 13, one byte after the reference ends.
    ''' </summary>
    Friend Function ParseCostCode(ByVal buffer() As Byte) As CostCodeFunctions.CostCode
        Dim costCode As New CostCodeFunctions.CostCode

        costCode.Reference = Sage50FileLayout.ReadCp1252String(buffer, 4, 8).Trim
        costCode.Description = Sage50FileLayout.ReadCp1252String(buffer, 13, 60).Trim
        costCode.CostCodeID = Sage50FileLayout.ReadInt32(buffer, 0)
        Return costCode
    End Function

    ''' <summary>
    ''' The fields run in offset order: name 0 to 29, code 31 to 32, VAT format 34 to 133, and the
    ''' EU flag as an Int16 at 135. EU_MEMBER keeps the raw Int16 rather than a Boolean.
    ''' </summary>
    Friend Function ParseCountry(ByVal buffer() As Byte) As CountryFunctions.Country
        Dim country As New CountryFunctions.Country

        country.COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(buffer, 31, 2).Trim
        country.COUNTRY_NAME = Sage50FileLayout.ReadCp1252String(buffer, 0, 30).Trim
        country.EU_MEMBER = Sage50FileLayout.ReadInt16(buffer, 135)
        country.VAT_FORMAT = Sage50FileLayout.ReadCp1252String(buffer, 34, 100).Trim

        Return country
    End Function

    ''' <summary>
    ''' EXCHANGE_RATE is the raw eight-byte double at 39, stored without rounding. The three-byte
    ''' code at 31 and symbol at 35 are trimmed, so a two-character symbol padded with a space comes
    ''' back two characters long.
    ''' </summary>
    Friend Function ParseCurrency(ByVal buffer() As Byte) As CurrencyFunctions.Currency
        Dim curr As New CurrencyFunctions.Currency

        curr.CODE = Sage50FileLayout.ReadCp1252String(buffer, 31, 3).Trim
        curr.EXCHANGE_RATE = Sage50FileLayout.ReadDouble(buffer, 39)
        curr.NAME = Sage50FileLayout.ReadCp1252String(buffer, 0, 30).Trim
        curr.SYMBOL = Sage50FileLayout.ReadCp1252String(buffer, 35, 3).Trim

        Return curr
    End Function

    ''' <summary>
    ''' Unlike ParseSupplier and the other account parsers, which take the reference from the
    ''' caller, this one reads ACCOUNT_REF from the first eight bytes. It validates that value
    ''' before anything else, with the Chr(255) and StringTable test that throws
    ''' InvalidRecordException.
    ''' </summary>
    Friend Function ParseCustomer(ByVal buffer() As Byte) As CustomerFunctions.Customer
        Dim cust As New CustomerFunctions.Customer
        cust.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(buffer, 0, 8).Trim
        If cust.ACCOUNT_REF.Contains(Chr(255)) Or cust.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then Throw New InvalidRecordException(StringTable.GetString(-54333386))
        cust.ACCOUNT_ON_HOLD = buffer(1118)
        cust.ACCOUNT_STATUS = Sage50FileLayout.ReadInt16(buffer, 1687)
        ' Invoice and delivery address lines each take 60 bytes on a 61-byte stride: ADDRESS_1 at
        ' 70 through ADDRESS_5 at 314, and DEL_ADDRESS_1 at 529 through DEL_ADDRESS_5 at 773.
        ' ParseSupplier uses the same invoice-address offsets.
        cust.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(buffer, 70, 60).Trim
        cust.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(buffer, 131, 60).Trim
        cust.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(buffer, 192, 60).Trim
        cust.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(buffer, 253, 60).Trim
        cust.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(buffer, 314, 60).Trim
        cust.BALANCE = Sage50FileLayout.ReadDouble(buffer, 3752)
        cust.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(buffer, 927, 30).Trim
        cust.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(buffer, 958, 30).Trim
        cust.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(buffer, 989, 30).Trim
        cust.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(buffer, 375, 30).Trim
        cust.COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(buffer, 2622, 2).Trim
        cust.CREDIT_LIMIT = Sage50FileLayout.ReadDouble(buffer, 1627)
        ' CURRENCY, DISCOUNT_TYPE, ACCOUNT_ON_HOLD and OVERRIDE_PRODUCT_TAX are the adjacent
        ' single bytes 1116 to 1119, stored raw.
        cust.CURRENCY = buffer(1116)
        cust.DEF_NOM_CODE = Sage50FileLayout.ReadCp1252String(buffer, 1051, 8).Trim
        cust.DEF_TAX_CODE = Sage50FileLayout.ReadInt16(buffer, 1673)
        cust.DEL_NAME = Sage50FileLayout.ReadCp1252String(buffer, 468, 60).Trim
        cust.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(buffer, 529, 60).Trim
        cust.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(buffer, 590, 60).Trim
        cust.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(buffer, 651, 60).Trim
        cust.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(buffer, 712, 60).Trim
        cust.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(buffer, 773, 60).Trim
        cust.DEPT_NUMBER = Sage50FileLayout.ReadInt16(buffer, 1671)
        cust.DISCOUNT_RATE = Sage50FileLayout.ReadDouble(buffer, 1659)
        cust.DISCOUNT_TYPE = buffer(1117)
        cust.E_MAIL = Sage50FileLayout.ReadCp1252String(buffer, 1693, 255).Trim
        cust.E_MAIL2 = Sage50FileLayout.ReadCp1252String(buffer, 3162, 255).Trim
        cust.E_MAIL3 = Sage50FileLayout.ReadCp1252String(buffer, 3418, 255).Trim
        ' FIRST_HEADER and LAST_HEADER are the Int32 values at 4108 and 4112, stored as read.
        ' ParseSupplier reads them from the same offsets.
        cust.FIRST_HEADER = Sage50FileLayout.ReadInt32(buffer, 4108)
        cust.INACTIVE_FLAG = buffer(3751)
        cust.LAST_HEADER = Sage50FileLayout.ReadInt32(buffer, 4112)
        cust.NAME = Sage50FileLayout.ReadCp1252String(buffer, 9, 60).Trim
        cust.OVERRIDE_PRODUCT_NOMINAL = buffer(2641)
        cust.OVERRIDE_PRODUCT_TAX = buffer(1119)
        cust.PAYMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(buffer, 1667)
        cust.PRICE_LIST_REF = Sage50FileLayout.ReadCp1252String(buffer, 2598, 8).Trim
        ' Guarded as in ParseChartOfAccounts: an unreadable create or modify date becomes 30 Dec
        ' 1899 instead of failing the whole customer.
        Try
            cust.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(buffer, 4246)
        Catch
            cust.RECORD_CREATE_DATE = New Date(1899, 12, 30)
        End Try
        Try
            cust.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(buffer, 4254)
        Catch
            cust.RECORD_MODIFY_DATE = New Date(1899, 12, 30)
        End Try
        cust.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(buffer, 1619)
        cust.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(buffer, 1669)
        cust.TELEPHONE = Sage50FileLayout.ReadCp1252String(buffer, 406, 30).Trim
        cust.TELEPHONE_2 = Sage50FileLayout.ReadCp1252String(buffer, 2205, 30).Trim
        cust.VAT_REG_NUMBER = Sage50FileLayout.ReadCp1252String(buffer, 1060, 20).Trim
        cust.WWW = Sage50FileLayout.ReadCp1252String(buffer, 1949, 255).Trim
        ' Extended properties:
        cust.ACCOUNT_MANAGER = Sage50FileLayout.ReadCp1252String(buffer, 2500, 60).Trim
        cust.CREDIT_LIMIT = Sage50FileLayout.ReadDouble(buffer, 1627)
        ' The four twelve-month series are eight-byte doubles on an 8-byte stride: INVOICE from
        ' 3772, CREDIT from 3884, PAYMENT from 3996 and RECEIPT from 4124. Month n of a series
        ' sits at base + (n - 1) * 8, so CREDIT_MTH12 is at 3884 + 88 = 3972.
        cust.CREDIT_MTH1 = Sage50FileLayout.ReadDouble(buffer, 3884)
        cust.CREDIT_MTH2 = Sage50FileLayout.ReadDouble(buffer, 3892)
        cust.CREDIT_MTH3 = Sage50FileLayout.ReadDouble(buffer, 3900)
        cust.CREDIT_MTH4 = Sage50FileLayout.ReadDouble(buffer, 3908)
        cust.CREDIT_MTH5 = Sage50FileLayout.ReadDouble(buffer, 3916)
        cust.CREDIT_MTH6 = Sage50FileLayout.ReadDouble(buffer, 3924)
        cust.CREDIT_MTH7 = Sage50FileLayout.ReadDouble(buffer, 3932)
        cust.CREDIT_MTH8 = Sage50FileLayout.ReadDouble(buffer, 3940)
        cust.CREDIT_MTH9 = Sage50FileLayout.ReadDouble(buffer, 3948)
        cust.CREDIT_MTH10 = Sage50FileLayout.ReadDouble(buffer, 3956)
        cust.CREDIT_MTH11 = Sage50FileLayout.ReadDouble(buffer, 3964)
        cust.CREDIT_MTH12 = Sage50FileLayout.ReadDouble(buffer, 3972)
        cust.CREDIT_POSITION = Sage50FileLayout.ReadInt16(buffer, 2625)
        cust.INVOICE_MTH1 = Sage50FileLayout.ReadDouble(buffer, 3772)
        cust.INVOICE_MTH2 = Sage50FileLayout.ReadDouble(buffer, 3780)
        cust.INVOICE_MTH3 = Sage50FileLayout.ReadDouble(buffer, 3788)
        cust.INVOICE_MTH4 = Sage50FileLayout.ReadDouble(buffer, 3796)
        cust.INVOICE_MTH5 = Sage50FileLayout.ReadDouble(buffer, 3804)
        cust.INVOICE_MTH6 = Sage50FileLayout.ReadDouble(buffer, 3812)
        cust.INVOICE_MTH7 = Sage50FileLayout.ReadDouble(buffer, 3820)
        cust.INVOICE_MTH8 = Sage50FileLayout.ReadDouble(buffer, 3828)
        cust.INVOICE_MTH9 = Sage50FileLayout.ReadDouble(buffer, 3836)
        cust.INVOICE_MTH10 = Sage50FileLayout.ReadDouble(buffer, 3844)
        cust.INVOICE_MTH11 = Sage50FileLayout.ReadDouble(buffer, 3852)
        cust.INVOICE_MTH12 = Sage50FileLayout.ReadDouble(buffer, 3860)
        cust.PAYMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(buffer, 1667)
        cust.PAYMENT_MTH1 = Sage50FileLayout.ReadDouble(buffer, 3996)
        cust.PAYMENT_MTH2 = Sage50FileLayout.ReadDouble(buffer, 4004)
        cust.PAYMENT_MTH3 = Sage50FileLayout.ReadDouble(buffer, 4012)
        cust.PAYMENT_MTH4 = Sage50FileLayout.ReadDouble(buffer, 4020)
        cust.PAYMENT_MTH5 = Sage50FileLayout.ReadDouble(buffer, 4028)
        cust.PAYMENT_MTH6 = Sage50FileLayout.ReadDouble(buffer, 4036)
        cust.PAYMENT_MTH7 = Sage50FileLayout.ReadDouble(buffer, 4044)
        cust.PAYMENT_MTH8 = Sage50FileLayout.ReadDouble(buffer, 4052)
        cust.PAYMENT_MTH9 = Sage50FileLayout.ReadDouble(buffer, 4060)
        cust.PAYMENT_MTH10 = Sage50FileLayout.ReadDouble(buffer, 4068)
        cust.PAYMENT_MTH11 = Sage50FileLayout.ReadDouble(buffer, 4076)
        cust.PAYMENT_MTH12 = Sage50FileLayout.ReadDouble(buffer, 4084)
        cust.RECEIPT_MTH1 = Sage50FileLayout.ReadDouble(buffer, 4124)
        cust.RECEIPT_MTH2 = Sage50FileLayout.ReadDouble(buffer, 4132)
        cust.RECEIPT_MTH3 = Sage50FileLayout.ReadDouble(buffer, 4140)
        cust.RECEIPT_MTH4 = Sage50FileLayout.ReadDouble(buffer, 4148)
        cust.RECEIPT_MTH5 = Sage50FileLayout.ReadDouble(buffer, 4156)
        cust.RECEIPT_MTH6 = Sage50FileLayout.ReadDouble(buffer, 4164)
        cust.RECEIPT_MTH7 = Sage50FileLayout.ReadDouble(buffer, 4172)
        cust.RECEIPT_MTH8 = Sage50FileLayout.ReadDouble(buffer, 4180)
        cust.RECEIPT_MTH9 = Sage50FileLayout.ReadDouble(buffer, 4188)
        cust.RECEIPT_MTH10 = Sage50FileLayout.ReadDouble(buffer, 4196)
        cust.RECEIPT_MTH11 = Sage50FileLayout.ReadDouble(buffer, 4204)
        cust.RECEIPT_MTH12 = Sage50FileLayout.ReadDouble(buffer, 4212)
        cust.SALES_REP = Sage50FileLayout.ReadCp1252String(buffer, 2439, 60).Trim
        cust.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(buffer, 1669)
        ' new values:
        cust.new_ACCOUNT_REF = cust.ACCOUNT_REF
        cust.new_NAME = cust.NAME
        cust.new_INACTIVE_FLAG = cust.INACTIVE_FLAG

        ' mark as loaded:
        cust.fullyLoaded = True
        Return cust
    End Function

    ''' <summary>
    ''' The department name at 4 comes before its 8-byte reference at 65. new_DEPT_REF starts as a
    ''' copy of the reference, as the new_* fields do in the account parsers.
    ''' </summary>
    Friend Function ParseDepartment(ByVal buffer() As Byte) As DepartmentFunctions.DepartmentCode
        Dim dep As New DepartmentFunctions.DepartmentCode

        dep.NAME = Sage50FileLayout.ReadCp1252String(buffer, 4, 60).Trim
        dep.DEPT_REF = Sage50FileLayout.ReadCp1252String(buffer, 65, 8).Trim
        ' set new values:
        dep.new_DEPT_REF = dep.DEPT_REF

        Return dep
    End Function

    ''' <summary>
    ''' Keeps the signed values as stored alongside display copies that are made positive and
    ''' rounded to two places. The nominal reference is not in the buffer and comes from the caller.
    ''' </summary>
    Friend Function ParseFinancialBudget(ByVal buffer() As Byte, ByVal nomCode As String) As FinancialBudgetFunctions.FinancialBudget
        Dim budget As New FinancialBudgetFunctions.FinancialBudget

        budget.PersistedActual = Sage50FileLayout.ReadDouble(buffer, 25)
        budget.PersistedBudget = Sage50FileLayout.ReadDouble(buffer, 15)
        budget.DepartmentID = Sage50FileLayout.ReadInt32(buffer, 9)
        budget.NomCategory = buffer(41)
        budget.NominalRefn = nomCode
        budget.Period = Sage50FileLayout.ReadInt16(buffer, 23)
        budget.Year = Sage50FileLayout.ReadInt16(buffer, 13)
        ' Math.Abs runs before Math.Round, so only magnitudes are rounded: a PersistedActual of
        ' -250.456 gives an Actual of 250.46 while PersistedActual keeps -250.456. Math.Round with
        ' no mode argument rounds exact midpoints to the even neighbour.
        budget.Actual = Math.Abs(budget.PersistedActual)
        budget.Budget = Math.Abs(budget.PersistedBudget)
        budget.Actual = Math.Round(budget.Actual, 2)
        budget.Budget = Math.Round(budget.Budget, 2)

        Return budget
    End Function

    ''' <summary>
    ''' Reads one goods received line. Quantities are doubles on an 8-byte stride from 138: amount
    ''' 138, ordered 146, to deliver 154, received 162, balance 170. The reference passed in is
    ''' later replaced by one built from the note's own numbers.
    ''' </summary>
    Friend Function ParseGoodsReceivedNote(ByVal reference As String, ByVal buffer() As Byte, ByVal fullLoad As Boolean) As GoodsNoteFunctions.GoodsReceivedNote
        Dim note As New GoodsNoteFunctions.GoodsReceivedNote

        ' Stored here but overwritten before return. The new value is ORDER_NO padded to 7 digits,
        ' GOODS_NO padded to 8 and ITEM_NO - 1 padded to 8; order 42, goods 3, item 5 gives
        ' "0000042" & "00000003" & "00000004". PadLeft never truncates, so longer numbers widen
        ' the key, and ITEM_NO 0 yields "000000-1".
        note.REFERENCE = reference
        note.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(buffer, 12, 8).Trim
        note.GOODS_NO = Sage50FileLayout.ReadInt32(buffer, 4)
        note.GRN_NEXT = Sage50FileLayout.ReadInt32(buffer, 178)
        note.GRN_PREV = Sage50FileLayout.ReadInt32(buffer, 182)
        note.ITEM_NO = Sage50FileLayout.ReadInt32(buffer, 8)
        note.ORDER_NO = Sage50FileLayout.ReadInt32(buffer, 0)
        note.POP_ITEM_NO = Sage50FileLayout.ReadUInt16(buffer, 21)
        ' POSTED_DATE uses ReadDate, a different reader from the record dates, and also falls back
        ' to 30 Dec 1899 if it throws.
        Try
            note.POSTED_DATE = Sage50FileLayout.ReadDate(buffer, 136)
        Catch
            note.POSTED_DATE = New Date(1899, 12, 30)
        End Try
        note.QTY_AMOUNT = Sage50FileLayout.ReadDouble(buffer, 138)
        note.QTY_BALANCE = Sage50FileLayout.ReadDouble(buffer, 170)
        note.QTY_ORDERED = Sage50FileLayout.ReadDouble(buffer, 146)
        note.QTY_RECEIVED = Sage50FileLayout.ReadDouble(buffer, 162)
        note.QTY_TO_DELIVER = Sage50FileLayout.ReadDouble(buffer, 154)
        note.STOCK_CODE = Sage50FileLayout.ReadCp1252String(buffer, 23, 30).Trim
        note.STOCK_DESC = Sage50FileLayout.ReadCp1252String(buffer, 54, 60).Trim
        note.SUPPLIER_GRN = Sage50FileLayout.ReadCp1252String(buffer, 115, 20).Trim
        Try
            note.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(buffer, 206)
        Catch
            note.RECORD_CREATE_DATE = New Date(1899, 12, 30)
        End Try
        Try
            note.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(buffer, 214)
        Catch
            note.RECORD_MODIFY_DATE = New Date(1899, 12, 30)
        End Try

        ' update our reference number (or set it, if it wasn't):
        note.REFERENCE = CStr(note.ORDER_NO).PadLeft(7, "0"c) &
            CStr(note.GOODS_NO).PadLeft(8, "0"c) &
            CStr(note.ITEM_NO - 1).PadLeft(8, "0"c)

        Return note
    End Function

    ''' <summary>
    ''' Builds a transaction header. The account reference comes from the caller and every amount is
    ''' a raw double. The type byte at 0 is mapped to a type and display name through
    ''' HeaderData.sdoIntegerToType. The modify date read here has no Try guard, so an unreadable
    ''' value propagates to the caller.
    ''' </summary>
    Friend Function ParseHeader(ByVal reference As String, ByVal buffer() As Byte) As HeaderData
        Dim data As New HeaderData
        data.ACCOUNT_REF = reference
        data.AMOUNT_PAID = Sage50FileLayout.ReadDouble(buffer, 168)
        data.BANK_CODE = Sage50FileLayout.ReadCp1252String(buffer, 10, 8).Trim
        data.DATE = Sage50FileLayout.ReadDate(buffer, 148)
        data.DATE_DUE = Sage50FileLayout.ReadDate(buffer, 241)
        data.DELETED_FLAG = Sage50FileLayout.ReadInt16(buffer, 236)
        data.DETAILS = Sage50FileLayout.ReadCp1252String(buffer, 50, 60).Trim
        data.FIRST_SPLIT = Sage50FileLayout.ReadInt32(buffer, 204)
        data.FOREIGN_AMOUNT_PAID = Sage50FileLayout.ReadDouble(buffer, 192)
        data.FOREIGN_NET_AMOUNT = Sage50FileLayout.ReadDouble(buffer, 176)
        data.FOREIGN_RATE = Sage50FileLayout.ReadDouble(buffer, 345)
        data.FOREIGN_TAX_AMOUNT = Sage50FileLayout.ReadDouble(buffer, 184)
        data.INV_REF = Sage50FileLayout.ReadCp1252String(buffer, 19, 30).Trim
        data.ISP_REFERENCE = Sage50FileLayout.ReadInt32(buffer, 585)
        data.NET_AMOUNT = Sage50FileLayout.ReadDouble(buffer, 152)
        data.NEXT_ACCOUNT = Sage50FileLayout.ReadInt32(buffer, 216)
        data.NEXT_BANK = Sage50FileLayout.ReadInt32(buffer, 224)
        data.PREV_ACCOUNT = Sage50FileLayout.ReadInt32(buffer, 220)
        data.PREV_BANK = Sage50FileLayout.ReadInt32(buffer, 228)
        data.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(buffer, 679)
        data.TAX_AMOUNT = Sage50FileLayout.ReadDouble(buffer, 160)
        data.UNIQUE_REF = Sage50FileLayout.ReadInt32(buffer, 200)
        data.username = Sage50FileLayout.ReadCp1252String(buffer, 115, 32).Trim
        data.typeAsSdoInteger = buffer(0)
        ' See if it's a known type...then we'll get a name along with it:
        Dim ltype As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(data.typeAsSdoInteger)
        data.type = ltype.type
        data.typeName = ltype.name
        ' Outstanding is net plus tax minus paid, e.g. 100 + 20 - 50 = 70. The foreign figure
        ' repeats this with the foreign columns, and neither figure is rounded.
        data.outstandingAmount = data.NET_AMOUNT + data.TAX_AMOUNT - data.AMOUNT_PAID
        data.outstandingAmountForeign = data.FOREIGN_NET_AMOUNT + data.FOREIGN_TAX_AMOUNT - data.FOREIGN_AMOUNT_PAID
        ' This value depends on the machine clock at parse time and starts as fractional
        ' TotalDays. A DATE at midnight ten days ago, parsed at noon, gives 10.5 before any
        ' conversion by the field's type, and parsing the same record later gives a larger value.
        data.numberOfDaysOutstanding = (Date.Now - data.DATE).TotalDays
        Return data
    End Function

    ''' <summary>
    ''' Fills an invoice header from one record. The invoice number comes from the caller and is
    ''' stored in both INVOICE_NUMBER and INVOICE_NUMBER_FOR_INVOICES. forInvoiceLoad decides
    ''' whether line items are loaded here or left to the caller.
    ''' </summary>
    Friend Function ParseSalesInvoice(ByVal invoiceNumberInt As Integer, ByVal buffer() As Byte, ByVal forInvoiceLoad As Boolean) As SalesInvoiceFunctions.Invoice
        Dim invoice As New SalesInvoiceFunctions.Invoice
        invoice.INVOICE_NUMBER = invoiceNumberInt
        invoice.INVOICE_NUMBER_FOR_INVOICES = invoiceNumberInt
        invoice.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(buffer, 4, 8).Trim
        ' Address, delivery name and delivery address form one run of 60-byte slots on a 61-byte
        ' stride: ADDRESS_1 74 to ADDRESS_5 318, DELIVERY_NAME 379, then DEL_ADDRESS_1 440 to
        ' DEL_ADDRESS_5 684. ParsePurchaseOrder and ParseSalesOrder read the same slots.
        invoice.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(buffer, 74, 60).Trim
        invoice.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(buffer, 135, 60).Trim
        invoice.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(buffer, 196, 60).Trim
        invoice.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(buffer, 257, 60).Trim
        invoice.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(buffer, 318, 60).Trim
        invoice.AMOUNT_PREPAID = Sage50FileLayout.ReadDouble(buffer, 1277)
        invoice.BANK_CODE = Sage50FileLayout.ReadCp1252String(buffer, 1171, 8).Trim
        invoice.BASE_AMOUNT_PAID = Sage50FileLayout.ReadDouble(buffer, 1333)
        invoice.BASE_CARR_NET = Sage50FileLayout.ReadDouble(buffer, 1341)
        invoice.BASE_CARR_TAX = Sage50FileLayout.ReadDouble(buffer, 1349)
        invoice.BASE_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(buffer, 1785)
        invoice.BASE_SETT_DISC_RATE = Sage50FileLayout.ReadDouble(buffer, 1325)
        ' The BASE_* doubles form a contiguous 8-byte block: net 1309, tax 1317, settlement rate
        ' 1325, amount paid 1333, carriage net 1341 and carriage tax 1349. Both order parsers use
        ' the same offsets.
        invoice.BASE_TOT_NET = Sage50FileLayout.ReadDouble(buffer, 1309)
        invoice.BASE_TOT_TAX = Sage50FileLayout.ReadDouble(buffer, 1317)
        invoice.CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(buffer, 1373)
        invoice.CARR_NET = Sage50FileLayout.ReadDouble(buffer, 1285)
        invoice.CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(buffer, 1162, 8).Trim
        invoice.CARR_TAX = Sage50FileLayout.ReadDouble(buffer, 1293)
        invoice.CARR_TAX_CODE = Sage50FileLayout.ReadInt16(buffer, 1371)
        invoice.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(buffer, 745, 30).Trim
        invoice.CURRENCYID = buffer(1420)
        invoice.CUST_DISC_RATE = Sage50FileLayout.ReadDouble(buffer, 1301)
        invoice.CUST_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(buffer, 856, 60).Trim
        invoice.CUST_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(buffer, 917, 30).Trim
        invoice.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(buffer, 440, 60).Trim
        invoice.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(buffer, 501, 60).Trim
        invoice.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(buffer, 562, 60).Trim
        invoice.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(buffer, 623, 60).Trim
        invoice.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(buffer, 684, 60).Trim
        invoice.DELETED_FLAG = Sage50FileLayout.ReadInt16(buffer, 1458)
        invoice.DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(buffer, 379, 60).Trim
        invoice.DISCOUNT_COMMENT1 = Sage50FileLayout.ReadCp1252String(buffer, 1663, 60).Trim
        invoice.DISCOUNT_COMMENT2 = Sage50FileLayout.ReadCp1252String(buffer, 1724, 60).Trim
        ' INVOICE_TYPE_CODE, DISCOUNT_TYPE and PAYMENT_TYPE are the adjacent raw bytes 1250 to
        ' 1252, as in both order parsers.
        invoice.DISCOUNT_TYPE = buffer(1251)
        invoice.EURO_GROSS = Sage50FileLayout.ReadDouble(buffer, 1422)
        invoice.EURO_RATE = Sage50FileLayout.ReadDouble(buffer, 1430)
        invoice.EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(buffer, 1454)
        invoice.FIRST_ITEM = Sage50FileLayout.ReadInt32(buffer, 1383)
        invoice.FOREIGN_GROSS = Sage50FileLayout.ReadDouble(buffer, 1438)
        invoice.FOREIGN_RATE = Sage50FileLayout.ReadDouble(buffer, 1446)
        invoice.GDN_NUMBER = Sage50FileLayout.ReadInt32(buffer, 1939)
        invoice.GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(buffer, 1377)
        invoice.INVOICE_DATE = Sage50FileLayout.ReadDate(buffer, 1365)
        invoice.INVOICE_TYPE_CODE = buffer(1250)
        invoice.ITEMS_NET = Sage50FileLayout.ReadDouble(buffer, 1253)
        invoice.ITEMS_TAX = Sage50FileLayout.ReadDouble(buffer, 1261)
        invoice.LAST_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(buffer, 1538)
        invoice.NAME = Sage50FileLayout.ReadCp1252String(buffer, 13, 60).Trim
        invoice.NETVALUE_DESCRIPTION = Sage50FileLayout.ReadCp1252String(buffer, 1602, 60).Trim
        invoice.NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(buffer, 1586)
        invoice.NETVALUE_DISCOUNT_PERCENT = Sage50FileLayout.ReadDouble(buffer, 1594)
        invoice.NOTES_1 = Sage50FileLayout.ReadCp1252String(buffer, 948, 60).Trim
        invoice.NOTES_2 = Sage50FileLayout.ReadCp1252String(buffer, 1009, 60).Trim
        invoice.NOTES_3 = Sage50FileLayout.ReadCp1252String(buffer, 1070, 60).Trim
        invoice.ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(buffer, 787, 7).Trim
        invoice.PAYMENT_REF = Sage50FileLayout.ReadCp1252String(buffer, 1131, 30).Trim
        invoice.PAYMENT_TAX_CODE = Sage50FileLayout.ReadInt16(buffer, 1526)
        invoice.PAYMENT_TYPE = buffer(1252)
        ' PRINTED_CODE, POSTED_CODE and STATUS are the consecutive bytes 2036, 2037 and 2038.
        invoice.POSTED_CODE = buffer(2037)
        invoice.PRINTED_CODE = buffer(2036)
        ' As in ParseCustomer, a failing record date becomes 30 Dec 1899 rather than aborting the
        ' invoice.
        Try
            invoice.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(buffer, 2057)
        Catch
            invoice.RECORD_CREATE_DATE = New Date(1899, 12, 30)
        End Try
        Try
            invoice.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(buffer, 2065)
        Catch
            invoice.RECORD_MODIFY_DATE = New Date(1899, 12, 30)
        End Try
        invoice.SEND_VIA_EMAIL = buffer(1574)
        invoice.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(buffer, 1269)
        invoice.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(buffer, 1367)
        invoice.STATUS = buffer(2038)
        invoice.TAKEN_BY = Sage50FileLayout.ReadCp1252String(buffer, 795, 60).Trim
        invoice.UNALLOCATED_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(buffer, 1530)

        ' If this is *not* an invoice load (i.e., line items are being loaded from within a transaction load),
        '   then the invoice's line items collection gets created here:
        If forInvoiceLoad = False Then invoice.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(invoice, Nothing)
        ' When forInvoiceLoad is False, line items come from loadLineItemsForLedgerDocument, which
        ' is given this invoice after every header field above is set; that call has to stay after
        ' the reads. With forInvoiceLoad True, lineItems is left as the new Invoice had it.
        Return invoice
    End Function

    ''' <summary>
    ''' Turns one line-item record into a LineItem tagged with the document type the caller
    ''' supplies. That type decides whether QTY_INVOICED is read, and every item returned here is
    ''' marked existsInAccounts.
    ''' </summary>
    Friend Function ParseLineItem(dataBuffer() As Byte, documentType As LedgerDocumentFunctions.SageDocumentType) As LineItemFunctions.LineItem
        Dim lineItem As New LineItemFunctions.LineItem

        ' -- First, mark our sage document type:
        lineItem.documentType = documentType

        ' -- Now, load 'er up:
        lineItem.ADD_DISC_RATE = Sage50FileLayout.ReadDouble(dataBuffer, 348)
        ' From 316 the record holds a run of doubles on an 8-byte stride: TAX_RATE 316,
        ' FULL_NET_AMOUNT 324, NET_AMOUNT 332, TAX_AMOUNT 340, ADD_DISC_RATE 348, BASE_FULL_NET
        ' 356, BASE_NET 364 and BASE_TAX 372.
        lineItem.BASE_FULL_NET = Sage50FileLayout.ReadDouble(dataBuffer, 356)
        lineItem.BASE_NET = Sage50FileLayout.ReadDouble(dataBuffer, 364)
        lineItem.BASE_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(dataBuffer, 556)
        lineItem.BASE_TAX = Sage50FileLayout.ReadDouble(dataBuffer, 372)
        lineItem.COMMENT_1 = Sage50FileLayout.ReadCp1252String(dataBuffer, 92, 60).Trim
        lineItem.COMMENT_2 = Sage50FileLayout.ReadCp1252String(dataBuffer, 153, 60).Trim
        lineItem.COST_CODE_ID = Sage50FileLayout.ReadInt32(dataBuffer, 510)
        lineItem.DELIVERY_DATE = Sage50FileLayout.ReadDate(dataBuffer, 287)
        lineItem.DEPT_NUMBER = Sage50FileLayout.ReadInt16(dataBuffer, 390)
        lineItem.DESCRIPTION = Sage50FileLayout.ReadCp1252String(dataBuffer, 31, 60).Trim
        lineItem.DISCOUNT_AMOUNT = Sage50FileLayout.ReadDouble(dataBuffer, 279)
        lineItem.DISCOUNT_RATE = Sage50FileLayout.ReadDouble(dataBuffer, 271)
        lineItem.DUE_DATE = Sage50FileLayout.ReadDate(dataBuffer, 538)
        lineItem.EXT_ORDER_LINE_REF = Sage50FileLayout.ReadInt32(dataBuffer, 502)
        lineItem.EXT_ORDER_REF = Sage50FileLayout.ReadCp1252String(dataBuffer, 471, 30).Trim
        lineItem.FULL_NET_AMOUNT = Sage50FileLayout.ReadDouble(dataBuffer, 324)
        lineItem.FUND_NUMBER = Sage50FileLayout.ReadInt32(dataBuffer, 534)
        lineItem.INVOICE_NUMBER = Sage50FileLayout.ReadInt32(dataBuffer, 305)
        lineItem.ITEM_NUMBER = Sage50FileLayout.ReadInt16(dataBuffer, 309)
        lineItem.ITEMID = Sage50FileLayout.ReadInt32(dataBuffer, 540)
        lineItem.JOB_REFERENCE = Sage50FileLayout.ReadCp1252String(dataBuffer, 402, 60).Trim
        lineItem.NET_AMOUNT = Sage50FileLayout.ReadDouble(dataBuffer, 332)
        lineItem.NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(dataBuffer, 544)
        lineItem.NEXT_ITEM = Sage50FileLayout.ReadInt32(dataBuffer, 398)
        lineItem.NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(dataBuffer, 380, 8).Trim
        ' OFFSET is the Int32 at 312. It is also the value handed to getServiceItemText before
        ' returning.
        lineItem.OFFSET = Sage50FileLayout.ReadInt32(dataBuffer, 312)
        lineItem.PREV_ITEM = Sage50FileLayout.ReadInt32(dataBuffer, 394)
        lineItem.PROJECT_ID = Sage50FileLayout.ReadInt32(dataBuffer, 506)
        ' Quantities likewise step by 8 from QTY_ORDER at 223: allocated 231, delivered 239,
        ' despatch 247. UNIT_PRICE follows at 255.
        lineItem.QTY_ALLOCATED = Sage50FileLayout.ReadDouble(dataBuffer, 231)
        lineItem.QTY_DELIVERED = Sage50FileLayout.ReadDouble(dataBuffer, 239)
        lineItem.QTY_DESPATCH = Sage50FileLayout.ReadDouble(dataBuffer, 247)
        lineItem.QTY_INTRASTAT_CONFIRMED = Sage50FileLayout.ReadDouble(dataBuffer, 289)
        ' QTY_INVOICED is read only for purchase orders. For any other document type it keeps
        ' whatever the new LineItem started with.
        If documentType = LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER Then
            lineItem.QTY_INVOICED = Sage50FileLayout.ReadDouble(dataBuffer, 463)
        End If
        lineItem.QTY_ORDER = Sage50FileLayout.ReadDouble(dataBuffer, 223)
        lineItem.SERVICE_FLAG = dataBuffer(311)
        lineItem.SERVICE_ITEM_LINES = Sage50FileLayout.ReadInt32(dataBuffer, 287)
        lineItem.STOCK_CODE = Sage50FileLayout.ReadCp1252String(dataBuffer, 0, 30).Trim
        lineItem.TAX_AMOUNT = Sage50FileLayout.ReadDouble(dataBuffer, 340)
        lineItem.TAX_CODE = Sage50FileLayout.ReadInt16(dataBuffer, 392)
        lineItem.TAX_FLAG = dataBuffer(389)
        lineItem.TAX_RATE = Sage50FileLayout.ReadDouble(dataBuffer, 316)
        lineItem.UNIT_OF_SALE = Sage50FileLayout.ReadCp1252String(dataBuffer, 214, 8).Trim
        lineItem.UNIT_PRICE = Sage50FileLayout.ReadDouble(dataBuffer, 255)

        ' Check for service items, and insert the text of same (if applicable):
        If lineItem.OFFSET > 0 Then lineItem.serviceItemText = LineItemFunctions.LineItem.getServiceItemText(lineItem.OFFSET)

        ' Get our gross amount:
        lineItem.grossAmount = Math.Round(lineItem.NET_AMOUNT + lineItem.TAX_AMOUNT, 2)

        ' And finally, set our existsInAccounts flag:
        lineItem.existsInAccounts = True

        ' Before returning, service text is fetched only when OFFSET is positive; zero or a
        ' negative value skips the call. grossAmount is NET_AMOUNT + TAX_AMOUNT rounded to two
        ' places, e.g. 10.004 + 2.003 = 12.007 gives 12.01. existsInAccounts is set True on every
        ' item parsed here.
        Return lineItem
    End Function

    ''' <summary>
    ''' Builds a nominal account from the reference the caller supplies plus one record. For
    ''' bank-type accounts it also fetches the matching bank record, using the same reference and
    ''' the connection mode opt.
    ''' </summary>
    Friend Function ParseNominalCode(ByVal buffer() As Byte, ByVal nominalCode As String, opt As ZenneRo.Constants.ConnectionMode) As NominalFunctions.NominalCode
        Dim nomCode As New NominalFunctions.NominalCode

        nomCode.ACCOUNT_REF = nominalCode
        If nomCode.ACCOUNT_REF.Contains(Chr(255)) Or nomCode.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then Throw New InvalidRecordException(StringTable.GetString(-54333386))
        nomCode.ACCOUNT_TYPE = buffer(91)
        nomCode.BALANCE = Sage50FileLayout.ReadDouble(buffer, 679)
        ' Balances, credits and debits are three blocks of fourteen doubles each (brought forward,
        ' twelve months, future), 112 bytes apart: BALANCE_BF 687, CREDIT_BF 799, DEBIT_BF 911.
        ' Month n sits at block base + 8 * n, so DEBIT_MTH3 is at 911 + 24 = 935. BALANCE itself
        ' is the double just before, at 679.
        nomCode.BALANCE_BF = Sage50FileLayout.ReadDouble(buffer, 687)
        nomCode.BALANCE_MTH1 = Sage50FileLayout.ReadDouble(buffer, 695)
        nomCode.BALANCE_MTH2 = Sage50FileLayout.ReadDouble(buffer, 703)
        nomCode.BALANCE_MTH3 = Sage50FileLayout.ReadDouble(buffer, 711)
        nomCode.BALANCE_MTH4 = Sage50FileLayout.ReadDouble(buffer, 719)
        nomCode.BALANCE_MTH5 = Sage50FileLayout.ReadDouble(buffer, 727)
        nomCode.BALANCE_MTH6 = Sage50FileLayout.ReadDouble(buffer, 735)
        nomCode.BALANCE_MTH7 = Sage50FileLayout.ReadDouble(buffer, 743)
        nomCode.BALANCE_MTH8 = Sage50FileLayout.ReadDouble(buffer, 751)
        nomCode.BALANCE_MTH9 = Sage50FileLayout.ReadDouble(buffer, 759)
        nomCode.BALANCE_MTH10 = Sage50FileLayout.ReadDouble(buffer, 767)
        nomCode.BALANCE_MTH11 = Sage50FileLayout.ReadDouble(buffer, 775)
        nomCode.BALANCE_MTH12 = Sage50FileLayout.ReadDouble(buffer, 783)
        nomCode.BALANCE_FUTURE = Sage50FileLayout.ReadDouble(buffer, 791)
        nomCode.CREDIT_BF = Sage50FileLayout.ReadDouble(buffer, 799)
        nomCode.CREDIT_MTH1 = Sage50FileLayout.ReadDouble(buffer, 807)
        nomCode.CREDIT_MTH2 = Sage50FileLayout.ReadDouble(buffer, 815)
        nomCode.CREDIT_MTH3 = Sage50FileLayout.ReadDouble(buffer, 823)
        nomCode.CREDIT_MTH4 = Sage50FileLayout.ReadDouble(buffer, 831)
        nomCode.CREDIT_MTH5 = Sage50FileLayout.ReadDouble(buffer, 839)
        nomCode.CREDIT_MTH6 = Sage50FileLayout.ReadDouble(buffer, 847)
        nomCode.CREDIT_MTH7 = Sage50FileLayout.ReadDouble(buffer, 855)
        nomCode.CREDIT_MTH8 = Sage50FileLayout.ReadDouble(buffer, 863)
        nomCode.CREDIT_MTH9 = Sage50FileLayout.ReadDouble(buffer, 871)
        nomCode.CREDIT_MTH10 = Sage50FileLayout.ReadDouble(buffer, 879)
        nomCode.CREDIT_MTH11 = Sage50FileLayout.ReadDouble(buffer, 887)
        nomCode.CREDIT_MTH12 = Sage50FileLayout.ReadDouble(buffer, 895)
        nomCode.CREDIT_FUTURE = Sage50FileLayout.ReadDouble(buffer, 903)
        nomCode.DEBIT_BF = Sage50FileLayout.ReadDouble(buffer, 911)
        nomCode.DEBIT_MTH1 = Sage50FileLayout.ReadDouble(buffer, 919)
        nomCode.DEBIT_MTH2 = Sage50FileLayout.ReadDouble(buffer, 927)
        nomCode.DEBIT_MTH3 = Sage50FileLayout.ReadDouble(buffer, 935)
        nomCode.DEBIT_MTH4 = Sage50FileLayout.ReadDouble(buffer, 943)
        nomCode.DEBIT_MTH5 = Sage50FileLayout.ReadDouble(buffer, 951)
        nomCode.DEBIT_MTH6 = Sage50FileLayout.ReadDouble(buffer, 959)
        nomCode.DEBIT_MTH7 = Sage50FileLayout.ReadDouble(buffer, 967)
        nomCode.DEBIT_MTH8 = Sage50FileLayout.ReadDouble(buffer, 975)
        nomCode.DEBIT_MTH9 = Sage50FileLayout.ReadDouble(buffer, 983)
        nomCode.DEBIT_MTH10 = Sage50FileLayout.ReadDouble(buffer, 991)
        nomCode.DEBIT_MTH11 = Sage50FileLayout.ReadDouble(buffer, 999)
        nomCode.DEBIT_MTH12 = Sage50FileLayout.ReadDouble(buffer, 1007)
        nomCode.DEBIT_FUTURE = Sage50FileLayout.ReadDouble(buffer, 1015)
        ' The five prior-year series and the budget are twelve doubles each on a 96-byte stride:
        ' PRIOR_YR 93, PRIOR_YR2 189, PRIOR_YR3 285, PRIOR_YR4 381, PRIOR_YR5 477, BUDGET 573.
        ' Year y month n is at 93 + 96 * (y - 1) + 8 * (n - 1), so PRIOR_YR3_MTH5 is at 93 + 192 +
        ' 32 = 317.
        nomCode.PRIOR_YR_MTH1 = Sage50FileLayout.ReadDouble(buffer, 93)
        nomCode.PRIOR_YR_MTH2 = Sage50FileLayout.ReadDouble(buffer, 101)
        nomCode.PRIOR_YR_MTH3 = Sage50FileLayout.ReadDouble(buffer, 109)
        nomCode.PRIOR_YR_MTH4 = Sage50FileLayout.ReadDouble(buffer, 117)
        nomCode.PRIOR_YR_MTH5 = Sage50FileLayout.ReadDouble(buffer, 125)
        nomCode.PRIOR_YR_MTH6 = Sage50FileLayout.ReadDouble(buffer, 133)
        nomCode.PRIOR_YR_MTH7 = Sage50FileLayout.ReadDouble(buffer, 141)
        nomCode.PRIOR_YR_MTH8 = Sage50FileLayout.ReadDouble(buffer, 149)
        nomCode.PRIOR_YR_MTH9 = Sage50FileLayout.ReadDouble(buffer, 157)
        nomCode.PRIOR_YR_MTH10 = Sage50FileLayout.ReadDouble(buffer, 165)
        nomCode.PRIOR_YR_MTH11 = Sage50FileLayout.ReadDouble(buffer, 173)
        nomCode.PRIOR_YR_MTH12 = Sage50FileLayout.ReadDouble(buffer, 181)
        nomCode.PRIOR_YR2_MTH1 = Sage50FileLayout.ReadDouble(buffer, 189)
        nomCode.PRIOR_YR2_MTH2 = Sage50FileLayout.ReadDouble(buffer, 197)
        nomCode.PRIOR_YR2_MTH3 = Sage50FileLayout.ReadDouble(buffer, 205)
        nomCode.PRIOR_YR2_MTH4 = Sage50FileLayout.ReadDouble(buffer, 213)
        nomCode.PRIOR_YR2_MTH5 = Sage50FileLayout.ReadDouble(buffer, 221)
        nomCode.PRIOR_YR2_MTH6 = Sage50FileLayout.ReadDouble(buffer, 229)
        nomCode.PRIOR_YR2_MTH7 = Sage50FileLayout.ReadDouble(buffer, 237)
        nomCode.PRIOR_YR2_MTH8 = Sage50FileLayout.ReadDouble(buffer, 245)
        nomCode.PRIOR_YR2_MTH9 = Sage50FileLayout.ReadDouble(buffer, 253)
        nomCode.PRIOR_YR2_MTH10 = Sage50FileLayout.ReadDouble(buffer, 261)
        nomCode.PRIOR_YR2_MTH11 = Sage50FileLayout.ReadDouble(buffer, 269)
        nomCode.PRIOR_YR2_MTH12 = Sage50FileLayout.ReadDouble(buffer, 277)
        nomCode.PRIOR_YR3_MTH1 = Sage50FileLayout.ReadDouble(buffer, 285)
        nomCode.PRIOR_YR3_MTH2 = Sage50FileLayout.ReadDouble(buffer, 293)
        nomCode.PRIOR_YR3_MTH3 = Sage50FileLayout.ReadDouble(buffer, 301)
        nomCode.PRIOR_YR3_MTH4 = Sage50FileLayout.ReadDouble(buffer, 309)
        nomCode.PRIOR_YR3_MTH5 = Sage50FileLayout.ReadDouble(buffer, 317)
        nomCode.PRIOR_YR3_MTH6 = Sage50FileLayout.ReadDouble(buffer, 325)
        nomCode.PRIOR_YR3_MTH7 = Sage50FileLayout.ReadDouble(buffer, 333)
        nomCode.PRIOR_YR3_MTH8 = Sage50FileLayout.ReadDouble(buffer, 341)
        nomCode.PRIOR_YR3_MTH9 = Sage50FileLayout.ReadDouble(buffer, 349)
        nomCode.PRIOR_YR3_MTH10 = Sage50FileLayout.ReadDouble(buffer, 357)
        nomCode.PRIOR_YR3_MTH11 = Sage50FileLayout.ReadDouble(buffer, 365)
        nomCode.PRIOR_YR3_MTH12 = Sage50FileLayout.ReadDouble(buffer, 373)
        nomCode.PRIOR_YR4_MTH1 = Sage50FileLayout.ReadDouble(buffer, 381)
        nomCode.PRIOR_YR4_MTH2 = Sage50FileLayout.ReadDouble(buffer, 389)
        nomCode.PRIOR_YR4_MTH3 = Sage50FileLayout.ReadDouble(buffer, 397)
        nomCode.PRIOR_YR4_MTH4 = Sage50FileLayout.ReadDouble(buffer, 405)
        nomCode.PRIOR_YR4_MTH5 = Sage50FileLayout.ReadDouble(buffer, 413)
        nomCode.PRIOR_YR4_MTH6 = Sage50FileLayout.ReadDouble(buffer, 421)
        nomCode.PRIOR_YR4_MTH7 = Sage50FileLayout.ReadDouble(buffer, 429)
        nomCode.PRIOR_YR4_MTH8 = Sage50FileLayout.ReadDouble(buffer, 437)
        nomCode.PRIOR_YR4_MTH9 = Sage50FileLayout.ReadDouble(buffer, 445)
        nomCode.PRIOR_YR4_MTH10 = Sage50FileLayout.ReadDouble(buffer, 453)
        nomCode.PRIOR_YR4_MTH11 = Sage50FileLayout.ReadDouble(buffer, 461)
        nomCode.PRIOR_YR4_MTH12 = Sage50FileLayout.ReadDouble(buffer, 469)
        nomCode.PRIOR_YR5_MTH1 = Sage50FileLayout.ReadDouble(buffer, 477)
        nomCode.PRIOR_YR5_MTH2 = Sage50FileLayout.ReadDouble(buffer, 485)
        nomCode.PRIOR_YR5_MTH3 = Sage50FileLayout.ReadDouble(buffer, 493)
        nomCode.PRIOR_YR5_MTH4 = Sage50FileLayout.ReadDouble(buffer, 501)
        nomCode.PRIOR_YR5_MTH5 = Sage50FileLayout.ReadDouble(buffer, 509)
        nomCode.PRIOR_YR5_MTH6 = Sage50FileLayout.ReadDouble(buffer, 517)
        nomCode.PRIOR_YR5_MTH7 = Sage50FileLayout.ReadDouble(buffer, 525)
        nomCode.PRIOR_YR5_MTH8 = Sage50FileLayout.ReadDouble(buffer, 533)
        nomCode.PRIOR_YR5_MTH9 = Sage50FileLayout.ReadDouble(buffer, 541)
        nomCode.PRIOR_YR5_MTH10 = Sage50FileLayout.ReadDouble(buffer, 549)
        nomCode.PRIOR_YR5_MTH11 = Sage50FileLayout.ReadDouble(buffer, 557)
        nomCode.PRIOR_YR5_MTH12 = Sage50FileLayout.ReadDouble(buffer, 565)
        nomCode.BUDGET_MTH1 = Sage50FileLayout.ReadDouble(buffer, 573)
        nomCode.BUDGET_MTH2 = Sage50FileLayout.ReadDouble(buffer, 581)
        nomCode.BUDGET_MTH3 = Sage50FileLayout.ReadDouble(buffer, 589)
        nomCode.BUDGET_MTH4 = Sage50FileLayout.ReadDouble(buffer, 597)
        nomCode.BUDGET_MTH5 = Sage50FileLayout.ReadDouble(buffer, 605)
        nomCode.BUDGET_MTH6 = Sage50FileLayout.ReadDouble(buffer, 613)
        nomCode.BUDGET_MTH7 = Sage50FileLayout.ReadDouble(buffer, 621)
        nomCode.BUDGET_MTH8 = Sage50FileLayout.ReadDouble(buffer, 629)
        nomCode.BUDGET_MTH9 = Sage50FileLayout.ReadDouble(buffer, 637)
        nomCode.BUDGET_MTH10 = Sage50FileLayout.ReadDouble(buffer, 645)
        nomCode.BUDGET_MTH11 = Sage50FileLayout.ReadDouble(buffer, 653)
        nomCode.BUDGET_MTH12 = Sage50FileLayout.ReadDouble(buffer, 661)
        nomCode.FIRST_SPLIT = Sage50FileLayout.ReadInt32(buffer, 1027)
        nomCode.LAST_SPLIT = Sage50FileLayout.ReadInt32(buffer, 1031)
        nomCode.NAME = Sage50FileLayout.ReadCp1252String(buffer, 9, 60).Trim

        ' Until it can be determined that the INACTIVE_FLAG is populated for nominal codes,
        '   we're going to default it to 0 (active):
        nomCode.INACTIVE_FLAG = 0

        ' If it's a bank account, we load the related bank info, too:
        If nomCode.ACCOUNT_TYPE = NominalFunctions.NominalAccountType.sdoTypeBank Then
            ' The bank record is looked up only when ACCOUNT_TYPE equals sdoTypeBank, and other
            ' accounts leave bankRecord unset. The lookup receives the ACCOUNT_REF that already
            ' passed the validation at the top.
            nomCode.bankRecord = BankFunctions.BankCode.findByAccountRef(nomCode.ACCOUNT_REF, opt, True)
        End If

        ' ...and oh, yeah: set the new* values:
        nomCode.new_ACCOUNT_REF = nomCode.ACCOUNT_REF
        nomCode.new_NAME = nomCode.NAME
        nomCode.new_INACTIVE_FLAG = nomCode.INACTIVE_FLAG

        Return nomCode
    End Function

    ''' <summary>
    ''' Reads one price entry. The reference comes from the caller and is checked first with the
    ''' same Chr(255) and StringTable test as the account parsers. The rounding settings are stored
    ''' raw (method byte 101, direction byte 102, multiple-of double at 103, adjustment double at
    ''' 111) and are not applied to storedPrice or value here.
    ''' </summary>
    Friend Function ParsePrice(dataBuffer() As Byte, reference As String) As Price
        Dim priceRecord As New Price

        priceRecord.reference = reference
        If priceRecord.reference.Contains(Chr(255)) Or priceRecord.reference.Equals(StringTable.GetString(-54304482)) Then Throw New InvalidRecordException(StringTable.GetString(-54333386))

        priceRecord.discountType = dataBuffer(81)
        priceRecord.extRef = Sage50FileLayout.ReadCp1252String(dataBuffer, 41, 8).Trim
        priceRecord.rounderAdjustment = Sage50FileLayout.ReadDouble(dataBuffer, 111)
        priceRecord.rounderDirection = dataBuffer(102)
        priceRecord.rounderMethod = dataBuffer(101)
        priceRecord.rounderMultipleOf = Sage50FileLayout.ReadDouble(dataBuffer, 103)
        priceRecord.stockCode = Sage50FileLayout.ReadCp1252String(dataBuffer, 50, 30).Trim
        priceRecord.storedPrice = Sage50FileLayout.ReadDouble(dataBuffer, 93)
        priceRecord.type = dataBuffer(40)
        priceRecord.value = Sage50FileLayout.ReadDouble(dataBuffer, 85)

        Return priceRecord
    End Function

    ''' <summary>
    ''' Reads a price list header: type byte at 0, 60-byte name at 10, currency byte at 71. The
    ''' reference is supplied by the caller and validated before any byte is read.
    ''' </summary>
    Friend Function ParsePriceList(dataBuffer() As Byte, reference As String) As PriceList
        Dim list As New PriceList

        list.reference = reference
        If list.reference.Contains(Chr(255)) Or list.reference.Equals(StringTable.GetString(-54304482)) Then Throw New InvalidRecordException(StringTable.GetString(-54333386))

        list.currency = dataBuffer(71)
        ' hasStaticPrices is True only when byte 72 is exactly 1; 0, 2 or any other value gives
        ' False.
        list.hasStaticPrices = dataBuffer(72) = 1
        list.name = Sage50FileLayout.ReadCp1252String(dataBuffer, 10, 60).Trim
        list.type = dataBuffer(0)

        Return list
    End Function

    ''' <summary>
    ''' Reads a stock record keyed by the code the caller supplies, then expands two repeating areas
    ''' of the buffer: up to 50 bill-of-materials components and five discount tables of ten breaks
    ''' each. The code is validated against a different StringTable entry from the one the account
    ''' parsers use.
    ''' </summary>
    Friend Function ParseProduct(ByVal buffer() As Byte, ByVal code As String) As ProductFunctions.ProductCode
        Dim stockCode As New ProductFunctions.ProductCode

        stockCode.STOCK_CODE = code
        If stockCode.STOCK_CODE.Contains(Chr(255)) Or stockCode.STOCK_CODE.Equals(StringTable.GetString(-54524460)) Then Throw New InvalidRecordException(StringTable.GetString(-54333386))
        ' After the ITEM_TYPE byte at 3870 come five Int16 values on a 2-byte stride: DEPT_NUMBER
        ' 3871, TAX_CODE 3873, ASSEMBLY_LEVEL 3875, LINK_LEVEL 3877 and STOCK_CAT 3879.
        stockCode.ASSEMBLY_LEVEL = Sage50FileLayout.ReadInt16(buffer, 3875)
        stockCode.AVERAGE_COST_PRICE = Sage50FileLayout.ReadDouble(buffer, 5320)
        stockCode.CUSTOM_1 = Sage50FileLayout.ReadCp1252String(buffer, 3954, 60).Trim
        stockCode.CUSTOM_2 = Sage50FileLayout.ReadCp1252String(buffer, 4015, 60).Trim
        stockCode.CUSTOM_3 = Sage50FileLayout.ReadCp1252String(buffer, 4076, 60).Trim
        stockCode.DEPT_NUMBER = Sage50FileLayout.ReadInt16(buffer, 3871)
        stockCode.DESCRIPTION = Sage50FileLayout.ReadCp1252String(buffer, 31, 60).Trim
        stockCode.INACTIVE_FLAG = buffer(5319)
        stockCode.ITEM_TYPE = buffer(3870)
        stockCode.LINK_LEVEL = Sage50FileLayout.ReadInt16(buffer, 3877)
        stockCode.LAST_PURCHASE_PRICE = Sage50FileLayout.ReadDouble(buffer, 5320)
        stockCode.LOCATION = Sage50FileLayout.ReadCp1252String(buffer, 136, 16).Trim
        stockCode.NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(buffer, 101, 8).Trim
        stockCode.PURCHASE_NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(buffer, 5231, 8).Trim
        stockCode.PURCHASE_REF = Sage50FileLayout.ReadCp1252String(buffer, 110, 8).Trim
        stockCode.QTY_ALLOCATED = Sage50FileLayout.ReadDouble(buffer, 5352)
        ' Stock quantities are consecutive doubles: in stock 5336, on order 5344, allocated 5352.
        stockCode.QTY_IN_STOCK = Sage50FileLayout.ReadDouble(buffer, 5336)
        stockCode.QTY_ON_ORDER = Sage50FileLayout.ReadDouble(buffer, 5344)
        stockCode.SALES_PRICE = Sage50FileLayout.ReadDouble(buffer, 1734)
        stockCode.STOCK_CAT = Sage50FileLayout.ReadInt16(buffer, 3879)
        stockCode.SUPPLIER_PART_NUMBER = Sage50FileLayout.ReadCp1252String(buffer, 119, 16).Trim
        stockCode.TAX_CODE = Sage50FileLayout.ReadInt16(buffer, 3873)
        stockCode.UNIT_OF_SALE = Sage50FileLayout.ReadCp1252String(buffer, 92, 8).Trim

        ' Load the components:
        If stockCode.components Is Nothing Then stockCode.components = New Dictionary(Of Integer, ProductFunctions.BomComponent)
        ' A components dictionary is created only if the new ProductCode lacks one. isBom starts
        ' False and turns True on the first component added, so it ends True exactly when at least
        ' one component was found.
        stockCode.isBom = False
        Dim i As Integer = 1
        Do
            ' Component i has a 30-byte name at 153 + (i - 1) * 31 and a quantity double at 2550 +
            ' (i - 1) * 8. For example, i = 2 reads 184 and 2558, and i = 50 reads 1672 and 2942.
            Dim tempString As String = Sage50FileLayout.ReadCp1252String(buffer, 153 + (i - 1) * 31, 30).Trim
            ' The first blank name ends the scan, so slots after a gap are never read and keys run
            ' 1, 2, 3 without holes. Dictionary.Add throws if the dictionary already holds one of
            ' these keys.
            If tempString = String.Empty Then
                Exit Do
            Else
                ' The double is stored into a Decimal local through implicit conversion, which
                ' throws OverflowException for values outside Decimal's range.
                Dim tempSingle As Decimal = Sage50FileLayout.ReadDouble(buffer, 2550 + (i - 1) * 8)
                stockCode.components.Add(i, New ProductFunctions.BomComponent(tempString, tempSingle))
                If stockCode.isBom = False And tempString <> String.Empty Then stockCode.isBom = True
            End If
            ' The counter is incremented before the Until test, so the body runs for i = 1 to 50
            ' at most and no more than 50 components are read.
            i += 1
        Loop Until i > 50

        ' Load the discount values:
        Dim tableCounter As Integer
        ' Tables are labelled A to E by Chr(64 + tableCounter). Each label is added with
        ' addDiscountTable before any of its breaks are set.
        For tableCounter = 1 To 5
            ' Get our table label:
            Dim tableLabel As String = Chr(64 + tableCounter)
            Call stockCode.addDiscountTable(tableLabel)

            Dim valueCounter As Integer
            ' Breaks are numbered 1 to 10 within a table, and intCounter flattens table and break
            ' into 0 to 49. Amounts are at 1750 + 8 * intCounter (1750 to 2142) and quantities at
            ' 2150 + 8 * intCounter (2150 to 2542); table C break 4 gives intCounter 23, amount at
            ' 1934 and quantity at 2334. The component quantities start at 2550, right where this
            ' block ends.
            For valueCounter = 1 To 10
                ' Get our internal counter value, used both for amounts and quantities:
                Dim intCounter As Integer = (tableCounter - 1) * 10 + valueCounter - 1 ' zero-based counting for this one

                ' Read out our amount first:
                Dim amountvalue As Double = Sage50FileLayout.ReadDouble(buffer, 1750 + (8 * intCounter))
                ' Then, our tiered quantity break amount:
                Dim qtyValue As Double = Sage50FileLayout.ReadDouble(buffer, 2150 + (8 * intCounter))

                ' And then insert it to our collection:
                stockCode.setDiscountBreak(tableLabel, valueCounter, amountvalue, qtyValue)
            Next
        Next

        ' new values:
        stockCode.new_STOCK_CODE = stockCode.STOCK_CODE
        stockCode.new_DESCRIPTION = stockCode.DESCRIPTION
        stockCode.new_INACTIVE_FLAG = stockCode.INACTIVE_FLAG

        ' mark as loaded:
        stockCode.fullyLoaded = True
        Return stockCode
    End Function

    ''' <summary>
    ''' Reads one project. The status is stored as an Int32 id at 78 and, when non-negative, is
    ''' replaced by the name, reference and posting flag of the ProjectStatus found by that id. A
    ''' negative id leaves those three fields as the new Project had them.
    ''' </summary>
    Friend Function ParseProject(ByVal buffer() As Byte) As ProjectFunctions.Project
        Dim np As New ProjectFunctions.Project

        np.Reference = Sage50FileLayout.ReadCp1252String(buffer, 4, 12).Trim
        np.Name = Sage50FileLayout.ReadCp1252String(buffer, 17, 60).Trim
        np.ProjectID = Sage50FileLayout.ReadInt32(buffer, 0)
        np.CustomerReference = Sage50FileLayout.ReadCp1252String(buffer, 342, 8).Trim
        np.Description = Sage50FileLayout.ReadCp1252String(buffer, 86, 255).Trim
        np.OrderNumber = Sage50FileLayout.ReadCp1252String(buffer, 351, 30).Trim
        np.StartDate = Sage50FileLayout.ReadDate(buffer, 82)
        np.EndDate = Sage50FileLayout.ReadDate(buffer, 84)
        np.ActualCost = Sage50FileLayout.ReadDouble(buffer, 1230)
        np.CommittedCost = Sage50FileLayout.ReadDouble(buffer, 1258)
        np.TotalBudget = Sage50FileLayout.ReadDouble(buffer, 1212)

        Dim tempStatusId As Integer = Sage50FileLayout.ReadInt32(buffer, 78)
        If tempStatusId >= 0 Then
            ' make it a project status reference...
            Dim pStatus As ProjectStatus = ProjectStatus.getProjectStatusById(tempStatusId)
            ' pStatus is used without a Nothing check, so getProjectStatusById has to return an
            ' object for every non-negative id found in project records.
            np.StatusName = pStatus.name
            np.StatusReference = pStatus.reference
            np.StatusPostings = pStatus.allowPostings
        End If

        Return np
    End Function

    Friend Function ParseProjectStatus(ByVal buffer() As Byte) As ProjectStatus
        Dim st As New ProjectStatus

        st.id = Sage50FileLayout.ReadInt32(buffer, 0)
        st.reference = Sage50FileLayout.ReadCp1252String(buffer, 4, 15).Trim
        st.name = Sage50FileLayout.ReadCp1252String(buffer, 20, 30).Trim
        ' allowPostings is True for any nonzero value of the unsigned 16-bit field at 53, such as
        ' 1 or 256, and False only for 0.
        st.allowPostings = Sage50FileLayout.ReadUInt16(buffer, 53) <> 0
        Return st
    End Function

    ''' <summary>
    ''' Returns SageRecordParser2.ParseJournalLine for the same buffer, so a project record is read
    ''' with the journal-line layout and yields a SageTransaction.
    ''' </summary>
    Friend Function ParseProjectRecord(ByVal buffer() As Byte) As SageTransaction
        Return SageRecordParser2.ParseJournalLine(buffer)
    End Function

    ''' <summary>
    ''' Passes the buffer unchanged to SageRecordParser2.ParseProjectTransaction and returns its
    ''' result.
    ''' </summary>
    Friend Function ParseProjectTransaction(ByVal buffer() As Byte) As ProjectTransaction
        Return SageRecordParser2.ParseProjectTransaction(buffer)
    End Function

    ''' <summary>
    ''' Builds a purchase order header from the same slot layout as ParseSalesInvoice and
    ''' ParseSalesOrder: address run from 74, BASE_* block from 1309, and flag bytes 1250 to 1252
    ''' and 2036 to 2038. It sets documentType to PURCHASE_ORDER and optionally loads line items.
    ''' </summary>
    Friend Function ParsePurchaseOrder(ByVal orderNumber As Integer, ByVal buffer() As Byte, forOrderLoad As Boolean) As PurchaseOrderFunctions.PurchaseOrder
        Dim order As New PurchaseOrderFunctions.PurchaseOrder
        order.documentType = LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER
        order.ORDER_NUMBER = orderNumber
        order.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(buffer, 4, 8).Trim
        order.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(buffer, 74, 60).Trim
        order.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(buffer, 135, 60).Trim
        order.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(buffer, 196, 60).Trim
        order.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(buffer, 257, 60).Trim
        order.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(buffer, 318, 60).Trim
        order.AMOUNT_PREPAID = Sage50FileLayout.ReadDouble(buffer, 1277)
        order.BASE_AMOUNT_PAID = Sage50FileLayout.ReadDouble(buffer, 1333)
        order.BASE_CARR_NET = Sage50FileLayout.ReadDouble(buffer, 1341)
        order.BASE_CARR_TAX = Sage50FileLayout.ReadDouble(buffer, 1349)
        order.BASE_SETT_DISC_RATE = Sage50FileLayout.ReadDouble(buffer, 1325)
        order.BASE_TOT_NET = Sage50FileLayout.ReadDouble(buffer, 1309)
        order.BASE_TOT_TAX = Sage50FileLayout.ReadDouble(buffer, 1317)
        order.CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(buffer, 1373)
        order.CARR_NET = Sage50FileLayout.ReadDouble(buffer, 1285)
        order.CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(buffer, 1162, 8).Trim
        order.CARR_TAX = Sage50FileLayout.ReadDouble(buffer, 1293)
        order.CARR_TAX_CODE = Sage50FileLayout.ReadInt16(buffer, 1371)
        order.CONSIGNMENT_REF = Sage50FileLayout.ReadCp1252String(buffer, 1387, 30)
        order.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(buffer, 745, 30).Trim
        order.COST_CODE_ID = Sage50FileLayout.ReadInt32(buffer, 1552)
        order.COURIER = Sage50FileLayout.ReadInt16(buffer, 1418)
        order.CURRENCYID = buffer(1420)
        order.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(buffer, 440, 60).Trim
        order.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(buffer, 501, 60).Trim
        order.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(buffer, 562, 60).Trim
        order.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(buffer, 623, 60).Trim
        order.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(buffer, 684, 60).Trim
        order.DELIVERY_DATE = Sage50FileLayout.ReadDate(buffer, 1369)
        order.DELETED_FLAG = Sage50FileLayout.ReadInt16(buffer, 1458)
        order.DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(buffer, 379, 60).Trim
        order.DISCOUNT_TYPE = buffer(1251)
        order.DUNS_NUMBER = Sage50FileLayout.ReadCp1252String(buffer, 1576, 9).Trim
        order.DUE_DATE = Sage50FileLayout.ReadDate(buffer, 1369)
        order.EURO_GROSS = Sage50FileLayout.ReadDouble(buffer, 1422)
        order.EURO_RATE = Sage50FileLayout.ReadDouble(buffer, 1430)
        order.EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(buffer, 1454)
        order.FIRST_ITEM = Sage50FileLayout.ReadInt32(buffer, 1383)
        order.FOREIGN_GROSS = Sage50FileLayout.ReadDouble(buffer, 1438)
        order.FOREIGN_RATE = Sage50FileLayout.ReadDouble(buffer, 1446)
        order.GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(buffer, 1377)
        order.INTRASTAT_STATUS = Sage50FileLayout.ReadInt16(buffer, 2039)
        order.INVOICE_NUMBER = Sage50FileLayout.ReadCp1252String(buffer, 787, 7).Trim
        order.ITEMS_NET = Sage50FileLayout.ReadDouble(buffer, 1253)
        order.ITEMS_TAX = Sage50FileLayout.ReadDouble(buffer, 1261)
        order.NAME = Sage50FileLayout.ReadCp1252String(buffer, 13, 60).Trim
        order.NOTES_1 = Sage50FileLayout.ReadCp1252String(buffer, 948, 60).Trim
        order.NOTES_2 = Sage50FileLayout.ReadCp1252String(buffer, 1009, 60).Trim
        order.NOTES_3 = Sage50FileLayout.ReadCp1252String(buffer, 1070, 60).Trim
        order.ORDER_DATE = Sage50FileLayout.ReadDate(buffer, 1365)
        order.ORDER_TYPE = buffer(1250)
        order.PAYMENT_REF = Sage50FileLayout.ReadCp1252String(buffer, 1131, 30).Trim
        order.PAYMENT_TYPE = buffer(1252)
        order.POSTED_CODE = buffer(2037)
        order.PRINTED_CODE = buffer(2036)
        order.PROJECT_ID = Sage50FileLayout.ReadInt32(buffer, 1548)
        ' The record dates have no Try guard here, so an unreadable value stops the parse and
        ' propagates to the caller.
        order.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(buffer, 2057)
        order.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(buffer, 2065)
        order.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(buffer, 1269)
        order.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(buffer, 1367)
        order.STATUS = buffer(2038)
        order.SUPP_DISC_RATE = Sage50FileLayout.ReadDouble(buffer, 1301)
        order.SUPP_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(buffer, 856, 60).Trim
        order.SUPP_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(buffer, 917, 30).Trim
        order.TAKEN_BY = Sage50FileLayout.ReadCp1252String(buffer, 795, 60).Trim
        ' grossTotal is the unrounded sum of item net and item tax and leaves carriage out.
        ' ITEMS_NET 100 and ITEMS_TAX 20 give 120 whatever CARR_NET holds.
        order.grossTotal = order.ITEMS_NET + order.ITEMS_TAX

        ' If this is *not* an order load (i.e., line items are being loaded from a separate call),
        '   then the order's line items collection gets created here:
        If forOrderLoad = False Then
            ' Runs only when forOrderLoad is False. It comes after every header field,
            ' documentType included, has been set on the order passed in.
            order.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(order, Nothing)
        End If
        Return order
    End Function

    ''' <summary>
    ''' Reads an ImportRecord whose first 11 bytes are the account reference. That reference is
    ''' validated against Chr(255) and its own StringTable entry before anything else is read. The
    ''' Int32 at 1476 is handed to SetRecordNumber rather than assigned to a field.
    ''' </summary>
    Friend Function ParseContact(ByVal buffer() As Byte) As ImportHelpers.ImportRecord
        Dim contact As New ImportHelpers.ImportRecord
        contact.AccountReference = Sage50FileLayout.ReadCp1252String(buffer, 0, 11).Trim
        If contact.AccountReference.Contains(Chr(255)) Or contact.AccountReference.Equals(StringTable.GetString(-54102024)) Then Throw New InvalidRecordException(StringTable.GetString(-54333386))
        contact.Name = Sage50FileLayout.ReadCp1252String(buffer, 97, 8).Trim

        contact.Analysis2 = Sage50FileLayout.ReadCp1252String(buffer, 949, 60).Trim
        ' Bytes 106 to 836 hold twelve 60-byte text slots on a 61-byte stride, from Address1 at
        ' 106 through TakenBy at 777. Analysis2 is the exception, read from 949.
        contact.Address1 = Sage50FileLayout.ReadCp1252String(buffer, 106, 60).Trim
        contact.Address2 = Sage50FileLayout.ReadCp1252String(buffer, 167, 60).Trim
        contact.Address3 = Sage50FileLayout.ReadCp1252String(buffer, 228, 60).Trim
        contact.Address4 = Sage50FileLayout.ReadCp1252String(buffer, 289, 60).Trim
        contact.Address5 = Sage50FileLayout.ReadCp1252String(buffer, 350, 60).Trim
        contact.Analysis1 = Sage50FileLayout.ReadCp1252String(buffer, 411, 60).Trim
        contact.Analysis3 = Sage50FileLayout.ReadCp1252String(buffer, 472, 60).Trim
        contact.Analysis4 = Sage50FileLayout.ReadCp1252String(buffer, 533, 60).Trim
        contact.Analysis5 = Sage50FileLayout.ReadCp1252String(buffer, 594, 60).Trim
        contact.StockCode = Sage50FileLayout.ReadCp1252String(buffer, 655, 60).Trim
        contact.JobReference = Sage50FileLayout.ReadCp1252String(buffer, 716, 60).Trim
        contact.TakenBy = Sage50FileLayout.ReadCp1252String(buffer, 777, 60).Trim
        contact.SetRecordNumber(Sage50FileLayout.ReadInt32(buffer, 1476))

        Return contact
    End Function

    ''' <summary>
    ''' Follows ParsePurchaseOrder on the same layout, but with documentType SALES_ORDER and the
    ''' sales-only fields: bank code, discount comments, net-value discount, and quote expiry and
    ''' status.
    ''' </summary>
    Friend Function ParseSalesOrder(ByVal orderNumber As Integer, ByVal buffer() As Byte, forOrderLoad As Boolean) As SalesOrderFunctions.SalesOrder
        Dim order As New SalesOrderFunctions.SalesOrder
        order.documentType = LedgerDocumentFunctions.SageDocumentType.SALES_ORDER
        order.ORDER_NUMBER = orderNumber
        order.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(buffer, 4, 8).Trim
        order.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(buffer, 74, 60).Trim
        order.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(buffer, 135, 60).Trim
        order.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(buffer, 196, 60).Trim
        order.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(buffer, 257, 60).Trim
        order.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(buffer, 318, 60).Trim
        order.AMOUNT_PREPAID = Sage50FileLayout.ReadDouble(buffer, 1277)
        order.BANK_CODE = Sage50FileLayout.ReadCp1252String(buffer, 1171, 8).Trim
        order.BASE_AMOUNT_PAID = Sage50FileLayout.ReadDouble(buffer, 1333)
        order.BASE_CARR_NET = Sage50FileLayout.ReadDouble(buffer, 1341)
        order.BASE_CARR_TAX = Sage50FileLayout.ReadDouble(buffer, 1349)
        order.BASE_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(buffer, 1785)
        order.BASE_SETT_DISC_RATE = Sage50FileLayout.ReadDouble(buffer, 1325)
        order.BASE_TOT_NET = Sage50FileLayout.ReadDouble(buffer, 1309)
        order.BASE_TOT_TAX = Sage50FileLayout.ReadDouble(buffer, 1317)
        order.CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(buffer, 1373)
        order.CARR_NET = Sage50FileLayout.ReadDouble(buffer, 1285)
        order.CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(buffer, 1162, 8).Trim
        order.CARR_TAX = Sage50FileLayout.ReadDouble(buffer, 1293)
        order.CARR_TAX_CODE = Sage50FileLayout.ReadInt16(buffer, 1371)
        order.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(buffer, 745, 30).Trim
        order.CURRENCYID = buffer(1420)
        order.CUST_DISC_RATE = Sage50FileLayout.ReadDouble(buffer, 1301)
        order.CUST_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(buffer, 856, 60).Trim
        order.CUST_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(buffer, 917, 30).Trim
        order.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(buffer, 440, 60).Trim
        order.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(buffer, 501, 60).Trim
        order.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(buffer, 562, 60).Trim
        order.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(buffer, 623, 60).Trim
        order.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(buffer, 684, 60).Trim
        order.DELETED_FLAG = Sage50FileLayout.ReadInt16(buffer, 1458)
        order.DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(buffer, 379, 60).Trim
        order.DISCOUNT_COMMENT1 = Sage50FileLayout.ReadCp1252String(buffer, 1663, 60).Trim
        order.DISCOUNT_COMMENT2 = Sage50FileLayout.ReadCp1252String(buffer, 1724, 60).Trim
        order.DISCOUNT_TYPE = buffer(1251)
        order.EURO_GROSS = Sage50FileLayout.ReadDouble(buffer, 1422)
        order.EURO_RATE = Sage50FileLayout.ReadDouble(buffer, 1430)
        order.EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(buffer, 1454)
        order.FIRST_ITEM = Sage50FileLayout.ReadInt32(buffer, 1383)
        order.FOREIGN_GROSS = Sage50FileLayout.ReadDouble(buffer, 1438)
        order.FOREIGN_RATE = Sage50FileLayout.ReadDouble(buffer, 1446)
        order.INTRASTAT_STATUS = Sage50FileLayout.ReadInt16(buffer, 2039)
        order.INVOICE_NUMBER = Sage50FileLayout.ReadCp1252String(buffer, 787, 7).Trim
        order.GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(buffer, 1377)
        order.ITEMS_NET = Sage50FileLayout.ReadDouble(buffer, 1253)
        order.ITEMS_TAX = Sage50FileLayout.ReadDouble(buffer, 1261)
        order.LAST_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(buffer, 1538)
        order.NAME = Sage50FileLayout.ReadCp1252String(buffer, 13, 60).Trim
        order.NETVALUE_DESCRIPTION = Sage50FileLayout.ReadCp1252String(buffer, 1602, 60).Trim
        order.NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(buffer, 1586)
        order.NETVALUE_DISCOUNT_PERCENT = Sage50FileLayout.ReadDouble(buffer, 1594)
        order.NOTES_1 = Sage50FileLayout.ReadCp1252String(buffer, 948, 60).Trim
        order.NOTES_2 = Sage50FileLayout.ReadCp1252String(buffer, 1009, 60).Trim
        order.NOTES_3 = Sage50FileLayout.ReadCp1252String(buffer, 1070, 60).Trim
        order.ORDER_DATE = Sage50FileLayout.ReadDate(buffer, 1365)
        order.ORDER_TYPE = buffer(1250)
        order.PAYMENT_REF = Sage50FileLayout.ReadCp1252String(buffer, 1131, 30).Trim
        order.PAYMENT_TAX_CODE = Sage50FileLayout.ReadInt16(buffer, 1526)
        order.PAYMENT_TYPE = buffer(1252)
        order.PRINTED_CODE = buffer(2036)
        order.QUOTE_EXPIRY = Sage50FileLayout.ReadDate(buffer, 1556)
        order.QUOTE_STATUS = Sage50FileLayout.ReadInt16(buffer, 1558)
        order.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(buffer, 2057)
        order.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(buffer, 2065)
        order.SEND_VIA_EMAIL = buffer(1574)
        order.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(buffer, 1269)
        order.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(buffer, 1367)
        order.STATUS = buffer(2038)
        order.TAKEN_BY = Sage50FileLayout.ReadCp1252String(buffer, 795, 60).Trim
        order.UNALLOCATED_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(buffer, 1530)
        ' Same unrounded ITEMS_NET + ITEMS_TAX as in ParsePurchaseOrder, with carriage excluded.
        order.grossTotal = order.ITEMS_NET + order.ITEMS_TAX

        ' If this is *not* an order load (i.e., line items are being loaded from a separate call),
        '   then the order's line items collection gets created here:
        If forOrderLoad = False Then
            ' Same rule as in ParsePurchaseOrder: with forOrderLoad True the caller loads items
            ' separately and lineItems is not touched.
            order.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(order, Nothing)
        End If
        Return order

    End Function

    ''' <summary>
    ''' Reads the company setup record and publishes it through SetupData.setSetupData instead of
    ''' returning it. It logs information events before opening the file (26000), after opening
    ''' (26001) and after publishing (26002). The invoice and purchase order analysis labels come
    ''' from StringTable rather than from the record.
    ''' </summary>
    Friend Sub LoadSetupData()
        Dim setupData As New SetupDataFunctions.SetupData
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102038), 26000, 26, 0)

        ' OpenRecords is called with the SETUP file kind and -1 for both trailing arguments. Only
        ' the first buffer is used, and nothing checks the list before indexing, so an empty list
        ' throws ArgumentOutOfRangeException and Nothing throws NullReferenceException.
        Dim dataBuffers As List(Of Byte()) = RecordFile.OpenRecords(StringTable.GetString(-54349602), Sage50FileLayout.Sage50AccountsDtaFile.SETUP, -1, -1)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102072), 26001, 26, 0)

        ' ignore anything but the first record:
        Dim buffer() As Byte = dataBuffers(0)
        setupData.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(buffer, 64, 60).Trim
        setupData.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(buffer, 125, 60).Trim
        setupData.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(buffer, 186, 60).Trim
        setupData.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(buffer, 247, 60).Trim
        setupData.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(buffer, 308, 60).Trim
        setupData.BASE_CURRENCY = Sage50FileLayout.ReadInt16(buffer, 4724)
        setupData.BUDGETING_TYPE = Sage50FileLayout.ReadInt16(buffer, 10748)
        setupData.CHARITY_ENABLED = buffer(10642)
        setupData.CLOSED_LEDGER_CHECK_DATE = Sage50FileLayout.ReadDate(buffer, 11679)
        setupData.CLOSED_LEDGER_DATE_CONTROL_ENABLED = buffer(11675)
        setupData.COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(buffer, 6325, 2).Trim
        setupData.DEFAULT_CHART = Sage50FileLayout.ReadInt16(buffer, 1022)
        setupData.DEPARTMENTS_LABEL = Sage50FileLayout.ReadCp1252String(buffer, 4883, 10).Trim
        setupData.E_MAIL = Sage50FileLayout.ReadCp1252String(buffer, 4146, 255).Trim
        setupData.FINYEAR_MONTH = buffer(1022)
        setupData.FINYEAR_YEAR = Sage50FileLayout.ReadInt16(buffer, 1023)
        setupData.FLAT_RATE_VAT_PERCENT = Sage50FileLayout.ReadDouble(buffer, 11568)
        ' Each analysis label uses the same StringTable entry for invoices and for purchase
        ' orders: 1 with 1, 2 with 2, 3 with 3.
        setupData.INVOICE_ANALYSIS_1_LABEL = StringTable.GetString(-54102473)
        setupData.INVOICE_ANALYSIS_2_LABEL = StringTable.GetString(-54102489)
        setupData.INVOICE_ANALYSIS_3_LABEL = StringTable.GetString(-54102505)
        setupData.ITEM_AMENDABLE = Sage50FileLayout.ReadInt16(buffer, 1016)
        setupData.MAJOR_VERSION = buffer(0)
        setupData.PROGRAM_TYPE = Sage50FileLayout.ReadInt16(buffer, 4714)
        setupData.NAME = Sage50FileLayout.ReadCp1252String(buffer, 3, 60).Trim()
        setupData.NON_VATABLE_TAX_CODE = Sage50FileLayout.ReadInt16(buffer, 3866)
        setupData.PO_ANALYSIS_1_LABEL = StringTable.GetString(-54102473)
        setupData.PO_ANALYSIS_2_LABEL = StringTable.GetString(-54102489)
        setupData.PO_ANALYSIS_3_LABEL = StringTable.GetString(-54102505)
        setupData.PURCHASE_DEPARTMENT = Sage50FileLayout.ReadInt16(buffer, 883)
        setupData.PURCHASE_NOMINAL = Sage50FileLayout.ReadCp1252String(buffer, 808, 8).Trim()
        setupData.PURCHASE_TAXCODE = Sage50FileLayout.ReadUInt16(buffer, 889)
        setupData.SALES_NOMINAL = Sage50FileLayout.ReadCp1252String(buffer, 457, 8).Trim()
        setupData.STOCK_CATEGORY = Sage50FileLayout.ReadInt16(buffer, 976)
        setupData.STOCK_DEPARTMENT = Sage50FileLayout.ReadInt16(buffer, 972)
        setupData.STOCK_NOMINAL = Sage50FileLayout.ReadCp1252String(buffer, 954, 8).Trim()
        setupData.STOCK_PURCHASE_NOMINAL = Sage50FileLayout.ReadCp1252String(buffer, 978, 8).Trim()
        setupData.STOCK_QTYDP = Sage50FileLayout.ReadInt16(buffer, 1014)
        setupData.STOCK_TAXCODE = Sage50FileLayout.ReadInt16(buffer, 974)
        setupData.STOCK_UNITDP = Sage50FileLayout.ReadInt16(buffer, 1012)
        setupData.STOCK_UNITS = Sage50FileLayout.ReadCp1252String(buffer, 963, 8).Trim()
        setupData.TELEPHONE = Sage50FileLayout.ReadCp1252String(buffer, 3898, 30).Trim()
        setupData.VAT_CASH_FLAG = buffer(1029)
        setupData.VAT_REG_NUMBER = Sage50FileLayout.ReadCp1252String(buffer, 3960, 20).Trim()
        setupData.VAT_REGISTERED_FLAG = buffer(3870)
        setupData.VAT_SCHEME_FLAG = buffer(1029)
        setupData.S1_TAX_CODE = Sage50FileLayout.ReadInt16(buffer, 3778)
        setupData.S2_TAX_CODE = Sage50FileLayout.ReadInt16(buffer, 3780)
        setupData.S3_TAX_CODE = Sage50FileLayout.ReadInt16(buffer, 3782)

        ' Publishing happens only after every field is read. A failing read therefore never
        ' reaches setSetupData, and the 26002 event is not written.
        SetupDataFunctions.SetupData.setSetupData(setupData)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102521), 26002, 26, 0)
    End Sub

    ''' <summary>
    ''' Builds one split line of a transaction: amounts, dates, links and references at fixed
    ''' offsets. The first byte is mapped to a type and name through HeaderData.sdoIntegerToType as
    ''' in ParseHeader, and the outstanding figures are derived at the end.
    ''' </summary>
    Friend Function ParseSplitData(splitBuffer() As Byte) As SplitData
        Dim newSplit As New SplitData
        ' Amounts are six consecutive doubles: net 119, tax 127 and paid 135, then the foreign
        ' net, tax and paid at 143, 151 and 159.
        newSplit.amountPaid = Sage50FileLayout.ReadDouble(splitBuffer, 135)
        newSplit.transactionDate = Sage50FileLayout.ReadDate(splitBuffer, 107)
        newSplit.DELETED_FLAG = Sage50FileLayout.ReadInt16(splitBuffer, 207)
        newSplit.departmentCode = Sage50FileLayout.ReadInt16(splitBuffer, 111)
        newSplit.details = Sage50FileLayout.ReadCp1252String(splitBuffer, 10, 60).Trim
        newSplit.extraRef = Sage50FileLayout.ReadCp1252String(splitBuffer, 212, 30).Trim
        newSplit.foreignNetAmount = Sage50FileLayout.ReadDouble(splitBuffer, 143)
        newSplit.foreignTaxAmount = Sage50FileLayout.ReadDouble(splitBuffer, 151)
        newSplit.foreignAmountPaid = Sage50FileLayout.ReadDouble(splitBuffer, 159)
        ' HEADER_NUMBER, NEXT_SPLIT and PREV_SPLIT are consecutive Int32 values at 175, 179 and
        ' 183. NEXT_NOMINAL and PREV_NOMINAL follow at 195 and 199.
        newSplit.HEADER_NUMBER = Sage50FileLayout.ReadInt32(splitBuffer, 175)
        newSplit.netAmount = Sage50FileLayout.ReadDouble(splitBuffer, 119)
        newSplit.NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(splitBuffer, 1, 8).Trim
        newSplit.NEXT_NOMINAL = Sage50FileLayout.ReadInt32(splitBuffer, 195)
        newSplit.NEXT_SPLIT = Sage50FileLayout.ReadInt32(splitBuffer, 179)
        newSplit.POSTED_DATE = Sage50FileLayout.ReadDate(splitBuffer, 109)
        ' Next one's "prev nominal":
        newSplit.PREV_NOMINAL = Sage50FileLayout.ReadInt32(splitBuffer, 199)
        ' and "prev split":
        newSplit.PREV_SPLIT = Sage50FileLayout.ReadInt32(splitBuffer, 183)
        ' The modify date has no Try guard, so an unreadable value fails the whole split.
        newSplit.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(splitBuffer, 450)
        newSplit.taxAmount = Sage50FileLayout.ReadDouble(splitBuffer, 127)
        newSplit.taxCode = Sage50FileLayout.ReadInt16(splitBuffer, 115)
        newSplit.TRAN_NUMBER = Sage50FileLayout.ReadInt32(splitBuffer, 277)
        newSplit.typeAsSdoInteger = splitBuffer(0)
        Dim temp As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(newSplit.typeAsSdoInteger)
        newSplit.type = temp.type
        newSplit.typeName = temp.name
        newSplit.projectId = Sage50FileLayout.ReadInt32(splitBuffer, 281)
        newSplit.costCodeId = Sage50FileLayout.ReadInt32(splitBuffer, 285)
        ' Outstanding is net + tax - paid with no rounding, e.g. 50 + 10 - 60 = 0 for a fully paid
        ' split. The foreign figure uses the foreign columns the same way.
        newSplit.outstandingAmount = newSplit.netAmount + newSplit.taxAmount - newSplit.amountPaid
        newSplit.foreignOutstandingAmount = newSplit.foreignNetAmount + newSplit.foreignTaxAmount - newSplit.foreignAmountPaid
        Return newSplit
    End Function

    ''' <summary>
    ''' Maps one record to a LedgerRecord. The first byte is kept as Sequence and also passed to
    ''' HeaderData.sdoIntegerToType, whose type and name become Code and Title.
    ''' </summary>
    Friend Function ParseTransactionSummary(ByVal buffer() As Byte) As LedgerRecord
        Dim record As New LedgerRecord
        ' The stored double is converted with CDec, which throws OverflowException for values
        ' outside Decimal's range. Balance at 136 is kept as read.
        record.Amount = CDec(Sage50FileLayout.ReadDouble(buffer, 128))
        record.PostDate = Sage50FileLayout.ReadDate(buffer, 126)
        record.Period = Sage50FileLayout.ReadInt16(buffer, 180)
        record.Description = Sage50FileLayout.ReadCp1252String(buffer, 32, 60).Trim
        record.Flags = Sage50FileLayout.ReadInt32(buffer, 176)
        record.Balance = Sage50FileLayout.ReadDouble(buffer, 136)
        record.Department = Sage50FileLayout.ReadInt32(buffer, 156)
        record.Project = Sage50FileLayout.ReadInt32(buffer, 168)
        record.Category = Sage50FileLayout.ReadInt32(buffer, 172)
        record.DueDate = Sage50FileLayout.ReadDate(buffer, 325)
        record.CreatedDate = Sage50FileLayout.ReadDate(buffer, 333)
        record.Note = Sage50FileLayout.ReadCp1252String(buffer, 1, 30).Trim
        record.BlockNumber = Sage50FileLayout.ReadInt32(buffer, 160)
        record.LinkNumber = Sage50FileLayout.ReadInt32(buffer, 164)
        ' CInt widens the unsigned byte, so Sequence always lies between 0 and 255.
        record.Sequence = CInt(buffer(0))
        Dim label As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(record.Sequence())
        record.Code = label.type
        record.Title = label.name
        ' The Int16 at 152 is widened with CInt, so negative stored values stay negative.
        record.Checksum = CInt(Sage50FileLayout.ReadInt16(buffer, 152))
        record.Memo = Sage50FileLayout.ReadCp1252String(buffer, 93, 32).Trim
        Return record
    End Function

    ''' <summary>
    ''' Returns the first 30 bytes as trimmed text and ignores the rest of the buffer.
    ''' </summary>
    Friend Function ParseReference(ByVal buffer() As Byte) As String
        Return Sage50FileLayout.ReadCp1252String(buffer, 0, 30).Trim
    End Function

    ''' <summary>
    ''' Builds a stock movement. The stock code comes from the caller rather than from the buffer,
    ''' and every other field is read at a fixed offset.
    ''' </summary>
    Friend Function ParseStockTransaction(ByVal stockCode As String, ByVal buffer() As Byte) As StockUpdateFunctions.StockTransaction
        Dim tran As New StockUpdateFunctions.StockTransaction
        tran.ARTEFACT_TYPE = buffer(250)
        ' QUANTITY, COST_PRICE, DISCOUNT_COST_PRICE, SALES_PRICE and QTY_USED are consecutive
        ' doubles on an 8-byte stride from 123 to 155.
        tran.COST_PRICE = Sage50FileLayout.ReadDouble(buffer, 131)
        tran.DATE = Sage50FileLayout.ReadDate(buffer, 165)
        tran.DETAILS = Sage50FileLayout.ReadCp1252String(buffer, 31, 60).Trim
        tran.DISCOUNT_COST_PRICE = Sage50FileLayout.ReadDouble(buffer, 139)
        tran.GDN_NUMBER = Sage50FileLayout.ReadInt32(buffer, 251)
        tran.GRN_NUMBER = Sage50FileLayout.ReadInt32(buffer, 255)
        tran.ISP_REFERENCE = Sage50FileLayout.ReadInt32(buffer, 246)
        tran.NEXT_ITEM = Sage50FileLayout.ReadInt32(buffer, 167)
        tran.PREV_ITEM = Sage50FileLayout.ReadInt32(buffer, 171)
        tran.QTY_USED = Sage50FileLayout.ReadDouble(buffer, 155)
        tran.QUANTITY = Sage50FileLayout.ReadDouble(buffer, 123)
        tran.REFERENCE = Sage50FileLayout.ReadCp1252String(buffer, 92, 30).Trim
        tran.SALES_PRICE = Sage50FileLayout.ReadDouble(buffer, 147)
        tran.STOCK_CODE = stockCode
        tran.TYPE = buffer(163)
        tran.costCodeId = Sage50FileLayout.ReadInt32(buffer, 240)
        tran.projectId = Sage50FileLayout.ReadInt32(buffer, 236)
        Return tran
    End Function

    ''' <summary>
    ''' Shares most offsets with ParseCustomer: addresses from 70, monthly series from 3772, 3884,
    ''' 3996 and 4124, and header links at 4108 and 4112. It takes the account reference from the
    ''' caller, validates it before reading, and adds bank, BACS and payment fields.
    ''' </summary>
    Friend Function ParseSupplier(ByVal buffer() As Byte, ByVal code As String) As SupplierFunctions.SupplierCode
        Dim supp As New SupplierFunctions.SupplierCode

        supp.ACCOUNT_REF = code
        If supp.ACCOUNT_REF.Contains(Chr(255)) Or supp.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then Throw New InvalidRecordException(StringTable.GetString(-54333386))
        supp.ACCOUNT_ON_HOLD = buffer(1118)
        supp.ACCOUNT_STATUS = Sage50FileLayout.ReadInt16(buffer, 1687)
        supp.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(buffer, 70, 60).Trim
        supp.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(buffer, 131, 60).Trim
        supp.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(buffer, 192, 60).Trim
        supp.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(buffer, 253, 60).Trim
        supp.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(buffer, 314, 60).Trim
        supp.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(buffer, 927, 30).Trim
        supp.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(buffer, 958, 30).Trim
        supp.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(buffer, 989, 30).Trim
        supp.BALANCE = Sage50FileLayout.ReadDouble(buffer, 3752)
        ' BANK_ACCOUNT_NAME at 1120, BANK_NAME at 1181, and BANK_ADDRESS_1 to BANK_ADDRESS_5 from
        ' 1242 to 1486 continue one 61-byte stride. The 10-byte sort code at 1547 and the account
        ' number at 1558 follow.
        supp.BANK_ACCOUNT_NAME = Sage50FileLayout.ReadCp1252String(buffer, 1120, 60).Trim
        supp.BANK_ACCOUNT_NUMBER = Sage50FileLayout.ReadCp1252String(buffer, 1558, 60).Trim
        supp.BANK_ADDITIONAL_REF1 = Sage50FileLayout.ReadCp1252String(buffer, 2833, 60).Trim
        supp.BANK_ADDITIONAL_REF2 = Sage50FileLayout.ReadCp1252String(buffer, 2894, 60).Trim
        supp.BANK_ADDITIONAL_REF3 = Sage50FileLayout.ReadCp1252String(buffer, 2955, 60).Trim
        supp.BANK_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(buffer, 1242, 60).Trim
        supp.BANK_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(buffer, 1303, 60).Trim
        supp.BANK_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(buffer, 1364, 60).Trim
        supp.BANK_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(buffer, 1425, 60).Trim
        supp.BANK_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(buffer, 1486, 60).Trim
        ' IBAN at 2650, BIC/SWIFT at 2711, roll number at 2772 and the three additional references
        ' at 2833, 2894 and 2955 form another run of 60-byte slots on a 61-byte stride.
        supp.BANK_BICSWIFT = Sage50FileLayout.ReadCp1252String(buffer, 2711, 60).Trim
        supp.BANK_IBAN = Sage50FileLayout.ReadCp1252String(buffer, 2650, 60).Trim
        supp.BANK_NAME = Sage50FileLayout.ReadCp1252String(buffer, 1181, 60).Trim
        supp.BANK_ROLL_NUMBER = Sage50FileLayout.ReadCp1252String(buffer, 2772, 60).Trim
        supp.BANK_SORT_CODE = Sage50FileLayout.ReadCp1252String(buffer, 1547, 10).Trim
        supp.BUILD_SOCIETY_REF = Sage50FileLayout.ReadCp1252String(buffer, 2301, 60).Trim
        supp.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(buffer, 375, 30).Trim
        supp.COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(buffer, 2622, 2).Trim
        supp.CURRENCY = buffer(1116)
        supp.DEF_FUND_NUMBER = Sage50FileLayout.ReadInt32(buffer, 2642)
        supp.DEF_NOM_CODE = Sage50FileLayout.ReadCp1252String(buffer, 1051, 8).Trim
        supp.DEF_TAX_CODE = Sage50FileLayout.ReadInt16(buffer, 1673)
        supp.DEPT_NUMBER = Sage50FileLayout.ReadInt16(buffer, 1671)
        supp.DISCOUNT_RATE = Sage50FileLayout.ReadDouble(buffer, 1659)
        supp.E_MAIL = Sage50FileLayout.ReadCp1252String(buffer, 1693, 255).Trim
        supp.E_MAIL2 = Sage50FileLayout.ReadCp1252String(buffer, 3162, 255).Trim
        supp.E_MAIL3 = Sage50FileLayout.ReadCp1252String(buffer, 3418, 255).Trim
        supp.FIRST_HEADER = Sage50FileLayout.ReadInt32(buffer, 4108)
        supp.LAST_HEADER = Sage50FileLayout.ReadInt32(buffer, 4112)
        supp.INACTIVE_FLAG = buffer(3751)
        supp.NAME = Sage50FileLayout.ReadCp1252String(buffer, 9, 60).Trim
        supp.OVERRIDE_PRODUCT_NOMINAL = buffer(2641)
        supp.OVERRIDE_PRODUCT_TAX = buffer(1119)
        supp.PRICE_LIST_REF = Sage50FileLayout.ReadCp1252String(buffer, 2598, 8).Trim
        supp.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(buffer, 1619)
        supp.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(buffer, 1669)
        supp.TELEPHONE = Sage50FileLayout.ReadCp1252String(buffer, 406, 30).Trim
        supp.TELEPHONE_2 = Sage50FileLayout.ReadCp1252String(buffer, 2205, 30).Trim
        supp.VAT_REG_NUMBER = Sage50FileLayout.ReadCp1252String(buffer, 1060, 20).Trim
        ' Extended properties:
        supp.ACCOUNT_MANAGER = Sage50FileLayout.ReadCp1252String(buffer, 2500, 60).Trim
        supp.CREDIT_LIMIT = Sage50FileLayout.ReadDouble(buffer, 1627)
        supp.CREDIT_MTH1 = Sage50FileLayout.ReadDouble(buffer, 3884)
        supp.CREDIT_MTH2 = Sage50FileLayout.ReadDouble(buffer, 3892)
        supp.CREDIT_MTH3 = Sage50FileLayout.ReadDouble(buffer, 3900)
        supp.CREDIT_MTH4 = Sage50FileLayout.ReadDouble(buffer, 3908)
        supp.CREDIT_MTH5 = Sage50FileLayout.ReadDouble(buffer, 3916)
        supp.CREDIT_MTH6 = Sage50FileLayout.ReadDouble(buffer, 3924)
        supp.CREDIT_MTH7 = Sage50FileLayout.ReadDouble(buffer, 3932)
        supp.CREDIT_MTH8 = Sage50FileLayout.ReadDouble(buffer, 3940)
        supp.CREDIT_MTH9 = Sage50FileLayout.ReadDouble(buffer, 3948)
        supp.CREDIT_MTH10 = Sage50FileLayout.ReadDouble(buffer, 3956)
        supp.CREDIT_MTH11 = Sage50FileLayout.ReadDouble(buffer, 3964)
        supp.CREDIT_MTH12 = Sage50FileLayout.ReadDouble(buffer, 3972)
        supp.CREDIT_POSITION = Sage50FileLayout.ReadInt16(buffer, 2625)
        supp.INVOICE_MTH1 = Sage50FileLayout.ReadDouble(buffer, 3772)
        supp.INVOICE_MTH2 = Sage50FileLayout.ReadDouble(buffer, 3780)
        supp.INVOICE_MTH3 = Sage50FileLayout.ReadDouble(buffer, 3788)
        supp.INVOICE_MTH4 = Sage50FileLayout.ReadDouble(buffer, 3796)
        supp.INVOICE_MTH5 = Sage50FileLayout.ReadDouble(buffer, 3804)
        supp.INVOICE_MTH6 = Sage50FileLayout.ReadDouble(buffer, 3812)
        supp.INVOICE_MTH7 = Sage50FileLayout.ReadDouble(buffer, 3820)
        supp.INVOICE_MTH8 = Sage50FileLayout.ReadDouble(buffer, 3828)
        supp.INVOICE_MTH9 = Sage50FileLayout.ReadDouble(buffer, 3836)
        supp.INVOICE_MTH10 = Sage50FileLayout.ReadDouble(buffer, 3844)
        supp.INVOICE_MTH11 = Sage50FileLayout.ReadDouble(buffer, 3852)
        supp.INVOICE_MTH12 = Sage50FileLayout.ReadDouble(buffer, 3860)
        supp.PAYMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(buffer, 1667)
        supp.PAYMENT_DUE_FROM = Sage50FileLayout.ReadUInt16(buffer, 4325)
        supp.PAYMENT_MTH1 = Sage50FileLayout.ReadDouble(buffer, 3996)
        supp.PAYMENT_MTH2 = Sage50FileLayout.ReadDouble(buffer, 4004)
        supp.PAYMENT_MTH3 = Sage50FileLayout.ReadDouble(buffer, 4012)
        supp.PAYMENT_MTH4 = Sage50FileLayout.ReadDouble(buffer, 4020)
        supp.PAYMENT_MTH5 = Sage50FileLayout.ReadDouble(buffer, 4028)
        supp.PAYMENT_MTH6 = Sage50FileLayout.ReadDouble(buffer, 4036)
        supp.PAYMENT_MTH7 = Sage50FileLayout.ReadDouble(buffer, 4044)
        supp.PAYMENT_MTH8 = Sage50FileLayout.ReadDouble(buffer, 4052)
        supp.PAYMENT_MTH9 = Sage50FileLayout.ReadDouble(buffer, 4060)
        supp.PAYMENT_MTH10 = Sage50FileLayout.ReadDouble(buffer, 4068)
        supp.PAYMENT_MTH11 = Sage50FileLayout.ReadDouble(buffer, 4076)
        supp.PAYMENT_MTH12 = Sage50FileLayout.ReadDouble(buffer, 4084)
        supp.RECEIPT_MTH1 = Sage50FileLayout.ReadDouble(buffer, 4124)
        supp.RECEIPT_MTH2 = Sage50FileLayout.ReadDouble(buffer, 4132)
        supp.RECEIPT_MTH3 = Sage50FileLayout.ReadDouble(buffer, 4140)
        supp.RECEIPT_MTH4 = Sage50FileLayout.ReadDouble(buffer, 4148)
        supp.RECEIPT_MTH5 = Sage50FileLayout.ReadDouble(buffer, 4156)
        supp.RECEIPT_MTH6 = Sage50FileLayout.ReadDouble(buffer, 4164)
        supp.RECEIPT_MTH7 = Sage50FileLayout.ReadDouble(buffer, 4172)
        supp.RECEIPT_MTH8 = Sage50FileLayout.ReadDouble(buffer, 4180)
        supp.RECEIPT_MTH9 = Sage50FileLayout.ReadDouble(buffer, 4188)
        supp.RECEIPT_MTH10 = Sage50FileLayout.ReadDouble(buffer, 4196)
        supp.RECEIPT_MTH11 = Sage50FileLayout.ReadDouble(buffer, 4204)
        supp.RECEIPT_MTH12 = Sage50FileLayout.ReadDouble(buffer, 4212)
        supp.SALES_REP = Sage50FileLayout.ReadCp1252String(buffer, 2439, 60).Trim
        supp.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(buffer, 1669)
        supp.BACS = buffer(2236)
        supp.PAYMENT_TYPE = Sage50FileLayout.ReadUInt16(buffer, 3122)
        supp.TRADE_CONTACT = Sage50FileLayout.ReadCp1252String(buffer, 2561, 30)
        ' new values:
        supp.new_ACCOUNT_REF = supp.ACCOUNT_REF
        supp.new_NAME = supp.NAME
        supp.new_INACTIVE_FLAG = supp.INACTIVE_FLAG

        Return supp
    End Function

    ''' <summary>
    ''' Reads the single control record and publishes its control account numbers through
    ''' ControlData.setControlData. It then slices 100 tax code entries out of the same buffer and
    ''' publishes them through TaxCode.setTaxCodes. Events 25000, 25001 and 25002 mark the start,
    ''' the file opened and the end.
    ''' </summary>
    Friend Sub LoadTaxCodes()
        Dim taxCodes As New List(Of TaxFunctions.TaxCode)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102433), 25000, 25, 0)

        Dim dataBuffers As List(Of Byte()) = RecordFile.OpenRecords(StringTable.GetString(-54347828), Sage50FileLayout.Sage50AccountsDtaFile.ACCOUNT, -1, -1)
        ' Anything other than exactly one buffer, Nothing or an empty list included, logs error
        ' 25006 and throws RecoverableException before either store is updated. OrElse keeps the
        ' Count test from running on Nothing.
        If dataBuffers Is Nothing OrElse dataBuffers.Count <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54102337), 25006, 25, 0)
            Throw New AdvantageCommonCode.RecoverableException
        End If
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102382), 25001, 25, 0)

        ' Handle the setup data:
        Dim buffer() As Byte = dataBuffers(0)
        Dim data As New TaxFunctions.ControlData

        ' Bytes 0 to 71 hold eighteen Int32 control numbers, one per 4-byte slot, and every slot
        ' is read here although the assignments are out of order. LAST_GRN lies far beyond, at
        ' 12408, past the end of the tax code table.
        data.ACCRUALS_NO = Sage50FileLayout.ReadInt32(buffer, 36)
        data.BADDEBTS_NO = Sage50FileLayout.ReadInt32(buffer, 44)
        data.CREDITORS_NO = Sage50FileLayout.ReadInt32(buffer, 4)
        data.DEBTORS_NO = Sage50FileLayout.ReadInt32(buffer, 0)
        data.DEFBANK_NO = Sage50FileLayout.ReadInt32(buffer, 8)
        data.DEFFINANCE_NO = Sage50FileLayout.ReadInt32(buffer, 56)
        data.DEFREVALUE_NO = Sage50FileLayout.ReadInt32(buffer, 60)
        data.DEFSALES_NO = Sage50FileLayout.ReadInt32(buffer, 32)
        data.LAST_GRN = Sage50FileLayout.ReadInt32(buffer, 12408)
        data.MANUALADJUSTMENTS_NO = Sage50FileLayout.ReadInt32(buffer, 68)
        data.MISPOSTINGS_NO = Sage50FileLayout.ReadInt32(buffer, 48)
        data.PDISCOUNT_NO = Sage50FileLayout.ReadInt32(buffer, 24)
        data.PLYEARAC_NO = Sage50FileLayout.ReadInt32(buffer, 28)
        data.PREPAYMENTS_NO = Sage50FileLayout.ReadInt32(buffer, 40)
        data.PTAX_NO = Sage50FileLayout.ReadInt32(buffer, 16)
        data.SDISCOUNT_NO = Sage50FileLayout.ReadInt32(buffer, 20)
        data.STAX_NO = Sage50FileLayout.ReadInt32(buffer, 12)
        data.SUSPENSE_NO = Sage50FileLayout.ReadInt32(buffer, 52)
        data.VATLIABILITY_NO = Sage50FileLayout.ReadInt32(buffer, 64)
        ' Control data is published before the tax code loop, so it is already stored even if a
        ' read in the loop throws.
        TaxFunctions.ControlData.setControlData(data)

        ' Pull the tax values; each code takes 123 bytes, and there are 100 codes (0 to 99).
        Dim i As Integer
        ' Entry i spans 123 bytes: rate double at 92 + 123i, in-use byte at 100 + 123i and 60-byte
        ' description at 104 + 123i. For example, i = 1 reads 215, 223 and 227, and i = 99 reads
        ' 12269, 12277 and 12281 to 12340.
        For i = 0 To 99
            Dim taxCode As New TaxFunctions.TaxCode

            ' NOTE - the index for each of these is the actual byte index, not what it might
            '   be in a for-loop. I'm just incrementing it by 123 for each value depending
            '   upon our loop index...
            Dim inUseFlagIndex As Integer = 100 + i * 123
            Dim descriptionIndex As Integer = 104 + i * 123
            Dim taxRateIndex As Integer = 92 + i * 123

            ' taxRateNumber is the loop index, so list position and code number match for codes 0
            ' to 99. IN_USE is True for any nonzero byte.
            taxCode.taxRateNumber = i
            taxCode.IN_USE = buffer(inUseFlagIndex) <> 0
            taxCode.DESCRIPTION = Sage50FileLayout.ReadCp1252String(buffer, descriptionIndex, 60).Trim
            taxCode.RATE = Sage50FileLayout.ReadDouble(buffer, taxRateIndex)
            taxCodes.Add(taxCode)
        Next

        ' All 100 codes, in use or not, are handed over in one call after the loop, so a failure
        ' partway through publishes none of them.
        TaxFunctions.TaxCode.setTaxCodes(taxCodes)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102285), 25002, 25, 0)
    End Sub
End Module
