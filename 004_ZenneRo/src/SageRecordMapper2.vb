''' <summary>
''' Turns the raw bytes of the accounts data files into entity objects.
''' </summary>
Module SageRecordMapper2

    '**********************************************************
    '*********** BEGIN ENTITY PARSING FUNCTIONS ***************
    '**********************************************************

    Friend RecordOffset As Integer = Sage50FileLayout.GetVersionSizeAdjust(30)

    ''' <summary>
    ''' Reads an <see cref="AddressFunctions.SageAddress"/> from disk.
    ''' </summary>
    ''' <param name="addressType">The type of address to load.</param>
    ''' <param name="data">The bytes to read.</param>
    Friend Function ParseSageAddress(addressType As AddressFunctions.SageAddressTypes,
                                     data As Byte()) As AddressFunctions.SageAddress

        ' Builds an address from one fixed-layout block of bytes. The shared fields below are read
        ' at the same offsets whatever the address type. The Select then adds customer or supplier
        ' extras, and fullyLoaded is raised last. Every text field is a fixed-width Windows-1252
        ' slice that is trimmed, so padding never reaches the object. The furthest read is
        ' telephone2, 30 bytes from 1065, so the block needs at least 1095 bytes for every read to
        ' land inside it.
        Dim answer As New AddressFunctions.SageAddress

        ' set the type on the object we are creating
        answer.sageAddressType = addressType

        ' and now read everything from the bytes we've been provided with.
        answer.addressKey = Sage50FileLayout.ReadCp1252String(data, 0, 12).Trim()
        answer.addressLine1 = Sage50FileLayout.ReadCp1252String(data, 152, 60).Trim()
        answer.addressLine2 = Sage50FileLayout.ReadCp1252String(data, 213, 60).Trim()
        answer.addressLine3 = Sage50FileLayout.ReadCp1252String(data, 274, 60).Trim()
        answer.addressLine4 = Sage50FileLayout.ReadCp1252String(data, 335, 60).Trim()
        answer.addressLine5 = Sage50FileLayout.ReadCp1252String(data, 396, 60).Trim()
        ' addressNumber is the only binary integer among the shared fields. Its four bytes run
        ' from 13 to 16, between the 12-byte key read at 0 and the 60-byte name at 21, so a change
        ' to either text width would overlap it.
        answer.addressNumber = Sage50FileLayout.ReadInt32(data, 13)
        ' addressType is a raw single byte from the record and is separate from sageAddressType,
        ' which the caller supplies and which drives the Select below. The two values are never
        ' compared here, so a record whose stored byte disagrees with the requested type is still
        ' parsed as the requested type.
        answer.addressType = data(832)
        answer.contact = Sage50FileLayout.ReadCp1252String(data, 519, 30).Trim()
        ' Country is held as a 2-byte code at 808, directly after the tax-code byte at 806 and one
        ' spare byte. The customer and supplier branches read their VAT number from 811, in the
        ' gap between this code and the role text at 833.
        answer.country = Sage50FileLayout.ReadCp1252String(data, 808, 2).Trim()
        answer.description = Sage50FileLayout.ReadCp1252String(data, 82, 30).Trim()
        answer.email = Sage50FileLayout.ReadCp1252String(data, 550, 255).Trim()
        answer.fax = Sage50FileLayout.ReadCp1252String(data, 488, 30).Trim()
        answer.name = Sage50FileLayout.ReadCp1252String(data, 21, 60).Trim()
        answer.notes = Sage50FileLayout.ReadCp1252String(data, 864, 200).Trim()
        answer.role = Sage50FileLayout.ReadCp1252String(data, 833, 30).Trim()
        answer.telephone = Sage50FileLayout.ReadCp1252String(data, 457, 30).Trim()
        answer.telephone2 = Sage50FileLayout.ReadCp1252String(data, 1065, 30).Trim()

        ' be a bit more specific, the extra data depends upon the type of address.
        Select Case answer.sageAddressType
            ' Customer and supplier blocks carry the same extras at the same offsets: an 8-byte
            ' reference at 143, the tax-code byte at 806 and a 20-byte VAT number at 811. Only the
            ' property that receives the reference differs between the two branches.
            Case AddressFunctions.SageAddressTypes.CUSTOMER
                answer.customer = Sage50FileLayout.ReadCp1252String(data, 143, 8).Trim()
                answer.taxCodeNumber = data(806)
                ' The tax name is not stored in the address record. It is looked up by number
                ' through TaxFunctions.TaxCode, and LoadTaxCodes in this module is where that
                ' class is handed its codes through setTaxCodes.
                answer.taxCodeName = TaxFunctions.TaxCode.getTaxCodeFromList(answer.taxCodeNumber).DESCRIPTION
                answer.vatNumber = Sage50FileLayout.ReadCp1252String(data, 811, 20).Trim()

            Case AddressFunctions.SageAddressTypes.SUPPLIER
                answer.supplier = Sage50FileLayout.ReadCp1252String(data, 143, 8).Trim()
                answer.taxCodeNumber = data(806)
                answer.taxCodeName = TaxFunctions.TaxCode.getTaxCodeFromList(answer.taxCodeNumber).DESCRIPTION
                answer.vatNumber = Sage50FileLayout.ReadCp1252String(data, 811, 20).Trim()

            ' COMPANY addresses take no extra fields, and neither does any type not listed in this
            ' Select. Their customer, supplier, taxCodeNumber, taxCodeName and vatNumber keep
            ' whatever values a new SageAddress starts with.
            Case AddressFunctions.SageAddressTypes.COMPANY

        End Select

        ' we've just fully loaded an address, set the flag attribute
        answer.fullyLoaded = True

        ' and we're done, return whatever we've made
        Return answer

    End Function

    ''' <summary>
    ''' Converts bytes read from the .dta file into a <see cref="BankFunctions.BankCode"/>.
    ''' </summary>
    ''' <param name="data">The bytes to interpret.</param>
    ''' <param name="reference">The account reference of the record.</param>
    ''' <returns>The new <see cref="BankFunctions.BankCode"/>.</returns>
    Friend Function ParseBankCode(data As Byte(), reference As String) As BankFunctions.BankCode

        ' The bank reference comes from the caller rather than from data, and it is checked before
        ' any byte is read. A rejected key therefore costs no parsing, and the caller gets either
        ' a populated code or an InvalidRecordException, never a partly filled object.
        Dim answer As New BankFunctions.BankCode
        answer.ACCOUNT_REF = reference

        ' A reference that contains character code 255, or that is exactly seven spaces, is
        ' refused. The space test is an exact match on the untrimmed caller value, so six or eight
        ' spaces do not trigger it.
        If answer.ACCOUNT_REF.Contains(Chr(255)) Or
           answer.ACCOUNT_REF.Equals("       ") Then
            ' this is to prevent *deleted* accounts from appearing.
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If

        ' The account type is a single raw byte copied without translation. Any mapping to a named
        ' bank type is left to code that reads ACCOUNT_TYPE later.
        answer.ACCOUNT_TYPE = data(534)

        ' CURRENCY is a one-byte index rather than a code string, while FOREIGN_BALANCE is an
        ' 8-byte double much further into the record at 1164. The two are read independently, and
        ' no conversion between foreign and base amounts happens here.
        answer.CURRENCY = data(497)
        answer.FOREIGN_BALANCE = Sage50FileLayout.ReadDouble(data, 1164)

        answer.NAME = Sage50FileLayout.ReadCp1252String(data, 9, 60).Trim()

        ' The transaction and split counters are Int32 values packed near the end of the record.
        ' NO_OF_TRAN is at 1785, NO_OF_SPLIT at 1793, FIRST_SPLIT at 1797 and LAST_SPLIT at 1801.
        ' The four bytes at 1789 are not read.
        answer.FIRST_SPLIT = Sage50FileLayout.ReadInt32(data, 1797)
        answer.LAST_SPLIT = Sage50FileLayout.ReadInt32(data, 1801)
        answer.NO_OF_SPLIT = Sage50FileLayout.ReadInt32(data, 1793)
        answer.NO_OF_TRAN = Sage50FileLayout.ReadInt32(data, 1785)

        ' The NAME read at 9 is trimmed, but ACCOUNT_REF keeps the caller's exact string, padding
        ' included.
        Return answer

    End Function

    ''' <summary>
    ''' Creates a new instance of the <see cref="BankRemittanceData"/> class.
    ''' </summary>
    ''' <param name="data">The bytes that were loaded from disk.</param>
    ''' <returns>The parsed data.</returns>
    Friend Function ParseRemittanceData(data As Byte()) As BankRemittanceData

        ' https://help.sage.co.uk/sageaccounts/18/en-gb/Content/fileStructure.htm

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
    ''' Load a category from disk
    ''' </summary>
    ''' <param name="data">The bytes read from disk.</param>
    Friend Function ParseCategory(data As Byte()) As CategoryFunctions.Category

        ' Category limits are stored as text, not binary integers. They are read as 8-byte strings
        ' and converted below, while NAME is a plain 60-byte string at the start of the record.
        Dim answer As New CategoryFunctions.Category

        ' these next two have an important distinction as they
        ' can be blank which signifies zero; this is not the
        ' case for strings.
        Dim temp_high As String = Sage50FileLayout.ReadCp1252String(data, 70, 8).Trim()
        ' A field that is empty after trimming becomes 0. Otherwise Convert.ToInt32 parses the
        ' trimmed text, so "  4000  " gives 4000. Text that is not a whole number throws
        ' FormatException, and a number beyond the Int32 range throws OverflowException. Either
        ' exception leaves this method, and no category is returned.
        If temp_high = String.Empty Then
            answer.HIGH = 0
        Else
            answer.HIGH = Convert.ToInt32(temp_high)
        End If

        ' LOW sits at 61, before HIGH at 70. Each field is 8 bytes, with one spare byte at 69
        ' between them. The same blank-means-zero rule applies, so a category with both fields
        ' blank ends up with LOW = HIGH = 0.
        Dim temp_low As String = Sage50FileLayout.ReadCp1252String(data, 61, 8).Trim()
        If temp_low = String.Empty Then
            answer.LOW = 0
        Else
            answer.LOW = Convert.ToInt32(temp_low)
        End If

        ' no questions about this one!
        answer.NAME = Sage50FileLayout.ReadCp1252String(data, 0, 60).Trim()

        Return answer

    End Function

    ''' <summary>
    ''' Parses a <see cref="CharityFundFunctions.CharityFund"/> from a stream of bytes.
    ''' </summary>
    ''' <param name="data">The bytes to parse from.</param>
    ''' <param name="fundId">The id of the record.</param>
    ''' <returns>A new <see cref="CharityFundFunctions.CharityFund"/>.</returns>
    Friend Function ParseCharityFund(data As Byte(), fundId As Integer) As CharityFundFunctions.CharityFund

        ' The fund id comes from the caller and is set before anything else, so the guard below
        ' can test it. The record's own first four bytes are not read, and field reads start at
        ' offset 4.
        Dim answer As New CharityFundFunctions.CharityFund With {
            .FUNDID = fundId
        }

        ' An id of -1 is refused before any field is read, so the caller gets an
        ' InvalidRecordException instead of a fund object for that slot.
        If answer.FUNDID = -1 Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If

        ' now we can set all of its attributes.

        answer.FUNDTYPE = Sage50FileLayout.ReadInt32(data, 4)

        ' The text fields have uneven widths: description 63 bytes (8 to 70), contact 30 (72 to
        ' 101), held-by 62 (103 to 164) and nominal 8 (166 to 173). Each is followed by one unused
        ' byte before the next field starts.
        answer.DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 8, 63).Trim()
        answer.CONTACT = Sage50FileLayout.ReadCp1252String(data, 72, 30).Trim()
        answer.HELDBY = Sage50FileLayout.ReadCp1252String(data, 103, 62).Trim()

        ' this is a reference to the nominal.
        answer.NOMINAL = Sage50FileLayout.ReadCp1252String(data, 166, 8).Trim()

        ' these below are money values that are stored as
        ' 8 bytes of a double
        answer.BALANCE = Sage50FileLayout.ReadDouble(data, 175)
        ' OPENING_BALANCE follows BALANCE directly, so the two doubles occupy 175 to 182 and 183
        ' to 190.
        answer.OPENING_BALANCE = Sage50FileLayout.ReadDouble(data, 183)

        Return answer

    End Function

    ''' <summary>
    ''' Parses a <see cref="ChartOfAccountsFunctions.ChartData"/> from a stream of bytes.
    ''' </summary>
    ''' <param name="data">The bytes to read.</param>
    ''' <returns>The parsed <see cref="ChartOfAccountsFunctions.ChartData"/></returns>
    Friend Function ParseChartOfAccounts(data As Byte()) As ChartOfAccountsFunctions.ChartData

        ' After the chart name, the record holds ten account groups of equal size. Group k (k = 0
        ' for sales) has its 60-byte name at 61 + 118k and its index byte at 122 + 118k. For
        ' example, purchase (k = 1) has its name at 179 and its index at 240.
        Dim answer As New ChartOfAccountsFunctions.ChartData

        answer.CHART_NAME = Sage50FileLayout.ReadCp1252String(data, 0, 60).Trim()

        ' Sales is group 0. Its index byte at 122 comes right after the 60-byte name and one spare
        ' byte, and the bytes from 123 to 178 are not read before the next group's name.
        answer.NAME_SALES = Sage50FileLayout.ReadCp1252String(data, 61, 60).Trim()
        ' Each index is a single byte copied as stored, so its values run from 0 to 255. It is not
        ' checked against the number of groups.
        answer.SALES_INDEX = data(122)
        answer.NAME_PURCHASE = Sage50FileLayout.ReadCp1252String(data, 179, 60).Trim()
        answer.PURCHASE_INDEX = data(240)
        answer.NAME_EXPENSE = Sage50FileLayout.ReadCp1252String(data, 297, 60).Trim()
        answer.EXPENSE_INDEX = data(358)
        answer.NAME_OVERHEADS = Sage50FileLayout.ReadCp1252String(data, 415, 60).Trim()
        answer.OVERHEADS_INDEX = data(476)
        answer.NAME_FIXED_ASSETS = Sage50FileLayout.ReadCp1252String(data, 533, 60).Trim()
        answer.FIXED_ASSETS_INDEX = data(594)
        answer.NAME_CURRENT_ASSETS = Sage50FileLayout.ReadCp1252String(data, 651, 60).Trim()
        answer.CURRENT_ASSETS_INDEX = data(712)
        answer.NAME_CURRENT_LIABILITIES = Sage50FileLayout.ReadCp1252String(data, 769, 60).Trim()
        answer.CURRENT_LIABILITIES_INDEX = data(830)
        answer.NAME_LONG_TERM_LIABILITIES = Sage50FileLayout.ReadCp1252String(data, 887, 60).Trim()
        answer.LONG_TERM_LIABILITIES_INDEX = data(948)
        answer.NAME_CAPITAL_RESERVES = Sage50FileLayout.ReadCp1252String(data, 1005, 60).Trim()
        answer.CAPITAL_RESERVES_INDEX = data(1066)
        ' Taxation is group 9 (61 + 9 × 118 = 1123). Only its name is read: no index byte is taken
        ' for it, so TAXATION has no index property filled here.
        answer.NAME_TAXATION = Sage50FileLayout.ReadCp1252String(data, 1123, 60).Trim()

        ' this is null sometimes so try/catch.
        Try
            ' The creation date is an OLE Automation date. If ReadOADate throws, the value falls
            ' back to 30 December 1899, which is DateTime's OA date zero, so that date marks a
            ' record with no usable timestamp.
            answer.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 1241)
        Catch
            answer.RECORD_CREATE_DATE = New DateTime(1899, 12, 30)
        End Try

        ' RECORD_DELETED is copied as a raw Int16, and the chart is returned whatever its value.
        ' Any filtering of deleted charts is left to the caller.
        answer.RECORD_DELETED = Sage50FileLayout.ReadInt16(data, 1249)

        Return answer

    End Function

    ''' <summary>
    ''' Load cost code record
    ''' </summary>
    ''' <param name="data">The bytes read from disk.</param>
    Friend Function ParseCostCode(data As Byte()) As CostCodeFunctions.CostCode

        ' Cost codes have a compact layout: an Int32 id at 0, an 8-byte reference at 4 and a
        ' 60-byte description at 13, with byte 12 left unread between the two strings.
        Dim answer As New CostCodeFunctions.CostCode

        answer.Reference = Sage50FileLayout.ReadCp1252String(data, 4, 8).Trim()
        answer.Description = Sage50FileLayout.ReadCp1252String(data, 13, 60).Trim()
        ' CostCodeID is read last but comes from the first four bytes of the record. These calls
        ' do not depend on each other, so their order here does not matter.
        answer.CostCodeID = Sage50FileLayout.ReadInt32(data, 0)

        Return answer

    End Function

    ''' <summary>
    ''' Parses a <see cref="CountryFunctions.Country"/> from a stream of bytes.
    ''' </summary>
    ''' <param name="data">The bytes to read.</param>
    ''' <returns>The parsed <see cref="CountryFunctions.Country">Country</see>.</returns>
    Friend Function ParseCountry(data As Byte()) As CountryFunctions.Country

        ' Country records are laid out as name (0 to 29), code (31 to 32), VAT format (34 to 133)
        ' and EU flag (135 to 136). Each text field is followed by one unused byte.
        Dim answer As New CountryFunctions.Country

        answer.COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(data, 31, 2).Trim()
        answer.COUNTRY_NAME = Sage50FileLayout.ReadCp1252String(data, 0, 30).Trim()
        ' EU_MEMBER is copied as the raw Int16 rather than converted to a Boolean, so any non-zero
        ' value has to be read as membership by the code that uses it.
        answer.EU_MEMBER = Sage50FileLayout.ReadInt16(data, 135)
        answer.VAT_FORMAT = Sage50FileLayout.ReadCp1252String(data, 34, 100).Trim()

        Return answer

    End Function

    ''' <summary>
    ''' Parses a <see cref="CurrencyFunctions.Currency"/> from a stream of bytes.
    ''' </summary>
    ''' <param name="data">The bytes to read.</param>
    ''' <returns>A new instance of <see cref="CurrencyFunctions.Currency"/>.</returns>
    Friend Function ParseCurrency(data As Byte()) As CurrencyFunctions.Currency

        ' A currency is a name at 0 (30 bytes), a code at 31 (3), a symbol at 35 (3) and an
        ' exchange rate as a double at 39. Single spare bytes sit at 30, 34 and 38.
        Dim answer As New CurrencyFunctions.Currency
        answer.CODE = Sage50FileLayout.ReadCp1252String(data, 31, 3).Trim()
        ' EXCHANGE_RATE is stored as it was read. Nothing here rounds it or checks it for zero, so
        ' any division by it happens in later code.
        answer.EXCHANGE_RATE = Sage50FileLayout.ReadDouble(data, 39)
        answer.NAME = Sage50FileLayout.ReadCp1252String(data, 0, 30).Trim()
        answer.SYMBOL = Sage50FileLayout.ReadCp1252String(data, 35, 3).Trim()

        Return answer

    End Function

    ''' <summary>
    ''' Reads an <see cref="CustomerFunctions.Customer"/> from disk.
    ''' </summary>
    ''' <param name="data">The bytes that need to be loaded.</param>
    ''' <returns>Populated <see cref="CustomerFunctions.Customer"/></returns>
    Friend Function ParseCustomer(data As Byte()) As CustomerFunctions.Customer

        ' The customer record combines fixed-offset fields with a block of balance and monthly
        ' totals positioned from RecordOffset. That module field is computed once, through
        ' Sage50FileLayout.GetVersionSizeAdjust, when the module is first used, and ParseSupplier
        ' relies on the same value for its matching block.
        Dim answer As New CustomerFunctions.Customer

        ' Unlike the supplier, nominal and bank parsers, this one reads the customer key from the
        ' record itself, as 8 bytes at 0. It is trimmed before the deleted-record check that
        ' follows.
        answer.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 0, 8).Trim()

        ' quick check here to confirm that we haven't somehow
        ' tried to load rubbish data from the end of the file.
        If answer.ACCOUNT_REF.Contains(Chr(255)) Or
           answer.ACCOUNT_REF.Equals("       ") Then
            ' this is to prevent *deleted* accounts from appearing.
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If

        ' Four single-byte flags are packed together: CURRENCY at 1209, DISCOUNT_TYPE at 1210,
        ' ACCOUNT_ON_HOLD at 1211 and OVERRIDE_PRODUCT_TAX at 1212. Each is copied as a raw byte
        ' with no conversion to Boolean.
        answer.ACCOUNT_ON_HOLD = data(1211)
        answer.ACCOUNT_STATUS = Sage50FileLayout.ReadInt16(data, 1780)
        answer.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 70, 60).Trim()
        answer.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 131, 60).Trim()
        answer.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 192, 60).Trim()
        answer.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 253, 60).Trim()
        answer.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 314, 60).Trim()
        ' The balance is the first field positioned from RecordOffset. The monthly totals, the
        ' header links and the trader foreign balance are all reached by adding fixed amounts to
        ' it, so they move together whenever that base moves.
        answer.BALANCE = Sage50FileLayout.ReadDouble(data, RecordOffset)
        answer.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(data, 927, 30).Trim()
        answer.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(data, 958, 30).Trim()
        answer.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(data, 989, 30).Trim()
        answer.ANALYSIS_4 = Sage50FileLayout.ReadCp1252String(data, 1020, 30).Trim()
        answer.ANALYSIS_5 = Sage50FileLayout.ReadCp1252String(data, 1051, 30).Trim()
        answer.ANALYSIS_6 = Sage50FileLayout.ReadCp1252String(data, 1082, 30).Trim()

        answer.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 375, 30).Trim()
        ' The country code is 2 bytes at 2715, far from the address lines at 70 + 61k, so it is
        ' not part of the address table.
        answer.COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(data, 2715, 2).Trim()
        answer.CURRENCY = data(1209)
        answer.DEF_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1144, 8).Trim()
        answer.DEF_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1766)
        answer.DEL_NAME = Sage50FileLayout.ReadCp1252String(data, 468, 60).Trim()
        answer.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 529, 60).Trim()
        answer.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 590, 60).Trim()
        answer.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 651, 60).Trim()
        answer.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 712, 60).Trim()
        answer.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 773, 60).Trim()
        answer.DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1764)
        answer.DISCOUNT_RATE = Sage50FileLayout.ReadDouble(data, 1752)
        answer.DISCOUNT_TYPE = data(1210)
        ' There are six e-mail slots, each 255 bytes of text plus one spare byte. The first is at
        ' 1786, and slots 2 to 6 start at 3255 + 256 × (n − 2), so E_MAIL4 is at 3767.
        answer.E_MAIL = Sage50FileLayout.ReadCp1252String(data, 1786, 255).Trim()
        answer.E_MAIL2 = Sage50FileLayout.ReadCp1252String(data, 3255, 255).Trim()
        answer.E_MAIL3 = Sage50FileLayout.ReadCp1252String(data, 3511, 255).Trim()
        answer.E_MAIL4 = Sage50FileLayout.ReadCp1252String(data, 3767, 255).Trim()
        answer.E_MAIL5 = Sage50FileLayout.ReadCp1252String(data, 4023, 255).Trim()
        answer.E_MAIL6 = Sage50FileLayout.ReadCp1252String(data, 4279, 255).Trim()
        ' FIRST_HEADER and LAST_HEADER are Int32s at RecordOffset + 356 and + 360, between the
        ' payment block (ending at + 339) and the receipt block (starting at + 372). NO_OF_HEADER,
        ' by contrast, is read from the fixed offset 6103.
        answer.FIRST_HEADER = Sage50FileLayout.ReadInt32(data, RecordOffset + 356)
        answer.INACTIVE_FLAG = data(4612)
        answer.LAST_HEADER = Sage50FileLayout.ReadInt32(data, RecordOffset + 360)
        ' The last invoice date and last payment date sit 2 bytes apart, at RecordOffset + 8 and +
        ' 10, between the balance double at RecordOffset and the first monthly invoice total at
        ' RecordOffset + 20.
        answer.LAST_INV_DATE = Sage50FileLayout.ReadDate(data, RecordOffset + 8)
        answer.LAST_PAY_DATE = Sage50FileLayout.ReadDate(data, RecordOffset + 10)
        answer.NAME = Sage50FileLayout.ReadCp1252String(data, 9, 60).Trim()
        answer.NO_OF_HEADER = Sage50FileLayout.ReadInt32(data, 6103)
        answer.OVERRIDE_PRODUCT_NOMINAL = data(2734)
        answer.OVERRIDE_PRODUCT_TAX = data(1212)
        ' The price list reference is an 8-byte key at 2691. It is stored as text only; no lookup
        ' of the matching PriceList happens here.
        answer.PRICE_LIST_REF = Sage50FileLayout.ReadCp1252String(data, 2691, 8).Trim()

        ' this is null sometimes so try/catch.
        Try
            ' If ReadOADate throws, the OA zero date (30 December 1899) replaces the creation
            ' date, so a customer with an unreadable date still loads.
            answer.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 6237)
        Catch
            answer.RECORD_CREATE_DATE = New DateTime(1899, 12, 30)
        End Try

        ' this is null sometimes so try/catch.
        Try
            ' The modify date follows the create date, 8 bytes later, and has its own independent
            ' fallback, so one of the two dates can be real while the other is the zero date.
            answer.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 6245)
        Catch
            answer.RECORD_MODIFY_DATE = New DateTime(1899, 12, 30)
        End Try

        ' The settlement and credit terms sit together: SETTLEMENT_DISC_RATE at 1712, CREDIT_LIMIT
        ' at 1720 and DISCOUNT_RATE at 1752, all doubles, then the Int16 fields PAYMENT_DUE_DAYS
        ' (1760), SETTLEMENT_DUE_DAYS (1762), DEPT_NUMBER (1764) and DEF_TAX_CODE (1766).
        answer.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1712)
        answer.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1762)
        answer.TELEPHONE = Sage50FileLayout.ReadCp1252String(data, 406, 30).Trim()
        answer.TELEPHONE_2 = Sage50FileLayout.ReadCp1252String(data, 2298, 30).Trim()
        ' TRADER_FOREIGN_BALANCE is at RecordOffset + 482, after the receipt block ends at + 467,
        ' so it moves with the version-dependent base.
        answer.TRADER_FOREIGN_BALANCE = Sage50FileLayout.ReadDouble(data, RecordOffset + 482)
        answer.VAT_REG_NUMBER = Sage50FileLayout.ReadCp1252String(data, 1153, 20).Trim()
        answer.WWW = Sage50FileLayout.ReadCp1252String(data, 2042, 255).Trim()

        answer.ACCOUNT_MANAGER = Sage50FileLayout.ReadCp1252String(data, 2593, 60).Trim()
        answer.CREDIT_LIMIT = Sage50FileLayout.ReadDouble(data, 1720)
        ' Credit month n is read at RecordOffset + 124 + 8n: month 1 is at + 132 and month 12 at +
        ' 220. The twelve doubles are contiguous, so inserting one would shift every later month.
        answer.CREDIT_MTH1 = Sage50FileLayout.ReadDouble(data, RecordOffset + 132)
        answer.CREDIT_MTH2 = Sage50FileLayout.ReadDouble(data, RecordOffset + 140)
        answer.CREDIT_MTH3 = Sage50FileLayout.ReadDouble(data, RecordOffset + 148)
        answer.CREDIT_MTH4 = Sage50FileLayout.ReadDouble(data, RecordOffset + 156)
        answer.CREDIT_MTH5 = Sage50FileLayout.ReadDouble(data, RecordOffset + 164)
        answer.CREDIT_MTH6 = Sage50FileLayout.ReadDouble(data, RecordOffset + 172)
        answer.CREDIT_MTH7 = Sage50FileLayout.ReadDouble(data, RecordOffset + 180)
        answer.CREDIT_MTH8 = Sage50FileLayout.ReadDouble(data, RecordOffset + 188)
        answer.CREDIT_MTH9 = Sage50FileLayout.ReadDouble(data, RecordOffset + 196)
        answer.CREDIT_MTH10 = Sage50FileLayout.ReadDouble(data, RecordOffset + 204)
        answer.CREDIT_MTH11 = Sage50FileLayout.ReadDouble(data, RecordOffset + 212)
        answer.CREDIT_MTH12 = Sage50FileLayout.ReadDouble(data, RecordOffset + 220)
        ' CREDIT_POSITION is an Int16 at 2718, just after the 2-byte country code at 2715.
        answer.CREDIT_POSITION = Sage50FileLayout.ReadInt16(data, 2718)

        ' Invoice month n is read at RecordOffset + 12 + 8n: month 1 is at + 20 and month 12 at +
        ' 108. Twelve contiguous doubles follow the two date fields.
        answer.INVOICE_MTH1 = Sage50FileLayout.ReadDouble(data, RecordOffset + 20)
        answer.INVOICE_MTH2 = Sage50FileLayout.ReadDouble(data, RecordOffset + 28)
        answer.INVOICE_MTH3 = Sage50FileLayout.ReadDouble(data, RecordOffset + 36)
        answer.INVOICE_MTH4 = Sage50FileLayout.ReadDouble(data, RecordOffset + 44)
        answer.INVOICE_MTH5 = Sage50FileLayout.ReadDouble(data, RecordOffset + 52)
        answer.INVOICE_MTH6 = Sage50FileLayout.ReadDouble(data, RecordOffset + 60)
        answer.INVOICE_MTH7 = Sage50FileLayout.ReadDouble(data, RecordOffset + 68)
        answer.INVOICE_MTH8 = Sage50FileLayout.ReadDouble(data, RecordOffset + 76)
        answer.INVOICE_MTH9 = Sage50FileLayout.ReadDouble(data, RecordOffset + 84)
        answer.INVOICE_MTH10 = Sage50FileLayout.ReadDouble(data, RecordOffset + 92)
        answer.INVOICE_MTH11 = Sage50FileLayout.ReadDouble(data, RecordOffset + 100)
        answer.INVOICE_MTH12 = Sage50FileLayout.ReadDouble(data, RecordOffset + 108)
        ' PAYMENT_CF is read from the fixed offset 6095, eight bytes before NO_OF_HEADER at 6103,
        ' and it is not shifted by RecordOffset.
        answer.PAYMENT_CF = Sage50FileLayout.ReadDouble(data, 6095)
        answer.PAYMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1760)
        ' PAYMENT_DUE_FROM is read unsigned, so its range is 0 to 65535, unlike the neighbouring
        ' day counts, which are read as signed Int16.
        answer.PAYMENT_DUE_FROM = Sage50FileLayout.ReadUInt16(data, 5186)
        ' Payment month n is read at RecordOffset + 236 + 8n: month 1 is at + 244 and month 12 at
        ' + 332.
        answer.PAYMENT_MTH1 = Sage50FileLayout.ReadDouble(data, RecordOffset + 244)
        answer.PAYMENT_MTH2 = Sage50FileLayout.ReadDouble(data, RecordOffset + 252)
        answer.PAYMENT_MTH3 = Sage50FileLayout.ReadDouble(data, RecordOffset + 260)
        answer.PAYMENT_MTH4 = Sage50FileLayout.ReadDouble(data, RecordOffset + 268)
        answer.PAYMENT_MTH5 = Sage50FileLayout.ReadDouble(data, RecordOffset + 276)
        answer.PAYMENT_MTH6 = Sage50FileLayout.ReadDouble(data, RecordOffset + 284)
        answer.PAYMENT_MTH7 = Sage50FileLayout.ReadDouble(data, RecordOffset + 292)
        answer.PAYMENT_MTH8 = Sage50FileLayout.ReadDouble(data, RecordOffset + 300)
        answer.PAYMENT_MTH9 = Sage50FileLayout.ReadDouble(data, RecordOffset + 308)
        answer.PAYMENT_MTH10 = Sage50FileLayout.ReadDouble(data, RecordOffset + 316)
        answer.PAYMENT_MTH11 = Sage50FileLayout.ReadDouble(data, RecordOffset + 324)
        answer.PAYMENT_MTH12 = Sage50FileLayout.ReadDouble(data, RecordOffset + 332)
        ' Receipt month n is read at RecordOffset + 364 + 8n: month 1 is at + 372 and month 12 at
        ' + 460.
        answer.RECEIPT_MTH1 = Sage50FileLayout.ReadDouble(data, RecordOffset + 372)
        answer.RECEIPT_MTH2 = Sage50FileLayout.ReadDouble(data, RecordOffset + 380)
        answer.RECEIPT_MTH3 = Sage50FileLayout.ReadDouble(data, RecordOffset + 388)
        answer.RECEIPT_MTH4 = Sage50FileLayout.ReadDouble(data, RecordOffset + 396)
        answer.RECEIPT_MTH5 = Sage50FileLayout.ReadDouble(data, RecordOffset + 404)
        answer.RECEIPT_MTH6 = Sage50FileLayout.ReadDouble(data, RecordOffset + 412)
        answer.RECEIPT_MTH7 = Sage50FileLayout.ReadDouble(data, RecordOffset + 420)
        answer.RECEIPT_MTH8 = Sage50FileLayout.ReadDouble(data, RecordOffset + 428)
        answer.RECEIPT_MTH9 = Sage50FileLayout.ReadDouble(data, RecordOffset + 436)
        answer.RECEIPT_MTH10 = Sage50FileLayout.ReadDouble(data, RecordOffset + 444)
        answer.RECEIPT_MTH11 = Sage50FileLayout.ReadDouble(data, RecordOffset + 452)
        answer.RECEIPT_MTH12 = Sage50FileLayout.ReadDouble(data, RecordOffset + 460)

        answer.SALES_REP = Sage50FileLayout.ReadCp1252String(data, 2532, 60).Trim()

        ' these three fields are modifiable and so store their original values.
        answer.new_ACCOUNT_REF = answer.ACCOUNT_REF
        ' The new_ copies are taken only after NAME and INACTIVE_FLAG have been read above, so
        ' moving these lines earlier would copy default values instead.
        answer.new_NAME = answer.NAME
        answer.new_INACTIVE_FLAG = answer.INACTIVE_FLAG

        ' fullyLoaded is set only after every read has succeeded. A throw anywhere above means no
        ' customer is returned at all.
        answer.fullyLoaded = True

        Return answer

    End Function

    ''' <summary>
    ''' Reads a <see cref="DepartmentFunctions.DepartmentCode"/> from disk.
    ''' </summary>
    ''' <param name="data">The bytes that need to be loaded.</param>
    ''' <returns>The new <see cref="DepartmentFunctions.DepartmentCode"/>.</returns>
    Friend Function ParseDepartment(data As Byte()) As DepartmentFunctions.DepartmentCode

        ' A department is a 60-byte name at 4 and an 8-byte reference at 65. The first four bytes
        ' of the record are not read here.
        Dim answer As New DepartmentFunctions.DepartmentCode With {
            .NAME = Sage50FileLayout.ReadCp1252String(data, 4, 60).Trim(),
            .DEPT_REF = Sage50FileLayout.ReadCp1252String(data, 65, 8).Trim()
        }

        ' set the modifiable attributes
        answer.new_DEPT_REF = answer.DEPT_REF

        ' Only DEPT_REF gets a new_ copy, and it is set after the initializer has filled DEPT_REF.
        Return answer

    End Function

    ''' <summary>
    ''' Parses a <see cref="FinancialBudgetFunctions.FinancialBudget"/> from a stream of bytes.
    ''' </summary>
    ''' <param name="data">The bytes.</param>
    ''' <param name="nominalReference">The reference of the nominal the budget belongs to.</param>
    ''' <returns>A new <see cref="FinancialBudgetFunctions.FinancialBudget"/>.</returns>
    Friend Function ParseFinancialBudget(data As Byte(), nominalReference As String) As FinancialBudgetFunctions.FinancialBudget

        ' The budget record does not hold its nominal reference, so the caller passes it in. The
        ' binary layout is DepartmentID (Int32 at 9), Year (Int16 at 13), budget double at 15,
        ' Period (Int16 at 23), actual double at 25 and a category byte at 41.
        Dim answer As New FinancialBudgetFunctions.FinancialBudget
        ' The Persisted values keep the stored sign and full precision. The Actual and Budget
        ' values below are derived from them, and these reads must run first.
        answer.PersistedActual = Sage50FileLayout.ReadDouble(data, 25)
        answer.PersistedBudget = Sage50FileLayout.ReadDouble(data, 15)
        answer.DepartmentID = Sage50FileLayout.ReadInt32(data, 9)
        answer.NomCategory = data(41)

        answer.NominalRefn = nominalReference
        answer.Period = Sage50FileLayout.ReadInt16(data, 23)
        answer.Year = Sage50FileLayout.ReadInt16(data, 13)

        ' Actual and Budget are always non-negative. For example, a stored actual of -1234.5678
        ' keeps that value in PersistedActual, while Actual becomes 1234.5678 here and 1234.57
        ' after rounding.
        answer.Actual = Math.Abs(answer.PersistedActual)
        answer.Budget = Math.Abs(answer.PersistedBudget)

        ' Math.Round with no mode rounds midpoints to the even neighbour, and it rounds the binary
        ' double value, not its decimal text.
        answer.Actual = Math.Round(answer.Actual, 2)
        answer.Budget = Math.Round(answer.Budget, 2)

        Return answer

    End Function

    ''' <summary>
    ''' Parses a <see cref="GoodsNoteFunctions.GoodsReceivedNote"/> from a stream of bytes.
    ''' </summary>
    ''' <param name="reference">The key of the record.</param>
    ''' <param name="data">The bytes to read.</param>
    ''' <returns>The new <see cref="GoodsNoteFunctions.GoodsReceivedNote"/>.</returns>
    Friend Function ParseGoodsReceivedNote(reference As String, data As Byte(), skipLineItems As Boolean) As GoodsNoteFunctions.GoodsReceivedNote

        ' The reference argument is stored first but replaced at the end by a key built from the
        ' order, goods and item numbers. The passed value therefore survives only if a read in
        ' between throws.
        Dim GRN As New GoodsNoteFunctions.GoodsReceivedNote
        GRN.REFERENCE = reference

        ' The account reference is 8 bytes at 12, after three Int32 keys: ORDER_NO at 0, GOODS_NO
        ' at 4 and ITEM_NO at 8.
        GRN.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 12, 8).Trim()
        GRN.GOODS_NO = Sage50FileLayout.ReadInt32(data, 4)
        ' GRN_NEXT at 178 and GRN_PREV at 182 are Int32 record numbers that link notes to their
        ' neighbours. They are copied as stored, and nothing here follows them.
        GRN.GRN_NEXT = Sage50FileLayout.ReadInt32(data, 178)
        GRN.GRN_PREV = Sage50FileLayout.ReadInt32(data, 182)
        GRN.ITEM_NO = Sage50FileLayout.ReadInt32(data, 8)
        GRN.ORDER_NO = Sage50FileLayout.ReadInt32(data, 0)
        ' POP_ITEM_NO is read unsigned from 21, giving a range of 0 to 65535.
        GRN.POP_ITEM_NO = Sage50FileLayout.ReadUInt16(data, 21)

        ' this is null sometimes so try/catch.
        Try
            ' If ReadDate throws on the posted date, it falls back to the OA zero date (30
            ' December 1899), the same sentinel used for the create and modify dates below.
            GRN.POSTED_DATE = Sage50FileLayout.ReadDate(data, 196)
        Catch
            GRN.POSTED_DATE = New DateTime(1899, 12, 30)
        End Try

        ' The five quantity doubles are contiguous from 198: QTY_AMOUNT at 198, QTY_ORDERED at
        ' 206, QTY_TO_DELIVER at 214, QTY_RECEIVED at 222 and QTY_BALANCE at 230. No relation
        ' between them is checked.
        GRN.QTY_AMOUNT = Sage50FileLayout.ReadDouble(data, 198)
        GRN.QTY_BALANCE = Sage50FileLayout.ReadDouble(data, 230)
        GRN.QTY_ORDERED = Sage50FileLayout.ReadDouble(data, 206)
        GRN.QTY_RECEIVED = Sage50FileLayout.ReadDouble(data, 222)
        GRN.QTY_TO_DELIVER = Sage50FileLayout.ReadDouble(data, 214)
        ' The stock code is 30 bytes at 23 and the description 120 bytes at 54, both trimmed.
        GRN.STOCK_CODE = Sage50FileLayout.ReadCp1252String(data, 23, 30).Trim()
        GRN.STOCK_DESC = Sage50FileLayout.ReadCp1252String(data, 54, 120).Trim()
        GRN.SUPPLIER_GRN = Sage50FileLayout.ReadCp1252String(data, 175, 20).Trim()

        ' this is null sometimes so try/catch.
        Try
            ' The create date at 266 and the modify date at 274 are OA dates with independent
            ' fallbacks to 30 December 1899.
            GRN.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 266)
        Catch
            GRN.RECORD_CREATE_DATE = New DateTime(1899, 12, 30)
        End Try

        ' this is null sometimes so try/catch.
        Try
            GRN.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 274)
        Catch
            GRN.RECORD_MODIFY_DATE = New DateTime(1899, 12, 30)
        End Try

        ' we need to now generate the reference
        GRN.REFERENCE = CStr(GRN.ORDER_NO).PadLeft(7, "0"c) & CStr(GRN.GOODS_NO).PadLeft(8, "0"c) & CStr(GRN.ITEM_NO - 1).PadLeft(8, "0"c)

        ' The REFERENCE built just above is the order number padded to 7 digits, the goods number
        ' padded to 8 and ITEM_NO − 1 padded to 8. For example, 42, 7 and 3 give "0000042" +
        ' "00000007" + "00000002". PadLeft never truncates, so larger numbers make a longer key.
        Return GRN

    End Function

    ''' <summary>
    ''' Populates an instance of <see cref="HeaderData"/> from a stream of bytes.
    ''' </summary>
    ''' <param name="accountRef">The account reference of the header.</param>
    ''' <param name="data">The bytes to parse from.</param>
    ''' <returns>A new instance of <see cref="HeaderData"/>.</returns>
    Friend Function ParseHeaderData(accountRef As String, data As Byte()) As HeaderData

        ' A header is assembled from fixed offsets, then three values are derived: the type label
        ' through HeaderData.sdoIntegerToType, the outstanding amounts and the days outstanding.
        ' Those derived steps must come after the reads they use.
        Dim ND As New HeaderData

        ' The account reference comes from the caller, since the header bytes are not parsed for
        ' it here.
        ND.ACCOUNT_REF = accountRef

        ' The money fields form a contiguous run of doubles: NET_AMOUNT at 152, TAX_AMOUNT at 160,
        ' AMOUNT_PAID at 168, FOREIGN_NET_AMOUNT at 176, FOREIGN_TAX_AMOUNT at 184 and
        ' FOREIGN_AMOUNT_PAID at 192.
        ND.AMOUNT_PAID = Sage50FileLayout.ReadDouble(data, 168)
        ND.BANK_CODE = Sage50FileLayout.ReadCp1252String(data, 10, 8).Trim()
        ' DATE at 148 and POSTED_DATE at 150 are two bytes apart, and DATE_DUE is read at 241. All
        ' three use ReadDate, unlike RECORD_MODIFY_DATE, which uses the OA date reader.
        ND.DATE = Sage50FileLayout.ReadDate(data, 148)
        ND.DATE_DUE = Sage50FileLayout.ReadDate(data, 241)
        ND.DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 236)
        ND.DETAILS = Sage50FileLayout.ReadCp1252String(data, 50, 60).Trim()
        ND.EURO_GROSS = Sage50FileLayout.ReadDouble(data, 321)
        ' FIRST_SPLIT (204), LAST_SPLIT (208) and NO_OF_SPLIT (212) are Int32s that tie the header
        ' to its split records. They are copied as stored, and the count is not checked against
        ' the first and last values.
        ND.FIRST_SPLIT = Sage50FileLayout.ReadInt32(data, 204)
        ND.FOREIGN_AMOUNT_PAID = Sage50FileLayout.ReadDouble(data, 192)
        ND.FOREIGN_GROSS = Sage50FileLayout.ReadDouble(data, 337)
        ND.FOREIGN_NET_AMOUNT = Sage50FileLayout.ReadDouble(data, 176)
        ND.FOREIGN_RATE = Sage50FileLayout.ReadDouble(data, 345)
        ND.FOREIGN_TAX_AMOUNT = Sage50FileLayout.ReadDouble(data, 184)
        ND.INV_REF = Sage50FileLayout.ReadCp1252String(data, 19, 30).Trim()
        ND.ISP_REFERENCE = Sage50FileLayout.ReadInt32(data, 728)
        ND.LAST_SPLIT = Sage50FileLayout.ReadInt32(data, 208)
        ND.NET_AMOUNT = Sage50FileLayout.ReadDouble(data, 152)
        ' Two next/previous pairs follow the split fields: the account pair at 216 and 220, and
        ' the bank pair at 224 and 228.
        ND.NEXT_ACCOUNT = Sage50FileLayout.ReadInt32(data, 216)
        ND.NEXT_BANK = Sage50FileLayout.ReadInt32(data, 224)
        ND.NO_OF_SPLIT = Sage50FileLayout.ReadInt32(data, 212)

        ' PAID_FLAG is an Int16 at 113. The username that follows is 32 bytes from 115.
        ND.PAID_FLAG = Sage50FileLayout.ReadInt16(data, 113)

        ND.POSTED_DATE = Sage50FileLayout.ReadDate(data, 150)
        ND.PREV_ACCOUNT = Sage50FileLayout.ReadInt32(data, 220)
        ND.PREV_BANK = Sage50FileLayout.ReadInt32(data, 228)

        ' Unlike the document parsers, this OA date read has no fallback, so any exception it
        ' raises leaves the method and no header is returned.
        ND.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 1087)

        ND.TAX_AMOUNT = Sage50FileLayout.ReadDouble(data, 160)
        ND.UNIQUE_REF = Sage50FileLayout.ReadInt32(data, 200)
        ND.username = Sage50FileLayout.ReadCp1252String(data, 115, 32).Trim()

        ' and the final attribute to read from
        ND.typeAsSdoInteger = data(0)

        ' and then we can look up the type
        Dim format As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(ND.typeAsSdoInteger)

        ' and populate the two values that this corresponds to.
        ND.type = format.type
        ' Both the mnemonic type and the display name come from the same label, so they cannot
        ' disagree for a given first byte.
        ND.typeName = format.name

        ' The outstanding amount is net plus tax minus paid. For example, 100 + 20 − 50 gives 70;
        ' a fully paid header gives 0, and an overpaid one gives a negative value. The foreign
        ' figure is computed the same way from the foreign fields alone, with no exchange rate
        ' applied.
        ND.outstandingAmount = ND.NET_AMOUNT + ND.TAX_AMOUNT - ND.AMOUNT_PAID
        ND.outstandingAmountForeign = ND.FOREIGN_NET_AMOUNT + ND.FOREIGN_TAX_AMOUNT - ND.FOREIGN_AMOUNT_PAID

        ' The age is measured against the machine clock at parse time, in fractional days, so the
        ' same header parsed later reports a larger number. A DATE in the future yields a negative
        ' value.
        ND.numberOfDaysOutstanding = (DateTime.Now - ND.DATE).TotalDays

        Return ND

    End Function

    ''' <summary>
    ''' Reads a <see cref="SalesInvoiceFunctions.Invoice"/> from disk.
    ''' </summary>
    ''' <param name="invoiceNumber">The index of the invoice to load.</param>
    ''' <param name="data">The bytes to parse.</param>
    ''' <param name="skipLineItems">Whether to skip loading the line items.</param>
    ''' <returns>Populated <see cref="SalesInvoiceFunctions.Invoice"/></returns>
    Friend Function ParseSalesInvoice(invoiceNumber As Integer, data As Byte(), skipLineItems As Boolean) As SalesInvoiceFunctions.Invoice

        ' Sales invoices, sales orders and purchase orders share one record layout here. Common
        ' fields use identical offsets in all three parsers, so a layout change at one offset
        ' needs the same edit in each.
        Dim answer As New SalesInvoiceFunctions.Invoice

        ' The invoice number comes from the caller and is copied into both number properties.
        ' Nothing is read from the record for it.
        answer.INVOICE_NUMBER = invoiceNumber
        answer.INVOICE_NUMBER_FOR_INVOICES = invoiceNumber
        ' The account reference is 8 bytes at 4 and the name 60 bytes at 13. The five address
        ' lines then start at 74 + 61 × (k − 1), and the delivery lines at 440 + 61 × (k − 1).
        answer.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 4, 8).Trim()
        answer.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 74, 60).Trim()
        answer.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 135, 60).Trim()
        answer.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 196, 60).Trim()
        answer.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 257, 60).Trim()
        answer.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 318, 60).Trim()
        ' The totals area is a contiguous run of doubles from 1253: ITEMS_NET, ITEMS_TAX,
        ' SETTLEMENT_DISC_RATE, AMOUNT_PREPAID, CARR_NET, CARR_TAX, CUST_DISC_RATE, then the BASE_
        ' copies from 1309 to 1349, each 8 bytes after the last.
        answer.AMOUNT_PREPAID = Sage50FileLayout.ReadDouble(data, 1277)
        answer.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(data, 1943, 30).Trim()
        answer.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(data, 1974, 30).Trim()
        answer.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(data, 2005, 30).Trim()
        answer.BANK_CODE = Sage50FileLayout.ReadCp1252String(data, 1171, 8).Trim()
        answer.BASE_AMOUNT_PAID = Sage50FileLayout.ReadDouble(data, 1333)
        answer.BASE_CARR_NET = Sage50FileLayout.ReadDouble(data, 1341)
        answer.BASE_CARR_TAX = Sage50FileLayout.ReadDouble(data, 1349)
        answer.BASE_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1785)
        answer.BASE_SETT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1325)
        answer.BASE_TOT_NET = Sage50FileLayout.ReadDouble(data, 1309)
        answer.BASE_TOT_TAX = Sage50FileLayout.ReadDouble(data, 1317)
        ' The Int16 fields after the base totals are INVOICE_DATE's neighbour SETTLEMENT_DUE_DAYS
        ' at 1367, CARR_TAX_CODE at 1371, CARR_DEPT_NUMBER at 1373 and GLOBAL_DEPT_NUMBER at 1377.
        answer.CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1373)
        answer.CARR_NET = Sage50FileLayout.ReadDouble(data, 1285)
        answer.CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1162, 8).Trim()
        answer.CARR_TAX = Sage50FileLayout.ReadDouble(data, 1293)
        answer.CARR_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1371)
        answer.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 745, 30).Trim()
        ' CURRENCYID is a one-byte index at 1420. The euro and foreign doubles follow from 1422 in
        ' steps of 8, up to FOREIGN_RATE at 1446.
        answer.CURRENCYID = data(1420)
        answer.CUST_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1301)
        answer.CUST_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(data, 856, 60).Trim()
        answer.CUST_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(data, 917, 30).Trim()
        answer.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 440, 60).Trim()
        answer.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 501, 60).Trim()
        answer.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 562, 60).Trim()
        answer.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 623, 60).Trim()
        answer.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 684, 60).Trim()
        answer.DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 1458)
        answer.DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(data, 379, 60).Trim()
        answer.DISCOUNT_COMMENT1 = Sage50FileLayout.ReadCp1252String(data, 1663, 60).Trim()
        answer.DISCOUNT_COMMENT2 = Sage50FileLayout.ReadCp1252String(data, 1724, 60).Trim()
        ' Three single-byte codes sit together: INVOICE_TYPE_CODE at 1250, DISCOUNT_TYPE at 1251
        ' and PAYMENT_TYPE at 1252, directly before ITEMS_NET at 1253.
        answer.DISCOUNT_TYPE = data(1251)
        answer.EURO_GROSS = Sage50FileLayout.ReadDouble(data, 1422)
        answer.EURO_RATE = Sage50FileLayout.ReadDouble(data, 1430)
        answer.EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(data, 1454)
        ' FIRST_ITEM is read before the line items are loaded at the end of this method, which
        ' hands the whole populated invoice to the loader.
        answer.FIRST_ITEM = Sage50FileLayout.ReadInt32(data, 1383)
        answer.FOREIGN_GROSS = Sage50FileLayout.ReadDouble(data, 1438)
        answer.FOREIGN_RATE = Sage50FileLayout.ReadDouble(data, 1446)
        answer.GDN_NUMBER = Sage50FileLayout.ReadInt32(data, 1939)

        answer.GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1377)
        ' INVOICE_DATE is read from 1365, the same offset the order parsers use for ORDER_DATE.
        answer.INVOICE_DATE = Sage50FileLayout.ReadDate(data, 1365)
        answer.INTRASTAT_STATUS = Sage50FileLayout.ReadInt16(data, 2503)
        answer.INVOICE_TYPE_CODE = data(1250)
        answer.ITEMS_NET = Sage50FileLayout.ReadDouble(data, 1253)
        answer.ITEMS_TAX = Sage50FileLayout.ReadDouble(data, 1261)
        answer.LAST_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1538)
        answer.NAME = Sage50FileLayout.ReadCp1252String(data, 13, 60).Trim()
        answer.NETVALUE_DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 1602, 60).Trim()
        answer.NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1586)
        answer.NETVALUE_DISCOUNT_PERCENT = Sage50FileLayout.ReadDouble(data, 1594)
        answer.NOTES_1 = Sage50FileLayout.ReadCp1252String(data, 948, 60).Trim()
        answer.NOTES_2 = Sage50FileLayout.ReadCp1252String(data, 1009, 60).Trim()
        answer.NOTES_3 = Sage50FileLayout.ReadCp1252String(data, 1070, 60).Trim()
        ' This 7-byte text at 787 is named ORDER_NUMBER here, while the purchase and sales order
        ' parsers read the same bytes as INVOICE_NUMBER.
        answer.ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(data, 787, 7).Trim()
        answer.PAYMENT_DUE_DATE = Sage50FileLayout.ReadDate(data, 2129)
        answer.PAYMENT_REF = Sage50FileLayout.ReadCp1252String(data, 1131, 30).Trim()
        answer.PAYMENT_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1526)
        answer.PAYMENT_TYPE = data(1252)
        ' Status bytes are packed at 2500 to 2502 (printed, posted, status), with INTRASTAT_STATUS
        ' as an Int16 at 2503.
        answer.POSTED_CODE = data(2501)
        answer.PRINTED_CODE = data(2500)

        ' this is null sometimes so try/catch.
        Try
            ' The create (2521) and modify (2529) OA dates each fall back to 30 December 1899 if
            ' ReadOADate throws, so an invoice with a bad timestamp still loads.
            answer.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 2521)
        Catch
            answer.RECORD_CREATE_DATE = New DateTime(1899, 12, 30)
        End Try

        ' this is null sometimes so try/catch.
        Try
            answer.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 2529)
        Catch
            answer.RECORD_MODIFY_DATE = New DateTime(1899, 12, 30)
        End Try

        answer.SEND_VIA_EMAIL = data(1574)
        answer.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1269)
        answer.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1367)
        answer.STATUS = data(2502)
        answer.TAKEN_BY = Sage50FileLayout.ReadCp1252String(data, 795, 60).Trim()
        ' UNALLOCATED_NETVALUE_DISCOUNT at 1530 and LAST_NETVALUE_DISCOUNT at 1538 are adjacent
        ' doubles. The net-value discount, its percent and its description follow from 1586.
        answer.UNALLOCATED_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1530)

        ' Line items are loaded last, once every header field is set, because the loader receives
        ' the invoice object itself. Passing True for skipLineItems leaves lineItems at its
        ' default and avoids that extra load.
        If skipLineItems = False Then
            answer.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(answer, Nothing)
        End If

        Return answer

    End Function

    ''' <summary>
    ''' Reads a <see cref="LineItemFunctions.LineItem"/> from disk.
    ''' </summary>
    ''' <param name="data">The bytes that need to be read.</param>
    ''' <param name="documentType">The type of document the line belongs to.</param>
    ''' <returns>A new <see cref="LineItemFunctions.LineItem"/>.</returns>
    Friend Function ParseLineItem(data As Byte(), documentType As LedgerDocumentFunctions.SageDocumentType) As LineItemFunctions.LineItem

        ' Line items use two offset systems. The stock code (0 to 29) and the description (31 to
        ' 150) are read at their plain offsets, while every other field adds lineOffset. For
        ' example, the 332 written for NET_AMOUNT is really byte 392.
        Dim answer As New LineItemFunctions.LineItem
        ' The caller's document type is stored first because it decides two reads below: the
        ' negative-line flag and the invoiced quantity.
        answer.documentType = documentType

        ' Changing lineOffset moves every shifted field at once, but leaves STOCK_CODE and
        ' DESCRIPTION where they are.
        Dim lineOffset As Integer = 60

        ' The base amounts are contiguous doubles: ADD_DISC_RATE at 408, BASE_FULL_NET at 416,
        ' BASE_NET at 424 and BASE_TAX at 432, after the 60-byte shift.
        answer.ADD_DISC_RATE = Sage50FileLayout.ReadDouble(data, 348 + lineOffset)
        answer.BASE_FULL_NET = Sage50FileLayout.ReadDouble(data, 356 + lineOffset)
        answer.BASE_NET = Sage50FileLayout.ReadDouble(data, 364 + lineOffset)
        answer.BASE_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 556 + lineOffset)
        answer.BASE_TAX = Sage50FileLayout.ReadDouble(data, 372 + lineOffset)
        ' The two 60-byte comments land at 152 and 213 once shifted, so COMMENT_1 starts two bytes
        ' after the description's last byte at 150.
        answer.COMMENT_1 = Sage50FileLayout.ReadCp1252String(data, 92 + lineOffset, 60).Trim()
        answer.COMMENT_2 = Sage50FileLayout.ReadCp1252String(data, 153 + lineOffset, 60).Trim()
        ' The project, cost code and external order links are Int32s at 566 (project), 570 (cost
        ' code) and 562 (external line reference), after shifting, with the 30-byte external order
        ' text at 531.
        answer.COST_CODE_ID = Sage50FileLayout.ReadInt32(data, 510 + lineOffset)
        answer.DELIVERY_DATE = Sage50FileLayout.ReadDate(data, 287 + lineOffset)
        answer.DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 390 + lineOffset)
        answer.DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 31, 120).Trim()
        ' DISCOUNT_RATE (331) and DISCOUNT_AMOUNT (339) are adjacent doubles, followed by
        ' UNIT_PRICE at 315 and QTY_ORDER at 283 earlier in the same region.
        answer.DISCOUNT_AMOUNT = Sage50FileLayout.ReadDouble(data, 279 + lineOffset)
        answer.DISCOUNT_RATE = Sage50FileLayout.ReadDouble(data, 271 + lineOffset)
        answer.DUE_DATE = Sage50FileLayout.ReadDate(data, 538 + lineOffset)
        answer.EXT_ORDER_LINE_REF = Sage50FileLayout.ReadInt32(data, 502 + lineOffset)
        answer.EXT_ORDER_REF = Sage50FileLayout.ReadCp1252String(data, 471 + lineOffset, 30).Trim()
        answer.FULL_NET_AMOUNT = Sage50FileLayout.ReadDouble(data, 324 + lineOffset)
        answer.FUND_NUMBER = Sage50FileLayout.ReadInt32(data, 534 + lineOffset)
        ' The line's position is recorded as INVOICE_NUMBER (Int32 at 365), ITEM_NUMBER (Int16 at
        ' 369), SERVICE_FLAG (byte at 371) and OFFSET (Int32 at 372), all after the shift.
        answer.INVOICE_NUMBER = Sage50FileLayout.ReadInt32(data, 305 + lineOffset)

        ' The document type is compared with the enum's zero value. For any other type the flag is
        ' not read and keeps the LineItem default.
        If documentType = 0 Then
            answer.IS_NEGATIVE_LINE = Sage50FileLayout.ReadUInt16(data, 576 + lineOffset)
        End If

        answer.ITEM_NUMBER = Sage50FileLayout.ReadInt16(data, 309 + lineOffset)
        answer.ITEMID = Sage50FileLayout.ReadInt32(data, 540 + lineOffset)
        answer.JOB_REFERENCE = Sage50FileLayout.ReadCp1252String(data, 402 + lineOffset, 60).Trim()
        answer.NET_AMOUNT = Sage50FileLayout.ReadDouble(data, 332 + lineOffset)
        answer.NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 544 + lineOffset)
        ' NEXT_ITEM (458) and PREV_ITEM (454) link line records. They are copied without being
        ' followed.
        answer.NEXT_ITEM = Sage50FileLayout.ReadInt32(data, 398 + lineOffset)
        answer.NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(data, 380 + lineOffset, 8).Trim()
        answer.OFFSET = Sage50FileLayout.ReadInt32(data, 312 + lineOffset)
        answer.PREV_ITEM = Sage50FileLayout.ReadInt32(data, 394 + lineOffset)
        answer.PROJECT_ID = Sage50FileLayout.ReadInt32(data, 506 + lineOffset)
        ' Quantities are contiguous doubles from 283: QTY_ORDER at 283, QTY_ALLOCATED at 291,
        ' QTY_DELIVERED at 299 and QTY_DESPATCH at 307. QTY_INTRASTAT_CONFIRMED is separate, at
        ' 349.
        answer.QTY_ALLOCATED = Sage50FileLayout.ReadDouble(data, 231 + lineOffset)
        answer.QTY_DELIVERED = Sage50FileLayout.ReadDouble(data, 239 + lineOffset)
        answer.QTY_DESPATCH = Sage50FileLayout.ReadDouble(data, 247 + lineOffset)
        answer.QTY_INTRASTAT_CONFIRMED = Sage50FileLayout.ReadDouble(data, 289 + lineOffset)

        ' Only purchase order lines read the invoiced quantity, from 523. Other document types
        ' leave QTY_INVOICED at its default.
        If documentType = LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER Then
            answer.QTY_INVOICED = Sage50FileLayout.ReadDouble(data, 463 + lineOffset)
        End If

        answer.QTY_ORDER = Sage50FileLayout.ReadDouble(data, 223 + lineOffset)
        answer.SERVICE_FLAG = data(311 + lineOffset)
        answer.SERVICE_ITEM_LINES = Sage50FileLayout.ReadInt32(data, 287 + lineOffset)
        answer.STOCK_CODE = Sage50FileLayout.ReadCp1252String(data, 0, 30).Trim()
        answer.TAX_AMOUNT = Sage50FileLayout.ReadDouble(data, 340 + lineOffset)
        answer.TAX_CODE = Sage50FileLayout.ReadInt16(data, 392 + lineOffset)
        ' The tax fields sit together after the shift: NOMINAL_CODE as 8 bytes at 440, TAX_FLAG as
        ' a byte at 449, DEPT_NUMBER as an Int16 at 450 and TAX_CODE as an Int16 at 452.
        answer.TAX_FLAG = data(389 + lineOffset)
        ' TAX_RATE is a double at 376, right after OFFSET, and it is stored as read. The tax
        ' amount is not recomputed from it here.
        answer.TAX_RATE = Sage50FileLayout.ReadDouble(data, 316 + lineOffset)
        answer.UNIT_OF_SALE = Sage50FileLayout.ReadCp1252String(data, 214 + lineOffset, 8).Trim()
        answer.UNIT_PRICE = Sage50FileLayout.ReadDouble(data, 255 + lineOffset)

        ' service items keep their text elsewhere.
        If answer.OFFSET > 0 Then
            ' A positive OFFSET triggers a separate lookup of the service item text, keyed by that
            ' offset. Zero or a negative value skips the lookup, and serviceItemText keeps its
            ' default.
            answer.serviceItemText = LineItemFunctions.LineItem.getServiceItemText(answer.OFFSET)
        End If

        ' The gross amount is derived rather than read: net plus tax rounded to 2 places, so 100.0
        ' + 17.5 gives 117.5. The stored tax rate plays no part in it.
        answer.grossAmount = Math.Round(answer.NET_AMOUNT + answer.TAX_AMOUNT, 2)
        ' existsInAccounts is set on every line this method returns, since a throw earlier
        ' prevents the return.
        answer.existsInAccounts = True

        Return answer

    End Function

    ''' <summary>
    ''' Reads a <see cref="NominalFunctions.NominalCode"/> from disk.
    ''' </summary>
    ''' <param name="data">The bytes to read.</param>
    ''' <param name="reference">The nominal account ref.</param>
    ''' <param name="connectionMode">How the accounts data is being accessed.</param>
    ''' <returns>Populated <see cref="NominalFunctions.NominalCode"/></returns>
    Friend Function ParseNominalCode(data As Byte(), reference As String, connectionMode As ZenneRo.Constants.ConnectionMode) As NominalFunctions.NominalCode

        ' The nominal record holds a balance block, credit and debit blocks, five prior-year
        ' blocks and a budget block, each a run of doubles with a fixed stride. Bank-type nominals
        ' also trigger a lookup of their bank record.
        Dim answer As New NominalFunctions.NominalCode

        ' The caller's reference is set here only so the deleted-record check can test it. The key
        ' read from the record then replaces it.
        answer.ACCOUNT_REF = reference

        ' quick check here to confirm that we haven't somehow
        ' tried to load rubbish data from the end of the file.
        If answer.ACCOUNT_REF.Contains(Chr(255)) Or
           answer.ACCOUNT_REF.Equals("       ") Then
            ' this is to prevent *deleted* accounts from appearing.
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If

        ' The stored 8-byte key overwrites the caller's reference, so after this line ACCOUNT_REF
        ' reflects the record bytes.
        answer.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 0, 8).Trim()
        ' ACCOUNT_TYPE is a single byte at 91. It is compared further down to decide whether a
        ' bank record is fetched.
        answer.ACCOUNT_TYPE = data(91)

        Dim zero_index As Integer = 1132 ' this number is somewhat mystical at present.
        answer.BALANCE = Sage50FileLayout.ReadDouble(data, zero_index)
        answer.BALANCE_BF = Sage50FileLayout.ReadDouble(data, zero_index + 8)
        ' Balance month n is at zero_index + 8 + 8n, so month 1 is 1148 and month 12 is 1236.
        ' BALANCE is at 1132, BALANCE_BF at 1140 and BALANCE_FUTURE at 1244.
        answer.BALANCE_MTH1 = Sage50FileLayout.ReadDouble(data, zero_index + 16)
        answer.BALANCE_MTH2 = Sage50FileLayout.ReadDouble(data, zero_index + 24)
        answer.BALANCE_MTH3 = Sage50FileLayout.ReadDouble(data, zero_index + 32)
        answer.BALANCE_MTH4 = Sage50FileLayout.ReadDouble(data, zero_index + 40)
        answer.BALANCE_MTH5 = Sage50FileLayout.ReadDouble(data, zero_index + 48)
        answer.BALANCE_MTH6 = Sage50FileLayout.ReadDouble(data, zero_index + 56)
        answer.BALANCE_MTH7 = Sage50FileLayout.ReadDouble(data, zero_index + 64)
        answer.BALANCE_MTH8 = Sage50FileLayout.ReadDouble(data, zero_index + 72)
        answer.BALANCE_MTH9 = Sage50FileLayout.ReadDouble(data, zero_index + 80)
        answer.BALANCE_MTH10 = Sage50FileLayout.ReadDouble(data, zero_index + 88)
        answer.BALANCE_MTH11 = Sage50FileLayout.ReadDouble(data, zero_index + 96)
        answer.BALANCE_MTH12 = Sage50FileLayout.ReadDouble(data, zero_index + 104)
        answer.BALANCE_FUTURE = Sage50FileLayout.ReadDouble(data, zero_index + 112)

        ' The credit block starts at 1252 with CREDIT_BF, then month n at 1252 + 8n (1260 to 1348)
        ' and CREDIT_FUTURE at 1356, in the same pattern as the balance block.
        answer.CREDIT_BF = Sage50FileLayout.ReadDouble(data, zero_index + 120)
        answer.CREDIT_MTH1 = Sage50FileLayout.ReadDouble(data, zero_index + 128)
        answer.CREDIT_MTH2 = Sage50FileLayout.ReadDouble(data, zero_index + 136)
        answer.CREDIT_MTH3 = Sage50FileLayout.ReadDouble(data, zero_index + 144)
        answer.CREDIT_MTH4 = Sage50FileLayout.ReadDouble(data, zero_index + 152)
        answer.CREDIT_MTH5 = Sage50FileLayout.ReadDouble(data, zero_index + 160)
        answer.CREDIT_MTH6 = Sage50FileLayout.ReadDouble(data, zero_index + 168)
        answer.CREDIT_MTH7 = Sage50FileLayout.ReadDouble(data, zero_index + 176)
        answer.CREDIT_MTH8 = Sage50FileLayout.ReadDouble(data, zero_index + 184)
        answer.CREDIT_MTH9 = Sage50FileLayout.ReadDouble(data, zero_index + 192)
        answer.CREDIT_MTH10 = Sage50FileLayout.ReadDouble(data, zero_index + 200)
        answer.CREDIT_MTH11 = Sage50FileLayout.ReadDouble(data, zero_index + 208)
        answer.CREDIT_MTH12 = Sage50FileLayout.ReadDouble(data, zero_index + 216)
        answer.CREDIT_FUTURE = Sage50FileLayout.ReadDouble(data, zero_index + 224)

        ' The debit block follows at 1364 with DEBIT_BF, then month n at 1364 + 8n (1372 to 1460)
        ' and DEBIT_FUTURE at 1468.
        answer.DEBIT_BF = Sage50FileLayout.ReadDouble(data, zero_index + 232)
        answer.DEBIT_MTH1 = Sage50FileLayout.ReadDouble(data, zero_index + 240)
        answer.DEBIT_MTH2 = Sage50FileLayout.ReadDouble(data, zero_index + 248)
        answer.DEBIT_MTH3 = Sage50FileLayout.ReadDouble(data, zero_index + 256)
        answer.DEBIT_MTH4 = Sage50FileLayout.ReadDouble(data, zero_index + 264)
        answer.DEBIT_MTH5 = Sage50FileLayout.ReadDouble(data, zero_index + 272)
        answer.DEBIT_MTH6 = Sage50FileLayout.ReadDouble(data, zero_index + 280)
        answer.DEBIT_MTH7 = Sage50FileLayout.ReadDouble(data, zero_index + 288)
        answer.DEBIT_MTH8 = Sage50FileLayout.ReadDouble(data, zero_index + 296)
        answer.DEBIT_MTH9 = Sage50FileLayout.ReadDouble(data, zero_index + 304)
        answer.DEBIT_MTH10 = Sage50FileLayout.ReadDouble(data, zero_index + 312)
        answer.DEBIT_MTH11 = Sage50FileLayout.ReadDouble(data, zero_index + 320)
        answer.DEBIT_MTH12 = Sage50FileLayout.ReadDouble(data, zero_index + 328)
        answer.DEBIT_FUTURE = Sage50FileLayout.ReadDouble(data, zero_index + 336)

        ' NO_OF_SPLIT is an Int32 at 1476, directly before FIRST_SPLIT (1480) and LAST_SPLIT
        ' (1484), so the three split fields are contiguous.
        answer.NO_OF_SPLIT = Sage50FileLayout.ReadInt32(data, zero_index + 344)

        ' The five prior years are 96-byte blocks of twelve doubles. Year k, month n sits at 93 +
        ' 96 × (k − 1) + 8 × (n − 1). For example, year 3, month 4 is 93 + 192 + 24 = 309.
        answer.PRIOR_YR_MTH1 = Sage50FileLayout.ReadDouble(data, 93)
        answer.PRIOR_YR_MTH2 = Sage50FileLayout.ReadDouble(data, 93 + 8)
        answer.PRIOR_YR_MTH3 = Sage50FileLayout.ReadDouble(data, 93 + 16)
        answer.PRIOR_YR_MTH4 = Sage50FileLayout.ReadDouble(data, 93 + 24)
        answer.PRIOR_YR_MTH5 = Sage50FileLayout.ReadDouble(data, 93 + 32)
        answer.PRIOR_YR_MTH6 = Sage50FileLayout.ReadDouble(data, 93 + 40)
        answer.PRIOR_YR_MTH7 = Sage50FileLayout.ReadDouble(data, 93 + 48)
        answer.PRIOR_YR_MTH8 = Sage50FileLayout.ReadDouble(data, 93 + 56)
        answer.PRIOR_YR_MTH9 = Sage50FileLayout.ReadDouble(data, 93 + 64)
        answer.PRIOR_YR_MTH10 = Sage50FileLayout.ReadDouble(data, 93 + 72)
        answer.PRIOR_YR_MTH11 = Sage50FileLayout.ReadDouble(data, 93 + 80)
        answer.PRIOR_YR_MTH12 = Sage50FileLayout.ReadDouble(data, 93 + 88)
        answer.PRIOR_YR2_MTH1 = Sage50FileLayout.ReadDouble(data, 189)
        answer.PRIOR_YR2_MTH2 = Sage50FileLayout.ReadDouble(data, 189 + 8)
        answer.PRIOR_YR2_MTH3 = Sage50FileLayout.ReadDouble(data, 189 + 16)
        answer.PRIOR_YR2_MTH4 = Sage50FileLayout.ReadDouble(data, 189 + 24)
        answer.PRIOR_YR2_MTH5 = Sage50FileLayout.ReadDouble(data, 189 + 32)
        answer.PRIOR_YR2_MTH6 = Sage50FileLayout.ReadDouble(data, 189 + 40)
        answer.PRIOR_YR2_MTH7 = Sage50FileLayout.ReadDouble(data, 189 + 48)
        answer.PRIOR_YR2_MTH8 = Sage50FileLayout.ReadDouble(data, 189 + 56)
        answer.PRIOR_YR2_MTH9 = Sage50FileLayout.ReadDouble(data, 189 + 64)
        answer.PRIOR_YR2_MTH10 = Sage50FileLayout.ReadDouble(data, 189 + 72)
        answer.PRIOR_YR2_MTH11 = Sage50FileLayout.ReadDouble(data, 189 + 80)
        answer.PRIOR_YR2_MTH12 = Sage50FileLayout.ReadDouble(data, 189 + 88)
        answer.PRIOR_YR3_MTH1 = Sage50FileLayout.ReadDouble(data, 285)
        answer.PRIOR_YR3_MTH2 = Sage50FileLayout.ReadDouble(data, 285 + 8)
        answer.PRIOR_YR3_MTH3 = Sage50FileLayout.ReadDouble(data, 285 + 16)
        answer.PRIOR_YR3_MTH4 = Sage50FileLayout.ReadDouble(data, 285 + 24)
        answer.PRIOR_YR3_MTH5 = Sage50FileLayout.ReadDouble(data, 285 + 32)
        answer.PRIOR_YR3_MTH6 = Sage50FileLayout.ReadDouble(data, 285 + 40)
        answer.PRIOR_YR3_MTH7 = Sage50FileLayout.ReadDouble(data, 285 + 48)
        answer.PRIOR_YR3_MTH8 = Sage50FileLayout.ReadDouble(data, 285 + 56)
        answer.PRIOR_YR3_MTH9 = Sage50FileLayout.ReadDouble(data, 285 + 64)
        answer.PRIOR_YR3_MTH10 = Sage50FileLayout.ReadDouble(data, 285 + 72)
        answer.PRIOR_YR3_MTH11 = Sage50FileLayout.ReadDouble(data, 285 + 80)
        answer.PRIOR_YR3_MTH12 = Sage50FileLayout.ReadDouble(data, 285 + 88)
        answer.PRIOR_YR4_MTH1 = Sage50FileLayout.ReadDouble(data, 381)
        answer.PRIOR_YR4_MTH2 = Sage50FileLayout.ReadDouble(data, 381 + 8)
        answer.PRIOR_YR4_MTH3 = Sage50FileLayout.ReadDouble(data, 381 + 16)
        answer.PRIOR_YR4_MTH4 = Sage50FileLayout.ReadDouble(data, 381 + 24)
        answer.PRIOR_YR4_MTH5 = Sage50FileLayout.ReadDouble(data, 381 + 32)
        answer.PRIOR_YR4_MTH6 = Sage50FileLayout.ReadDouble(data, 381 + 40)
        answer.PRIOR_YR4_MTH7 = Sage50FileLayout.ReadDouble(data, 381 + 48)
        answer.PRIOR_YR4_MTH8 = Sage50FileLayout.ReadDouble(data, 381 + 56)
        answer.PRIOR_YR4_MTH9 = Sage50FileLayout.ReadDouble(data, 381 + 64)
        answer.PRIOR_YR4_MTH10 = Sage50FileLayout.ReadDouble(data, 381 + 72)
        answer.PRIOR_YR4_MTH11 = Sage50FileLayout.ReadDouble(data, 381 + 80)
        answer.PRIOR_YR4_MTH12 = Sage50FileLayout.ReadDouble(data, 381 + 88)

        ' The fifth prior year starts at 93 + 4 × 96 = 477, the last block before the budget
        ' months.
        answer.PRIOR_YR5_MTH1 = Sage50FileLayout.ReadDouble(data, 477)
        answer.PRIOR_YR5_MTH2 = Sage50FileLayout.ReadDouble(data, 477 + 8)
        answer.PRIOR_YR5_MTH3 = Sage50FileLayout.ReadDouble(data, 477 + 16)
        answer.PRIOR_YR5_MTH4 = Sage50FileLayout.ReadDouble(data, 477 + 24)
        answer.PRIOR_YR5_MTH5 = Sage50FileLayout.ReadDouble(data, 477 + 32)
        answer.PRIOR_YR5_MTH6 = Sage50FileLayout.ReadDouble(data, 477 + 40)
        answer.PRIOR_YR5_MTH7 = Sage50FileLayout.ReadDouble(data, 477 + 48)
        answer.PRIOR_YR5_MTH8 = Sage50FileLayout.ReadDouble(data, 477 + 56)
        answer.PRIOR_YR5_MTH9 = Sage50FileLayout.ReadDouble(data, 477 + 64)
        answer.PRIOR_YR5_MTH10 = Sage50FileLayout.ReadDouble(data, 477 + 72)
        answer.PRIOR_YR5_MTH11 = Sage50FileLayout.ReadDouble(data, 477 + 80)
        answer.PRIOR_YR5_MTH12 = Sage50FileLayout.ReadDouble(data, 477 + 88)

        ' The budget months continue the same stride: 573 = 93 + 5 × 96. Month n is at 573 + 8 ×
        ' (n − 1), ending with month 12 at 661.
        answer.BUDGET_MTH1 = Sage50FileLayout.ReadDouble(data, 573)
        answer.BUDGET_MTH2 = Sage50FileLayout.ReadDouble(data, 573 + 8)
        answer.BUDGET_MTH3 = Sage50FileLayout.ReadDouble(data, 573 + 16)
        answer.BUDGET_MTH4 = Sage50FileLayout.ReadDouble(data, 573 + 24)
        answer.BUDGET_MTH5 = Sage50FileLayout.ReadDouble(data, 573 + 32)
        answer.BUDGET_MTH6 = Sage50FileLayout.ReadDouble(data, 573 + 40)
        answer.BUDGET_MTH7 = Sage50FileLayout.ReadDouble(data, 573 + 48)
        answer.BUDGET_MTH8 = Sage50FileLayout.ReadDouble(data, 573 + 56)
        answer.BUDGET_MTH9 = Sage50FileLayout.ReadDouble(data, 573 + 64)
        answer.BUDGET_MTH10 = Sage50FileLayout.ReadDouble(data, 573 + 72)
        answer.BUDGET_MTH11 = Sage50FileLayout.ReadDouble(data, 573 + 80)
        answer.BUDGET_MTH12 = Sage50FileLayout.ReadDouble(data, 573 + 88)

        answer.FIRST_SPLIT = Sage50FileLayout.ReadInt32(data, 1480)
        answer.LAST_SPLIT = Sage50FileLayout.ReadInt32(data, 1484)

        ' The name is 60 bytes at 9, after the key at 0 and one spare byte. The inactive flag is a
        ' single byte at 779, read raw.
        answer.NAME = Sage50FileLayout.ReadCp1252String(data, 9, 60).Trim()
        answer.INACTIVE_FLAG = data(779)

        ' Only bank-type nominals pay for this extra lookup, which is the one place connectionMode
        ' is used. Every other type leaves bankRecord at its default.
        If answer.ACCOUNT_TYPE = NominalFunctions.NominalAccountType.sdoTypeBank Then
            answer.bankRecord = BankFunctions.BankCode.findByAccountRef(answer.ACCOUNT_REF, connectionMode, True)
        End If

        ' these three fields are modifiable and so store their original values.
        answer.new_ACCOUNT_REF = answer.ACCOUNT_REF
        ' The new_ copies are taken after the key has been reloaded from the bytes, so
        ' new_ACCOUNT_REF holds the stored key rather than the caller's.
        answer.new_NAME = answer.NAME
        answer.new_INACTIVE_FLAG = answer.INACTIVE_FLAG

        Return answer

    End Function

    ''' <summary>
    ''' Parses a <see cref="Price"/> object from a stream of bytes.
    ''' </summary>
    ''' <param name="data">The bytes to parse from.</param>
    ''' <param name="reference">The reference of the record.</param>
    ''' <returns>A new <see cref="Price"/> instance.</returns>
    Friend Function ParsePrice(data As Byte(), reference As String) As Price

        ' A price record has a one-byte type at 40, an 8-byte external reference at 41 and a
        ' 30-byte stock code at 50. It then holds a discount type byte at 81 and four doubles for
        ' value, stored price and the rounding settings.
        Dim answer As New Price

        ' The reference from the caller is the key checked for deleted records. It is not compared
        ' with the stockCode or extRef read from the bytes.
        answer.reference = reference

        ' quick check here to confirm that we haven't somehow
        ' tried to load rubbish data from the end of the file.
        If answer.reference.Contains(Chr(255)) Or
           answer.reference.Equals("       ") Then
            ' this is to prevent *deleted* records from appearing.
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If

        answer.discountType = data(81)
        answer.extRef = Sage50FileLayout.ReadCp1252String(data, 41, 8).Trim()
        ' The rounding settings are rounderMethod (byte 101), rounderDirection (byte 102),
        ' rounderMultipleOf (double 103) and rounderAdjustment (double 111). No rounding is
        ' applied here; they are only copied.
        answer.rounderAdjustment = Sage50FileLayout.ReadDouble(data, 111)
        answer.rounderDirection = data(102)
        answer.rounderMethod = data(101)
        answer.rounderMultipleOf = Sage50FileLayout.ReadDouble(data, 103)
        answer.stockCode = Sage50FileLayout.ReadCp1252String(data, 50, 30).Trim()
        answer.storedPrice = Sage50FileLayout.ReadDouble(data, 93)
        answer.type = data(40)
        ' value (85) and storedPrice (93) are adjacent doubles. Neither is derived from the other
        ' at parse time.
        answer.value = Sage50FileLayout.ReadDouble(data, 85)

        Return answer

    End Function

    ''' <summary>
    ''' Loads a <see cref="PriceList"/> from a stream of bytes.
    ''' </summary>
    ''' <param name="data">The bytes to read.</param>
    ''' <param name="reference">The reference of the record to load.</param>
    ''' <returns>A <see cref="PriceList"/> fully loaded with data.</returns>
    Friend Function ParsePriceList(data As Byte(), reference As String) As PriceList

        ' A price list has a type byte at 0, a 60-byte name at 10, a currency byte at 71 and a
        ' static-prices byte at 72. Only the reference is validated.
        Dim answer As New PriceList

        answer.reference = reference
        If answer.reference.Contains(Chr(255)) Or
           answer.reference.Equals("       ") Then
            ' this is to prevent *deleted* records from appearing.
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If

        answer.currency = data(71)
        ' hasStaticPrices is True only when the byte is exactly 1. Every other value, including 2
        ' or 255, gives False.
        answer.hasStaticPrices = (data(72) = 1)
        answer.name = Sage50FileLayout.ReadCp1252String(data, 10, 60).Trim()
        ' The type is widened from the first byte to Integer, so its range is 0 to 255.
        answer.type = CInt(data(0))

        Return answer

    End Function

    ''' <summary>
    ''' Reads a <see cref="ProductFunctions.ProductCode"/> from disk.
    ''' </summary>
    ''' <param name="data">The bytes that need to be read.</param>
    ''' <param name="stockCode">The stock code of the product.</param>
    ''' <returns>A new instance of <see cref="ProductFunctions.ProductCode"/>.</returns>
    Friend Function ParseProduct(data As Byte(), stockCode As String) As ProductFunctions.ProductCode

        ' A product is parsed in four parts: fixed text and numeric fields, a bill of materials of
        ' up to 50 parts, five discount tables of ten breaks each, and the new_ copies and
        ' fullyLoaded flag. The stock code from the caller is what is validated, against a blank
        ' of exactly fifteen spaces.
        Dim answer As New ProductFunctions.ProductCode

        ' first off load the stock code from the parameter we've been provided with
        answer.STOCK_CODE = stockCode

        ' quick check here to confirm that we haven't somehow
        ' tried to load rubbish data from the end of the file.
        If answer.STOCK_CODE.Contains(Chr(255)) Or
           answer.STOCK_CODE.Equals("               ") Then
            ' this is to prevent *deleted* products from appearing.
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If

        ' The text fields run from 31 to 255 with single spare bytes between them: description
        ' (120), unit of sale (8), nominal (8), purchase reference (8), supplier part number (60)
        ' and location (16).
        answer.DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 31, 120).Trim()
        answer.UNIT_OF_SALE = Sage50FileLayout.ReadCp1252String(data, 152, 8).Trim()
        answer.NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(data, 161, 8).Trim()
        answer.PURCHASE_REF = Sage50FileLayout.ReadCp1252String(data, 170, 8).Trim()
        answer.SUPPLIER_PART_NUMBER = Sage50FileLayout.ReadCp1252String(data, 179, 60).Trim()
        answer.LOCATION = Sage50FileLayout.ReadCp1252String(data, 240, 16).Trim()

        ' SALES_PRICE at 1838 sits just before the discount tables, which start at 1854.
        answer.SALES_PRICE = Sage50FileLayout.ReadDouble(data, 1838)

        ' The classification fields are read relative to this base. ITEM_TYPE is the byte at 3974,
        ' followed by Int16 values at 3975, 3977, 3979, 3981 and 3983.
        Const ZERO_INDEX As Integer = 3973

        answer.ITEM_TYPE = data(ZERO_INDEX + 1)
        answer.DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, ZERO_INDEX + 2)
        answer.TAX_CODE = Sage50FileLayout.ReadInt16(data, ZERO_INDEX + 4)
        answer.ASSEMBLY_LEVEL = Sage50FileLayout.ReadInt16(data, ZERO_INDEX + 6)
        answer.LINK_LEVEL = Sage50FileLayout.ReadInt16(data, ZERO_INDEX + 8)
        answer.STOCK_CAT = Sage50FileLayout.ReadInt16(data, ZERO_INDEX + 10)

        ' The three custom fields are 60 bytes each at 4253 + 61 × (k − 1).
        answer.CUSTOM_1 = Sage50FileLayout.ReadCp1252String(data, 4253, 60).Trim()
        answer.CUSTOM_2 = Sage50FileLayout.ReadCp1252String(data, 4314, 60).Trim()
        answer.CUSTOM_3 = Sage50FileLayout.ReadCp1252String(data, 4375, 60).Trim()

        answer.PURCHASE_NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(data, 5530, 8).Trim()
        answer.INACTIVE_FLAG = data(5618)

        ' The cost price double is read from 5752, and the stock quantities follow at 5768, 5776
        ' and 5784.
        answer.AVERAGE_COST_PRICE = Sage50FileLayout.ReadDouble(data, 5752)
        answer.LAST_PURCHASE_PRICE = Sage50FileLayout.ReadDouble(data, 5752)

        answer.QTY_IN_STOCK = Sage50FileLayout.ReadDouble(data, 5768)
        answer.QTY_ON_ORDER = Sage50FileLayout.ReadDouble(data, 5776)
        answer.QTY_ALLOCATED = Sage50FileLayout.ReadDouble(data, 5784)

        ' The components dictionary is created only if it does not already exist, so any entries a
        ' new ProductCode starts with are kept.
        If answer.components Is Nothing Then answer.components = New Dictionary(Of Integer, ProductFunctions.BomComponent)

        ' false unless proven true.
        answer.isBom = False

        ' Up to 50 component slots are scanned. Scanning stops at the first blank code, so a gap
        ' in the table hides every later slot.
        For loopc As Integer = 1 To 50 ' Max_basic_bom_parts when there was such a thing as simple boms.
            ' Slot n's code is 30 bytes at 257 + 31 × (n − 1), so slot 3 is at 319. The last of
            ' the 50 slots ends at 1806.
            Dim child_StockCode As String = Sage50FileLayout.ReadCp1252String(data, 257 + ((loopc - 1) * 31), 30).Trim() ' yes, 257
            ' A code that is empty after trimming marks the end of the list, and no quantity is
            ' read for that slot.
            If child_StockCode = "" Then Exit For
            ' The quantity for slot n is a double at 2654 + 8 × (n − 1), so slot 3 is at 2670. It
            ' is converted to Decimal, and that conversion throws for values outside Decimal's
            ' range.
            Dim decQty As Decimal = Sage50FileLayout.ReadDouble(data, 2654 + ((loopc - 1) * 8))
            ' Components are keyed by slot number, from 1 upward. Dictionary.Add throws if a key
            ' is already present, so the dictionary must not already hold keys 1 to 50 when
            ' parsing starts.
            answer.components.Add(loopc, New ProductFunctions.BomComponent(child_StockCode, decQty))

            ' isBom turns True as soon as one component is added and stays True. A product with no
            ' components keeps the False set above.
            If Not answer.isBom Then If child_StockCode <> "" Then answer.isBom = True

        Next

        ' then we need to do the prices, not the offers, the normal prices table.
        ' a list of up to five discount tables, all at the product level.
        For dtl As Integer = 1 To 5

            ' The table letter is derived from the loop counter: 64 + 1 gives "A" and 64 + 5 gives
            ' "E", so the tables are named A to E in order.
            Dim discountTableLetter As String = Chr(64 + dtl)
            ' Each table is registered before its breaks are set, since setDiscountBreak is called
            ' with the same letter inside the inner loop.
            answer.addDiscountTable(discountTableLetter)

            For i As Integer = 1 To 10
                ' The 50 breaks are numbered across all tables, from 0 to 49. Table 2, break 3
                ' gives (1 × 10 + 3) − 1 = 12.
                Dim listIndex As Integer = (((dtl - 1) * 10) + i) - 1
                ' The identifiers are 50 doubles from 1854 to 2253, and the quantities 50 doubles
                ' from 2254 to 2653. For index 12 these are 1950 and 2350. The quantity table ends
                ' right before the component quantities at 2654.
                Dim currDiscountIdentifier As Double = Sage50FileLayout.ReadDouble(data, 1854 + (8 * listIndex))
                Dim currDiscountQuantity As Double = Sage50FileLayout.ReadDouble(data, 2254 + (8 * listIndex))
                ' Every break is set, including ones whose values are zero. No break is skipped,
                ' so each table ends with ten entries numbered 1 to 10.
                answer.setDiscountBreak(discountTableLetter, i, currDiscountIdentifier, currDiscountQuantity)

            Next

        Next

        ' set the modifiable attributes
        answer.new_STOCK_CODE = answer.STOCK_CODE
        ' The new_ copies take the values just read, so STOCK_CODE here is the caller's code,
        ' since that is what STOCK_CODE was set from.
        answer.new_DESCRIPTION = answer.DESCRIPTION
        answer.new_INACTIVE_FLAG = answer.INACTIVE_FLAG

        ' fullyLoaded is set last, after both loops, so a product returned from here has had its
        ' components and discount tables read.
        answer.fullyLoaded = True

        Return answer

    End Function

    ''' <summary>
    ''' Parses a <see cref="ProjectFunctions.Project"/> from a stream of bytes.
    ''' </summary>
    ''' <param name="data">The stream to parse.</param>
    ''' <returns>The new instance of <see cref="ProjectFunctions.Project"/>.</returns>
    Friend Function ParseProject(data As Byte()) As ProjectFunctions.Project

        ' [PROJECT.DA_]

        Dim project As New ProjectFunctions.Project
        ' A project has an Int32 id at 0, a 12-byte reference at 4, a 60-byte name at 17, a status
        ' id at 78, start and end dates at 82 and 84, and a 255-byte description at 86.
        project.Reference = Sage50FileLayout.ReadCp1252String(data, 4, 12).Trim()
        project.Name = Sage50FileLayout.ReadCp1252String(data, 17, 60).Trim()
        project.ProjectID = Sage50FileLayout.ReadInt32(data, 0)
        ' The customer reference (8 bytes at 342) and the order number (30 bytes at 351) follow
        ' the description, which ends at 340.
        project.CustomerReference = Sage50FileLayout.ReadCp1252String(data, 342, 8).Trim()

        project.Description = Sage50FileLayout.ReadCp1252String(data, 86, 255).Trim()

        project.OrderNumber = Sage50FileLayout.ReadCp1252String(data, 351, 30).Trim()

        project.StartDate = Sage50FileLayout.ReadDate(data, 82)
        project.EndDate = Sage50FileLayout.ReadDate(data, 84)
        ' The money doubles are not in declaration order: BilledNet is at 1172, BilledVAT at 1180,
        ' TotalBudget at 1212, ActualCost at 1230 and CommittedCost at 1258.
        project.ActualCost = Sage50FileLayout.ReadDouble(data, 1230)

        project.CommittedCost = Sage50FileLayout.ReadDouble(data, 1258)

        project.TotalBudget = Sage50FileLayout.ReadDouble(data, 1212)
        project.BilledNet = Sage50FileLayout.ReadDouble(data, 1172)
        project.BilledVAT = Sage50FileLayout.ReadDouble(data, 1180)
        ' The five address lines are 60 bytes each at 505 + 61 × (k − 1). The 30-byte contact
        ' follows at 810.
        project.Address1 = Sage50FileLayout.ReadCp1252String(data, 505, 60).Trim()
        project.Address2 = Sage50FileLayout.ReadCp1252String(data, 566, 60).Trim()
        project.Address3 = Sage50FileLayout.ReadCp1252String(data, 627, 60).Trim()
        project.Address4 = Sage50FileLayout.ReadCp1252String(data, 688, 60).Trim()
        project.Address5 = Sage50FileLayout.ReadCp1252String(data, 749, 60).Trim()
        project.Contact = Sage50FileLayout.ReadCp1252String(data, 810, 30).Trim()

        ' the status itself lives in PROJSTAT.DA_
        Dim statusId As Integer = Sage50FileLayout.ReadInt32(data, 78)
        ' A negative status id means no status lookup is made, and the three status properties
        ' keep their defaults. Zero and above are looked up.
        If statusId >= 0 Then
            ' The status is looked up by id in a separate table. Its name, reference and posting
            ' permission are copied onto the project, not kept as a live link.
            Dim status As ProjectStatus = ProjectStatus.getProjectStatusById(statusId)
            project.StatusName = status.name
            project.StatusReference = status.reference
            project.StatusPostings = status.allowPostings
        End If

        Return project

    End Function

    ''' <summary>
    ''' Reads a <see cref="ProjectStatus"/> from disk.
    ''' </summary>
    ''' <param name="data">The bytes to read from.</param>
    ''' <returns>A new instance of <see cref="ProjectStatus"/>.</returns>
    Friend Function ParseProjectStatus(data As Byte()) As ProjectStatus

        ' A status is an Int32 id at 0, a 15-byte reference at 4 and a 30-byte name at 20. The
        ' posting flag is an unsigned 16-bit value at 53, and CBool turns any non-zero value into
        ' True.
        Return New ProjectStatus With {
            .id = Sage50FileLayout.ReadInt32(data, 0),
            .reference = Sage50FileLayout.ReadCp1252String(data, 4, 15).Trim(),
            .name = Sage50FileLayout.ReadCp1252String(data, 20, 30).Trim(),
            .allowPostings = CBool(Sage50FileLayout.ReadUInt16(data, 53))
        }

    End Function

    ''' <summary>
    ''' Populates an instance of <see cref="SageTransaction"/> for a project resource entry.
    ''' </summary>
    ''' <param name="data">The bytes to parse from.</param>
    ''' <returns>A new instance of <see cref="SageTransaction"/>.</returns>
    Friend Function ParseResourceEntry(data As Byte()) As SageTransaction

        ' A resource entry becomes a transaction: a type byte at 4, a 30-byte reference at 5, 60
        ' bytes of details at 36, a resource id at 97, and quantity and rate doubles at 101 and
        ' 109.
        Dim answer As New SageTransaction()

        answer.Details = Sage50FileLayout.ReadCp1252String(data, 36, 60).Trim() 'transaction details
        answer.Quantity = Sage50FileLayout.ReadDouble(data, 101) 'number of things worked
        answer.Rate = Sage50FileLayout.ReadDouble(data, 109) 'cost or charge rate
        answer.Reference = Sage50FileLayout.ReadCp1252String(data, 5, 30).Trim()
        answer.Resource = Sage50FileLayout.ReadInt32(data, 97)
        answer.Type = data(4)

        ' The type byte goes through the same HeaderData.sdoIntegerToType lookup as headers and
        ' splits, so one code gives the same mnemonic and name everywhere.
        Dim format As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(answer.Type)

        ' and populate the two values that this corresponds to.
        answer.TypeMnemonic = format.type
        answer.typeName = format.name

        ' The amount is derived rather than read: 7.5 units at a rate of 40 gives 300. It is not
        ' rounded.
        answer.Amount = answer.Quantity * answer.Rate

        Return answer

    End Function

    ''' <summary>
    ''' Reads a <see cref="ProjectTransaction"/> from disk.
    ''' </summary>
    ''' <param name="data">The bytes that need to be read.</param>
    ''' <returns>A new <see cref="ProjectTransaction"/> assembled from data.</returns>
    Friend Function ParseProjectTransaction(data As Byte()) As ProjectTransaction

        ' The project transaction is five fields: AuditTrailID at 4, StockTranID at 8, Project at
        ' 12, CostCode at 16 and a date at 24. Bytes 0 to 3 and 20 to 23 are not read.
        Dim answer As New ProjectTransaction()

        answer.AuditTrailID = Sage50FileLayout.ReadInt32(data, 4)
        answer.StockTranID = Sage50FileLayout.ReadInt32(data, 8)
        answer.CostCode = Sage50FileLayout.ReadInt32(data, 16)
        answer.transactionDate = Sage50FileLayout.ReadDate(data, 24)
        answer.Project = Sage50FileLayout.ReadInt32(data, 12)

        Return answer

    End Function

    ''' <summary>
    ''' Reads a <see cref="PurchaseOrderFunctions.PurchaseOrder"/> from disk.
    ''' </summary>
    ''' <param name="orderNumber">The number of the order to load.</param>
    ''' <param name="data">The bytes that need to be read.</param>
    ''' <param name="skipLineItems">Whether to skip loading the line items.</param>
    ''' <returns>A new <see cref="PurchaseOrderFunctions.PurchaseOrder"/> instance.</returns>
    Friend Function ParsePurchaseOrder(orderNumber As Integer, data As Byte(), skipLineItems As Boolean) As PurchaseOrderFunctions.PurchaseOrder

        ' The purchase order uses the shared document layout seen in ParseSalesInvoice. It adds
        ' PO-only fields: consignment, courier, project and cost code.
        Dim answer As New PurchaseOrderFunctions.PurchaseOrder

        ' documentType is set before any read, which ParseSalesInvoice does not do for invoices,
        ' and the line item loader below receives it on the order.
        answer.documentType = LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER
        answer.ORDER_NUMBER = orderNumber
        answer.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 4, 8).Trim()
        answer.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 74, 60).Trim()
        answer.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 135, 60).Trim()
        answer.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 196, 60).Trim()
        answer.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 257, 60).Trim()
        answer.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 318, 60).Trim()
        answer.AMOUNT_PREPAID = Sage50FileLayout.ReadDouble(data, 1277)
        answer.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(data, 1943, 30).Trim()
        answer.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(data, 1974, 30).Trim()
        answer.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(data, 2005, 30).Trim()
        answer.BASE_AMOUNT_PAID = Sage50FileLayout.ReadDouble(data, 1333)
        answer.BASE_CARR_NET = Sage50FileLayout.ReadDouble(data, 1341)
        answer.BASE_CARR_TAX = Sage50FileLayout.ReadDouble(data, 1349)
        answer.BASE_SETT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1325)
        answer.BASE_TOT_NET = Sage50FileLayout.ReadDouble(data, 1309)
        answer.BASE_TOT_TAX = Sage50FileLayout.ReadDouble(data, 1317)
        answer.CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1373)
        answer.CARR_NET = Sage50FileLayout.ReadDouble(data, 1285)
        answer.CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1162, 8).Trim()
        answer.CARR_TAX = Sage50FileLayout.ReadDouble(data, 1293)
        answer.CARR_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1371)
        ' The consignment reference is kept untrimmed, so any padding in its 30 bytes stays in the
        ' value.
        answer.CONSIGNMENT_REF = Sage50FileLayout.ReadCp1252String(data, 1387, 30)
        answer.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 745, 30).Trim()
        ' PROJECT_ID (1548) and COST_CODE_ID (1552) are adjacent Int32s. COURIER is an Int16 at
        ' 1418, just before the currency byte at 1420.
        answer.COST_CODE_ID = Sage50FileLayout.ReadInt32(data, 1552)
        answer.COURIER = Sage50FileLayout.ReadInt16(data, 1418)
        answer.CURRENCYID = data(1420)
        answer.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 440, 60).Trim()
        answer.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 501, 60).Trim()
        answer.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 562, 60).Trim()
        answer.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 623, 60).Trim()
        answer.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 684, 60).Trim()
        answer.DELIVERY_DATE = Sage50FileLayout.ReadDate(data, 1369)
        answer.DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 1458)
        answer.DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(data, 379, 60).Trim()
        answer.DISCOUNT_TYPE = data(1251)
        answer.DUE_DATE = Sage50FileLayout.ReadDate(data, 1369)
        answer.EURO_GROSS = Sage50FileLayout.ReadDouble(data, 1422)
        answer.EURO_RATE = Sage50FileLayout.ReadDouble(data, 1430)
        answer.EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(data, 1454)
        answer.FIRST_ITEM = Sage50FileLayout.ReadInt32(data, 1383)
        answer.FOREIGN_GROSS = Sage50FileLayout.ReadDouble(data, 1438)
        answer.FOREIGN_RATE = Sage50FileLayout.ReadDouble(data, 1446)

        answer.GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1377)
        answer.INTRASTAT_STATUS = Sage50FileLayout.ReadInt16(data, 2503)
        ' The 7 bytes at 787 are read as INVOICE_NUMBER text, the same slot the invoice parser
        ' names ORDER_NUMBER.
        answer.INVOICE_NUMBER = Sage50FileLayout.ReadCp1252String(data, 787, 7).Trim()
        answer.ITEMS_NET = Sage50FileLayout.ReadDouble(data, 1253)
        answer.ITEMS_TAX = Sage50FileLayout.ReadDouble(data, 1261)
        answer.NAME = Sage50FileLayout.ReadCp1252String(data, 13, 60).Trim()
        answer.NOTES_1 = Sage50FileLayout.ReadCp1252String(data, 948, 60).Trim()
        answer.NOTES_2 = Sage50FileLayout.ReadCp1252String(data, 1009, 60).Trim()
        answer.NOTES_3 = Sage50FileLayout.ReadCp1252String(data, 1070, 60).Trim()
        answer.ORDER_DATE = Sage50FileLayout.ReadDate(data, 1365)
        answer.ORDER_TYPE = data(1250)
        answer.PAYMENT_REF = Sage50FileLayout.ReadCp1252String(data, 1131, 30).Trim()
        answer.PAYMENT_TYPE = data(1252)
        answer.POSTED_CODE = data(2501)
        answer.PRINTED_CODE = data(2500)
        answer.PROJECT_ID = Sage50FileLayout.ReadInt32(data, 1548)
        ' These two OA date reads have no fallback here, so any exception from them leaves the
        ' method and no order is returned.
        answer.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 2521)
        answer.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 2529)
        answer.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1269)
        answer.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1367)
        answer.STATUS = data(2502)
        answer.SUPP_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1301)
        answer.SUPP_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(data, 856, 60).Trim()
        answer.SUPP_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(data, 917, 30).Trim()
        answer.TAKEN_BY = Sage50FileLayout.ReadCp1252String(data, 795, 60).Trim()

        ' The gross total is items net plus items tax, for example 250 + 50 = 300. Carriage values
        ' are not included.
        answer.grossTotal = answer.ITEMS_NET + answer.ITEMS_TAX

        ' Line items are loaded only after every header field and grossTotal are set, because the
        ' whole order object is passed to the loader.
        If skipLineItems = False Then
            answer.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(answer, Nothing)
        End If

        Return answer

    End Function

    ''' <summary>
    ''' Reads an <see cref="ImportHelpers.ImportRecord"/> from disk.
    ''' </summary>
    ''' <param name="data">The bytes that need to be read.</param>
    ''' <returns>Populated <see cref="ImportHelpers.ImportRecord"/></returns>
    Friend Function ParseAccount(data As Byte()) As ImportHelpers.ImportRecord

        ' An import record has an 11-byte key at 0, a name read as 8 bytes at 97, a table of
        ' 60-byte fields starting at 106 in steps of 61, and a record number at 1476.
        Dim answer As New ImportHelpers.ImportRecord

        ' The key is trimmed before the deleted-record check. That check refuses any key
        ' containing character 255, or a key that is exactly five spaces.
        answer.AccountReference = Sage50FileLayout.ReadCp1252String(data, 0, 11).Trim()

        If answer.AccountReference.Contains(Chr(255)) Or
          answer.AccountReference.Equals("     ") Then
            'to skip deleted records
            Throw New InvalidRecordException(StringTable.GetString(-54333386))

        End If

        answer.Name = Sage50FileLayout.ReadCp1252String(data, 97, 8).Trim()
        answer.Analysis2 = Sage50FileLayout.ReadCp1252String(data, 949, 60).Trim()
        ' The 60-byte fields follow one pattern: field j starts at 106 + 61j. Address1 is at 106,
        ' Analysis1 at 411 (j = 5) and TakenBy at 777 (j = 11). Analysis2 is at 949, outside that
        ' run.
        answer.Address1 = Sage50FileLayout.ReadCp1252String(data, 106, 60).Trim()
        answer.Address2 = Sage50FileLayout.ReadCp1252String(data, 167, 60).Trim()
        answer.Address3 = Sage50FileLayout.ReadCp1252String(data, 228, 60).Trim()
        answer.Address4 = Sage50FileLayout.ReadCp1252String(data, 289, 60).Trim()
        answer.Address5 = Sage50FileLayout.ReadCp1252String(data, 350, 60).Trim()
        answer.Analysis1 = Sage50FileLayout.ReadCp1252String(data, 411, 60).Trim()
        answer.Analysis3 = Sage50FileLayout.ReadCp1252String(data, 472, 60).Trim()
        answer.Analysis4 = Sage50FileLayout.ReadCp1252String(data, 533, 60).Trim()
        answer.Analysis5 = Sage50FileLayout.ReadCp1252String(data, 594, 60).Trim()
        answer.StockCode = Sage50FileLayout.ReadCp1252String(data, 655, 60).Trim()
        answer.JobReference = Sage50FileLayout.ReadCp1252String(data, 716, 60).Trim()
        answer.TakenBy = Sage50FileLayout.ReadCp1252String(data, 777, 60).Trim()
        ' The record number is handed to SetRecordNumber rather than assigned, so any extra work
        ' that setter does happens here, after the text fields are filled.
        answer.SetRecordNumber(Sage50FileLayout.ReadInt32(data, 1476))

        Return answer

    End Function

    ''' <summary>
    ''' Reads a <see cref="SalesOrderFunctions.SalesOrder"/> from disk.
    ''' </summary>
    ''' <param name="orderNumber">The number of the order to load.</param>
    ''' <param name="data">The contents of the bytes to interpret.</param>
    ''' <param name="skipLineItems">Whether to skip loading the line items.</param>
    ''' <returns>Populated <see cref="SalesOrderFunctions.SalesOrder"/>.</returns>
    Friend Function ParseSalesOrder(orderNumber As Integer, data As Byte(), skipLineItems As Boolean) As SalesOrderFunctions.SalesOrder

        ' The sales order reads the shared document layout plus quote fields (expiry at 1556,
        ' status at 1558) and a 9-byte DUNS number at 1576.
        Dim answer As New SalesOrderFunctions.SalesOrder

        ' set the type on the object we are creating
        answer.documentType = LedgerDocumentFunctions.SageDocumentType.SALES_ORDER

        ' The order number comes from the caller, and the 7-byte text at 787 is stored as
        ' INVOICE_NUMBER.
        answer.ORDER_NUMBER = orderNumber
        answer.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 4, 8).Trim()
        answer.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 74, 60).Trim()
        answer.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 135, 60).Trim()
        answer.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 196, 60).Trim()
        answer.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 257, 60).Trim()
        answer.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 318, 60).Trim()
        answer.AMOUNT_PREPAID = Sage50FileLayout.ReadDouble(data, 1277)
        answer.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(data, 1943, 30).Trim()
        answer.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(data, 1974, 30).Trim()
        answer.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(data, 2005, 30).Trim()
        answer.BANK_CODE = Sage50FileLayout.ReadCp1252String(data, 1171, 8).Trim()
        answer.BASE_AMOUNT_PAID = Sage50FileLayout.ReadDouble(data, 1333)
        answer.BASE_CARR_NET = Sage50FileLayout.ReadDouble(data, 1341)
        answer.BASE_CARR_TAX = Sage50FileLayout.ReadDouble(data, 1349)
        answer.BASE_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1785)
        answer.BASE_SETT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1325)
        answer.BASE_TOT_NET = Sage50FileLayout.ReadDouble(data, 1309)
        answer.BASE_TOT_TAX = Sage50FileLayout.ReadDouble(data, 1317)
        answer.CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1373)
        answer.CARR_NET = Sage50FileLayout.ReadDouble(data, 1285)
        answer.CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1162, 8).Trim()
        answer.CARR_TAX = Sage50FileLayout.ReadDouble(data, 1293)
        answer.CARR_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1371)
        answer.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 745, 30).Trim()
        answer.CURRENCYID = data(1420)
        answer.CUST_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1301)
        answer.CUST_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(data, 856, 60).Trim()
        answer.CUST_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(data, 917, 30).Trim()
        answer.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 440, 60).Trim()
        answer.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 501, 60).Trim()
        answer.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 562, 60).Trim()
        answer.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 623, 60).Trim()
        answer.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 684, 60).Trim()
        answer.DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 1458)
        ' DELIVERY_DATE is read from 1369, next to ORDER_DATE at 1365 and SETTLEMENT_DUE_DAYS at
        ' 1367.
        answer.DELIVERY_DATE = Sage50FileLayout.ReadDate(data, 1369)
        answer.DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(data, 379, 60).Trim()
        answer.DISCOUNT_COMMENT1 = Sage50FileLayout.ReadCp1252String(data, 1663, 60).Trim()
        answer.DISCOUNT_COMMENT2 = Sage50FileLayout.ReadCp1252String(data, 1724, 60).Trim()
        answer.DISCOUNT_TYPE = data(1251)
        answer.DUE_DATE = Sage50FileLayout.ReadDate(data, 1369)
        ' The DUNS number is 9 bytes at 1576, between SEND_VIA_EMAIL (1574) and the net-value
        ' discount doubles from 1586.
        answer.DUNS_NUMBER = Sage50FileLayout.ReadCp1252String(data, 1576, 9).Trim()
        answer.EURO_GROSS = Sage50FileLayout.ReadDouble(data, 1422)
        answer.EURO_RATE = Sage50FileLayout.ReadDouble(data, 1430)
        answer.EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(data, 1454)
        answer.FIRST_ITEM = Sage50FileLayout.ReadInt32(data, 1383)
        answer.FOREIGN_GROSS = Sage50FileLayout.ReadDouble(data, 1438)
        answer.FOREIGN_RATE = Sage50FileLayout.ReadDouble(data, 1446)

        answer.INTRASTAT_STATUS = Sage50FileLayout.ReadInt16(data, 2503)
        answer.INVOICE_NUMBER = Sage50FileLayout.ReadCp1252String(data, 787, 7).Trim()

        answer.GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1377)

        answer.ITEMS_NET = Sage50FileLayout.ReadDouble(data, 1253)
        answer.ITEMS_TAX = Sage50FileLayout.ReadDouble(data, 1261)
        answer.LAST_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1538)
        answer.NAME = Sage50FileLayout.ReadCp1252String(data, 13, 60).Trim()
        answer.NETVALUE_DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 1602, 60).Trim()
        answer.NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1586)
        answer.NETVALUE_DISCOUNT_PERCENT = Sage50FileLayout.ReadDouble(data, 1594)
        answer.NOTES_1 = Sage50FileLayout.ReadCp1252String(data, 948, 60).Trim()
        answer.NOTES_2 = Sage50FileLayout.ReadCp1252String(data, 1009, 60).Trim()
        answer.NOTES_3 = Sage50FileLayout.ReadCp1252String(data, 1070, 60).Trim()
        answer.ORDER_DATE = Sage50FileLayout.ReadDate(data, 1365)
        answer.ORDER_TYPE = data(1250)
        answer.PAYMENT_REF = Sage50FileLayout.ReadCp1252String(data, 1131, 30).Trim()
        answer.PAYMENT_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1526)
        answer.PAYMENT_TYPE = data(1252)
        answer.PRINTED_CODE = data(2500)
        ' The quote expiry is a ReadDate at 1556, and the quote status an Int16 two bytes later at
        ' 1558.
        answer.QUOTE_EXPIRY = Sage50FileLayout.ReadDate(data, 1556)
        answer.QUOTE_STATUS = Sage50FileLayout.ReadInt16(data, 1558)
        ' As in ParsePurchaseOrder, these OA date reads have no fallback, so an exception from
        ' either one leaves the method.
        answer.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 2521)
        answer.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 2529)
        answer.SEND_VIA_EMAIL = data(1574)
        answer.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1269)
        answer.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1367)
        answer.STATUS = data(2502)
        answer.TAKEN_BY = Sage50FileLayout.ReadCp1252String(data, 795, 60).Trim()
        answer.UNALLOCATED_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1530)

        ' grossTotal is items net plus items tax and excludes carriage, for example 250 + 50 =
        ' 300.
        answer.grossTotal = answer.ITEMS_NET + answer.ITEMS_TAX

        ' Line items load last, with the fully populated order passed in. Skipping them leaves
        ' lineItems unset.
        If skipLineItems = False Then
            answer.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(answer, Nothing)
        End If

        Return answer

    End Function

    ''' <summary>
    ''' Interprets the bytes from the SETUP.DA_ file for the company.
    ''' </summary>
    Friend Sub LoadSetupData()

        ' Company setup is read from SETUP.DA_, parsed from its first record, and handed to
        ' SetupDataFunctions.SetupData.setSetupData as one object. Nothing is published until
        ' every field has been read.
        Dim answer As New SetupDataFunctions.SetupData

        ' Log events 27000, 27001 and 27002 bracket the read, the parse and the hand-over, so the
        ' last one logged shows how far loading got.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Reading SETUP.DA_ from disk", 27000, 27, 0)
        ' The parse below takes element 0 without checking the count. An empty list therefore
        ' makes the indexing throw ArgumentOutOfRangeException, and a Nothing result gives a
        ' NullReferenceException, both before setSetupData runs.
        Dim bytes As List(Of Byte()) = RecordFile.OpenRecords("SETUP.DA_", Sage50FileLayout.Sage50AccountsDtaFile.SETUP, -1, -1)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Parsing SETUP.DA_", 27001, 27, 0)

        ' we know that there is only one record in the SETUP table, so don't loop to read data!
        ' the very first byte tells us the version.

        Dim data As Byte() = bytes(0)

        ' we've read our only record from disk; let's pick the data apart now, shall we?
        answer.MAJOR_VERSION = data(0)
        ' The company name is 60 bytes at 3. The five address lines follow at 64 + 61 × (k − 1),
        ' so ADDRESS_5 is at 308.
        answer.NAME = Sage50FileLayout.ReadCp1252String(data, 3, 60).Trim()
        answer.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 64, 60).Trim()
        answer.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 125, 60).Trim()
        answer.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 186, 60).Trim()
        answer.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 247, 60).Trim()
        answer.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 308, 60).Trim()
        ' The default sales nominal is 8 bytes at 498. The purchase and stock nominals are read
        ' from 935, 1200 and 1224.
        answer.SALES_NOMINAL = Sage50FileLayout.ReadCp1252String(data, 498, 8).Trim()

        Dim ZERO_INDEX As Integer = 565

        ' The ten discount thresholds are doubles at 565 + 8 × (n − 1), so threshold 10 is at 637.
        ' The table ends at 644, right where the percentage table begins.
        answer.DISCOUNT_THRESHOLD_1 = Sage50FileLayout.ReadDouble(data, ZERO_INDEX)
        answer.DISCOUNT_THRESHOLD_2 = Sage50FileLayout.ReadDouble(data, ZERO_INDEX + 8)
        answer.DISCOUNT_THRESHOLD_3 = Sage50FileLayout.ReadDouble(data, ZERO_INDEX + 16)
        answer.DISCOUNT_THRESHOLD_4 = Sage50FileLayout.ReadDouble(data, ZERO_INDEX + 24)
        answer.DISCOUNT_THRESHOLD_5 = Sage50FileLayout.ReadDouble(data, ZERO_INDEX + 32)
        answer.DISCOUNT_THRESHOLD_6 = Sage50FileLayout.ReadDouble(data, ZERO_INDEX + 40)
        answer.DISCOUNT_THRESHOLD_7 = Sage50FileLayout.ReadDouble(data, ZERO_INDEX + 48)
        answer.DISCOUNT_THRESHOLD_8 = Sage50FileLayout.ReadDouble(data, ZERO_INDEX + 56)
        answer.DISCOUNT_THRESHOLD_9 = Sage50FileLayout.ReadDouble(data, ZERO_INDEX + 64)
        answer.DISCOUNT_THRESHOLD_10 = Sage50FileLayout.ReadDouble(data, ZERO_INDEX + 72)

        ZERO_INDEX = 645

        ' Percentage n is at 645 + 8 × (n − 1), so percentage 10 is at 717. Each percentage pairs
        ' with the threshold of the same number by position only.
        answer.DISCOUNT_PERCENTAGE_1 = Sage50FileLayout.ReadDouble(data, ZERO_INDEX)
        answer.DISCOUNT_PERCENTAGE_2 = Sage50FileLayout.ReadDouble(data, ZERO_INDEX + 8)
        answer.DISCOUNT_PERCENTAGE_3 = Sage50FileLayout.ReadDouble(data, ZERO_INDEX + 16)
        answer.DISCOUNT_PERCENTAGE_4 = Sage50FileLayout.ReadDouble(data, ZERO_INDEX + 24)
        answer.DISCOUNT_PERCENTAGE_5 = Sage50FileLayout.ReadDouble(data, ZERO_INDEX + 32)
        answer.DISCOUNT_PERCENTAGE_6 = Sage50FileLayout.ReadDouble(data, ZERO_INDEX + 40)
        answer.DISCOUNT_PERCENTAGE_7 = Sage50FileLayout.ReadDouble(data, ZERO_INDEX + 48)
        answer.DISCOUNT_PERCENTAGE_8 = Sage50FileLayout.ReadDouble(data, ZERO_INDEX + 56)
        answer.DISCOUNT_PERCENTAGE_9 = Sage50FileLayout.ReadDouble(data, ZERO_INDEX + 64)
        answer.DISCOUNT_PERCENTAGE_10 = Sage50FileLayout.ReadDouble(data, ZERO_INDEX + 72)

        answer.PURCHASE_NOMINAL = Sage50FileLayout.ReadCp1252String(data, 935, 8).Trim()
        answer.PURCHASE_DEPARTMENT = Sage50FileLayout.ReadInt16(data, 1010)
        ' The unsigned value is narrowed with CShort. With overflow checks on, values above 32767
        ' throw OverflowException instead of wrapping.
        answer.PURCHASE_TAXCODE = CShort(Sage50FileLayout.ReadUInt16(data, 1016))

        answer.STOCK_NOMINAL = Sage50FileLayout.ReadCp1252String(data, 1200, 8).Trim()
        answer.STOCK_UNITS = Sage50FileLayout.ReadCp1252String(data, 1209, 8).Trim()
        ' The stock defaults are four Int16s in a row: department (1218), tax code (1220),
        ' category (1222), then the 8-byte purchase nominal at 1224.
        answer.STOCK_DEPARTMENT = Sage50FileLayout.ReadInt16(data, 1218)
        answer.STOCK_TAXCODE = Sage50FileLayout.ReadInt16(data, 1220)
        answer.STOCK_CATEGORY = Sage50FileLayout.ReadInt16(data, 1222)
        answer.STOCK_PURCHASE_NOMINAL = Sage50FileLayout.ReadCp1252String(data, 1224, 8).Trim()

        ' The decimal-places settings for unit price (1256) and quantity (1258) are Int16s,
        ' followed by ITEM_AMENDABLE (1260) and DEFAULT_CHART (1264).
        answer.STOCK_UNITDP = Sage50FileLayout.ReadInt16(data, 1256)
        answer.STOCK_QTYDP = Sage50FileLayout.ReadInt16(data, 1258)
        answer.ITEM_AMENDABLE = Sage50FileLayout.ReadInt16(data, 1260)
        answer.DEFAULT_CHART = Sage50FileLayout.ReadInt16(data, 1264)
        ' The financial year start is a one-byte month at 1266 and an Int16 year at 1267.
        answer.FINYEAR_MONTH = data(1266)
        answer.FINYEAR_YEAR = Sage50FileLayout.ReadInt16(data, 1267)
        answer.VAT_CASH_FLAG = data(1273)
        answer.VAT_SCHEME_FLAG = data(1273)
        ' The three Int16 tax codes are contiguous at 4029, 4031 and 4033, just before the
        ' analysis labels.
        answer.S1_TAX_CODE = Sage50FileLayout.ReadInt16(data, 4029)
        answer.S2_TAX_CODE = Sage50FileLayout.ReadInt16(data, 4031)
        answer.S3_TAX_CODE = Sage50FileLayout.ReadInt16(data, 4033)
        ' Invoice analysis labels are 10 bytes at 4035 + 11 × (k − 1), and the purchase order
        ' labels follow the same pattern from 4101.
        answer.INVOICE_ANALYSIS_1_LABEL = Sage50FileLayout.ReadCp1252String(data, 4035, 10).Trim()
        answer.INVOICE_ANALYSIS_2_LABEL = Sage50FileLayout.ReadCp1252String(data, 4046, 10).Trim()
        answer.INVOICE_ANALYSIS_3_LABEL = Sage50FileLayout.ReadCp1252String(data, 4057, 10).Trim()
        answer.PO_ANALYSIS_1_LABEL = Sage50FileLayout.ReadCp1252String(data, 4101, 10).Trim()
        answer.PO_ANALYSIS_2_LABEL = Sage50FileLayout.ReadCp1252String(data, 4112, 10).Trim()
        answer.PO_ANALYSIS_3_LABEL = Sage50FileLayout.ReadCp1252String(data, 4123, 10).Trim()
        answer.NON_VATABLE_TAX_CODE = Sage50FileLayout.ReadInt16(data, 4183)

        ' VAT_REGISTERED_FLAG is a raw byte at 4186, copied without conversion to Boolean.
        answer.VAT_REGISTERED_FLAG = data(4186)

        answer.TELEPHONE = Sage50FileLayout.ReadCp1252String(data, 4215, 30).Trim()
        answer.VAT_REG_NUMBER = Sage50FileLayout.ReadCp1252String(data, 4277, 20).Trim()
        answer.E_MAIL = Sage50FileLayout.ReadCp1252String(data, 4463, 255).Trim()
        answer.PROGRAM_TYPE = Sage50FileLayout.ReadInt16(data, 5031)
        answer.BASE_CURRENCY = Sage50FileLayout.ReadInt16(data, 5041)
        ' CShort here has the same overflow rule as PURCHASE_TAXCODE: values above 32767 throw
        ' rather than wrap.
        answer.ALLOW_NEGATIVE_STOCK = CShort(Sage50FileLayout.ReadUInt16(data, 5043))
        answer.DEPARTMENTS_LABEL = Sage50FileLayout.ReadCp1252String(data, 5200, 10).Trim()
        answer.COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(data, 6640, 2).Trim()
        ' CHARITY_ENABLED is a single raw byte at 10947, and the budgeting type is an Int16 at
        ' 11018.
        answer.CHARITY_ENABLED = data(10947)

        answer.BUDGETING_TYPE = Sage50FileLayout.ReadInt16(data, 11018)

        ' special for the UK.
        answer.FLAT_RATE_VAT_PERCENT = Sage50FileLayout.ReadDouble(data, 11838)

        ' special for the UK in 2017/8.
        answer.CLOSED_LEDGER_DATE_CONTROL_ENABLED = data(11945)
        ' The closed-ledger check date is read with ReadDate at 11949, four bytes after the enable
        ' byte at 11945. It is read whatever that flag holds.
        answer.CLOSED_LEDGER_CHECK_DATE = Sage50FileLayout.ReadDate(data, 11949)

        ' and finally apply the change
        SetupDataFunctions.SetupData.setSetupData(answer)

        ' Completion is logged only after setSetupData has been called, so seeing event 27002
        ' means the new setup was handed over.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "SETUP.DA_ processed", 27002, 27, 0)

    End Sub

    ''' <summary>
    ''' Parses a <see cref="SplitData"/> from a stream of bytes.
    ''' </summary>
    ''' <param name="data">The bytes to parse from.</param>
    ''' <returns>A new instance of <see cref="SplitData"/>.</returns>
    Friend Function ParseSplitData(data As Byte()) As SplitData

        ' A split record is read at fixed offsets, its first byte is mapped to a type label, and
        ' the outstanding amounts are derived at the end, after the amounts they use are read.
        Dim ND As New SplitData

        ' The home-currency doubles are netAmount (119), taxAmount (127) and amountPaid (135). The
        ' foreign set follows at 143, 151 and 159.
        ND.amountPaid = Sage50FileLayout.ReadDouble(data, 135)
        ND.transactionDate = Sage50FileLayout.ReadDate(data, 107)
        ND.DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 207)
        ND.departmentCode = Sage50FileLayout.ReadInt16(data, 111)
        ND.details = Sage50FileLayout.ReadCp1252String(data, 10, 60).Trim()
        ND.extraRef = Sage50FileLayout.ReadCp1252String(data, 212, 30).Trim()
        ' The usage links are NO_OF_USAGE (171), FIRST_USAGE (187) and LAST_USAGE (191). The split
        ' and nominal chains are at 179/183 and 195/199.
        ND.FIRST_USAGE = Sage50FileLayout.ReadInt32(data, 187)

        ND.foreignNetAmount = Sage50FileLayout.ReadDouble(data, 143)
        ND.foreignTaxAmount = Sage50FileLayout.ReadDouble(data, 151)

        ND.foreignAmountPaid = Sage50FileLayout.ReadDouble(data, 159)

        ND.fundNumber = Sage50FileLayout.ReadInt32(data, 293)
        ' GIFT_AID (317) and PAID_FLAG (104) are read unsigned, with a range of 0 to 65535.
        ND.GIFT_AID = Sage50FileLayout.ReadUInt16(data, 317)
        ND.HEADER_NUMBER = Sage50FileLayout.ReadInt32(data, 175)
        ND.netAmount = Sage50FileLayout.ReadDouble(data, 119)
        ND.LAST_USAGE = Sage50FileLayout.ReadInt32(data, 191)
        ND.NO_OF_USAGE = Sage50FileLayout.ReadInt32(data, 171)
        ND.NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(data, 1, 8).Trim()
        ND.NEXT_NOMINAL = Sage50FileLayout.ReadInt32(data, 195)
        ND.NEXT_SPLIT = Sage50FileLayout.ReadInt32(data, 179)

        ND.PAID_FLAG = Sage50FileLayout.ReadUInt16(data, 104)

        ND.POSTED_DATE = Sage50FileLayout.ReadDate(data, 109)
        ND.PREV_NOMINAL = Sage50FileLayout.ReadInt32(data, 199)
        ND.PREV_SPLIT = Sage50FileLayout.ReadInt32(data, 183)
        ND.PROJECT_ID = Sage50FileLayout.ReadUInt16(data, 281)
        ' This OA date read has no fallback, so any exception from it ends the parse.
        ND.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 593)

        ND.taxAmount = Sage50FileLayout.ReadDouble(data, 127)
        ND.taxCode = Sage50FileLayout.ReadInt16(data, 115)
        ND.TRAN_NUMBER = Sage50FileLayout.ReadInt32(data, 277)
        ND.typeAsSdoInteger = data(0)

        ' and then we can look up the type
        Dim format As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(ND.typeAsSdoInteger)

        ' and populate the two values that this corresponds to.
        ND.type = format.type
        ND.typeName = format.name
        ' projectId reads four bytes from 281, the same start as the two-byte PROJECT_ID above.
        ' costCodeId follows at 285.
        ND.projectId = Sage50FileLayout.ReadInt32(data, 281)
        ND.costCodeId = Sage50FileLayout.ReadInt32(data, 285)

        ' Outstanding equals net plus tax minus paid, for example 80 + 16 − 96 = 0 for a settled
        ' split. The foreign figure uses the foreign fields only.
        ND.outstandingAmount = ND.netAmount + ND.taxAmount - ND.amountPaid
        ND.foreignOutstandingAmount = ND.foreignNetAmount + ND.foreignTaxAmount - ND.foreignAmountPaid

        Return ND

    End Function

    ''' <summary>
    ''' Parses a <see cref="LedgerRecord"/> from a stream of bytes.
    ''' </summary>
    ''' <param name="data">The bytes to parse from.</param>
    ''' <returns>A new instance of <see cref="LedgerRecord"/>.</returns>
    Friend Function ParseLegacyRecord(data As Byte()) As LedgerRecord

        ' A ledger record is read at fixed offsets, and its first byte is used both as Sequence
        ' and as the key for the type label.
        Dim record As New LedgerRecord

        ' PostDate (126), Amount (128) and Balance (136) are adjacent, with the date taking the
        ' two bytes before Amount.
        record.Amount = Sage50FileLayout.ReadDouble(data, 128)
        record.PostDate = Sage50FileLayout.ReadDate(data, 126)
        record.Period = Sage50FileLayout.ReadInt16(data, 180)
        record.Description = Sage50FileLayout.ReadCp1252String(data, 32, 60).Trim()
        record.Flags = Sage50FileLayout.ReadInt32(data, 176)
        record.Balance = Sage50FileLayout.ReadDouble(data, 136)
        ' Department (156), BlockNumber (160), LinkNumber (164), Project (168), Category (172) and
        ' Flags (176) are contiguous Int32s. Checksum is an Int16 at 152.
        record.Department = Sage50FileLayout.ReadInt32(data, 156)
        record.Project = Sage50FileLayout.ReadInt32(data, 168)
        record.Category = Sage50FileLayout.ReadInt32(data, 172)
        ' DueDate (325) and CreatedDate (333) are eight bytes apart and are both read with
        ' ReadDate, not the OA date reader.
        record.DueDate = Sage50FileLayout.ReadDate(data, 325)
        record.CreatedDate = Sage50FileLayout.ReadDate(data, 333)
        record.Note = Sage50FileLayout.ReadCp1252String(data, 1, 30).Trim()
        record.BlockNumber = Sage50FileLayout.ReadInt32(data, 160)
        record.LinkNumber = Sage50FileLayout.ReadInt32(data, 164)
        record.Sequence = CInt(data(0))

        ' Sequence is widened from a byte, so the lookup key is always from 0 to 255.
        Dim format As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(record.Sequence)

        record.Code = format.type
        record.Title = format.name
        record.Checksum = Sage50FileLayout.ReadInt16(data, 152)
        record.Memo = Sage50FileLayout.ReadCp1252String(data, 93, 32).Trim()

        Return record

    End Function

    ''' <summary>
    ''' Reads the trimmed key text at the start of a record.
    ''' </summary>
    ''' <param name="data">The raw data.</param>
    ''' <returns>The key of the record.</returns>
    Friend Function ParseTrimmedText(data As Byte()) As String
        ' Returns the first 30 bytes as trimmed text, the same width used for stock codes
        ' elsewhere here, so callers can read a record's key without a full parse.
        Return Sage50FileLayout.ReadCp1252String(data, 0, 30).Trim()
    End Function

    ''' <summary>
    ''' Reads a <see cref="StockUpdateFunctions.StockTransaction"/> from disk.
    ''' </summary>
    ''' <param name="stockCode">The stock code of the item.</param>
    ''' <param name="data">The bytes that need to be read.</param>
    ''' <returns>A <see cref="StockUpdateFunctions.StockTransaction"/> instance.</returns>
    Friend Function ParseStockTransaction(stockCode As String, data As Byte()) As StockUpdateFunctions.StockTransaction

        ' A stock transaction is read at fixed offsets, and the stock code is taken from the
        ' caller rather than from the bytes.
        Dim answer As New StockUpdateFunctions.StockTransaction

        answer.ARTEFACT_TYPE = data(250)
        ' The price and quantity doubles are QUANTITY (123), COST_PRICE (131), DISCOUNT_COST_PRICE
        ' (139), SALES_PRICE (147) and QTY_USED (155).
        answer.COST_PRICE = Sage50FileLayout.ReadDouble(data, 131)
        ' DATE is at 165, between the TYPE byte at 163 and the NEXT_ITEM/PREV_ITEM links at 167
        ' and 171.
        answer.DATE = Sage50FileLayout.ReadDate(data, 165)
        answer.DETAILS = Sage50FileLayout.ReadCp1252String(data, 31, 60).Trim()
        answer.DISCOUNT_COST_PRICE = Sage50FileLayout.ReadDouble(data, 139)
        ' The trailing Int32 references are projectId (236), costCodeId (240), ISP_REFERENCE
        ' (246), GDN_NUMBER (251) and GRN_NUMBER (255), with the ARTEFACT_TYPE byte at 250.
        answer.GDN_NUMBER = Sage50FileLayout.ReadInt32(data, 251)
        answer.GRN_NUMBER = Sage50FileLayout.ReadInt32(data, 255)
        answer.ISP_REFERENCE = Sage50FileLayout.ReadInt32(data, 246)
        answer.NEXT_ITEM = Sage50FileLayout.ReadInt32(data, 167)
        answer.PREV_ITEM = Sage50FileLayout.ReadInt32(data, 171)
        answer.QTY_USED = Sage50FileLayout.ReadDouble(data, 155)
        answer.QUANTITY = Sage50FileLayout.ReadDouble(data, 123)
        answer.REFERENCE = Sage50FileLayout.ReadCp1252String(data, 92, 30).Trim()
        answer.SALES_PRICE = Sage50FileLayout.ReadDouble(data, 147)

        answer.STOCK_CODE = stockCode
        answer.TYPE = data(163)

        answer.costCodeId = Sage50FileLayout.ReadInt32(data, 240)
        answer.projectId = Sage50FileLayout.ReadInt32(data, 236)

        Return answer

    End Function

    ''' <summary>
    ''' Reads a <see cref="SupplierFunctions.SupplierCode"/> from disk.
    ''' </summary>
    ''' <param name="data">The bytes that will be read.</param>
    ''' <param name="reference">The reference of the record.</param>
    ''' <returns>Populated <see cref="SupplierFunctions.SupplierCode"/></returns>
    Friend Function ParseSupplier(data As Byte(), reference As String) As SupplierFunctions.SupplierCode

        ' The supplier layout matches the customer layout for every shared field, including the
        ' RecordOffset-based balance and monthly blocks. It adds bank details, a default fund,
        ' BACS and payment type, and a trade contact.
        Dim answer As New SupplierFunctions.SupplierCode

        ' The supplier key comes from the caller and is the value tested for deleted records.
        ' Unlike the customer parser, it is not trimmed here.
        answer.ACCOUNT_REF = reference

        ' quick check here to confirm that we haven't somehow
        ' tried to load rubbish data from the end of the file.
        If answer.ACCOUNT_REF.Contains(Chr(255)) Or
           answer.ACCOUNT_REF.Equals("       ") Then
            ' this is to prevent *deleted* accounts from appearing.
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If

        ' data offsets are variable based on version number of the backend.
        answer.ACCOUNT_ON_HOLD = data(1211)
        ' ACCOUNT_STATUS is an Int16 at 1780, just before the first e-mail slot at 1786.
        answer.ACCOUNT_STATUS = Sage50FileLayout.ReadInt16(data, 1780)
        answer.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 70, 60).Trim()
        answer.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 131, 60).Trim()
        answer.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 192, 60).Trim()
        answer.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 253, 60).Trim()
        answer.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 314, 60).Trim()
        answer.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(data, 927, 30).Trim()
        answer.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(data, 958, 30).Trim()
        answer.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(data, 989, 30).Trim()
        answer.ANALYSIS_4 = Sage50FileLayout.ReadCp1252String(data, 1020, 30).Trim()
        answer.ANALYSIS_5 = Sage50FileLayout.ReadCp1252String(data, 1051, 30).Trim()
        answer.ANALYSIS_6 = Sage50FileLayout.ReadCp1252String(data, 1082, 30).Trim()
        ' The balance and the monthly blocks use RecordOffset exactly as ParseCustomer does, so a
        ' change to that shared base affects both parsers.
        answer.BALANCE = Sage50FileLayout.ReadDouble(data, RecordOffset)
        ' The bank name fields are 60 bytes each: account name at 1213, bank name at 1274 and bank
        ' address lines at 1335 + 61 × (k − 1).
        answer.BANK_ACCOUNT_NAME = Sage50FileLayout.ReadCp1252String(data, 1213, 60).Trim()
        ' The account number (60 bytes at 1651) comes after the 10-byte sort code at 1640, which
        ' it overlaps by one byte.
        answer.BANK_ACCOUNT_NUMBER = Sage50FileLayout.ReadCp1252String(data, 1651, 60).Trim()
        ' The additional references are 60 bytes at 2926 + 61 × (k − 1), after the IBAN (2743),
        ' the BIC/SWIFT (2804) and the roll number (2865).
        answer.BANK_ADDITIONAL_REF1 = Sage50FileLayout.ReadCp1252String(data, 2926, 60).Trim()
        answer.BANK_ADDITIONAL_REF2 = Sage50FileLayout.ReadCp1252String(data, 2987, 60).Trim()
        answer.BANK_ADDITIONAL_REF3 = Sage50FileLayout.ReadCp1252String(data, 3048, 60).Trim()
        answer.BANK_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 1335, 60).Trim()
        answer.BANK_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 1396, 60).Trim()
        answer.BANK_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 1457, 60).Trim()
        answer.BANK_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 1518, 60).Trim()
        answer.BANK_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 1579, 60).Trim()
        answer.BANK_BICSWIFT = Sage50FileLayout.ReadCp1252String(data, 2804, 60).Trim()
        answer.BANK_IBAN = Sage50FileLayout.ReadCp1252String(data, 2743, 60).Trim()
        answer.BANK_NAME = Sage50FileLayout.ReadCp1252String(data, 1274, 60).Trim()
        answer.BANK_ROLL_NUMBER = Sage50FileLayout.ReadCp1252String(data, 2865, 60).Trim()
        answer.BANK_SORT_CODE = Sage50FileLayout.ReadCp1252String(data, 1640, 10).Trim()
        answer.BUILD_SOCIETY_REF = Sage50FileLayout.ReadCp1252String(data, 2394, 60).Trim()
        answer.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 375, 30).Trim()
        answer.COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(data, 2715, 2).Trim()
        answer.CURRENCY = data(1209)
        ' DEF_FUND_NUMBER is an Int32 at 2735, right after the OVERRIDE_PRODUCT_NOMINAL byte at
        ' 2734.
        answer.DEF_FUND_NUMBER = Sage50FileLayout.ReadInt32(data, 2735)
        answer.DEF_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1144, 8).Trim()
        answer.DEF_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1766)
        answer.DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1764)
        answer.DISCOUNT_RATE = Sage50FileLayout.ReadDouble(data, 1752)
        answer.E_MAIL = Sage50FileLayout.ReadCp1252String(data, 1786, 255).Trim()
        answer.E_MAIL2 = Sage50FileLayout.ReadCp1252String(data, 3255, 255).Trim()
        answer.E_MAIL3 = Sage50FileLayout.ReadCp1252String(data, 3511, 255).Trim()
        answer.E_MAIL4 = Sage50FileLayout.ReadCp1252String(data, 3767, 255).Trim()
        answer.E_MAIL5 = Sage50FileLayout.ReadCp1252String(data, 4023, 255).Trim()
        answer.E_MAIL6 = Sage50FileLayout.ReadCp1252String(data, 4279, 255).Trim()
        ' The header links sit at RecordOffset + 356 and + 360, as for customers.
        answer.FIRST_HEADER = Sage50FileLayout.ReadInt32(data, RecordOffset + 356)
        answer.INACTIVE_FLAG = data(4612)
        answer.LAST_HEADER = Sage50FileLayout.ReadInt32(data, RecordOffset + 360)
        answer.LAST_INV_DATE = Sage50FileLayout.ReadDate(data, RecordOffset + 8)
        answer.LAST_PAY_DATE = Sage50FileLayout.ReadDate(data, RecordOffset + 10)
        answer.NAME = Sage50FileLayout.ReadCp1252String(data, 9, 60).Trim()
        answer.NO_OF_HEADER = Sage50FileLayout.ReadInt32(data, 6103)
        answer.OVERRIDE_PRODUCT_NOMINAL = data(2734)
        answer.OVERRIDE_PRODUCT_TAX = data(1212)
        answer.PRICE_LIST_REF = Sage50FileLayout.ReadCp1252String(data, 2691, 8).Trim()
        answer.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1712)
        answer.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1762)

        answer.TELEPHONE = Sage50FileLayout.ReadCp1252String(data, 406, 30).Trim()
        answer.TELEPHONE_2 = Sage50FileLayout.ReadCp1252String(data, 2298, 30).Trim()
        answer.VAT_REG_NUMBER = Sage50FileLayout.ReadCp1252String(data, 1153, 20).Trim()
        answer.WWW = Sage50FileLayout.ReadCp1252String(data, 2042, 255).Trim()

        answer.ACCOUNT_MANAGER = Sage50FileLayout.ReadCp1252String(data, 2593, 60).Trim()
        answer.CREDIT_LIMIT = Sage50FileLayout.ReadDouble(data, 1720)
        ' Credit month n is at RecordOffset + 124 + 8n, as in ParseCustomer.
        answer.CREDIT_MTH1 = Sage50FileLayout.ReadDouble(data, RecordOffset + 132)
        answer.CREDIT_MTH2 = Sage50FileLayout.ReadDouble(data, RecordOffset + 140)
        answer.CREDIT_MTH3 = Sage50FileLayout.ReadDouble(data, RecordOffset + 148)
        answer.CREDIT_MTH4 = Sage50FileLayout.ReadDouble(data, RecordOffset + 156)
        answer.CREDIT_MTH5 = Sage50FileLayout.ReadDouble(data, RecordOffset + 164)
        answer.CREDIT_MTH6 = Sage50FileLayout.ReadDouble(data, RecordOffset + 172)
        answer.CREDIT_MTH7 = Sage50FileLayout.ReadDouble(data, RecordOffset + 180)
        answer.CREDIT_MTH8 = Sage50FileLayout.ReadDouble(data, RecordOffset + 188)
        answer.CREDIT_MTH9 = Sage50FileLayout.ReadDouble(data, RecordOffset + 196)
        answer.CREDIT_MTH10 = Sage50FileLayout.ReadDouble(data, RecordOffset + 204)
        answer.CREDIT_MTH11 = Sage50FileLayout.ReadDouble(data, RecordOffset + 212)
        answer.CREDIT_MTH12 = Sage50FileLayout.ReadDouble(data, RecordOffset + 220)
        answer.CREDIT_POSITION = Sage50FileLayout.ReadInt16(data, 2718)
        ' Invoice month n is at RecordOffset + 12 + 8n.
        answer.INVOICE_MTH1 = Sage50FileLayout.ReadDouble(data, RecordOffset + 20)
        answer.INVOICE_MTH2 = Sage50FileLayout.ReadDouble(data, RecordOffset + 28)
        answer.INVOICE_MTH3 = Sage50FileLayout.ReadDouble(data, RecordOffset + 36)
        answer.INVOICE_MTH4 = Sage50FileLayout.ReadDouble(data, RecordOffset + 44)
        answer.INVOICE_MTH5 = Sage50FileLayout.ReadDouble(data, RecordOffset + 52)
        answer.INVOICE_MTH6 = Sage50FileLayout.ReadDouble(data, RecordOffset + 60)
        answer.INVOICE_MTH7 = Sage50FileLayout.ReadDouble(data, RecordOffset + 68)
        answer.INVOICE_MTH8 = Sage50FileLayout.ReadDouble(data, RecordOffset + 76)
        answer.INVOICE_MTH9 = Sage50FileLayout.ReadDouble(data, RecordOffset + 84)
        answer.INVOICE_MTH10 = Sage50FileLayout.ReadDouble(data, RecordOffset + 92)
        answer.INVOICE_MTH11 = Sage50FileLayout.ReadDouble(data, RecordOffset + 100)
        answer.INVOICE_MTH12 = Sage50FileLayout.ReadDouble(data, RecordOffset + 108)
        answer.PAYMENT_CF = Sage50FileLayout.ReadDouble(data, 6095)
        answer.PAYMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1760)
        answer.PAYMENT_DUE_FROM = Sage50FileLayout.ReadUInt16(data, 5186)
        ' Payment month n is at RecordOffset + 236 + 8n.
        answer.PAYMENT_MTH1 = Sage50FileLayout.ReadDouble(data, RecordOffset + 244)
        answer.PAYMENT_MTH2 = Sage50FileLayout.ReadDouble(data, RecordOffset + 252)
        answer.PAYMENT_MTH3 = Sage50FileLayout.ReadDouble(data, RecordOffset + 260)
        answer.PAYMENT_MTH4 = Sage50FileLayout.ReadDouble(data, RecordOffset + 268)
        answer.PAYMENT_MTH5 = Sage50FileLayout.ReadDouble(data, RecordOffset + 276)
        answer.PAYMENT_MTH6 = Sage50FileLayout.ReadDouble(data, RecordOffset + 284)
        answer.PAYMENT_MTH7 = Sage50FileLayout.ReadDouble(data, RecordOffset + 292)
        answer.PAYMENT_MTH8 = Sage50FileLayout.ReadDouble(data, RecordOffset + 300)
        answer.PAYMENT_MTH9 = Sage50FileLayout.ReadDouble(data, RecordOffset + 308)
        answer.PAYMENT_MTH10 = Sage50FileLayout.ReadDouble(data, RecordOffset + 316)
        answer.PAYMENT_MTH11 = Sage50FileLayout.ReadDouble(data, RecordOffset + 324)
        answer.PAYMENT_MTH12 = Sage50FileLayout.ReadDouble(data, RecordOffset + 332)
        ' Receipt month n is at RecordOffset + 364 + 8n.
        answer.RECEIPT_MTH1 = Sage50FileLayout.ReadDouble(data, RecordOffset + 372)
        answer.RECEIPT_MTH2 = Sage50FileLayout.ReadDouble(data, RecordOffset + 380)
        answer.RECEIPT_MTH3 = Sage50FileLayout.ReadDouble(data, RecordOffset + 388)
        answer.RECEIPT_MTH4 = Sage50FileLayout.ReadDouble(data, RecordOffset + 396)
        answer.RECEIPT_MTH5 = Sage50FileLayout.ReadDouble(data, RecordOffset + 404)
        answer.RECEIPT_MTH6 = Sage50FileLayout.ReadDouble(data, RecordOffset + 412)
        answer.RECEIPT_MTH7 = Sage50FileLayout.ReadDouble(data, RecordOffset + 420)
        answer.RECEIPT_MTH8 = Sage50FileLayout.ReadDouble(data, RecordOffset + 428)
        answer.RECEIPT_MTH9 = Sage50FileLayout.ReadDouble(data, RecordOffset + 436)
        answer.RECEIPT_MTH10 = Sage50FileLayout.ReadDouble(data, RecordOffset + 444)
        answer.RECEIPT_MTH11 = Sage50FileLayout.ReadDouble(data, RecordOffset + 452)
        answer.RECEIPT_MTH12 = Sage50FileLayout.ReadDouble(data, RecordOffset + 460)
        answer.SALES_REP = Sage50FileLayout.ReadCp1252String(data, 2532, 60).Trim()
        ' BACS is a raw byte at 2329, and PAYMENT_TYPE is an unsigned 16-bit value at 3215.
        answer.BACS = data(2329)
        answer.PAYMENT_TYPE = Sage50FileLayout.ReadUInt16(data, 3215)
        ' The trade contact is 30 bytes at 2654.
        answer.TRADE_CONTACT = Sage50FileLayout.ReadCp1252String(data, 2654, 30).Trim()

        ' these three fields are modifiable and so store their original values.
        answer.new_ACCOUNT_REF = answer.ACCOUNT_REF
        ' The new_ copies use the caller's key and the NAME read at 9.
        answer.new_NAME = answer.NAME
        answer.new_INACTIVE_FLAG = answer.INACTIVE_FLAG

        Return answer

    End Function

    ''' <summary>
    ''' Interprets the bytes in the ACCOUNT.DA_ file.
    ''' </summary>
    Friend Sub LoadTaxCodes()

        ' The ACCOUNT.DA_ file holds one record. It supplies the control account numbers,
        ' published through ControlData.setControlData, and 100 tax codes, published through
        ' TaxCode.setTaxCodes. The tax name lookup in ParseSageAddress goes through that same
        ' TaxCode class.
        Dim bytes As List(Of Byte())

        ' this is a list of <see cref="TaxFunctions.TaxCode"/>
        Dim answer As New List(Of TaxFunctions.TaxCode)

        ' Log events 25000, 25001 and 25002 trace the read, the parse and the completion. Event
        ' 25006 is logged on a bad read.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Reading ACCOUNT.DA_ from disk", 25000, 25, 0)
        bytes = RecordFile.OpenRecords("ACCOUNT.DA_", Sage50FileLayout.Sage50AccountsDtaFile.ACCOUNT, -1, -1)

        ' let's do a check on the bytes to make sure that this is, in fact, the file that we want.
        If bytes Is Nothing OrElse bytes.Count <> 1 Then ' we know that the file contains a single record
            ' A missing result or any count other than one is logged as an error before the throw,
            ' so neither the control data nor the tax codes are replaced.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "The read from ACCOUNT.DA_ did not return valid data from disk", 25006, 25, 0)
            ' A RecoverableException is thrown with no message, so the logged event 25006 is what
            ' records the cause.
            Throw New AdvantageCommonCode.RecoverableException
        End If

        ' From here on, the control data is published first. If a tax code read then fails, the
        ' new control data is already in place while the tax codes are not.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Parsing ACCOUNT.DA_", 25001, 25, 0)

        ' we have just one record so:
        Dim data As Byte() = bytes(0)

        ' set control data here.
        TaxFunctions.ControlData.setControlData(New TaxFunctions.ControlData With {
            .ACCRUALS_NO = Sage50FileLayout.ReadInt32(data, 36),
            .BADDEBTS_NO = Sage50FileLayout.ReadInt32(data, 44),
            .CREDITORS_NO = Sage50FileLayout.ReadInt32(data, 4),
            .DEBTORS_NO = Sage50FileLayout.ReadInt32(data, 0),
            .DEFBANK_NO = Sage50FileLayout.ReadInt32(data, 8),
            .DEFFINANCE_NO = Sage50FileLayout.ReadInt32(data, 56),
            .DEFREVALUE_NO = Sage50FileLayout.ReadInt32(data, 60),
            .DEFSALES_NO = Sage50FileLayout.ReadInt32(data, 32),
            .LAST_GRN = Sage50FileLayout.ReadInt32(data, 28708),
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

        ' Tax code n's in-use byte is at 100 + 286n, its 60-byte description at 104 + 286n, and
        ' its rate double at 92 + 286n, eight bytes before the in-use byte. For code 0 these are
        ' 100, 104 and 92.
        Const OPOINT As Integer = 100
        ' Each tax code occupies 286 bytes. Code 99's in-use byte is therefore at 28414, and its
        ' description ends at 28477, below LAST_GRN at 28708.
        Dim INC As Integer = 286

        Dim taxRateNumber As Integer
        ' Exactly 100 codes are read, numbered 0 to 99 whether or not they are marked in use.
        For taxRateNumber = 0 To 99

            ' The list index equals taxRateNumber, since codes are added in loop order with none
            ' skipped.
            Dim newTaxCode As New TaxFunctions.TaxCode
            newTaxCode.taxRateNumber = taxRateNumber

            ' unknown
            newTaxCode.IN_USE = CBool(data(OPOINT + (taxRateNumber * INC)))

            ' describes the tax code
            newTaxCode.DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, OPOINT + 4 + (taxRateNumber * INC), 60).Trim()

            ' the percentage
            newTaxCode.RATE = Sage50FileLayout.ReadDouble(data, OPOINT - 8 + (taxRateNumber * INC))

            ' Unused codes are added as well, with IN_USE False when their byte is zero, so
            ' consumers filter them themselves.
            answer.Add(newTaxCode)

        Next

        ' finally populate the tax codes.
        TaxFunctions.TaxCode.setTaxCodes(answer)

        ' Completion is logged after both hand-overs, so event 25002 means the control data and
        ' the tax codes were both set.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "ACCOUNT.DA_ processed", 25002, 25, 0)

    End Sub

End Module
