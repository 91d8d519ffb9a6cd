''' <summary>
''' Turns fixed-layout binary records, passed in as byte arrays, into typed objects for addresses,
''' bank and nominal accounts, customers, suppliers, products, orders, invoices, line items, splits,
''' projects and tax codes. Most functions create a new object, fill its properties by reading
''' values at hard-coded byte positions through the Sage50FileLayout helpers, work out a few derived
''' totals, and return the object. Several loaders first check a reference and throw
''' InvalidRecordException to reject the record. LoadCustomer and LoadSupplier place their balance
''' and monthly totals relative to the shared BaseOffset. LoadSetupData and LoadTaxCodes are Subs:
''' they open their own data file, log progress, and publish what they read through setSetupData,
''' setControlData and setTaxCodes.
''' </summary>
Friend Module RecordLoader


    ''' <summary>
    ''' Set once, when the module's shared fields are initialised, from GetVersionSizeAdjust(29).
    ''' LoadCustomer and LoadSupplier read the balance at exactly this position and place their
    ''' other version-dependent fields at fixed distances after it, so changing this value moves all
    ''' of those fields together. Writing B for this value: invoice totals sit at B+20 to B+108,
    ''' credits at B+132 to B+220, payments at B+244 to B+332, header links at B+356 and B+360,
    ''' receipts at B+372 to B+460, and the foreign balance at B+482.
    ''' </summary>
    Friend BaseOffset As Integer = Sage50FileLayout.GetVersionSizeAdjust(29)


    ''' <summary>
    ''' Load an address Data
    ''' </summary>
    ''' <param name="addressType">The address type</param>
    ''' <param name="data">The byte data of the address</param>
    ''' <returns>The loaded Address Record</returns>
    Friend Function LoadSageAddress(addressType As AddressFunctions.SageAddressTypes, data() As Byte) As AddressFunctions.SageAddress

        ' Every field is read by absolute position from the one buffer, so the order of the
        ' assignments does not change the result. The one exception is the tax name, which needs
        ' the tax number read first. The caller chooses the address kind, and that choice only
        ' decides which extra fields the Select Case fills.
        Dim address As AddressFunctions.SageAddress = New AddressFunctions.SageAddress
        With address
            .sageAddressType = addressType
            .addressKey = Sage50FileLayout.ReadCp1252String(data, 0, 12).Trim
            .addressLine1 = Sage50FileLayout.ReadCp1252String(data, 152, 60).Trim
            .addressLine2 = Sage50FileLayout.ReadCp1252String(data, 213, 60).Trim
            .addressLine3 = Sage50FileLayout.ReadCp1252String(data, 274, 60).Trim
            .addressLine4 = Sage50FileLayout.ReadCp1252String(data, 335, 60).Trim
            .addressLine5 = Sage50FileLayout.ReadCp1252String(data, 396, 60).Trim
            ' The address number is a four-byte integer at 13. It sits between the 12-byte key at
            ' 0 and the name at 21.
            .addressNumber = Sage50FileLayout.ReadInt32(data, 13)
            ' This single byte from the record is kept apart from sageAddressType. sageAddressType
            ' comes only from the caller and is never read from the data.
            .addressType = data(832)
            .contact = Sage50FileLayout.ReadCp1252String(data, 519, 30).Trim
            .country = Sage50FileLayout.ReadCp1252String(data, 808, 2).Trim
            .description = Sage50FileLayout.ReadCp1252String(data, 82, 30).Trim
            .email = Sage50FileLayout.ReadCp1252String(data, 550, 255).Trim
            .fax = Sage50FileLayout.ReadCp1252String(data, 488, 30).Trim
            .name = Sage50FileLayout.ReadCp1252String(data, 21, 60).Trim
            .notes = Sage50FileLayout.ReadCp1252String(data, 864, 200).Trim
            .role = Sage50FileLayout.ReadCp1252String(data, 833, 30).Trim
            .telephone = Sage50FileLayout.ReadCp1252String(data, 457, 30).Trim
            .telephone2 = Sage50FileLayout.ReadCp1252String(data, 1065, 30).Trim
            ' Customer and supplier records share the same extra fields: an 8-character account
            ' reference at 143, a tax code byte at 806 and a 20-character VAT number at 811. Only
            ' the property that receives the reference differs. COMPANY and any other value add
            ' nothing, so those properties keep their defaults.
            Select Case .sageAddressType
                Case AddressFunctions.SageAddressTypes.CUSTOMER

                    .customer = Sage50FileLayout.ReadCp1252String(data, 143, 8).Trim
                    .taxCodeNumber = data(806)
                    ' The raw tax code byte, 0 to 255, is looked up by number through
                    ' TaxCode.getTaxCodeFromList. Only the DESCRIPTION of the returned entry is
                    ' stored on the address.
                    .taxCodeName = TaxFunctions.TaxCode.getTaxCodeFromList(.taxCodeNumber).DESCRIPTION
                    .vatNumber = Sage50FileLayout.ReadCp1252String(data, 811, 20).Trim

                Case AddressFunctions.SageAddressTypes.SUPPLIER

                    .supplier = Sage50FileLayout.ReadCp1252String(data, 143, 8).Trim
                    .taxCodeNumber = data(806)
                    .taxCodeName = TaxFunctions.TaxCode.getTaxCodeFromList(.taxCodeNumber).DESCRIPTION

                    .vatNumber = Sage50FileLayout.ReadCp1252String(data, 811, 20).Trim

                Case AddressFunctions.SageAddressTypes.COMPANY

            End Select

            ' Set on every path, including COMPANY and unrecognised address kinds, after all the
            ' common fields have been read.
            .fullyLoaded = True

        End With

        Return address

    End Function


    Friend Function LoadBankCode(data() As Byte, ByVal accountRef As String) As BankFunctions.BankCode

        ' The account reference comes from the caller, not from the record. It is checked before
        ' any byte of data is read, so a rejected reference never produces a partly filled object.
        Dim bank As BankFunctions.BankCode = New BankFunctions.BankCode

        '/* Save the Account Reference */
        bank.ACCOUNT_REF = accountRef

        '/* Validate the URN */
        If bank.ACCOUNT_REF.Contains(Chr(255)) Or bank.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then

            ' VB's Or does not short-circuit, so both tests run: the reference must not contain
            ' character 255 and must not equal the StringTable entry. Either failure throws
            ' InvalidRecordException, which callers walking many records have to handle.
            Throw New InvalidRecordException(StringTable.GetString(-54333386))

        End If

        With bank
            ' Account type and currency are stored as raw single bytes (0 to 255), with no mapping
            ' to names.
            .ACCOUNT_TYPE = data(534)
            .CURRENCY = data(497)
            ' The foreign balance is an eight-byte double at 1164. It is the only money value this
            ' loader reads.
            .FOREIGN_BALANCE = Sage50FileLayout.ReadDouble(data, 1164)
            .NAME = Sage50FileLayout.ReadCp1252String(data, 9, 60).Trim
            ' The split counters form one block of four-byte integers: transaction count at 1785,
            ' split count at 1793, and the first and last split pointers at 1797 and 1801. Bytes
            ' 1789 to 1792 are not read.
            .FIRST_SPLIT = Sage50FileLayout.ReadInt32(data, 1797)
            .LAST_SPLIT = Sage50FileLayout.ReadInt32(data, 1801)
            .NO_OF_SPLIT = Sage50FileLayout.ReadInt32(data, 1793)
            .NO_OF_TRAN = Sage50FileLayout.ReadInt32(data, 1785)
        End With

        ' Assigning to the function name sets the return value just as Return would, and nothing
        ' runs after it.
        LoadBankCode = bank

    End Function


    Friend Function LoadBankRemittance(data() As Byte) As BankRemittanceData


        ' Unlike the other loaders, none of these text fields is trimmed. Values keep any padding
        ' the helper returns, so comparisons against them must allow for trailing spaces.
        Dim bankrem As BankRemittanceData = New BankRemittanceData()

        With bankrem
            .ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 27, 8)
            .ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 283, 60)
            .ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 344, 60)
            .ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 405, 60)
            .ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 466, 60)
            .ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 527, 60)
            ' The record opens with three 8-character fields: URN at 0, index at 9 and bank at 18.
            ' The account reference follows at 27 and the cheque number at 36, each one byte past
            ' the end of the previous field.
            .BANK = Sage50FileLayout.ReadCp1252String(data, 18, 8)
            .CHEQUE_NO = Sage50FileLayout.ReadCp1252String(data, 36, 30)
            ' Dates are two-byte values. PAYMENT_DATE at 67 sits just before the four-byte
            ' PAYMENT_NO at 69, and DATE at 76 sits just after the two-character transaction type
            ' at 73.
            .DATE = Sage50FileLayout.ReadDate(data, 76)
            .DETAILS = Sage50FileLayout.ReadCp1252String(data, 109, 60)
            .FAX = Sage50FileLayout.ReadCp1252String(data, 619, 30)
            ' Money values are doubles packed eight bytes apart: gross 174, payment 182, net 190,
            ' VAT 198 and foreign rate 206. Three Int16 flags follow at 214, 216 and 218.
            .FOREIGN_RATE = Sage50FileLayout.ReadDouble(data, 206)
            .GROSS_AMOUNT = Sage50FileLayout.ReadDouble(data, 174)
            .INDEX = Sage50FileLayout.ReadCp1252String(data, 9, 8)
            .INV_REF = Sage50FileLayout.ReadCp1252String(data, 78, 30)
            .LASTLINE_FLAG = Sage50FileLayout.ReadInt16(data, 218)
            .NAME = Sage50FileLayout.ReadCp1252String(data, 222, 60)
            .NET_AMOUNT = Sage50FileLayout.ReadDouble(data, 190)
            .PAYMENT_AMOUNT = Sage50FileLayout.ReadDouble(data, 182)
            .PAYMENT_DATE = Sage50FileLayout.ReadDate(data, 67)
            .PAYMENT_FLAG = Sage50FileLayout.ReadInt16(data, 216)
            .PAYMENT_NO = Sage50FileLayout.ReadInt32(data, 69)
            .PRINTED_FLAG = Sage50FileLayout.ReadInt16(data, 214)
            .TAX_CODE = Sage50FileLayout.ReadCp1252String(data, 170, 3)
            .TELEPHONE = Sage50FileLayout.ReadCp1252String(data, 588, 30)
            .TRAN_TYPE = Sage50FileLayout.ReadCp1252String(data, 73, 2)
            .URN = Sage50FileLayout.ReadCp1252String(data, 0, 8)
            .VAT_AMOUNT = Sage50FileLayout.ReadDouble(data, 198)
        End With
        Return bankrem

    End Function


    Friend Function LoadCategory(data() As Byte) As CategoryFunctions.Category

        Dim cat As CategoryFunctions.Category = New CategoryFunctions.Category

        ' The category bounds are stored as text, not as binary numbers. The 8-character high
        ' bound at 70 and the low bound at 61 are each trimmed and then parsed.
        Dim byteHigh As String = Sage50FileLayout.ReadCp1252String(data, 70, 8).Trim

        ' A blank bound becomes 0. Otherwise Convert.ToInt32 parses the text, so "  4000  " gives
        ' 4000. Non-numeric text throws FormatException and a value outside the Int32 range throws
        ' OverflowException; both reach the caller.
        If byteHigh = String.Empty Then
            cat.HIGH = 0
        Else
            cat.HIGH = Convert.ToInt32(byteHigh)
        End If

        Dim byteLow As String = Sage50FileLayout.ReadCp1252String(data, 61, 8).Trim

        If byteLow = String.Empty Then
            cat.LOW = 0
        Else
            cat.LOW = Convert.ToInt32(byteLow)
        End If

        ' The 60-character category name is at 0, just before the low bound at 61.
        cat.NAME = Sage50FileLayout.ReadCp1252String(data, 0, 60).Trim

        Return cat

    End Function


    Friend Function LoadCharityFund(data() As Byte, ByVal fundId As Integer) As CharityFundFunctions.CharityFund
        'Load a Charity Record
        '=====================
        '

        Dim charity As CharityFundFunctions.CharityFund = New CharityFundFunctions.CharityFund

        ' The fund id comes from the caller and is checked before any data is read. Only -1 is
        ' rejected; 0 and every other value, including other negatives, pass.
        charity.FUNDID = fundId

        '/* Validate the URN */
        If charity.FUNDID = -1 Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If

        ' The fund type is an Int32 at 4; this loader does not read bytes 0 to 3. The description
        ' field is 63 bytes wide, so the contact starts at 72, with held-by at 103 and the nominal
        ' code at 166.
        charity.FUNDTYPE = Sage50FileLayout.ReadInt32(data, 4)
        charity.DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 8, 63).Trim
        charity.CONTACT = Sage50FileLayout.ReadCp1252String(data, 72, 30).Trim
        charity.HELDBY = Sage50FileLayout.ReadCp1252String(data, 103, 62).Trim
        charity.NOMINAL = Sage50FileLayout.ReadCp1252String(data, 166, 8).Trim
        ' Balance and opening balance are adjacent eight-byte doubles at 175 and 183.
        charity.BALANCE = Sage50FileLayout.ReadDouble(data, 175)
        charity.OPENING_BALANCE = Sage50FileLayout.ReadDouble(data, 183)

        Return charity
    End Function


    Friend Function LoadChartOfAccounts(data() As Byte) As ChartOfAccountsFunctions.ChartData

        '  /* Save the name */
        Dim chart As ChartOfAccountsFunctions.ChartData = New ChartOfAccountsFunctions.ChartData

        ' The chart name takes the first 60 bytes. The first group name starts at 61, one byte
        ' after it.
        chart.CHART_NAME = Sage50FileLayout.ReadCp1252String(data, 0, 60).Trim

        '  /* Set any other variables */
        chart.NAME_CAPITAL_RESERVES = Sage50FileLayout.ReadCp1252String(data, 829, 60).Trim
        ' The ten group names are 60-character fields spaced 96 bytes apart, starting with sales
        ' at 61 and ending with taxation at 925. The other names sit at 157, 253, 349, 445, 541,
        ' 637, 733 and 829.
        chart.NAME_CURRENT_ASSETS = Sage50FileLayout.ReadCp1252String(data, 541, 60).Trim
        chart.NAME_CURRENT_LIABILITIES = Sage50FileLayout.ReadCp1252String(data, 637, 60).Trim
        chart.NAME_EXPENSE = Sage50FileLayout.ReadCp1252String(data, 253, 60).Trim
        chart.NAME_FIXED_ASSETS = Sage50FileLayout.ReadCp1252String(data, 445, 60).Trim
        chart.NAME_LONG_TERM_LIABILITIES = Sage50FileLayout.ReadCp1252String(data, 733, 60).Trim
        chart.NAME_OVERHEADS = Sage50FileLayout.ReadCp1252String(data, 349, 60).Trim
        chart.NAME_PURCHASE = Sage50FileLayout.ReadCp1252String(data, 157, 60).Trim
        chart.NAME_SALES = Sage50FileLayout.ReadCp1252String(data, 61, 60).Trim
        chart.NAME_TAXATION = Sage50FileLayout.ReadCp1252String(data, 925, 60).Trim

        ' Each index byte sits 61 bytes after the start of its group name: sales 61 → 122,
        ' purchase 157 → 218, expense 253 → 314, capital reserves 829 → 890. Values are raw bytes
        ' from 0 to 255.
        chart.SALES_INDEX = data(122)
        chart.CAPITAL_RESERVES_INDEX = data(890)
        chart.CURRENT_ASSETS_INDEX = data(602)
        chart.CURRENT_LIABILITIES_INDEX = data(698)
        chart.EXPENSE_INDEX = data(314)
        chart.FIXED_ASSETS_INDEX = data(506)
        chart.LONG_TERM_LIABILITIES_INDEX = data(794)
        chart.OVERHEADS_INDEX = data(410)
        chart.PURCHASE_INDEX = data(218)

        ' If the eight bytes at 1021 cannot be converted, the catch stores the OLE Automation base
        ' date (day zero), so a damaged timestamp does not stop the chart from loading.
        Try
            chart.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 1021)
        Catch
            chart.RECORD_CREATE_DATE = New Date(1899, 12, 30)
        End Try

        ' The deleted flag is an Int16 at 1037, directly after the two eight-byte timestamps at
        ' 1021 and 1029.
        chart.RECORD_DELETED = Sage50FileLayout.ReadInt16(data, 1037)

        ' Same fallback as the creation date, applied to the modification timestamp at 1029.
        Try
            chart.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 1029)
        Catch
            chart.RECORD_MODIFY_DATE = New Date(1899, 12, 30)
        End Try

        Return chart

    End Function


    Friend Function LoadCostCode(data() As Byte) As CostCodeFunctions.CostCode

        '/*  Call the code to return the information */
        Dim costCodeRecord As CostCodeFunctions.CostCode = New CostCodeFunctions.CostCode()
        With costCodeRecord
            ' The ID is the Int32 at 0, so the 8-character reference starts at 4. The description
            ' follows at 13, after one spare byte.
            .Reference = Sage50FileLayout.ReadCp1252String(data, 4, 8).Trim
            .Description = Sage50FileLayout.ReadCp1252String(data, 13, 60).Trim
            .CostCodeID = Sage50FileLayout.ReadInt32(data, 0)
        End With

        Return costCodeRecord
    End Function


    Friend Function LoadCountry(data() As Byte) As CountryFunctions.Country

        ' The 30-character name is at 0, the two-letter code at 31, the 100-character VAT format
        ' at 34, and the EU flag as an Int16 at 135.
        Dim countryRecord As CountryFunctions.Country = New CountryFunctions.Country With {.COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(data, 31, 2).Trim,
                                                                                     .COUNTRY_NAME = Sage50FileLayout.ReadCp1252String(data, 0, 30).Trim,
                                                                                     .EU_MEMBER = Sage50FileLayout.ReadInt16(data, 135),
                                                                                     .VAT_FORMAT = Sage50FileLayout.ReadCp1252String(data, 34, 100).Trim}
        Return countryRecord
    End Function


    Friend Function LoadCurrency(data() As Byte) As CurrencyFunctions.Currency

        ' The name occupies 0 to 29. The three-character code at 31 and symbol at 35 follow, then
        ' the exchange rate as a double at 39.
        Dim currencyRecord As CurrencyFunctions.Currency = New CurrencyFunctions.Currency With {.CODE = Sage50FileLayout.ReadCp1252String(data, 31, 3).Trim,
                                                                                         .EXCHANGE_RATE = Sage50FileLayout.ReadDouble(data, 39),
                                                                                         .NAME = Sage50FileLayout.ReadCp1252String(data, 0, 30).Trim,
                                                                                         .SYMBOL = Sage50FileLayout.ReadCp1252String(data, 35, 3).Trim}
        Return currencyRecord
    End Function


    Friend Function LoadCustomer(data() As Byte) As CustomerFunctions.Customer

        Dim customerRecord As CustomerFunctions.Customer = New CustomerFunctions.Customer

        With customerRecord

            ' Unlike LoadSupplier, which stores the caller's reference, this loader reads the
            ' account reference from the record itself. It checks the reference before reading any
            ' other field.
            .ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 0, 8).Trim
            ' Both tests run, because Or does not short-circuit. Character 255 anywhere in the
            ' reference, or an exact match with the StringTable entry, rejects the record.
            If .ACCOUNT_REF.Contains(Chr(255)) Or .ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then

                Throw New InvalidRecordException(StringTable.GetString(-54333386)) '  /* Validate the URN */
            End If


            ' Several single-byte flags sit together: currency at 1209, discount type at 1210,
            ' on-hold at 1211 and product-tax override at 1212.
            .ACCOUNT_ON_HOLD = data(1211)
            .ACCOUNT_STATUS = Sage50FileLayout.ReadInt16(data, 1780)
            .ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 70, 60).Trim
            .ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 131, 60).Trim
            .ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 192, 60).Trim
            .ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 253, 60).Trim
            .ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 314, 60).Trim
            ' The balance is read at BaseOffset itself. Fields that use BaseOffset move with the
            ' version adjustment; all other positions in this function are fixed.
            .BALANCE = Sage50FileLayout.ReadDouble(data, BaseOffset)
            .ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(data, 927, 30).Trim
            .ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(data, 958, 30).Trim
            .ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(data, 989, 30).Trim
            .ANALYSIS_4 = Sage50FileLayout.ReadCp1252String(data, 1020, 30).Trim
            .ANALYSIS_5 = Sage50FileLayout.ReadCp1252String(data, 1051, 30).Trim
            .ANALYSIS_6 = Sage50FileLayout.ReadCp1252String(data, 1082, 30).Trim
            .CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 375, 30).Trim
            ' The two-letter country code is at 2715, with the credit position Int16 just after it
            ' at 2718.
            .COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(data, 2715, 2).Trim
            .CURRENCY = data(1209)
            .DEF_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1144, 8).Trim
            .DEF_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1766)
            .DEL_NAME = Sage50FileLayout.ReadCp1252String(data, 468, 60).Trim
            .DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 529, 60).Trim
            .DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 590, 60).Trim
            .DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 651, 60).Trim
            .DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 712, 60).Trim
            .DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 773, 60).Trim
            .DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1764)
            .DISCOUNT_RATE = Sage50FileLayout.ReadDouble(data, 1752)
            .DISCOUNT_TYPE = data(1210)
            ' The six e-mail fields are 255 characters each. The first is at 1786; the other five
            ' run from 3255 to 4279, spaced 256 bytes apart.
            .E_MAIL = Sage50FileLayout.ReadCp1252String(data, 1786, 255).Trim
            .E_MAIL2 = Sage50FileLayout.ReadCp1252String(data, 3255, 255).Trim
            .E_MAIL3 = Sage50FileLayout.ReadCp1252String(data, 3511, 255).Trim
            .E_MAIL4 = Sage50FileLayout.ReadCp1252String(data, 3767, 255).Trim
            .E_MAIL5 = Sage50FileLayout.ReadCp1252String(data, 4023, 255).Trim
            .E_MAIL6 = Sage50FileLayout.ReadCp1252String(data, 4279, 255).Trim
            ' The first and last header links are Int32s at B+356 and B+360. The header count
            ' stays at the fixed position 6083.
            .FIRST_HEADER = Sage50FileLayout.ReadInt32(data, BaseOffset + 356)
            .INACTIVE_FLAG = data(4612)
            .LAST_HEADER = Sage50FileLayout.ReadInt32(data, BaseOffset + 360)
            ' The last invoice and last payment dates are two-byte values at B+8 and B+10, one
            ' after the other.
            .LAST_INV_DATE = Sage50FileLayout.ReadDate(data, BaseOffset + 8)
            .LAST_PAY_DATE = Sage50FileLayout.ReadDate(data, BaseOffset + 10)
            .NAME = Sage50FileLayout.ReadCp1252String(data, 9, 60).Trim
            .NO_OF_HEADER = Sage50FileLayout.ReadInt32(data, 6083)
            .OVERRIDE_PRODUCT_NOMINAL = data(2734)
            .OVERRIDE_PRODUCT_TAX = data(1212)
            .PRICE_LIST_REF = Sage50FileLayout.ReadCp1252String(data, 2691, 8).Trim

            ' Creation and modification timestamps fall back to the OLE Automation base date when
            ' the eight bytes at 6217 or 6225 cannot be converted, so the customer still loads.
            Try
                .RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 6217)
            Catch
                .RECORD_CREATE_DATE = New Date(1899, 12, 30)
            End Try

            Try
                .RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 6225)
            Catch
                .RECORD_MODIFY_DATE = New Date(1899, 12, 30)
            End Try

            .SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1712)
            .SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1762)
            .TELEPHONE = Sage50FileLayout.ReadCp1252String(data, 406, 30).Trim
            .TELEPHONE_2 = Sage50FileLayout.ReadCp1252String(data, 2298, 30).Trim
            ' The foreign balance is an eight-byte double at B+482, after the last receipt total.
            .TRADER_FOREIGN_BALANCE = Sage50FileLayout.ReadDouble(data, BaseOffset + 482)
            .VAT_REG_NUMBER = Sage50FileLayout.ReadCp1252String(data, 1153, 20).Trim
            .WWW = Sage50FileLayout.ReadCp1252String(data, 2042, 255).Trim
            .ACCOUNT_MANAGER = Sage50FileLayout.ReadCp1252String(data, 2593, 60).Trim
            .CREDIT_LIMIT = Sage50FileLayout.ReadDouble(data, 1720)
            ' Twelve monthly credit totals, each eight bytes after the last: month n is at
            ' B+132+8×(n−1), so month 12 is at B+220.
            .CREDIT_MTH1 = Sage50FileLayout.ReadDouble(data, BaseOffset + 132)
            .CREDIT_MTH2 = Sage50FileLayout.ReadDouble(data, BaseOffset + 140)
            .CREDIT_MTH3 = Sage50FileLayout.ReadDouble(data, BaseOffset + 148)
            .CREDIT_MTH4 = Sage50FileLayout.ReadDouble(data, BaseOffset + 156)
            .CREDIT_MTH5 = Sage50FileLayout.ReadDouble(data, BaseOffset + 164)
            .CREDIT_MTH6 = Sage50FileLayout.ReadDouble(data, BaseOffset + 172)
            .CREDIT_MTH7 = Sage50FileLayout.ReadDouble(data, BaseOffset + 180)
            .CREDIT_MTH8 = Sage50FileLayout.ReadDouble(data, BaseOffset + 188)
            .CREDIT_MTH9 = Sage50FileLayout.ReadDouble(data, BaseOffset + 196)
            .CREDIT_MTH10 = Sage50FileLayout.ReadDouble(data, BaseOffset + 204)
            .CREDIT_MTH11 = Sage50FileLayout.ReadDouble(data, BaseOffset + 212)
            .CREDIT_MTH12 = Sage50FileLayout.ReadDouble(data, BaseOffset + 220)
            .CREDIT_POSITION = Sage50FileLayout.ReadInt16(data, 2718)
            ' Invoice totals follow the same rule from B+20: month 5 is at B+20+32 = B+52, and
            ' month 12 is at B+108.
            .INVOICE_MTH1 = Sage50FileLayout.ReadDouble(data, BaseOffset + 20)
            .INVOICE_MTH2 = Sage50FileLayout.ReadDouble(data, BaseOffset + 28)
            .INVOICE_MTH3 = Sage50FileLayout.ReadDouble(data, BaseOffset + 36)
            .INVOICE_MTH4 = Sage50FileLayout.ReadDouble(data, BaseOffset + 44)
            .INVOICE_MTH5 = Sage50FileLayout.ReadDouble(data, BaseOffset + 52)
            .INVOICE_MTH6 = Sage50FileLayout.ReadDouble(data, BaseOffset + 60)
            .INVOICE_MTH7 = Sage50FileLayout.ReadDouble(data, BaseOffset + 68)
            .INVOICE_MTH8 = Sage50FileLayout.ReadDouble(data, BaseOffset + 76)
            .INVOICE_MTH9 = Sage50FileLayout.ReadDouble(data, BaseOffset + 84)
            .INVOICE_MTH10 = Sage50FileLayout.ReadDouble(data, BaseOffset + 92)
            .INVOICE_MTH11 = Sage50FileLayout.ReadDouble(data, BaseOffset + 100)
            .INVOICE_MTH12 = Sage50FileLayout.ReadDouble(data, BaseOffset + 108)
            .PAYMENT_CF = Sage50FileLayout.ReadDouble(data, 6075)
            .PAYMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1760)
            ' PAYMENT_DUE_FROM is read as an unsigned 16-bit value, unlike the signed Int16
            ' due-days value beside it.
            .PAYMENT_DUE_FROM = Sage50FileLayout.ReadUInt16(data, 5186)
            ' Payment totals start at B+244, so month n is at B+244+8×(n−1), ending at B+332.
            .PAYMENT_MTH1 = Sage50FileLayout.ReadDouble(data, BaseOffset + 244)
            .PAYMENT_MTH2 = Sage50FileLayout.ReadDouble(data, BaseOffset + 252)
            .PAYMENT_MTH3 = Sage50FileLayout.ReadDouble(data, BaseOffset + 260)
            .PAYMENT_MTH4 = Sage50FileLayout.ReadDouble(data, BaseOffset + 268)
            .PAYMENT_MTH5 = Sage50FileLayout.ReadDouble(data, BaseOffset + 276)
            .PAYMENT_MTH6 = Sage50FileLayout.ReadDouble(data, BaseOffset + 284)
            .PAYMENT_MTH7 = Sage50FileLayout.ReadDouble(data, BaseOffset + 292)
            .PAYMENT_MTH8 = Sage50FileLayout.ReadDouble(data, BaseOffset + 300)
            .PAYMENT_MTH9 = Sage50FileLayout.ReadDouble(data, BaseOffset + 308)
            .PAYMENT_MTH10 = Sage50FileLayout.ReadDouble(data, BaseOffset + 316)
            .PAYMENT_MTH11 = Sage50FileLayout.ReadDouble(data, BaseOffset + 324)
            .PAYMENT_MTH12 = Sage50FileLayout.ReadDouble(data, BaseOffset + 332)
            ' Receipt totals start at B+372, so month 12 is at B+460. That block sits after the
            ' header links at B+356 and B+360.
            .RECEIPT_MTH1 = Sage50FileLayout.ReadDouble(data, BaseOffset + 372)
            .RECEIPT_MTH2 = Sage50FileLayout.ReadDouble(data, BaseOffset + 380)
            .RECEIPT_MTH3 = Sage50FileLayout.ReadDouble(data, BaseOffset + 388)
            .RECEIPT_MTH4 = Sage50FileLayout.ReadDouble(data, BaseOffset + 396)
            .RECEIPT_MTH5 = Sage50FileLayout.ReadDouble(data, BaseOffset + 404)
            .RECEIPT_MTH6 = Sage50FileLayout.ReadDouble(data, BaseOffset + 412)
            .RECEIPT_MTH7 = Sage50FileLayout.ReadDouble(data, BaseOffset + 420)
            .RECEIPT_MTH8 = Sage50FileLayout.ReadDouble(data, BaseOffset + 428)
            .RECEIPT_MTH9 = Sage50FileLayout.ReadDouble(data, BaseOffset + 436)
            .RECEIPT_MTH10 = Sage50FileLayout.ReadDouble(data, BaseOffset + 444)
            .RECEIPT_MTH11 = Sage50FileLayout.ReadDouble(data, BaseOffset + 452)
            .RECEIPT_MTH12 = Sage50FileLayout.ReadDouble(data, BaseOffset + 460)
            .SALES_REP = Sage50FileLayout.ReadCp1252String(data, 2532, 60).Trim

            ' The new_ properties start as copies of the loaded reference, name and inactive flag.
            ' An object that has not been edited therefore has matching current and new values.
            .new_ACCOUNT_REF = .ACCOUNT_REF
            .new_NAME = .NAME
            .new_INACTIVE_FLAG = .INACTIVE_FLAG

            ' Set last. It is True only on an object whose reads all finished without throwing.
            .fullyLoaded = True

        End With

        Return customerRecord

    End Function


    Friend Function LoadDepartment(data() As Byte) As DepartmentFunctions.DepartmentCode
        ' The department name is read at 4 and the 8-character reference at 65. new_DEPT_REF
        ' starts equal to the loaded reference.
        Dim department As DepartmentFunctions.DepartmentCode = New DepartmentFunctions.DepartmentCode
        With department
            .NAME = Sage50FileLayout.ReadCp1252String(data, 4, 60).Trim
            .DEPT_REF = Sage50FileLayout.ReadCp1252String(data, 65, 8).Trim
            .new_DEPT_REF = .DEPT_REF
        End With

        Return department

    End Function


    Friend Function LoadFinancialBudget(data() As Byte, coString As String) As FinancialBudgetFunctions.FinancialBudget
        ' The nominal reference comes from coString, not from the record.
        Dim financial = New FinancialBudgetFunctions.FinancialBudget
        ' The stored values keep their sign and full precision. The record holds the department
        ' Int32 at 9, year Int16 at 13, budget double at 15, period Int16 at 23, actual double at
        ' 25 and category byte at 41.
        financial.PersistedActual = Sage50FileLayout.ReadDouble(data, 25)
        financial.PersistedBudget = Sage50FileLayout.ReadDouble(data, 15)
        financial.DepartmentID = Sage50FileLayout.ReadInt32(data, 9)
        financial.NomCategory = data(41)
        financial.NominalRefn = coString
        financial.Period = Sage50FileLayout.ReadInt16(data, 23)
        financial.Year = Sage50FileLayout.ReadInt16(data, 13)
        ' Actual and Budget drop the sign and are rounded to two places using Math.Round's default
        ' round-to-even rule. A stored −250.125 becomes 250.125 and then 250.12, not 250.13.
        financial.Actual = Math.Abs(financial.PersistedActual)
        financial.Budget = Math.Abs(financial.PersistedBudget)

        financial.Actual = Math.Round(financial.Actual, 2)
        financial.Budget = Math.Round(financial.Budget, 2)

        Return financial
    End Function

    Friend Function LoadGoodsReceivedNote(URN As String, data() As Byte, withLineItems As Boolean) As GoodsNoteFunctions.GoodsReceivedNote
        Dim goodsNote As GoodsNoteFunctions.GoodsReceivedNote = New GoodsNoteFunctions.GoodsReceivedNote()

        With goodsNote
            ' REFERENCE holds the caller's URN only until the end of the With block, where the
            ' composite key overwrites it.
            .REFERENCE = URN

            .ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 12, 8).Trim

            ' The order number at 0, goods number at 4 and item number at 8 are consecutive
            ' Int32s. They are the three parts of the composite reference.
            .GOODS_NO = Sage50FileLayout.ReadInt32(data, 4)
            .GRN_NEXT = Sage50FileLayout.ReadInt32(data, 178)
            .GRN_PREV = Sage50FileLayout.ReadInt32(data, 182)
            .ITEM_NO = Sage50FileLayout.ReadInt32(data, 8)
            .ORDER_NO = Sage50FileLayout.ReadInt32(data, 0)
            .POP_ITEM_NO = Sage50FileLayout.ReadUInt16(data, 21)

            ' The posted date is a two-byte value at 196, directly before the quantity at 198. If
            ' it cannot be read, the OLE Automation base date is stored instead.
            Try
                .POSTED_DATE = Sage50FileLayout.ReadDate(data, 196)
            Catch ex As Exception
                .POSTED_DATE = New Date(1899, 12, 30)
            End Try

            ' Quantities are doubles eight bytes apart: amount 198, ordered 206, to deliver 214,
            ' received 222 and balance 230.
            .QTY_AMOUNT = Sage50FileLayout.ReadDouble(data, 198)
            .QTY_BALANCE = Sage50FileLayout.ReadDouble(data, 230)
            .QTY_ORDERED = Sage50FileLayout.ReadDouble(data, 206)
            .QTY_RECEIVED = Sage50FileLayout.ReadDouble(data, 222)
            .QTY_TO_DELIVER = Sage50FileLayout.ReadDouble(data, 214)
            .STOCK_CODE = Sage50FileLayout.ReadCp1252String(data, 23, 30).Trim
            .STOCK_DESC = Sage50FileLayout.ReadCp1252String(data, 54, 120).Trim
            .SUPPLIER_GRN = Sage50FileLayout.ReadCp1252String(data, 175, 20).Trim

            ' Both timestamps, at 266 and 274, fall back to the base date rather than failing the
            ' load.
            Try
                .RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 266)
            Catch ex As Exception
                .RECORD_CREATE_DATE = New Date(1899, 12, 30)
            End Try

            Try
                .RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 274)
            Catch ex As Exception
                .RECORD_MODIFY_DATE = New Date(1899, 12, 30)
            End Try

            ' The key is the order number padded to 7 digits, the goods number padded to 8, and
            ' the item number minus one padded to 8. Order 42, goods 3, item 1 gives "0000042" &
            ' "00000003" & "00000000", 23 characters. PadLeft only widens, so longer numbers give
            ' a longer key. An item number of 0 gives "-1", padded to "000000-1".
            .REFERENCE = CStr(.ORDER_NO).PadLeft(7, "0"c) & CStr(.GOODS_NO).PadLeft(8, "0"c) & CStr((.ITEM_NO) - 1).PadLeft(8, "0"c)

        End With

        Return goodsNote
    End Function


    Friend Function LoadHeader(ByVal URN As String, data() As Byte) As HeaderData

        Dim obj As HeaderData = New HeaderData

        With obj
            ' ACCOUNT_REF takes the URN passed by the caller; nothing is read from the record for
            ' it.
            .ACCOUNT_REF = URN
            ' Money doubles sit eight bytes apart: net 152, tax 160, paid 168, foreign net 176,
            ' foreign tax 184 and foreign paid 192. Int32s follow: unique ref 200, first, last and
            ' count of splits at 204, 208 and 212, and account and bank links from 216 to 228.
            .AMOUNT_PAID = Sage50FileLayout.ReadDouble(data, 168)
            .BANK_CODE = Sage50FileLayout.ReadCp1252String(data, 10, 8).Trim
            ' The transaction date at 148 and posted date at 150 are two-byte values, directly
            ' before the net amount at 152.
            .DATE = Sage50FileLayout.ReadDate(data, 148)
            .DATE_DUE = Sage50FileLayout.ReadDate(data, 241)
            .DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 236)
            .DETAILS = Sage50FileLayout.ReadCp1252String(data, 50, 60).Trim
            .EURO_GROSS = Sage50FileLayout.ReadDouble(data, 321)
            .FIRST_SPLIT = Sage50FileLayout.ReadInt32(data, 204)
            .FOREIGN_AMOUNT_PAID = Sage50FileLayout.ReadDouble(data, 192)
            .FOREIGN_GROSS = Sage50FileLayout.ReadDouble(data, 337)
            .FOREIGN_NET_AMOUNT = Sage50FileLayout.ReadDouble(data, 176)
            .FOREIGN_RATE = Sage50FileLayout.ReadDouble(data, 345)
            .FOREIGN_TAX_AMOUNT = Sage50FileLayout.ReadDouble(data, 184)
            .INV_REF = Sage50FileLayout.ReadCp1252String(data, 19, 30).Trim
            .ISP_REFERENCE = Sage50FileLayout.ReadInt32(data, 728)
            .LAST_SPLIT = Sage50FileLayout.ReadInt32(data, 208)
            .NET_AMOUNT = Sage50FileLayout.ReadDouble(data, 152)
            .NEXT_ACCOUNT = Sage50FileLayout.ReadInt32(data, 216)
            .NEXT_BANK = Sage50FileLayout.ReadInt32(data, 224)
            .NO_OF_SPLIT = Sage50FileLayout.ReadInt32(data, 212)
            .PAID_FLAG = Sage50FileLayout.ReadInt16(data, 113)
            .POSTED_DATE = Sage50FileLayout.ReadDate(data, 150)
            .PREV_ACCOUNT = Sage50FileLayout.ReadInt32(data, 220)
            .PREV_BANK = Sage50FileLayout.ReadInt32(data, 228)
            ' Unlike the loaders that wrap ReadOADate in Try, this loader lets a failed conversion
            ' of the timestamp at 1003 propagate out of LoadHeader.
            .RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 1003)
            .TAX_AMOUNT = Sage50FileLayout.ReadDouble(data, 160)
            .UNIQUE_REF = Sage50FileLayout.ReadInt32(data, 200)
            .username = Sage50FileLayout.ReadCp1252String(data, 115, 32).Trim

            ' Byte 0 holds the transaction type number. sdoIntegerToType maps it to the mnemonic
            ' and display name stored just after.
            .typeAsSdoInteger = data(0)

            Dim typeLabel As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(.typeAsSdoInteger)
            .type = typeLabel.type
            .typeName = typeLabel.name

            ' The outstanding amount is net plus tax minus paid, computed through Decimal: net
            ' 100, tax 20 and paid 50 give 70. The foreign figure repeats the sum using the
            ' foreign columns.
            .outstandingAmount = Decimal.Subtract(.NET_AMOUNT + .TAX_AMOUNT, .AMOUNT_PAID)
            .outstandingAmountForeign = Decimal.Subtract(.FOREIGN_NET_AMOUNT + .FOREIGN_TAX_AMOUNT, .FOREIGN_AMOUNT_PAID)
            ' Days run from the transaction date to the current clock time, so the time of day
            ' counts. A date ten days ago seen at 15:00 gives 10.625 days, which CInt rounds to
            ' 11. CInt rounds halves to even, and future dates give negative counts.
            .numberOfDaysOutstanding = CInt((Date.Now - .DATE).TotalDays)

        End With

        Return obj

    End Function


    Friend Function LoadSalesInvoice(invoiceNumber As Integer, data() As Byte, doNotLoadLines As Boolean) As SalesInvoiceFunctions.Invoice


        Dim salesInvoice As New SalesInvoiceFunctions.Invoice

        With salesInvoice

            ' Both invoice number properties come from the caller; the record is not read for
            ' them.
            .INVOICE_NUMBER = invoiceNumber
            .INVOICE_NUMBER_FOR_INVOICES = invoiceNumber

            ' This header layout is the same one LoadSalesOrder and LoadPurchaseOrder read:
            ' account ref at 4, name at 13, five address lines from 74 spaced 61 apart, and the
            ' delivery address from 440.
            .ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 4, 8).Trim
            .ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 74, 60).Trim
            .ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 135, 60).Trim
            .ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 196, 60).Trim
            .ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 257, 60).Trim
            .ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 318, 60).Trim
            .AMOUNT_PREPAID = Sage50FileLayout.ReadDouble(data, 1277)
            .ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(data, 1943, 30).Trim
            .ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(data, 1974, 30).Trim
            .ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(data, 2005, 30).Trim
            .BANK_CODE = Sage50FileLayout.ReadCp1252String(data, 1171, 8).Trim
            .BASE_AMOUNT_PAID = Sage50FileLayout.ReadDouble(data, 1333)
            .BASE_CARR_NET = Sage50FileLayout.ReadDouble(data, 1341)
            .BASE_CARR_TAX = Sage50FileLayout.ReadDouble(data, 1349)
            .BASE_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1785)
            .BASE_SETT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1325)
            .BASE_TOT_NET = Sage50FileLayout.ReadDouble(data, 1309)
            .BASE_TOT_TAX = Sage50FileLayout.ReadDouble(data, 1317)
            .CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1373)
            .CARR_NET = Sage50FileLayout.ReadDouble(data, 1285)
            .CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1162, 8).Trim
            .CARR_TAX = Sage50FileLayout.ReadDouble(data, 1293)
            .CARR_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1371)
            .CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 745, 30).Trim
            ' The currency is a raw byte at 1420. It is followed by the euro gross and euro rate
            ' doubles at 1422 and 1430.
            .CURRENCYID = data(1420)
            .CUST_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1301)
            .CUST_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(data, 856, 60).Trim
            .CUST_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(data, 917, 30).Trim
            .DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 440, 60).Trim
            .DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 501, 60).Trim
            .DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 562, 60).Trim
            .DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 623, 60).Trim
            .DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 684, 60).Trim
            .DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 1458)
            .DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(data, 379, 60).Trim
            .DISCOUNT_COMMENT1 = Sage50FileLayout.ReadCp1252String(data, 1663, 60).Trim
            .DISCOUNT_COMMENT2 = Sage50FileLayout.ReadCp1252String(data, 1724, 60).Trim
            ' Invoice type, discount type and payment type are adjacent bytes at 1250, 1251 and
            ' 1252. The items net and tax doubles follow at 1253 and 1261.
            .DISCOUNT_TYPE = data(1251)
            .EURO_GROSS = Sage50FileLayout.ReadDouble(data, 1422)
            .EURO_RATE = Sage50FileLayout.ReadDouble(data, 1430)
            .EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(data, 1454)
            .FIRST_ITEM = Sage50FileLayout.ReadInt32(data, 1383)
            .FOREIGN_GROSS = Sage50FileLayout.ReadDouble(data, 1438)
            .FOREIGN_RATE = Sage50FileLayout.ReadDouble(data, 1446)
            .GDN_NUMBER = Sage50FileLayout.ReadInt32(data, 1939)
            .GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1377)
            ' The invoice date is a two-byte value at 1365. Settlement due days is an Int16 at
            ' 1367, and the carriage tax code Int16 is at 1371.
            .INVOICE_DATE = Sage50FileLayout.ReadDate(data, 1365)
            .INTRASTAT_STATUS = Sage50FileLayout.ReadInt16(data, 2461)
            .INVOICE_TYPE_CODE = data(1250)
            .ITEMS_NET = Sage50FileLayout.ReadDouble(data, 1253)
            .ITEMS_TAX = Sage50FileLayout.ReadDouble(data, 1261)
            .LAST_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1538)
            .NAME = Sage50FileLayout.ReadCp1252String(data, 13, 60).Trim
            .NETVALUE_DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 1602, 60).Trim
            .NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1586)
            .NETVALUE_DISCOUNT_PERCENT = Sage50FileLayout.ReadDouble(data, 1594)
            .NOTES_1 = Sage50FileLayout.ReadCp1252String(data, 948, 60).Trim
            .NOTES_2 = Sage50FileLayout.ReadCp1252String(data, 1009, 60).Trim
            .NOTES_3 = Sage50FileLayout.ReadCp1252String(data, 1070, 60).Trim
            ' The 7 characters at 787 are read here as ORDER_NUMBER. The order loaders read the
            ' same slot as INVOICE_NUMBER.
            .ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(data, 787, 7).Trim
            .PAYMENT_DUE_DATE = Sage50FileLayout.ReadDate(data, 2129)
            .PAYMENT_REF = Sage50FileLayout.ReadCp1252String(data, 1131, 30).Trim
            .PAYMENT_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1526)
            .PAYMENT_TYPE = data(1252)
            ' Printed, posted and status codes are single bytes at 2458, 2459 and 2460. The
            ' intrastat Int16 follows at 2461.
            .POSTED_CODE = data(2459)
            .PRINTED_CODE = data(2458)

            ' Creation and modification timestamps at 2479 and 2487 fall back to the base date, so
            ' a bad timestamp does not fail the invoice.
            Try
                .RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 2479)
            Catch
                .RECORD_CREATE_DATE = New Date(1899, 12, 30)
            End Try

            Try
                .RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 2487)
            Catch
                .RECORD_MODIFY_DATE = New Date(1899, 12, 30)
            End Try

            .SEND_VIA_EMAIL = data(1574)
            .SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1269)
            .SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1367)
            .STATUS = data(2460)
            .TAKEN_BY = Sage50FileLayout.ReadCp1252String(data, 795, 60).Trim
            .UNALLOCATED_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1530)
        End With

        ' When doNotLoadLines is True, lineItems is left untouched on the new invoice. Otherwise
        ' the line items are fetched after the With block, so the invoice passed in already
        ' carries every header field.
        If doNotLoadLines Then

        Else

            salesInvoice.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(salesInvoice, Nothing)

        End If

        Return salesInvoice

    End Function


    Friend Function LoadLineItem(data() As Byte, documentType As LedgerDocumentFunctions.SageDocumentType) As LineItemFunctions.LineItem

        ' The document type is stored on the item and also decides which of two document-specific
        ' fields are read below.
        Dim item As LineItemFunctions.LineItem = New LineItemFunctions.LineItem()
        item.documentType = documentType

        '/* Offset for difference in file sizes */
        Dim offsetBetweenFileSizes As Integer = 60

        ' Every position except the stock code at 0 and the 120-character description at 31 is
        ' shifted by offsetBetweenFileSizes (60). The description ends at 150, so comment 1 lands
        ' at 92+60 = 152 and NET_AMOUNT at 332+60 = 392. Changing the shift moves every shifted
        ' field but leaves those first two in place.
        With item

            .ADD_DISC_RATE = Sage50FileLayout.ReadDouble(data, 348 + offsetBetweenFileSizes)
            .BASE_FULL_NET = Sage50FileLayout.ReadDouble(data, 356 + offsetBetweenFileSizes)
            .BASE_NET = Sage50FileLayout.ReadDouble(data, 364 + offsetBetweenFileSizes)
            .BASE_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 556 + offsetBetweenFileSizes)
            .BASE_TAX = Sage50FileLayout.ReadDouble(data, 372 + offsetBetweenFileSizes)
            .COMMENT_1 = Sage50FileLayout.ReadCp1252String(data, 92 + offsetBetweenFileSizes, 60).Trim
            .COMMENT_2 = Sage50FileLayout.ReadCp1252String(data, 153 + offsetBetweenFileSizes, 60).Trim
            .COST_CODE_ID = Sage50FileLayout.ReadInt32(data, 510 + offsetBetweenFileSizes)
            .DELIVERY_DATE = Sage50FileLayout.ReadDate(data, 287 + offsetBetweenFileSizes)
            .DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 390 + offsetBetweenFileSizes)
            .DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 31, 120).Trim
            .DISCOUNT_AMOUNT = Sage50FileLayout.ReadDouble(data, 279 + offsetBetweenFileSizes)
            .DISCOUNT_RATE = Sage50FileLayout.ReadDouble(data, 271 + offsetBetweenFileSizes)
            .DUE_DATE = Sage50FileLayout.ReadDate(data, 538 + offsetBetweenFileSizes)
            .EXT_ORDER_LINE_REF = Sage50FileLayout.ReadInt32(data, 502 + offsetBetweenFileSizes)
            .EXT_ORDER_REF = Sage50FileLayout.ReadCp1252String(data, 471 + offsetBetweenFileSizes, 30).Trim
            .FULL_NET_AMOUNT = Sage50FileLayout.ReadDouble(data, 324 + offsetBetweenFileSizes)
            .FUND_NUMBER = Sage50FileLayout.ReadInt32(data, 534 + offsetBetweenFileSizes)
            .INVOICE_NUMBER = Sage50FileLayout.ReadInt32(data, 305 + offsetBetweenFileSizes)

            ' IS_NEGATIVE_LINE is read only for invoice lines, as an unsigned 16-bit value at 636.
            ' For other document types it keeps its default.
            If documentType = LedgerDocumentFunctions.SageDocumentType.INVOICE Then
                .IS_NEGATIVE_LINE = Sage50FileLayout.ReadUInt16(data, 576 + offsetBetweenFileSizes)
            End If


            .ITEM_NUMBER = Sage50FileLayout.ReadInt16(data, 309 + offsetBetweenFileSizes)
            .ITEMID = Sage50FileLayout.ReadInt32(data, 540 + offsetBetweenFileSizes)
            .JOB_REFERENCE = Sage50FileLayout.ReadCp1252String(data, 402 + offsetBetweenFileSizes, 60).Trim
            .NET_AMOUNT = Sage50FileLayout.ReadDouble(data, 332 + offsetBetweenFileSizes)
            .NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 544 + offsetBetweenFileSizes)
            .NEXT_ITEM = Sage50FileLayout.ReadInt32(data, 398 + offsetBetweenFileSizes)
            .NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(data, 380 + offsetBetweenFileSizes, 8).Trim
            .OFFSET = Sage50FileLayout.ReadInt32(data, 312 + offsetBetweenFileSizes)
            .PREV_ITEM = Sage50FileLayout.ReadInt32(data, 394 + offsetBetweenFileSizes)
            .PROJECT_ID = Sage50FileLayout.ReadInt32(data, 506 + offsetBetweenFileSizes)
            .QTY_ALLOCATED = Sage50FileLayout.ReadDouble(data, 231 + offsetBetweenFileSizes)
            .QTY_DELIVERED = Sage50FileLayout.ReadDouble(data, 239 + offsetBetweenFileSizes)
            .QTY_DESPATCH = Sage50FileLayout.ReadDouble(data, 247 + offsetBetweenFileSizes)
            .QTY_INTRASTAT_CONFIRMED = Sage50FileLayout.ReadDouble(data, 289 + offsetBetweenFileSizes)
            ' QTY_INVOICED is read only for purchase order lines, from the double at 523. Other
            ' document types leave it at its default.
            If documentType = LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER Then
                .QTY_INVOICED = Sage50FileLayout.ReadDouble(data, 463 + offsetBetweenFileSizes)
            End If
            .QTY_ORDER = Sage50FileLayout.ReadDouble(data, 223 + offsetBetweenFileSizes)
            ' The service flag is a raw byte at 371, between the item number Int16 at 369 and the
            ' OFFSET Int32 at 372.
            .SERVICE_FLAG = data(311 + offsetBetweenFileSizes)

            .SERVICE_ITEM_LINES = Sage50FileLayout.ReadInt32(data, 287 + offsetBetweenFileSizes)
            .STOCK_CODE = Sage50FileLayout.ReadCp1252String(data, 0, 30).Trim
            .TAX_AMOUNT = Sage50FileLayout.ReadDouble(data, 340 + offsetBetweenFileSizes)
            .TAX_CODE = Sage50FileLayout.ReadInt16(data, 392 + offsetBetweenFileSizes)
            .TAX_FLAG = data(389 + offsetBetweenFileSizes)
            .TAX_RATE = Sage50FileLayout.ReadDouble(data, 316 + offsetBetweenFileSizes)
            .UNIT_OF_SALE = Sage50FileLayout.ReadCp1252String(data, 214 + offsetBetweenFileSizes, 8).Trim
            .UNIT_PRICE = Sage50FileLayout.ReadDouble(data, 255 + offsetBetweenFileSizes)


            '/* Load the service item text form the other file */
            If .OFFSET > 0 Then
                ' A positive OFFSET points into a separate store of service item text. Zero or a
                ' negative value means there is none, and serviceItemText stays unset.
                .serviceItemText = LineItemFunctions.LineItem.getServiceItemText(.OFFSET)
            End If

            ' Gross is net plus tax, rounded to two places with round-to-even. Net 1.00 and tax
            ' 0.125 give 1.125, which rounds to 1.12.
            .grossAmount = Math.Round(.NET_AMOUNT + .TAX_AMOUNT, 2)

            ' Marks the item as one read from existing data rather than created in memory.
            .existsInAccounts = True

        End With

        Return item

    End Function


    Friend Function LoadNominal(data() As Byte, ByVal Refn As String, mode As Constants.ConnectionMode) As NominalFunctions.NominalCode

        Dim nominal As NominalFunctions.NominalCode = New NominalFunctions.NominalCode

        '  /* Save the parameter as the Account Reference */
        nominal.ACCOUNT_REF = Refn

        '  /* Validate the Account Reference */
        If nominal.ACCOUNT_REF.Contains(Chr(255)) Or nominal.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then

            ' This check uses the caller's Refn and runs before any data is read. The stored
            ' reference is then replaced by the 8 characters at 0 of the record.
            Throw New InvalidRecordException(StringTable.GetString(-54333386))

        End If

        '  /*
        '   * Account reference and Account Type stored within the record
        '   */
        nominal.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 0, 8).Trim
        ' The account type byte at 91 decides, further down, whether a bank record is also looked
        ' up.
        nominal.ACCOUNT_TYPE = data(91)

        ' All current-year figures are doubles laid out from 1132: balance, brought-forward,
        ' months 1 to 12 at +16 to +104, and future at +112. The credit block runs +120 to +224,
        ' the debit block +232 to +336, and NO_OF_SPLIT is an Int32 at +344. For example,
        ' CREDIT_MTH3 is at 1132+144 = 1276.
        Dim offset As Integer = 1132

        nominal.BALANCE = Sage50FileLayout.ReadDouble(data, offset)
        nominal.BALANCE_BF = Sage50FileLayout.ReadDouble(data, offset + 8)
        nominal.BALANCE_MTH1 = Sage50FileLayout.ReadDouble(data, offset + 16)
        nominal.BALANCE_MTH2 = Sage50FileLayout.ReadDouble(data, offset + 24)
        nominal.BALANCE_MTH3 = Sage50FileLayout.ReadDouble(data, offset + 32)
        nominal.BALANCE_MTH4 = Sage50FileLayout.ReadDouble(data, offset + 40)
        nominal.BALANCE_MTH5 = Sage50FileLayout.ReadDouble(data, offset + 48)
        nominal.BALANCE_MTH6 = Sage50FileLayout.ReadDouble(data, offset + 56)
        nominal.BALANCE_MTH7 = Sage50FileLayout.ReadDouble(data, offset + 64)
        nominal.BALANCE_MTH8 = Sage50FileLayout.ReadDouble(data, offset + 72)
        nominal.BALANCE_MTH9 = Sage50FileLayout.ReadDouble(data, offset + 80)
        nominal.BALANCE_MTH10 = Sage50FileLayout.ReadDouble(data, offset + 88)
        nominal.BALANCE_MTH11 = Sage50FileLayout.ReadDouble(data, offset + 96)
        nominal.BALANCE_MTH12 = Sage50FileLayout.ReadDouble(data, offset + 104)
        nominal.BALANCE_FUTURE = Sage50FileLayout.ReadDouble(data, offset + 112)
        nominal.CREDIT_BF = Sage50FileLayout.ReadDouble(data, offset + 120)
        nominal.CREDIT_MTH1 = Sage50FileLayout.ReadDouble(data, offset + 128)
        nominal.CREDIT_MTH2 = Sage50FileLayout.ReadDouble(data, offset + 136)
        nominal.CREDIT_MTH3 = Sage50FileLayout.ReadDouble(data, offset + 144)
        nominal.CREDIT_MTH4 = Sage50FileLayout.ReadDouble(data, offset + 152)
        nominal.CREDIT_MTH5 = Sage50FileLayout.ReadDouble(data, offset + 160)
        nominal.CREDIT_MTH6 = Sage50FileLayout.ReadDouble(data, offset + 168)
        nominal.CREDIT_MTH7 = Sage50FileLayout.ReadDouble(data, offset + 176)
        nominal.CREDIT_MTH8 = Sage50FileLayout.ReadDouble(data, offset + 184)
        nominal.CREDIT_MTH9 = Sage50FileLayout.ReadDouble(data, offset + 192)
        nominal.CREDIT_MTH10 = Sage50FileLayout.ReadDouble(data, offset + 200)
        nominal.CREDIT_MTH11 = Sage50FileLayout.ReadDouble(data, offset + 208)
        nominal.CREDIT_MTH12 = Sage50FileLayout.ReadDouble(data, offset + 216)
        nominal.CREDIT_FUTURE = Sage50FileLayout.ReadDouble(data, offset + 224)
        nominal.DEBIT_BF = Sage50FileLayout.ReadDouble(data, offset + 232)
        nominal.DEBIT_MTH1 = Sage50FileLayout.ReadDouble(data, offset + 240)
        nominal.DEBIT_MTH2 = Sage50FileLayout.ReadDouble(data, offset + 248)
        nominal.DEBIT_MTH3 = Sage50FileLayout.ReadDouble(data, offset + 256)
        nominal.DEBIT_MTH4 = Sage50FileLayout.ReadDouble(data, offset + 264)
        nominal.DEBIT_MTH5 = Sage50FileLayout.ReadDouble(data, offset + 272)
        nominal.DEBIT_MTH6 = Sage50FileLayout.ReadDouble(data, offset + 280)
        nominal.DEBIT_MTH7 = Sage50FileLayout.ReadDouble(data, offset + 288)
        nominal.DEBIT_MTH8 = Sage50FileLayout.ReadDouble(data, offset + 296)
        nominal.DEBIT_MTH9 = Sage50FileLayout.ReadDouble(data, offset + 304)
        nominal.DEBIT_MTH10 = Sage50FileLayout.ReadDouble(data, offset + 312)
        nominal.DEBIT_MTH11 = Sage50FileLayout.ReadDouble(data, offset + 320)
        nominal.DEBIT_MTH12 = Sage50FileLayout.ReadDouble(data, offset + 328)
        nominal.DEBIT_FUTURE = Sage50FileLayout.ReadDouble(data, offset + 336)
        nominal.NO_OF_SPLIT = Sage50FileLayout.ReadInt32(data, offset + 344)
        ' Prior-year figures are five blocks of twelve doubles, 96 bytes per block, starting at
        ' 93. Year 2 starts at 189 and year 5 at 477.
        nominal.PRIOR_YR_MTH1 = Sage50FileLayout.ReadDouble(data, 93)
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
        ' The budget block follows the prior years at 573 = 93 + 5×96. Month n is at 573+8×(n−1),
        ' so month 12 ends at 668.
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
        ' The first and last split pointers are Int32s at 1480 and 1484. They follow directly
        ' after the split count at 1132+344 = 1476.
        nominal.FIRST_SPLIT = Sage50FileLayout.ReadInt32(data, 1480)
        nominal.LAST_SPLIT = Sage50FileLayout.ReadInt32(data, 1484)
        nominal.NAME = Sage50FileLayout.ReadCp1252String(data, 9, 60).Trim
        nominal.INACTIVE_FLAG = data(779)


        ' Only bank-type nominals trigger a bank lookup. The lookup uses the reference read from
        ' the record and the caller's connection mode; other types leave bankRecord unset.
        If (nominal.ACCOUNT_TYPE = NominalFunctions.NominalAccountType.sdoTypeBank) Then
            nominal.bankRecord = BankFunctions.BankCode.findByAccountRef(nominal.ACCOUNT_REF, mode, True)
        End If


        With nominal

            ' As in the other account loaders, the new_ values start equal to the loaded ones.
            .new_ACCOUNT_REF = .ACCOUNT_REF
            .new_NAME = .NAME
            .new_INACTIVE_FLAG = .INACTIVE_FLAG

        End With
        Return nominal


    End Function


    Friend Function LoadPrice(data() As Byte, priceReference As String) As Price

        Dim priceRecord As Price = New Price

        '/* Save the reference */
        priceRecord.reference = priceReference

        '/* Validate the URN */
        If priceRecord.reference.Contains(Chr(255)) Or priceRecord.reference.Equals(StringTable.GetString(-54304482)) Then

            Throw New InvalidRecordException(StringTable.GetString(-54333386))

        End If

        ' The reference was checked before this point, so these reads run only for an accepted
        ' reference.
        With priceRecord

            ' Layout: type byte 40, external ref of 8 characters at 41, stock code of 30 at 50,
            ' discount type byte 81, then doubles for value at 85 and stored price at 93. Rounding
            ' method and direction are bytes at 101 and 102, followed by doubles for the
            ' multiple-of at 103 and the adjustment at 111.
            .discountType = data(81)
            .extRef = Sage50FileLayout.ReadCp1252String(data, 41, 8).Trim
            .rounderAdjustment = Sage50FileLayout.ReadDouble(data, 111)
            .rounderDirection = data(102)
            .rounderMethod = data(101)
            .rounderMultipleOf = Sage50FileLayout.ReadDouble(data, 103)
            .stockCode = Sage50FileLayout.ReadCp1252String(data, 50, 30).Trim
            .storedPrice = Sage50FileLayout.ReadDouble(data, 93)
            .type = data(40)
            .value = Sage50FileLayout.ReadDouble(data, 85)

        End With

        Return priceRecord

    End Function


    Friend Function LoadPriceList(data() As Byte, priceListReference As String) As PriceList

        Dim priceListRecord As PriceList = New PriceList

        '/* Save the reference */
        priceListRecord.reference = priceListReference

        '/* Validate the URN */
        If priceListRecord.reference.Contains(Chr(255)) Or priceListRecord.reference.Equals(StringTable.GetString(-54304482)) Then

            Throw New InvalidRecordException(StringTable.GetString(-54333386))

        End If

        With priceListRecord

            .currency = data(71)
            ' hasStaticPrices is True only when byte 72 is exactly 1; 0, 2 or any other value
            ' gives False. The second = is a comparison, not an assignment.
            .hasStaticPrices = data(72) = 1
            .name = Sage50FileLayout.ReadCp1252String(data, 10, 60).Trim
            ' The type byte is at 0, the 60-character name at 10, and the currency byte at 71.
            .type = data(0)

        End With

        Return priceListRecord

    End Function


    Friend Function LoadProduct(data() As Byte, ByVal stockCode As String) As ProductFunctions.ProductCode

        '/*
        '* The stock code is saved on the object so that any update functions always join on the correct parameter
        '*/
        Dim prod As ProductFunctions.ProductCode = New ProductFunctions.ProductCode
        ' STOCK_CODE comes from the caller and is checked before any field is read.
        prod.STOCK_CODE = stockCode

        '/* Validate the URN */
        If prod.STOCK_CODE.Contains(Chr(255)) Or prod.STOCK_CODE.Equals(StringTable.GetString(-54524460)) Then
            ' The stock code is compared against a different StringTable entry from the one the
            ' account-reference loaders use.
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If


        With prod
            ' The description is 120 characters at 31, after the 30-byte slot at 0. Unit of sale
            ' at 152, nominal at 161, purchase ref at 170, part number at 179 and location at 240
            ' each follow one spare byte after the field before.
            .DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 31, 120).Trim
            .UNIT_OF_SALE = Sage50FileLayout.ReadCp1252String(data, 152, 8).Trim
            .NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(data, 161, 8).Trim
            .PURCHASE_REF = Sage50FileLayout.ReadCp1252String(data, 170, 8).Trim
            .SUPPLIER_PART_NUMBER = Sage50FileLayout.ReadCp1252String(data, 179, 60).Trim
            .LOCATION = Sage50FileLayout.ReadCp1252String(data, 240, 16).Trim

            .SALES_PRICE = Sage50FileLayout.ReadDouble(data, 1838)
            ' The item type byte at 3974 is followed by five Int16s at 3975, 3977, 3979, 3981 and
            ' 3983.
            .ITEM_TYPE = data(3974)
            .DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 3975)
            .TAX_CODE = Sage50FileLayout.ReadInt16(data, 3977)
            .ASSEMBLY_LEVEL = Sage50FileLayout.ReadInt16(data, 3979)
            .LINK_LEVEL = Sage50FileLayout.ReadInt16(data, 3981)
            .STOCK_CAT = Sage50FileLayout.ReadInt16(data, 3983)
            .CUSTOM_1 = Sage50FileLayout.ReadCp1252String(data, 4253, 60).Trim
            .CUSTOM_2 = Sage50FileLayout.ReadCp1252String(data, 4314, 60).Trim
            .CUSTOM_3 = Sage50FileLayout.ReadCp1252String(data, 4375, 60).Trim
            .PURCHASE_NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(data, 5530, 8).Trim
            .INACTIVE_FLAG = data(5618)
            .AVERAGE_COST_PRICE = Sage50FileLayout.ReadDouble(data, 5752)
            .LAST_PURCHASE_PRICE = Sage50FileLayout.ReadDouble(data, 5752)
            ' Stock quantities are doubles at 5768, 5776 and 5784, after the cost value at 5752.
            .QTY_IN_STOCK = Sage50FileLayout.ReadDouble(data, 5768)
            .QTY_ON_ORDER = Sage50FileLayout.ReadDouble(data, 5776)
            .QTY_ALLOCATED = Sage50FileLayout.ReadDouble(data, 5784)


            '  /* Build of materials components */
            If .components Is Nothing Then
                ' A dictionary is created only if the product has none yet. Keys are component
                ' positions from 1 upward.
                .components = New Dictionary(Of Integer, ProductFunctions.BomComponent)
            End If

            ' isBom starts False and becomes True with the first component added.
            .isBom = False

            ' There are up to 50 component slots. Code i is 30 characters at 257+31×(i−1) and
            ' quantity i is a double at 2654+8×(i−1). For i = 3 that is 319 and 2670; for i = 50
            ' it is 1776 and 3046. The loop stops at the first blank code, so codes after a gap
            ' are never read.
            For i As Integer = 1 To 50
                Dim component As String = Sage50FileLayout.ReadCp1252String(data, 257 + ((i - 1) * 31), 30).Trim
                If component = String.Empty Then
                    Exit For
                End If

                ' The stored double is converted to Decimal, the type BomComponent receives.
                Dim qty As Decimal = Sage50FileLayout.ReadDouble(data, 2654 + ((i - 1) * 8))

                Dim componentItem As ProductFunctions.BomComponent = New ProductFunctions.BomComponent(component, qty)
                .components.Add(i, componentItem)

                ' Blank codes end the loop, so every component that reaches this point is
                ' non-blank, and isBom is set on the first pass.
                If Not .isBom Then
                    If component <> String.Empty Then .isBom = True
                End If
            Next


            '/* Load all discount table information */

            Dim tableCount As Integer
            Dim tableIndex As Integer
            Dim tableName As String

            ' The five discount tables are named Chr(64 + n), i.e. "A" (65) to "E" (69). Each is
            ' created with addDiscountTable before its ten breaks are set.
            For tableCount = 1 To 5

                '  /* Work how to refer to the table. Letter A thru E */
                tableName = Chr(64 + tableCount)
                .addDiscountTable(tableName)
                For tableIndex = 1 To 10
                    ' rowIndex runs from 0 to 49 across all tables. Table C row 4 gives (3−1)×10 +
                    ' 3 = 23, read at 1854+184 = 2038 and 2254+184 = 2438. The two 400-byte blocks
                    ' sit back to back and end at 2653, just before the component quantities at
                    ' 2654.
                    Dim rowIndex = ((tableCount - 1) * 10) + (tableIndex - 1)
                    Dim discountByField As Double = Sage50FileLayout.ReadDouble(data, 1854 + (8 * rowIndex))
                    Dim discountFromField As Double = Sage50FileLayout.ReadDouble(data, 2254 + (8 * rowIndex))
                    .setDiscountBreak(tableName, tableIndex, discountByField, discountFromField)
                Next
            Next
        End With

        ' These run after the With block. The new_ values start equal to the loaded ones, and
        ' fullyLoaded is set last.
        prod.new_STOCK_CODE = prod.STOCK_CODE
        prod.new_DESCRIPTION = prod.DESCRIPTION
        prod.new_INACTIVE_FLAG = prod.INACTIVE_FLAG
        prod.fullyLoaded = True

        Return prod

    End Function


    Friend Function LoadProject(data() As Byte) As ProjectFunctions.Project

        Dim projectObj As ProjectFunctions.Project = New ProjectFunctions.Project()

        With projectObj
            ' The project ID is the Int32 at 0, the 12-character reference at 4 and the name at
            ' 17. The description is 255 characters at 86, after the status Int32 at 78 and the
            ' two-byte dates at 82 and 84.
            .Reference = Sage50FileLayout.ReadCp1252String(data, 4, 12).Trim
            .Name = Sage50FileLayout.ReadCp1252String(data, 17, 60).Trim
            .ProjectID = Sage50FileLayout.ReadInt32(data, 0)
            .CustomerReference = Sage50FileLayout.ReadCp1252String(data, 342, 8).Trim
            .Description = Sage50FileLayout.ReadCp1252String(data, 86, 255).Trim
            .OrderNumber = Sage50FileLayout.ReadCp1252String(data, 351, 30).Trim
            .StartDate = Sage50FileLayout.ReadDate(data, 82)
            .EndDate = Sage50FileLayout.ReadDate(data, 84)
            ' Cost and billing figures are doubles: billed net at 1172 and VAT at 1180, total
            ' budget at 1212, actual cost at 1230 and committed cost at 1258.
            .ActualCost = Sage50FileLayout.ReadDouble(data, 1230)
            .CommittedCost = Sage50FileLayout.ReadDouble(data, 1258)
            .TotalBudget = Sage50FileLayout.ReadDouble(data, 1212)
            .BilledNet = Sage50FileLayout.ReadDouble(data, 1172)
            .BilledVAT = Sage50FileLayout.ReadDouble(data, 1180)
            .Address1 = Sage50FileLayout.ReadCp1252String(data, 505, 60).Trim
            .Address2 = Sage50FileLayout.ReadCp1252String(data, 566, 60).Trim
            .Address3 = Sage50FileLayout.ReadCp1252String(data, 627, 60).Trim
            .Address4 = Sage50FileLayout.ReadCp1252String(data, 688, 60).Trim
            .Address5 = Sage50FileLayout.ReadCp1252String(data, 749, 60).Trim
            .Contact = Sage50FileLayout.ReadCp1252String(data, 810, 30).Trim

            Dim statusId As Integer = Sage50FileLayout.ReadInt32(data, 78)

            ' A negative status id leaves the three status properties at their defaults. Zero and
            ' above are resolved through getProjectStatusById, and its name, reference and posting
            ' flag are copied.
            If (statusId >= 0) Then

                Dim projectStatus1 As ProjectStatus = ProjectStatus.getProjectStatusById(statusId)
                .StatusName = projectStatus1.name
                .StatusReference = projectStatus1.reference
                .StatusPostings = projectStatus1.allowPostings

            End If

        End With

        Return projectObj

    End Function


    Friend Function LoadProjectStatus(data() As Byte) As ProjectStatus


        Dim statusRecord As ProjectStatus = New ProjectStatus
        With statusRecord
            ' The id is an Int32 at 0, the reference 15 characters at 4, the name 30 characters at
            ' 20, and the posting flag an unsigned 16-bit value at 53.
            .id = Sage50FileLayout.ReadInt32(data, 0)
            .reference = Sage50FileLayout.ReadCp1252String(data, 4, 15).Trim
            .name = Sage50FileLayout.ReadCp1252String(data, 20, 30).Trim
            .allowPostings = Sage50FileLayout.ReadUInt16(data, 53)
        End With

        Return statusRecord

    End Function


    Friend Function LoadResourceEntry(data() As Byte) As SageTransaction


        Dim entry As SageTransaction = New SageTransaction

        With entry
            ' The type byte is at 4, the 30-character reference at 5 and the details at 36. The
            ' resource Int32 at 97 is followed by the quantity and rate doubles at 101 and 109.
            .Details = Sage50FileLayout.ReadCp1252String(data, 36, 60).Trim
            .Quantity = Sage50FileLayout.ReadDouble(data, 101)
            .Rate = Sage50FileLayout.ReadDouble(data, 109)
            .Reference = Sage50FileLayout.ReadCp1252String(data, 5, 30).Trim
            .Resource = Sage50FileLayout.ReadInt32(data, 97)
            .Type = data(4)

            ' The type byte is mapped the same way as for headers, giving a mnemonic and a display
            ' name.
            Dim typeLabel As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(.Type)
            .TypeMnemonic = typeLabel.type
            .typeName = typeLabel.name
            ' Amount is not stored in the record; it is derived. A quantity of 7.5 at a rate of 40
            ' gives 300.
            .Amount = .Quantity * .Rate
        End With

        Return entry

    End Function


    Friend Function LoadProjectTransaction(data() As Byte) As ProjectTransaction
        Dim transaction As ProjectTransaction = New ProjectTransaction
        With transaction
            ' Four consecutive Int32s at 4, 8, 12 and 16 hold the audit trail, stock transaction,
            ' project and cost code. A two-byte date follows at 24.
            .AuditTrailID = Sage50FileLayout.ReadInt32(data, 4)
            .StockTranID = Sage50FileLayout.ReadInt32(data, 8)
            .CostCode = Sage50FileLayout.ReadInt32(data, 16)
            .transactionDate = Sage50FileLayout.ReadDate(data, 24)
            .Project = Sage50FileLayout.ReadInt32(data, 12)
        End With
        Return transaction
    End Function


    Friend Function LoadPurchaseOrder(URN As Integer, data() As Byte, doNotLoadLines As Boolean) As PurchaseOrderFunctions.PurchaseOrder

        '/*********************************************************************************************************************
        '* Load a purchase order
        '* =====================
        '*
        '* Parameters
        '* ==========
        '* URN (I-)
        '* URN of the purchase order to load
        '*
        '* data() (I-)
        '* The purchase order record
        '*
        '* doNotLoadLines (I-)
        '* If this parameter is TRUE then the line items are not loaded here.
        '*
        '*********************************************************************************************************************/

        Dim order As New PurchaseOrderFunctions.PurchaseOrder

        With order

            ' documentType is set before the line items load, so the order passed to
            ' loadLineItemsForLedgerDocument already carries it.
            .documentType = LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER

            '/* Load the common information */
            .ORDER_NUMBER = URN

            ' The header fields use the same positions as LoadSalesInvoice: account ref at 4, name
            ' at 13 and address lines from 74.
            .ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 4, 8).Trim
            .ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 74, 60).Trim
            .ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 135, 60).Trim
            .ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 196, 60).Trim
            .ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 257, 60).Trim
            .ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 318, 60).Trim
            .AMOUNT_PREPAID = Sage50FileLayout.ReadDouble(data, 1277)
            .ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(data, 1943, 30).Trim
            .ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(data, 1974, 30).Trim
            .ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(data, 2005, 30).Trim
            .BASE_AMOUNT_PAID = Sage50FileLayout.ReadDouble(data, 1333)
            .BASE_CARR_NET = Sage50FileLayout.ReadDouble(data, 1341)
            .BASE_CARR_TAX = Sage50FileLayout.ReadDouble(data, 1349)
            .BASE_SETT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1325)
            .BASE_TOT_NET = Sage50FileLayout.ReadDouble(data, 1309)
            .BASE_TOT_TAX = Sage50FileLayout.ReadDouble(data, 1317)
            .CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1373)
            .CARR_NET = Sage50FileLayout.ReadDouble(data, 1285)
            .CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1162, 8).Trim
            .CARR_TAX = Sage50FileLayout.ReadDouble(data, 1293)
            .CARR_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1371)
            ' The consignment reference is the one text field in this loader kept untrimmed.
            .CONSIGNMENT_REF = Sage50FileLayout.ReadCp1252String(data, 1387, 30)
            .CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 745, 30).Trim
            ' Project and cost code ids are Int32s at 1548 and 1552, read only by this order
            ' loader.
            .COST_CODE_ID = Sage50FileLayout.ReadInt32(data, 1552)
            .COURIER = Sage50FileLayout.ReadInt16(data, 1418)
            .CURRENCYID = data(1420)
            .DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 440, 60).Trim
            .DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 501, 60).Trim
            .DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 562, 60).Trim
            .DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 623, 60).Trim
            .DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 684, 60).Trim
            .DELIVERY_DATE = Sage50FileLayout.ReadDate(data, 1369)
            .DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 1458)
            .DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(data, 379, 60).Trim
            .DISCOUNT_TYPE = data(1251)
            .DUE_DATE = Sage50FileLayout.ReadDate(data, 1369)
            .EURO_GROSS = Sage50FileLayout.ReadDouble(data, 1422)
            .EURO_RATE = Sage50FileLayout.ReadDouble(data, 1430)
            .EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(data, 1454)
            .FIRST_ITEM = Sage50FileLayout.ReadInt32(data, 1383)
            .FOREIGN_GROSS = Sage50FileLayout.ReadDouble(data, 1438)
            .FOREIGN_RATE = Sage50FileLayout.ReadDouble(data, 1446)
            .GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1377)
            .INTRASTAT_STATUS = Sage50FileLayout.ReadInt16(data, 2461)
            ' INVOICE_NUMBER here is text: the 7 characters at 787 that LoadSalesInvoice reads as
            ' ORDER_NUMBER.
            .INVOICE_NUMBER = Sage50FileLayout.ReadCp1252String(data, 787, 7).Trim
            .ITEMS_NET = Sage50FileLayout.ReadDouble(data, 1253)
            .ITEMS_TAX = Sage50FileLayout.ReadDouble(data, 1261)
            .NAME = Sage50FileLayout.ReadCp1252String(data, 13, 60).Trim
            .NOTES_1 = Sage50FileLayout.ReadCp1252String(data, 948, 60).Trim
            .NOTES_2 = Sage50FileLayout.ReadCp1252String(data, 1009, 60).Trim
            .NOTES_3 = Sage50FileLayout.ReadCp1252String(data, 1070, 60).Trim
            .ORDER_DATE = Sage50FileLayout.ReadDate(data, 1365)
            .ORDER_TYPE = data(1250)
            .PAYMENT_REF = Sage50FileLayout.ReadCp1252String(data, 1131, 30).Trim
            .PAYMENT_TYPE = data(1252)
            .POSTED_CODE = data(2459)
            .PRINTED_CODE = data(2458)
            .PROJECT_ID = Sage50FileLayout.ReadInt32(data, 1548)
            ' These timestamps are read without Try, so a failed conversion propagates out of
            ' LoadPurchaseOrder instead of falling back to the base date.
            .RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 2479)
            .RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 2487)
            .SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1269)
            .SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1367)
            .STATUS = data(2460)
            .SUPP_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1301)
            .SUPP_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(data, 856, 60).Trim
            .SUPP_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(data, 917, 30).Trim
            .TAKEN_BY = Sage50FileLayout.ReadCp1252String(data, 795, 60).Trim
            ' grossTotal is items net plus items tax only, unrounded: 100 and 20 give 120,
            ' whatever the carriage fields hold.
            .grossTotal = .ITEMS_NET + .ITEMS_TAX

            '/* Create an array of line items */
            If doNotLoadLines Then


            Else

                ' The order is passed in only after every header field has been assigned.
                .lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(order, Nothing)

            End If

        End With

        Return order

    End Function


    Friend Function LoadLedgerRecord(data() As Byte) As ImportHelpers.ImportRecord

        Dim record As ImportHelpers.ImportRecord = New ImportHelpers.ImportRecord

        With record
            ' The reference here is 11 characters wide at 0 and is compared against its own
            ' StringTable entry, not the one used for 8-character account references.
            .AccountReference = Sage50FileLayout.ReadCp1252String(data, 0, 11).Trim
            If .AccountReference.Contains(Chr(255)) Or .AccountReference.Equals(StringTable.GetString(-54102024)) Then
                Throw New InvalidRecordException(StringTable.GetString(-54333386))
            End If
            .Name = Sage50FileLayout.ReadCp1252String(data, 97, 8).Trim
            .Analysis2 = Sage50FileLayout.ReadCp1252String(data, 949, 60).Trim
            .Address1 = Sage50FileLayout.ReadCp1252String(data, 106, 60).Trim
            .Address2 = Sage50FileLayout.ReadCp1252String(data, 167, 60).Trim
            .Address3 = Sage50FileLayout.ReadCp1252String(data, 228, 60).Trim
            .Address4 = Sage50FileLayout.ReadCp1252String(data, 289, 60).Trim
            .Address5 = Sage50FileLayout.ReadCp1252String(data, 350, 60).Trim
            .Analysis1 = Sage50FileLayout.ReadCp1252String(data, 411, 60).Trim
            .Analysis3 = Sage50FileLayout.ReadCp1252String(data, 472, 60).Trim
            .Analysis4 = Sage50FileLayout.ReadCp1252String(data, 533, 60).Trim
            .Analysis5 = Sage50FileLayout.ReadCp1252String(data, 594, 60).Trim
            .StockCode = Sage50FileLayout.ReadCp1252String(data, 655, 60).Trim
            .JobReference = Sage50FileLayout.ReadCp1252String(data, 716, 60).Trim
            .TakenBy = Sage50FileLayout.ReadCp1252String(data, 777, 60).Trim
            ' The record number is the Int32 at 1476, handed to SetRecordNumber rather than
            ' assigned to a property.
            .SetRecordNumber(Sage50FileLayout.ReadInt32(data, 1476))
        End With

        Return record

    End Function


    Friend Function LoadSalesOrder(orderNumber As Integer, data() As Byte, doNotLoadLines As Boolean) As SalesOrderFunctions.SalesOrder

        Dim order As New SalesOrderFunctions.SalesOrder

        With order

            ' The document type is set first, so the line item loader receives an order already
            ' marked as a sales order.
            .documentType = LedgerDocumentFunctions.SageDocumentType.SALES_ORDER

            '/* Load the common information */
            .ORDER_NUMBER = orderNumber

            .ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 4, 8).Trim
            .ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 74, 60).Trim
            .ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 135, 60).Trim
            .ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 196, 60).Trim
            .ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 257, 60).Trim
            .ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 318, 60).Trim
            .AMOUNT_PREPAID = Sage50FileLayout.ReadDouble(data, 1277)
            .ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(data, 1943, 30).Trim
            .ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(data, 1974, 30).Trim
            .ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(data, 2005, 30).Trim
            .BANK_CODE = Sage50FileLayout.ReadCp1252String(data, 1171, 8).Trim
            .BASE_AMOUNT_PAID = Sage50FileLayout.ReadDouble(data, 1333)
            .BASE_CARR_NET = Sage50FileLayout.ReadDouble(data, 1341)
            .BASE_CARR_TAX = Sage50FileLayout.ReadDouble(data, 1349)
            .BASE_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1785)
            .BASE_SETT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1325)
            .BASE_TOT_NET = Sage50FileLayout.ReadDouble(data, 1309)
            .BASE_TOT_TAX = Sage50FileLayout.ReadDouble(data, 1317)
            .CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1373)
            .CARR_NET = Sage50FileLayout.ReadDouble(data, 1285)
            .CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1162, 8).Trim
            .CARR_TAX = Sage50FileLayout.ReadDouble(data, 1293)
            .CARR_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1371)
            .CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 745, 30).Trim
            .CURRENCYID = data(1420)
            .CUST_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1301)
            .CUST_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(data, 856, 60).Trim
            .CUST_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(data, 917, 30).Trim
            .DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 440, 60).Trim
            .DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 501, 60).Trim
            .DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 562, 60).Trim
            .DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 623, 60).Trim
            .DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 684, 60).Trim
            .DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 1458)
            .DELIVERY_DATE = Sage50FileLayout.ReadDate(data, 1369)
            .DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(data, 379, 60).Trim
            .DISCOUNT_COMMENT1 = Sage50FileLayout.ReadCp1252String(data, 1663, 60).Trim
            .DISCOUNT_COMMENT2 = Sage50FileLayout.ReadCp1252String(data, 1724, 60).Trim
            .DISCOUNT_TYPE = data(1251)
            .DUE_DATE = Sage50FileLayout.ReadDate(data, 1369)
            ' The 9-character DUNS number at 1576 is read only for sales orders.
            .DUNS_NUMBER = Sage50FileLayout.ReadCp1252String(data, 1576, 9).Trim
            .EURO_GROSS = Sage50FileLayout.ReadDouble(data, 1422)
            .EURO_RATE = Sage50FileLayout.ReadDouble(data, 1430)
            .EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(data, 1454)
            .FIRST_ITEM = Sage50FileLayout.ReadInt32(data, 1383)
            .FOREIGN_GROSS = Sage50FileLayout.ReadDouble(data, 1438)
            .FOREIGN_RATE = Sage50FileLayout.ReadDouble(data, 1446)
            .INTRASTAT_STATUS = Sage50FileLayout.ReadInt16(data, 2461)
            .INVOICE_NUMBER = Sage50FileLayout.ReadCp1252String(data, 787, 7).Trim
            .GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1377)
            .ITEMS_NET = Sage50FileLayout.ReadDouble(data, 1253)
            .ITEMS_TAX = Sage50FileLayout.ReadDouble(data, 1261)
            .LAST_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1538)
            .NAME = Sage50FileLayout.ReadCp1252String(data, 13, 60).Trim
            .NETVALUE_DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 1602, 60).Trim
            .NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1586)
            .NETVALUE_DISCOUNT_PERCENT = Sage50FileLayout.ReadDouble(data, 1594)
            .NOTES_1 = Sage50FileLayout.ReadCp1252String(data, 948, 60).Trim
            .NOTES_2 = Sage50FileLayout.ReadCp1252String(data, 1009, 60).Trim
            .NOTES_3 = Sage50FileLayout.ReadCp1252String(data, 1070, 60).Trim
            .ORDER_DATE = Sage50FileLayout.ReadDate(data, 1365)
            .ORDER_TYPE = data(1250)
            .PAYMENT_REF = Sage50FileLayout.ReadCp1252String(data, 1131, 30).Trim
            .PAYMENT_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1526)
            .PAYMENT_TYPE = data(1252)
            .PRINTED_CODE = data(2458)
            ' The quote expiry is a two-byte date at 1556, and the quote status Int16 follows
            ' directly at 1558.
            .QUOTE_EXPIRY = Sage50FileLayout.ReadDate(data, 1556)
            .QUOTE_STATUS = Sage50FileLayout.ReadInt16(data, 1558)
            ' As with purchase orders, these timestamps are not wrapped in Try, so a failed
            ' conversion propagates.
            .RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 2479)
            .RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 2487)
            .SEND_VIA_EMAIL = data(1574)
            .SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1269)
            .SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1367)
            .STATUS = data(2460)
            .TAKEN_BY = Sage50FileLayout.ReadCp1252String(data, 795, 60).Trim
            .UNALLOCATED_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1530)
            ' Same rule as purchase orders: items net plus items tax, with no carriage and no
            ' rounding.
            .grossTotal = .ITEMS_NET + .ITEMS_TAX

            '/* Create an array of line items */
            If doNotLoadLines Then


            Else

                ' Line items load only when doNotLoadLines is False, after all header fields are
                ' set.
                .lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(order, Nothing)

            End If

        End With

        Return order

    End Function


    Friend Sub LoadSetupData()
        ' Filled field by field and published only at the end, through setSetupData.
        Dim setupRecord As New SetupDataFunctions.SetupData


        ' Progress is logged as events 27000 before opening, 27001 after opening, and 27002 after
        ' publishing. The log shows how far a failed load got.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102038), 27000, 27, 0)


        ' The file name comes from StringTable, and the SETUP file kind is passed with -1, -1 for
        ' the remaining two arguments.
        Dim setupDataObjectList As List(Of Byte()) = RecordFile.OpenRecords(StringTable.GetString(-54349602), Sage50FileLayout.Sage50AccountsDtaFile.SETUP, -1, -1)


        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102072), 27001, 27, 0)
        ' Only the first record is used. There is no count check: an empty list makes Item(0)
        ' throw ArgumentOutOfRangeException, and a Nothing list throws NullReferenceException,
        ' both before anything is published.
        Dim data() As Byte = setupDataObjectList.Item(0)


        ' The major version is the raw byte at 0. The 60-character company name starts at 3.
        setupRecord.MAJOR_VERSION = data(0)
        setupRecord.NAME = Sage50FileLayout.ReadCp1252String(data, 3, 60).Trim

        setupRecord.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 64, 60).Trim
        setupRecord.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 64 + (1 * 61), 60).Trim
        setupRecord.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 64 + (2 * 61), 60).Trim
        setupRecord.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 64 + (3 * 61), 60).Trim
        setupRecord.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 64 + (4 * 61), 60).Trim
        setupRecord.SALES_NOMINAL = Sage50FileLayout.ReadCp1252String(data, 498, 8).Trim


        '/* All the looping ones */
        Dim startOfThresholdAddresses As Integer = 565
        ' Ten threshold doubles run from 565 in steps of 8, so threshold n is at 565+8×(n−1) and
        ' threshold 10 is at 637.
        setupRecord.DISCOUNT_THRESHOLD_1 = Sage50FileLayout.ReadDouble(data, startOfThresholdAddresses)
        setupRecord.DISCOUNT_THRESHOLD_2 = Sage50FileLayout.ReadDouble(data, startOfThresholdAddresses + (1 * 8))
        setupRecord.DISCOUNT_THRESHOLD_3 = Sage50FileLayout.ReadDouble(data, startOfThresholdAddresses + (2 * 8))
        setupRecord.DISCOUNT_THRESHOLD_4 = Sage50FileLayout.ReadDouble(data, startOfThresholdAddresses + (3 * 8))
        setupRecord.DISCOUNT_THRESHOLD_5 = Sage50FileLayout.ReadDouble(data, startOfThresholdAddresses + (4 * 8))
        setupRecord.DISCOUNT_THRESHOLD_6 = Sage50FileLayout.ReadDouble(data, startOfThresholdAddresses + (5 * 8))
        setupRecord.DISCOUNT_THRESHOLD_7 = Sage50FileLayout.ReadDouble(data, startOfThresholdAddresses + (6 * 8))
        setupRecord.DISCOUNT_THRESHOLD_8 = Sage50FileLayout.ReadDouble(data, startOfThresholdAddresses + (7 * 8))
        setupRecord.DISCOUNT_THRESHOLD_9 = Sage50FileLayout.ReadDouble(data, startOfThresholdAddresses + (8 * 8))
        setupRecord.DISCOUNT_THRESHOLD_10 = Sage50FileLayout.ReadDouble(data, startOfThresholdAddresses + (9 * 8))

        ' Percentages start right after the thresholds, at 565 + 80 = 645, so percentage 10 is at
        ' 645+72 = 717.
        Dim startOfPercentageAddresses As Integer = (startOfThresholdAddresses + (10 * 8))
        setupRecord.DISCOUNT_PERCENTAGE_1 = Sage50FileLayout.ReadDouble(data, startOfPercentageAddresses)
        setupRecord.DISCOUNT_PERCENTAGE_2 = Sage50FileLayout.ReadDouble(data, startOfPercentageAddresses + (1 * 8))
        setupRecord.DISCOUNT_PERCENTAGE_3 = Sage50FileLayout.ReadDouble(data, startOfPercentageAddresses + (2 * 8))
        setupRecord.DISCOUNT_PERCENTAGE_4 = Sage50FileLayout.ReadDouble(data, startOfPercentageAddresses + (3 * 8))
        setupRecord.DISCOUNT_PERCENTAGE_5 = Sage50FileLayout.ReadDouble(data, startOfPercentageAddresses + (4 * 8))
        setupRecord.DISCOUNT_PERCENTAGE_6 = Sage50FileLayout.ReadDouble(data, startOfPercentageAddresses + (5 * 8))
        setupRecord.DISCOUNT_PERCENTAGE_7 = Sage50FileLayout.ReadDouble(data, startOfPercentageAddresses + (6 * 8))
        setupRecord.DISCOUNT_PERCENTAGE_8 = Sage50FileLayout.ReadDouble(data, startOfPercentageAddresses + (7 * 8))
        setupRecord.DISCOUNT_PERCENTAGE_9 = Sage50FileLayout.ReadDouble(data, startOfPercentageAddresses + (8 * 8))
        setupRecord.DISCOUNT_PERCENTAGE_10 = Sage50FileLayout.ReadDouble(data, startOfPercentageAddresses + (9 * 8))

        setupRecord.PURCHASE_NOMINAL = Sage50FileLayout.ReadCp1252String(data, 935, 8).Trim
        setupRecord.PURCHASE_DEPARTMENT = Sage50FileLayout.ReadInt16(data, 1010)
        setupRecord.PURCHASE_TAXCODE = Sage50FileLayout.ReadUInt16(data, 1016)
        setupRecord.STOCK_NOMINAL = Sage50FileLayout.ReadCp1252String(data, 1200, 8).Trim
        setupRecord.STOCK_UNITS = Sage50FileLayout.ReadCp1252String(data, 1209, 8).Trim
        setupRecord.STOCK_DEPARTMENT = Sage50FileLayout.ReadInt16(data, 1218)
        setupRecord.STOCK_TAXCODE = Sage50FileLayout.ReadInt16(data, 1220)
        setupRecord.STOCK_CATEGORY = Sage50FileLayout.ReadInt16(data, 1222)
        setupRecord.STOCK_PURCHASE_NOMINAL = Sage50FileLayout.ReadCp1252String(data, 1224, 8).Trim
        setupRecord.STOCK_UNITDP = Sage50FileLayout.ReadInt16(data, 1256)
        setupRecord.STOCK_QTYDP = Sage50FileLayout.ReadInt16(data, 1258)
        setupRecord.ITEM_AMENDABLE = Sage50FileLayout.ReadInt16(data, 1260)
        setupRecord.DEFAULT_CHART = Sage50FileLayout.ReadInt16(data, 1264)
        ' The financial year month is one byte at 1266, and the year is an Int16 straight after at
        ' 1267.
        setupRecord.FINYEAR_MONTH = data(1266)
        setupRecord.FINYEAR_YEAR = Sage50FileLayout.ReadInt16(data, 1267)
        setupRecord.VAT_CASH_FLAG = data(1273)
        setupRecord.VAT_SCHEME_FLAG = data(1273)
        ' Three tax code Int16s sit side by side at 4029, 4031 and 4033.
        setupRecord.S1_TAX_CODE = Sage50FileLayout.ReadInt16(data, 4029)
        setupRecord.S2_TAX_CODE = Sage50FileLayout.ReadInt16(data, 4031)
        setupRecord.S3_TAX_CODE = Sage50FileLayout.ReadInt16(data, 4033)

        '/* Inventory Analsis Codes */
        setupRecord.INVOICE_ANALYSIS_1_LABEL = Sage50FileLayout.ReadCp1252String(data, 4035, 10).Trim
        ' Analysis labels are 10 characters spaced 11 apart: invoice labels at 4035, 4046 and
        ' 4057, and purchase order labels at 4101, 4112 and 4123.
        setupRecord.INVOICE_ANALYSIS_2_LABEL = Sage50FileLayout.ReadCp1252String(data, 4046, 10).Trim
        setupRecord.INVOICE_ANALYSIS_3_LABEL = Sage50FileLayout.ReadCp1252String(data, 4057, 10).Trim
        setupRecord.PO_ANALYSIS_1_LABEL = Sage50FileLayout.ReadCp1252String(data, 4101, 10).Trim
        setupRecord.PO_ANALYSIS_2_LABEL = Sage50FileLayout.ReadCp1252String(data, 4112, 10).Trim
        setupRecord.PO_ANALYSIS_3_LABEL = Sage50FileLayout.ReadCp1252String(data, 4123, 10).Trim

        setupRecord.NON_VATABLE_TAX_CODE = Sage50FileLayout.ReadInt16(data, 4183)
        setupRecord.VAT_REGISTERED_FLAG = data(4186)
        setupRecord.TELEPHONE = Sage50FileLayout.ReadCp1252String(data, 4215, 30).Trim
        setupRecord.VAT_REG_NUMBER = Sage50FileLayout.ReadCp1252String(data, 4277, 20).Trim
        setupRecord.E_MAIL = Sage50FileLayout.ReadCp1252String(data, 4463, 255).Trim
        setupRecord.PROGRAM_TYPE = Sage50FileLayout.ReadInt16(data, 5031)
        setupRecord.BASE_CURRENCY = Sage50FileLayout.ReadInt16(data, 5041)
        setupRecord.ALLOW_NEGATIVE_STOCK = Sage50FileLayout.ReadUInt16(data, 5043)


        setupRecord.DEPARTMENTS_LABEL = Sage50FileLayout.ReadCp1252String(data, 5200, 10).Trim

        setupRecord.COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(data, 6640, 2).Trim
        ' Charity, budgeting and closed-ledger settings sit far into the record, from 10947 to
        ' 11984. The check date is a two-byte date at 11984.
        setupRecord.CHARITY_ENABLED = data(10947)
        setupRecord.BUDGETING_TYPE = Sage50FileLayout.ReadInt16(data, 11053)
        setupRecord.FLAT_RATE_VAT_PERCENT = Sage50FileLayout.ReadDouble(data, 11873)
        setupRecord.CLOSED_LEDGER_DATE_CONTROL_ENABLED = data(11980)
        setupRecord.CLOSED_LEDGER_CHECK_DATE = Sage50FileLayout.ReadDate(data, 11984)

        ' Reached only if every read above succeeded. Any exception means setSetupData is never
        ' called by this load.
        SetupDataFunctions.SetupData.setSetupData(setupRecord)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102521), 27002, 27, 0)

    End Sub


    '/*********************************************************************************************************************
    '* Load a split record
    '*********************************************************************************************************************/
    Friend Function LoadSplitData(data() As Byte) As SplitData

        Dim splitRecord = New SplitData

        With splitRecord
            ' Amounts are doubles eight bytes apart: net 119, tax 127 and paid 135, then foreign
            ' net 143, foreign tax 151 and foreign paid 159.
            .amountPaid = Sage50FileLayout.ReadDouble(data, 135)
            ' The transaction date at 107 and posted date at 109 are two-byte values, followed by
            ' the department Int16 at 111 and the tax code Int16 at 115.
            .transactionDate = Sage50FileLayout.ReadDate(data, 107)
            .DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 207)
            .departmentCode = Sage50FileLayout.ReadInt16(data, 111)
            .details = Sage50FileLayout.ReadCp1252String(data, 10, 60).Trim
            .extraRef = Sage50FileLayout.ReadCp1252String(data, 212, 30).Trim
            .FIRST_USAGE = Sage50FileLayout.ReadInt32(data, 187)
            .foreignNetAmount = Sage50FileLayout.ReadDouble(data, 143)
            .foreignTaxAmount = Sage50FileLayout.ReadDouble(data, 151)
            .foreignAmountPaid = Sage50FileLayout.ReadDouble(data, 159)
            .fundNumber = Sage50FileLayout.ReadInt32(data, 293)
            .GIFT_AID = Sage50FileLayout.ReadUInt16(data, 317)
            ' Chain links are Int32s: usage count 171, header 175, next and previous split 179 and
            ' 183, first and last usage 187 and 191, next and previous nominal 195 and 199.
            .HEADER_NUMBER = Sage50FileLayout.ReadInt32(data, 175)
            .netAmount = Sage50FileLayout.ReadDouble(data, 119)
            .LAST_USAGE = Sage50FileLayout.ReadInt32(data, 191)
            .NO_OF_USAGE = Sage50FileLayout.ReadInt32(data, 171)
            .NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(data, 1, 8).Trim
            .NEXT_NOMINAL = Sage50FileLayout.ReadInt32(data, 195)
            .NEXT_SPLIT = Sage50FileLayout.ReadInt32(data, 179)
            .PAID_FLAG = Sage50FileLayout.ReadUInt16(data, 104)
            .POSTED_DATE = Sage50FileLayout.ReadDate(data, 109)
            .PREV_NOMINAL = Sage50FileLayout.ReadInt32(data, 199)
            .PREV_SPLIT = Sage50FileLayout.ReadInt32(data, 183)
            .PROJECT_ID = Sage50FileLayout.ReadUInt16(data, 281)
            .RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 586)
            .taxAmount = Sage50FileLayout.ReadDouble(data, 127)
            .taxCode = Sage50FileLayout.ReadInt16(data, 115)
            .TRAN_NUMBER = Sage50FileLayout.ReadInt32(data, 277)
            ' Byte 0 is the type number, mapped through sdoIntegerToType as for headers.
            .typeAsSdoInteger = data(0)
            Dim typeLabel As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(.typeAsSdoInteger)
            .type = typeLabel.type
            .typeName = typeLabel.name
            .projectId = Sage50FileLayout.ReadInt32(data, 281)
            .costCodeId = Sage50FileLayout.ReadInt32(data, 285)


            ' Outstanding is net plus tax minus paid: 50 + 10 − 60 gives 0 for a fully paid split.
            ' The foreign figure uses the foreign columns in the same way.
            .outstandingAmount = Decimal.Subtract(.netAmount + .taxAmount, .amountPaid)
            .foreignOutstandingAmount = Decimal.Subtract(.foreignNetAmount + .foreignTaxAmount, .foreignAmountPaid)
        End With

        Return splitRecord

    End Function


    Friend Function LoadTransactionRecord(data() As Byte) As LedgerRecord


        '/***********************************************************************************
        '* Load the data for a transaction record
        '* ======================================
        '*
        '***********************************************************************************/
        Dim statement As LedgerRecord = New LedgerRecord
        With statement
            ' The eight-byte double at 128 is converted with CDec before being stored as Amount.
            .Amount = CDec(Sage50FileLayout.ReadDouble(data, 128))
            ' The post date is a two-byte value at 126, just before the amount at 128.
            .PostDate = Sage50FileLayout.ReadDate(data, 126)
            .Period = Sage50FileLayout.ReadInt16(data, 180)
            .Description = Sage50FileLayout.ReadCp1252String(data, 32, 60).Trim
            .Flags = Sage50FileLayout.ReadInt32(data, 176)
            .Balance = Sage50FileLayout.ReadDouble(data, 136)
            .Department = Sage50FileLayout.ReadInt32(data, 156)
            .Project = Sage50FileLayout.ReadInt32(data, 168)
            .Category = Sage50FileLayout.ReadInt32(data, 172)
            .DueDate = Sage50FileLayout.ReadDate(data, 325)
            .CreatedDate = Sage50FileLayout.ReadDate(data, 333)
            .Note = Sage50FileLayout.ReadCp1252String(data, 1, 30).Trim
            .BlockNumber = Sage50FileLayout.ReadInt32(data, 160)
            .LinkNumber = Sage50FileLayout.ReadInt32(data, 164)
            ' Sequence is byte 0 as an integer. It is also the type number given to
            ' sdoIntegerToType, so Code and Title both follow from it.
            .Sequence = CInt(data(0))

            Dim typeLabel As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(.Sequence())
            .Code = typeLabel.type
            .Title = typeLabel.name

            ' The Int16 at 152 is stored as Checksum. The memo is 32 characters at 93.
            .Checksum = Sage50FileLayout.ReadInt16(data, 152)
            .Memo = Sage50FileLayout.ReadCp1252String(data, 93, 32).Trim
        End With

        Return statement

    End Function


    Friend Function ReadLeadingText(data() As Byte) As String

        ' Returns the first 30 bytes, trimmed. This is the same slot LoadLineItem reads as
        ' STOCK_CODE, and the slot that comes before the description at 31 in product records.
        Return (Sage50FileLayout.ReadCp1252String(data, 0, 30).Trim)

    End Function


    Friend Function LoadStockTransaction(stockCode As String, data() As Byte) As StockUpdateFunctions.StockTransaction

        Dim stockTran As StockUpdateFunctions.StockTransaction = New StockUpdateFunctions.StockTransaction()

        With stockTran
            ' The stock code comes from the caller, not from the record. The artefact type is the
            ' byte at 250.
            .ARTEFACT_TYPE = data(250)
            .COST_PRICE = Sage50FileLayout.ReadDouble(data, 131)
            .DATE = Sage50FileLayout.ReadDate(data, 165)
            .DETAILS = Sage50FileLayout.ReadCp1252String(data, 31, 60).Trim
            .DISCOUNT_COST_PRICE = Sage50FileLayout.ReadDouble(data, 139)
            .GDN_NUMBER = Sage50FileLayout.ReadInt32(data, 251)
            .GRN_NUMBER = Sage50FileLayout.ReadInt32(data, 255)
            .ISP_REFERENCE = Sage50FileLayout.ReadInt32(data, 246)
            .NEXT_ITEM = Sage50FileLayout.ReadInt32(data, 167)
            .PREV_ITEM = Sage50FileLayout.ReadInt32(data, 171)
            .QTY_USED = Sage50FileLayout.ReadDouble(data, 155)
            ' Doubles: quantity 123, cost 131, discounted cost 139, sales price 147 and quantity
            ' used 155. Then come the TYPE byte at 163, a two-byte date at 165, and the next and
            ' previous item links at 167 and 171.
            .QUANTITY = Sage50FileLayout.ReadDouble(data, 123)
            .REFERENCE = Sage50FileLayout.ReadCp1252String(data, 92, 30).Trim
            .SALES_PRICE = Sage50FileLayout.ReadDouble(data, 147)
            .STOCK_CODE = stockCode
            .TYPE = data(163)

            ' Trailing Int32s: project 236, cost code 240 and ISP reference 246. The GDN and GRN
            ' numbers at 251 and 255 follow the single-byte artefact type.
            .costCodeId = Sage50FileLayout.ReadInt32(data, 240)

            .projectId = Sage50FileLayout.ReadInt32(data, 236)

        End With

        Return stockTran

    End Function


    Friend Function LoadSupplier(data() As Byte, ByVal Refn As String) As SupplierFunctions.SupplierCode


        Dim clss As SupplierFunctions.SupplierCode = New SupplierFunctions.SupplierCode

        With clss

            '/* Save the Account Reference */
            .ACCOUNT_REF = Refn
            ' The caller's Refn is stored and checked before any field is read. Unlike
            ' LoadCustomer, the reference is never re-read from the record.
            If .ACCOUNT_REF.Contains(Chr(255)) Or .ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then

                Throw New InvalidRecordException(StringTable.GetString(-54333386)) '  /* Validate the URN */

            End If
            ' Most positions match LoadCustomer: flags, addresses, analysis fields, e-mails and
            ' the BaseOffset totals. A layout change to that shared part has to be made in both
            ' loaders.
            .ACCOUNT_ON_HOLD = data(1211)
            .ACCOUNT_STATUS = Sage50FileLayout.ReadInt16(data, 1780)
            .ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 70, 60).Trim
            .ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 131, 60).Trim
            .ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 192, 60).Trim
            .ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 253, 60).Trim
            .ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 314, 60).Trim
            .ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(data, 927, 30).Trim
            .ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(data, 958, 30).Trim
            .ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(data, 989, 30).Trim
            .ANALYSIS_4 = Sage50FileLayout.ReadCp1252String(data, 1020, 30).Trim
            .ANALYSIS_5 = Sage50FileLayout.ReadCp1252String(data, 1051, 30).Trim
            .ANALYSIS_6 = Sage50FileLayout.ReadCp1252String(data, 1082, 30).Trim
            ' The balance is read at BaseOffset, the same version-dependent position LoadCustomer
            ' uses.
            .BALANCE = Sage50FileLayout.ReadDouble(data, BaseOffset)
            .BANK_ACCOUNT_NAME = Sage50FileLayout.ReadCp1252String(data, 1213, 60).Trim
            .BANK_ACCOUNT_NUMBER = Sage50FileLayout.ReadCp1252String(data, 1651, 60).Trim
            .BANK_ADDITIONAL_REF1 = Sage50FileLayout.ReadCp1252String(data, 2926, 60).Trim
            .BANK_ADDITIONAL_REF2 = Sage50FileLayout.ReadCp1252String(data, 2987, 60).Trim
            .BANK_ADDITIONAL_REF3 = Sage50FileLayout.ReadCp1252String(data, 3048, 60).Trim
            .BANK_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 1335, 60).Trim
            .BANK_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 1396, 60).Trim
            .BANK_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 1457, 60).Trim
            .BANK_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 1518, 60).Trim
            .BANK_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 1579, 60).Trim
            .BANK_BICSWIFT = Sage50FileLayout.ReadCp1252String(data, 2804, 60).Trim
            .BANK_IBAN = Sage50FileLayout.ReadCp1252String(data, 2743, 60).Trim
            .BANK_NAME = Sage50FileLayout.ReadCp1252String(data, 1274, 60).Trim
            .BANK_ROLL_NUMBER = Sage50FileLayout.ReadCp1252String(data, 2865, 60).Trim
            .BANK_SORT_CODE = Sage50FileLayout.ReadCp1252String(data, 1640, 10).Trim
            .BUILD_SOCIETY_REF = Sage50FileLayout.ReadCp1252String(data, 2394, 60).Trim
            .CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 375, 30).Trim
            .COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(data, 2715, 2).Trim
            .CURRENCY = data(1209)
            ' The default fund number is an Int32 at 2735. LoadCustomer does not read this field.
            .DEF_FUND_NUMBER = Sage50FileLayout.ReadInt32(data, 2735)
            .DEF_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1144, 8).Trim
            .DEF_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1766)
            .DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1764)
            .DISCOUNT_RATE = Sage50FileLayout.ReadDouble(data, 1752)
            .E_MAIL = Sage50FileLayout.ReadCp1252String(data, 1786, 255).Trim
            .E_MAIL2 = Sage50FileLayout.ReadCp1252String(data, 3255, 255).Trim
            .E_MAIL3 = Sage50FileLayout.ReadCp1252String(data, 3511, 255).Trim
            .E_MAIL4 = Sage50FileLayout.ReadCp1252String(data, 3767, 255).Trim
            .E_MAIL5 = Sage50FileLayout.ReadCp1252String(data, 4023, 255).Trim
            .E_MAIL6 = Sage50FileLayout.ReadCp1252String(data, 4279, 255).Trim
            .FIRST_HEADER = Sage50FileLayout.ReadInt32(data, BaseOffset + 356)
            .INACTIVE_FLAG = data(4612)
            .LAST_HEADER = Sage50FileLayout.ReadInt32(data, BaseOffset + 360)
            .LAST_INV_DATE = Sage50FileLayout.ReadDate(data, BaseOffset + 8)
            .LAST_PAY_DATE = Sage50FileLayout.ReadDate(data, BaseOffset + 10)
            .NAME = Sage50FileLayout.ReadCp1252String(data, 9, 60).Trim
            .NO_OF_HEADER = Sage50FileLayout.ReadInt32(data, 6083)
            .OVERRIDE_PRODUCT_NOMINAL = data(2734)
            .OVERRIDE_PRODUCT_TAX = data(1212)
            .PRICE_LIST_REF = Sage50FileLayout.ReadCp1252String(data, 2691, 8).Trim
            .SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1712)
            .SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1762)
            .TELEPHONE = Sage50FileLayout.ReadCp1252String(data, 406, 30).Trim
            .TELEPHONE_2 = Sage50FileLayout.ReadCp1252String(data, 2298, 30).Trim
            .VAT_REG_NUMBER = Sage50FileLayout.ReadCp1252String(data, 1153, 20).Trim
            .WWW = Sage50FileLayout.ReadCp1252String(data, 2042, 255).Trim
            .ACCOUNT_MANAGER = Sage50FileLayout.ReadCp1252String(data, 2593, 60).Trim
            .CREDIT_LIMIT = Sage50FileLayout.ReadDouble(data, 1720)
            .CREDIT_MTH1 = Sage50FileLayout.ReadDouble(data, BaseOffset + 132)
            .CREDIT_MTH2 = Sage50FileLayout.ReadDouble(data, BaseOffset + 140)
            .CREDIT_MTH3 = Sage50FileLayout.ReadDouble(data, BaseOffset + 148)
            .CREDIT_MTH4 = Sage50FileLayout.ReadDouble(data, BaseOffset + 156)
            .CREDIT_MTH5 = Sage50FileLayout.ReadDouble(data, BaseOffset + 164)
            .CREDIT_MTH6 = Sage50FileLayout.ReadDouble(data, BaseOffset + 172)
            .CREDIT_MTH7 = Sage50FileLayout.ReadDouble(data, BaseOffset + 180)
            .CREDIT_MTH8 = Sage50FileLayout.ReadDouble(data, BaseOffset + 188)
            .CREDIT_MTH9 = Sage50FileLayout.ReadDouble(data, BaseOffset + 196)
            .CREDIT_MTH10 = Sage50FileLayout.ReadDouble(data, BaseOffset + 204)
            .CREDIT_MTH11 = Sage50FileLayout.ReadDouble(data, BaseOffset + 212)
            .CREDIT_MTH12 = Sage50FileLayout.ReadDouble(data, BaseOffset + 220)
            .CREDIT_POSITION = Sage50FileLayout.ReadInt16(data, 2718)
            .INVOICE_MTH1 = Sage50FileLayout.ReadDouble(data, BaseOffset + 20)
            .INVOICE_MTH2 = Sage50FileLayout.ReadDouble(data, BaseOffset + 28)
            .INVOICE_MTH3 = Sage50FileLayout.ReadDouble(data, BaseOffset + 36)
            .INVOICE_MTH4 = Sage50FileLayout.ReadDouble(data, BaseOffset + 44)
            .INVOICE_MTH5 = Sage50FileLayout.ReadDouble(data, BaseOffset + 52)
            .INVOICE_MTH6 = Sage50FileLayout.ReadDouble(data, BaseOffset + 60)
            .INVOICE_MTH7 = Sage50FileLayout.ReadDouble(data, BaseOffset + 68)
            .INVOICE_MTH8 = Sage50FileLayout.ReadDouble(data, BaseOffset + 76)
            .INVOICE_MTH9 = Sage50FileLayout.ReadDouble(data, BaseOffset + 84)
            .INVOICE_MTH10 = Sage50FileLayout.ReadDouble(data, BaseOffset + 92)
            .INVOICE_MTH11 = Sage50FileLayout.ReadDouble(data, BaseOffset + 100)
            .INVOICE_MTH12 = Sage50FileLayout.ReadDouble(data, BaseOffset + 108)
            .PAYMENT_CF = Sage50FileLayout.ReadDouble(data, 6075)
            .PAYMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1760)
            .PAYMENT_DUE_FROM = Sage50FileLayout.ReadUInt16(data, 5186)
            .PAYMENT_MTH1 = Sage50FileLayout.ReadDouble(data, BaseOffset + 244)
            .PAYMENT_MTH2 = Sage50FileLayout.ReadDouble(data, BaseOffset + 252)
            .PAYMENT_MTH3 = Sage50FileLayout.ReadDouble(data, BaseOffset + 260)
            .PAYMENT_MTH4 = Sage50FileLayout.ReadDouble(data, BaseOffset + 268)
            .PAYMENT_MTH5 = Sage50FileLayout.ReadDouble(data, BaseOffset + 276)
            .PAYMENT_MTH6 = Sage50FileLayout.ReadDouble(data, BaseOffset + 284)
            .PAYMENT_MTH7 = Sage50FileLayout.ReadDouble(data, BaseOffset + 292)
            .PAYMENT_MTH8 = Sage50FileLayout.ReadDouble(data, BaseOffset + 300)
            .PAYMENT_MTH9 = Sage50FileLayout.ReadDouble(data, BaseOffset + 308)
            .PAYMENT_MTH10 = Sage50FileLayout.ReadDouble(data, BaseOffset + 316)
            .PAYMENT_MTH11 = Sage50FileLayout.ReadDouble(data, BaseOffset + 324)
            .PAYMENT_MTH12 = Sage50FileLayout.ReadDouble(data, BaseOffset + 332)
            .RECEIPT_MTH1 = Sage50FileLayout.ReadDouble(data, BaseOffset + 372)
            .RECEIPT_MTH2 = Sage50FileLayout.ReadDouble(data, BaseOffset + 380)
            .RECEIPT_MTH3 = Sage50FileLayout.ReadDouble(data, BaseOffset + 388)
            .RECEIPT_MTH4 = Sage50FileLayout.ReadDouble(data, BaseOffset + 396)
            .RECEIPT_MTH5 = Sage50FileLayout.ReadDouble(data, BaseOffset + 404)
            .RECEIPT_MTH6 = Sage50FileLayout.ReadDouble(data, BaseOffset + 412)
            .RECEIPT_MTH7 = Sage50FileLayout.ReadDouble(data, BaseOffset + 420)
            .RECEIPT_MTH8 = Sage50FileLayout.ReadDouble(data, BaseOffset + 428)
            .RECEIPT_MTH9 = Sage50FileLayout.ReadDouble(data, BaseOffset + 436)
            .RECEIPT_MTH10 = Sage50FileLayout.ReadDouble(data, BaseOffset + 444)
            .RECEIPT_MTH11 = Sage50FileLayout.ReadDouble(data, BaseOffset + 452)
            .RECEIPT_MTH12 = Sage50FileLayout.ReadDouble(data, BaseOffset + 460)
            .SALES_REP = Sage50FileLayout.ReadCp1252String(data, 2532, 60).Trim
            ' The BACS flag is a byte at 2329, the payment type an unsigned 16-bit value at 3215,
            ' and the trade contact 30 characters at 2654.
            .BACS = data(2329)
            .PAYMENT_TYPE = Sage50FileLayout.ReadUInt16(data, 3215)
            .TRADE_CONTACT = Sage50FileLayout.ReadCp1252String(data, 2654, 30).Trim

            ' The new_ values start as copies of the loaded ones, as for customers.
            .new_ACCOUNT_REF = .ACCOUNT_REF
            .new_NAME = .NAME
            .new_INACTIVE_FLAG = .INACTIVE_FLAG

        End With

        Return clss

    End Function


    Friend Sub LoadTaxCodes()
        ' NB: Data file for account record data has only 1 record.

        Dim taxList = New List(Of TaxFunctions.TaxCode)
        ' Assigned only on the success path, from the single record returned.
        Dim data() As Byte

        '/* Track progress */
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102433), 25000, 25, 0)

        '/* Retrieve all the setup data */

        Dim taxObjectList As List(Of Byte()) = RecordFile.OpenRecords(StringTable.GetString(-54347828), Sage50FileLayout.Sage50AccountsDtaFile.ACCOUNT, -1, -1)
        ' The ACCOUNT file must yield exactly one record. Nothing or any other count logs event
        ' 25006 and throws RecoverableException, so neither the control data nor the tax codes are
        ' published.
        If (taxObjectList Is Nothing) OrElse (taxObjectList.Count <> 1) Then
            '/* Log the failure */
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54102337), 25006, 25, 0)
            Throw New AdvantageCommonCode.RecoverableException
        Else

            '/*
            'Only one record is held in the ACCOUNT.DTA file. Therefore, only setup info at the start of data
            '*/
            '/* Track progress */
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102382), 25001, 25, 0)

            ' The single record holds both the control numbers and the tax code table.
            data = taxObjectList.Item(0)
            ' The control numbers are consecutive Int32s from 0 to 68, four bytes apart (debtors
            ' 0, creditors 4, … VAT liability 64, manual adjustments 68). LAST_GRN sits far out at
            ' 20208. They are published before the tax table is read.
            TaxFunctions.ControlData.setControlData(
                   New TaxFunctions.ControlData With {
                   .ACCRUALS_NO = Sage50FileLayout.ReadInt32(data, 36),
                   .BADDEBTS_NO = Sage50FileLayout.ReadInt32(data, 44),
                   .CREDITORS_NO = Sage50FileLayout.ReadInt32(data, 4),
                   .DEBTORS_NO = Sage50FileLayout.ReadInt32(data, 0),
                   .DEFBANK_NO = Sage50FileLayout.ReadInt32(data, 8),
                   .DEFFINANCE_NO = Sage50FileLayout.ReadInt32(data, 56),
                   .DEFREVALUE_NO = Sage50FileLayout.ReadInt32(data, 60),
                   .DEFSALES_NO = Sage50FileLayout.ReadInt32(data, 32),
                   .LAST_GRN = Sage50FileLayout.ReadInt32(data, 20208),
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


            '/*
            '   *
            '   * Load the taxable cost codes
            '   */

            Dim taxRecordSize As Integer = 201

            Dim count As Integer
            ' There are 100 tax entries, indexed 0 to 99, each 201 bytes wide: rate double at
            ' 92+201k, in-use byte at 100+201k, and 60-character description at 104+201k. Entry 1
            ' reads 293, 301 and 305. Entry 99 reads 19991, 19999 and 20003, ending at 20062,
            ' below LAST_GRN at 20208.
            For count = 0 To 99

                Dim flagEndOffset As Integer
                Dim nameStartOffset As Integer
                Dim valueEndOffset As Integer

                flagEndOffset = 100 + (count * taxRecordSize)
                nameStartOffset = 104 + (count * taxRecordSize)
                valueEndOffset = 92 + (count * taxRecordSize)

                Dim tax As New TaxFunctions.TaxCode()
                ' taxRateNumber is the loop index, so list position and number always match. Every
                ' entry is added, whatever its IN_USE byte holds.
                tax.taxRateNumber = count
                tax.IN_USE = data(flagEndOffset)
                tax.DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, nameStartOffset, 60).Trim
                tax.RATE = Sage50FileLayout.ReadDouble(data, valueEndOffset)
                taxList.Add(tax)

            Next

            ' The full list of 100 entries is handed over in one call, after all of them are
            ' built.
            TaxFunctions.TaxCode.setTaxCodes(taxList)

            '/* Track progress */
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102285), 25002, 25, 0)

        End If


    End Sub



End Module
