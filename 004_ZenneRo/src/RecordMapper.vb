''' <summary>
''' Turns raw fixed-layout .DTA record buffers into the program's entity objects. Each Read function
''' takes one record's bytes, sometimes with a key the caller already holds, and copies fields from
''' fixed byte offsets using the Sage50FileLayout string, integer, double and date helpers. Most
''' doubles become Decimal. Several readers first reject a key that contains character 255, or
''' equals a fixed string-table value, by throwing InvalidRecordException. LoadSetupData and
''' LoadTaxCodes open their own files through RecordFile.OpenRecords and publish what they read
''' through setter methods. Document readers can then call the line-item loader once their header
''' fields are filled.
''' </summary>
Friend Module RecordMapper

    ''' <summary>
    ''' Base position of the ledger-totals block in customer and supplier records. ReadCustomer and
    ''' ReadSupplier read BALANCE at BaseOffset itself and every monthly, date and header-link field
    ''' at a fixed delta from it, so all of those fields move together when GetVersionSizeAdjust
    ''' returns a different value. The initializer runs once, when the module is first used, and
    ''' nothing here recomputes it. As a writable Friend field, other code in the assembly can still
    ''' reassign it before those readers run.
    ''' </summary>
    Friend BaseOffset As Integer = Sage50FileLayout.GetVersionSizeAdjust(28)

    ''' <summary>
    ''' Load an Address object from the contents of a buffer that contains a Sage 50 ADDRESS_XXXX.DTA record.
    ''' </summary>
    ''' <param name="sageAddressType">Tell us whether the record is for a customer, supplier, company or from the general addresses list.</param>
    ''' <param name="buf">Reference to a buffer that contains an ADDRESS_XXXX record.</param>
    ''' <returns>An Address object. Caller should test the 'addressKey' field for a null string.</returns>
    Friend Function ReadAddress(ByVal sageAddressType As AddressFunctions.SageAddressTypes, ByVal buf As Byte()) As AddressFunctions.SageAddress
        ' Every field is read at a fixed offset and trimmed, whatever the address type is. The
        ' caller's sageAddressType only decides, further down, which of the customer, supplier,
        ' tax and VAT fields are filled. No key check happens here, so a blank or garbage record
        ' still produces an object; the summary's advice to test addressKey is the only guard.
        Dim address As New AddressFunctions.SageAddress

        address.sageAddressType = sageAddressType 'This 'tag' for it is set by the caller - not by this function which reads the buffer.
        ' The key takes bytes 0 to 11. addressNumber follows as a four-byte integer at &HD (13),
        ' and name starts at &H15 (21), so the header fields are packed close together.
        address.addressKey = Sage50FileLayout.ReadCp1252String(buf, 0, 12).Trim
        ' The five address lines are 60 bytes wide but start 61 bytes apart (152, 213, 274, 335,
        ' 396). Moving one line means keeping that stride, or the following lines read shifted
        ' bytes.
        address.addressLine1 = Sage50FileLayout.ReadCp1252String(buf, 152, 60).Trim
        address.addressLine2 = Sage50FileLayout.ReadCp1252String(buf, 213, 60).Trim
        address.addressLine3 = Sage50FileLayout.ReadCp1252String(buf, 274, 60).Trim
        address.addressLine4 = Sage50FileLayout.ReadCp1252String(buf, 335, 60).Trim
        address.addressLine5 = Sage50FileLayout.ReadCp1252String(buf, 396, 60).Trim
        ' A four-byte little-endian-style read through ReadInt32 at byte 13. It sits between the
        ' 12-byte key and the name, so widening the key area would overlap it.
        address.addressNumber = Sage50FileLayout.ReadInt32(buf, &HD)
        ' Stored as the raw byte with no range check. Any value 0 to 255 is accepted, and its
        ' meaning is left to whoever reads addressType.
        address.addressType = buf(&H340)
        ' The 30-byte text fields here are spaced 31 bytes apart: telephone at &H1C9 (457), fax at
        ' &H1E8 (488), contact at &H207 (519) and email at &H226 (550). This is the same one-byte
        ' gap pattern as the address lines.
        address.contact = Sage50FileLayout.ReadCp1252String(buf, &H207, 30).Trim()
        address.country = Sage50FileLayout.ReadCp1252String(buf, &H328, 2).Trim
        address.description = Sage50FileLayout.ReadCp1252String(buf, &H52, 30).Trim()
        ' Email is 255 bytes from &H226, so it ends at &H324. The customer and supplier tax code
        ' byte at &H326 and the two-byte country code at &H328 follow directly after it.
        address.email = Sage50FileLayout.ReadCp1252String(buf, &H226, 255).Trim()
        address.fax = Sage50FileLayout.ReadCp1252String(buf, &H1E8, 30).Trim()
        address.name = Sage50FileLayout.ReadCp1252String(buf, &H15, 60).Trim
        ' Notes span 200 bytes from &H360 (864) to 1063. telephone2 at &H429 (1065) is read just
        ' past that area.
        address.notes = Sage50FileLayout.ReadCp1252String(buf, &H360, 200).Trim
        address.role = Sage50FileLayout.ReadCp1252String(buf, &H341, 30).Trim()
        address.telephone = Sage50FileLayout.ReadCp1252String(buf, &H1C9, 30).Trim
        address.telephone2 = Sage50FileLayout.ReadCp1252String(buf, &H429, 30).Trim

        ' The branches only add fields. Customer and supplier records store their account
        ' reference, tax code and VAT number at the same offsets, so the two branches differ only
        ' in which property receives the reference.
        Select Case address.sageAddressType
            Case AddressFunctions.SageAddressTypes.CUSTOMER
                ' The account reference is 8 bytes at &H8F (143), between the description, which
                ' ends at 111, and addressLine1 at 152.
                address.customer = Sage50FileLayout.ReadCp1252String(buf, &H8F, 8).Trim
                ' The tax code is a single raw byte, so only codes 0 to 255 can be represented
                ' here.
                address.taxCodeNumber = buf(&H326)
                ' The byte is turned into a string before the lookup, so code 1 is looked up as
                ' "1". DESCRIPTION is taken straight from the lookup's result. LoadTaxCodes is the
                ' method in this module that hands tax codes to TaxCode.setTaxCodes.
                address.taxCodeName = TaxFunctions.TaxCode.getTaxCodeFromList(CType(address.taxCodeNumber, String)).DESCRIPTION
                address.vatNumber = Sage50FileLayout.ReadCp1252String(buf, &H32B, 20).Trim
            Case AddressFunctions.SageAddressTypes.SUPPLIER
                address.supplier = Sage50FileLayout.ReadCp1252String(buf, &H8F, 8).Trim
                address.taxCodeNumber = buf(&H326)
                address.taxCodeName = TaxFunctions.TaxCode.getTaxCodeFromList(CType(address.taxCodeNumber, String)).DESCRIPTION
                address.vatNumber = Sage50FileLayout.ReadCp1252String(buf, &H32B, 20).Trim
            ' COMPANY, and any other address type that has no Case here, leaves customer,
            ' supplier, taxCodeNumber, taxCodeName and vatNumber at their defaults.
            Case AddressFunctions.SageAddressTypes.COMPANY
        End Select

        ' fullyLoaded is set unconditionally after the reads, so it is True even when the key area
        ' was blank. It marks that the read finished, not that the record is valid.
        address.fullyLoaded = True
        Return address
    End Function


    ''' <summary>
    ''' The account reference comes from the caller, not the buffer, and is validated before any
    ''' byte of buf is touched. A Nothing accountRef would fail at the Contains call with a
    ''' NullReferenceException.
    ''' </summary>
    Friend Function ReadBankCode(ByVal buf As [Byte](), ByVal accountRef As String) As BankFunctions.BankCode

        Dim bankCode As New BankFunctions.BankCode

        bankCode.ACCOUNT_REF = accountRef

        ' Rejection rule shared with the customer, nominal, price, price list and supplier
        ' readers: a key containing character 255, or equal to the string-table value, throws
        ' InvalidRecordException with a string-table message. Callers scanning a file can catch it
        ' and skip that slot. Or evaluates both tests, which is harmless because neither has side
        ' effects.
        If bankCode.ACCOUNT_REF.Contains(Chr(255)) Or bankCode.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then Throw New InvalidRecordException(StringTable.GetString(-54333386))

        ' ACCOUNT_TYPE and CURRENCY are single raw bytes stored without translation. Callers map
        ' the numbers themselves.
        bankCode.ACCOUNT_TYPE = buf(&H216)
        bankCode.CURRENCY = buf(&H1F1)
        ' CDec of a double follows the .NET Double-to-Decimal conversion. It keeps at most 15
        ' significant digits and throws OverflowException for NaN, infinity or magnitudes beyond
        ' Decimal's range, so a corrupt eight-byte field stops the whole read. Every
        ' CDec(ReadDouble(...)) in this module behaves the same way.
        bankCode.FOREIGN_BALANCE = CDec(Sage50FileLayout.ReadDouble(buf, &H48C))
        bankCode.NAME = Sage50FileLayout.ReadCp1252String(buf, 9, 60).Trim
        ' The split links are four-byte integers packed back to back: NO_OF_SPLIT at &H701,
        ' FIRST_SPLIT at &H705 and LAST_SPLIT at &H709. NO_OF_TRAN sits eight bytes earlier at
        ' &H6F9.
        bankCode.FIRST_SPLIT = Sage50FileLayout.ReadInt32(buf, &H705)
        bankCode.LAST_SPLIT = Sage50FileLayout.ReadInt32(buf, &H709)
        bankCode.NO_OF_SPLIT = Sage50FileLayout.ReadInt32(buf, &H701)
        bankCode.NO_OF_TRAN = Sage50FileLayout.ReadInt32(buf, &H6F9)
        Return bankCode

    End Function


    ''' <summary>
    ''' Load a remittance object from the contents of a buffer that contains a Sage 50 REMITTANC.DTA record.
    ''' </summary>
    ''' <param name="buf">Reference to a buffer that contains a REMITTANCE record.</param>
    ''' <returns>A BankRemittanceData object.</returns>
    Friend Function ReadBankRemittance(ByVal buf As Byte()) As BankRemittanceData

        ' Unlike most readers here, the remittance strings are not passed through Trim, so callers
        ' get the field widths as ReadCp1252String returns them. No key is validated either, so
        ' every buffer yields an object.
        Dim remittance As New BankRemittanceData

        ' ACCOUNT_REF is read from the buffer at &H1B. URN (at 0), INDEX (at 9) and BANK (at &H12)
        ' are all 8-byte fields laid out before it.
        remittance.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(buf, &H1B, 8)
        remittance.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(buf, &H11B, 60)
        remittance.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(buf, &H158, 60)
        remittance.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(buf, &H195, 60)
        remittance.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(buf, &H1D2, 60)
        remittance.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(buf, &H20F, 60)
        remittance.BANK = Sage50FileLayout.ReadCp1252String(buf, &H12, 8)
        remittance.CHEQUE_NO = Sage50FileLayout.ReadCp1252String(buf, &H24, 30)
        ' DATE uses the two-byte ReadDate form at &H4C. The same form is used for PAYMENT_DATE at
        ' &H43, which is why PAYMENT_NO can start at &H45.
        remittance.DATE = Sage50FileLayout.ReadDate(buf, &H4C)
        remittance.DETAILS = Sage50FileLayout.ReadCp1252String(buf, &H6D, 60)
        remittance.FAX = Sage50FileLayout.ReadCp1252String(buf, &H26B, 30)
        remittance.FOREIGN_RATE = CDec(Sage50FileLayout.ReadDouble(buf, &HCE))
        ' The money fields are consecutive doubles: GROSS_AMOUNT at &HAE, PAYMENT_AMOUNT at &HB6,
        ' NET_AMOUNT at &HBE, VAT_AMOUNT at &HC6 and FOREIGN_RATE at &HCE. Nothing is recomputed,
        ' so gross is whatever the file holds rather than net plus VAT.
        remittance.GROSS_AMOUNT = CDec(Sage50FileLayout.ReadDouble(buf, &HAE))
        remittance.INDEX = Sage50FileLayout.ReadCp1252String(buf, 9, 8)
        remittance.INV_REF = Sage50FileLayout.ReadCp1252String(buf, &H4E, 30)
        ' The three flags are consecutive Int16 values: PRINTED_FLAG at &HD6, PAYMENT_FLAG at &HD8
        ' and LASTLINE_FLAG at &HDA. NAME begins right after at &HDE.
        remittance.LASTLINE_FLAG = Sage50FileLayout.ReadInt16(buf, &HDA)
        remittance.NAME = Sage50FileLayout.ReadCp1252String(buf, &HDE, 60)
        remittance.NET_AMOUNT = CDec(Sage50FileLayout.ReadDouble(buf, &HBE))
        remittance.PAYMENT_AMOUNT = CDec(Sage50FileLayout.ReadDouble(buf, &HB6))
        remittance.PAYMENT_DATE = Sage50FileLayout.ReadDate(buf, &H43)
        remittance.PAYMENT_FLAG = Sage50FileLayout.ReadInt16(buf, &HD8)
        remittance.PAYMENT_NO = Sage50FileLayout.ReadInt32(buf, &H45)
        remittance.PRINTED_FLAG = Sage50FileLayout.ReadInt16(buf, &HD6)
        ' TAX_CODE is kept as the 3-byte text found at &HAA, not converted to a number. It sits
        ' just before the gross amount at &HAE.
        remittance.TAX_CODE = Sage50FileLayout.ReadCp1252String(buf, &HAA, 3)
        remittance.TELEPHONE = Sage50FileLayout.ReadCp1252String(buf, &H24C, 30)
        remittance.TRAN_TYPE = Sage50FileLayout.ReadCp1252String(buf, &H49, 2)
        remittance.URN = Sage50FileLayout.ReadCp1252String(buf, 0, 8)
        remittance.VAT_AMOUNT = CDec(Sage50FileLayout.ReadDouble(buf, &HC6))

        Return remittance

    End Function

    ''' <summary>
    ''' Category records hold a 60-byte name at 0 and two 8-byte numeric texts: LOW at 61 and HIGH
    ''' at 70. The method turns the two texts into integers.
    ''' </summary>
    Friend Function ReadCategory(ByVal buf As [Byte]()) As CategoryFunctions.Category

        Dim categoryNumber As CategoryFunctions.Category
        categoryNumber = New CategoryFunctions.Category

        ' A blank HIGH becomes 0 rather than an exception. Any other text must be a plain Int32.
        ' For example, " 4000" trims to "4000" and gives 4000, while "40A0" makes Convert.ToInt32
        ' throw FormatException and "99999999" parses fine.
        Dim highString As String = Sage50FileLayout.ReadCp1252String(buf, 70, 8).Trim()
        If highString = String.Empty Then
            categoryNumber.HIGH = 0
        Else
            ' Convert.ToInt32 also throws OverflowException for values above Int32.MaxValue,
            ' although an 8-byte text field cannot hold enough digits to reach that.
            categoryNumber.HIGH = System.Convert.ToInt32(highString)
        End If

        ' LOW is stored before HIGH in the record but is read second. The order makes no
        ' difference, because each part only reads its own bytes.
        Dim lowString As String = Sage50FileLayout.ReadCp1252String(buf, 61, 8).Trim()
        If lowString = String.Empty Then
            categoryNumber.LOW = 0
        Else
            categoryNumber.LOW = System.Convert.ToInt32(lowString)
        End If
        categoryNumber.NAME = Sage50FileLayout.ReadCp1252String(buf, 0, 60).Trim
        Return categoryNumber

    End Function


    ''' <summary>
    ''' Load a CharityFund record from the contents of a buffer.
    ''' </summary>
    ''' <param name="buf">Reference to a buffer that contains a .DTA record.</param>
    ''' <param name="fundId">Fund ID of the record in the buffer.</param>
    ''' <returns>A CharityFund object.</returns>
    Friend Function ReadCharityFund(ByVal buf As Byte(), ByVal fundId As Integer) As CharityFundFunctions.CharityFund

        ' The fund ID comes from the caller, and -1 is the one value refused. Every other field is
        ' read at fixed offsets, with strings trimmed.
        Dim charity As New CharityFundFunctions.CharityFund
        charity.FUNDID = fundId
        ' The -1 check happens before any buffer read. A caller passing -1 gets
        ' InvalidRecordException with the same string-table message the key checks use.
        If charity.FUNDID = -1 Then Throw New InvalidRecordException(StringTable.GetString(-54333386))

        ' FUNDTYPE is a four-byte integer at 4. DESCRIPTION (63 bytes at 8), CONTACT (30 at 72),
        ' HELDBY (62 at 103) and NOMINAL (8 at 166) follow, each one byte past the end of the
        ' previous field.
        charity.FUNDTYPE = Sage50FileLayout.ReadInt32(buf, 4)
        charity.DESCRIPTION = Sage50FileLayout.ReadCp1252String(buf, 8, 63).Trim
        charity.CONTACT = Sage50FileLayout.ReadCp1252String(buf, 72, 30).Trim
        charity.HELDBY = Sage50FileLayout.ReadCp1252String(buf, 103, 62).Trim
        charity.NOMINAL = Sage50FileLayout.ReadCp1252String(buf, 166, 8).Trim
        ' BALANCE and OPENING_BALANCE are adjacent doubles at 175 and 183.
        charity.BALANCE = CDec(Sage50FileLayout.ReadDouble(buf, 175))
        charity.OPENING_BALANCE = CDec(Sage50FileLayout.ReadDouble(buf, 183))

        Return charity

    End Function

    ''' <summary>
    ''' The chart record holds the chart name plus ten category blocks, each 96 bytes (&amp;H60)
    ''' apart. Each block has a 60-byte name, and its index byte sits &amp;H3D (61) bytes after the
    ''' block start.
    ''' </summary>
    Friend Function ReadChartOfAccounts(ByVal buf As Byte()) As ChartOfAccountsFunctions.ChartData
        Dim sageChartData As New ChartOfAccountsFunctions.ChartData

        ' The name offsets step by &H60: sales &H3D, purchase &H9D, expense &HFD, overheads &H15D,
        ' fixed assets &H1BD, and so on up to taxation at &H39D.
        sageChartData.CHART_NAME = Sage50FileLayout.ReadCp1252String(buf, &H0, &H3C).Trim
        sageChartData.NAME_CAPITAL_RESERVES = Sage50FileLayout.ReadCp1252String(buf, &H33D, &H3C).Trim
        sageChartData.NAME_CURRENT_ASSETS = Sage50FileLayout.ReadCp1252String(buf, &H21D, &H3C).Trim
        sageChartData.NAME_CURRENT_LIABILITIES = Sage50FileLayout.ReadCp1252String(buf, &H27D, &H3C).Trim
        sageChartData.NAME_EXPENSE = Sage50FileLayout.ReadCp1252String(buf, &HFD, &H3C).Trim
        sageChartData.NAME_FIXED_ASSETS = Sage50FileLayout.ReadCp1252String(buf, &H1BD, &H3C).Trim
        sageChartData.NAME_LONG_TERM_LIABILITIES = Sage50FileLayout.ReadCp1252String(buf, &H2DD, &H3C).Trim
        sageChartData.NAME_OVERHEADS = Sage50FileLayout.ReadCp1252String(buf, &H15D, &H3C).Trim
        sageChartData.NAME_PURCHASE = Sage50FileLayout.ReadCp1252String(buf, &H9D, &H3C).Trim
        sageChartData.NAME_SALES = Sage50FileLayout.ReadCp1252String(buf, &H3D, &H3C).Trim
        sageChartData.NAME_TAXATION = Sage50FileLayout.ReadCp1252String(buf, &H39D, &H3C).Trim

        ' Each index byte is its block's name offset plus &H3D. For example, sales is &H3D + &H3D
        ' = &H7A and purchase is &H9D + &H3D = &HDA. Any offset change must keep each name and
        ' index pair in step.
        sageChartData.SALES_INDEX = buf(&H7A)
        sageChartData.CAPITAL_RESERVES_INDEX = buf(&H37A)
        sageChartData.CURRENT_ASSETS_INDEX = buf(&H25A)
        sageChartData.CURRENT_LIABILITIES_INDEX = buf(&H2BA)
        sageChartData.EXPENSE_INDEX = buf(&H13A)
        sageChartData.FIXED_ASSETS_INDEX = buf(&H1FA)
        sageChartData.LONG_TERM_LIABILITIES_INDEX = buf(&H31A)
        sageChartData.OVERHEADS_INDEX = buf(&H19A)
        sageChartData.PURCHASE_INDEX = buf(&HDA)

        ' The bare Catch swallows every exception from ReadOADate, including an out-of-range index
        ' on a short buffer. The date becomes the same day-zero value described in
        ' ReadGoodsReceivedNote.
        Try : sageChartData.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(buf, &H3FD) : Catch : sageChartData.RECORD_CREATE_DATE = #12/30/1899# : End Try
        ' RECORD_DELETED is an Int16 at &H40D, directly after the two eight-byte dates at &H3FD
        ' and &H405.
        sageChartData.RECORD_DELETED = Sage50FileLayout.ReadInt16(buf, &H40D)
        Try : sageChartData.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(buf, &H405) : Catch : sageChartData.RECORD_MODIFY_DATE = #12/30/1899# : End Try

        Return sageChartData

    End Function

    ''' <summary>
    ''' Cost code records start with a four-byte ID at 0, then an 8-byte reference at 4 and a
    ''' 60-byte description at 13. Strings are trimmed and nothing is validated.
    ''' </summary>
    Friend Function ReadCostCode(ByVal buf As [Byte]()) As CostCodeFunctions.CostCode

        Dim costCode As New CostCodeFunctions.CostCode

        costCode.Reference = Sage50FileLayout.ReadCp1252String(buf, 4, 8).Trim
        costCode.Description = Sage50FileLayout.ReadCp1252String(buf, 13, 60).Trim
        costCode.CostCodeID = Sage50FileLayout.ReadInt32(buf, 0)

        Return costCode
    End Function

    ''' <summary>
    ''' Country records hold a 30-byte name at 0, a 2-byte code at &amp;H1F, a 100-byte VAT format
    ''' text at &amp;H22 and an Int16 EU flag at &amp;H87, just past the end of the format text.
    ''' </summary>
    Friend Function ReadCountry(ByVal buf As [Byte]()) As CountryFunctions.Country
        Dim country As New CountryFunctions.Country

        country.COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(buf, &H1F, 2).Trim
        country.COUNTRY_NAME = Sage50FileLayout.ReadCp1252String(buf, 0, &H1E).Trim
        country.EU_MEMBER = Sage50FileLayout.ReadInt16(buf, &H87)
        country.VAT_FORMAT = Sage50FileLayout.ReadCp1252String(buf, &H22, &H64).Trim
        Return country
    End Function

    ''' <summary>
    ''' Currency records hold a 30-byte name at 0, a 3-byte code at &amp;H1F, a 3-byte symbol at
    ''' &amp;H23 and the exchange rate as a double at &amp;H27, converted with CDec.
    ''' </summary>
    Friend Function ReadCurrency(ByVal buf As [Byte]()) As CurrencyFunctions.Currency
        Dim currency As New CurrencyFunctions.Currency

        currency.CODE = Sage50FileLayout.ReadCp1252String(buf, &H1F, 3).Trim
        currency.EXCHANGE_RATE = CDec(Sage50FileLayout.ReadDouble(buf, &H27))
        currency.NAME = Sage50FileLayout.ReadCp1252String(buf, 0, 30).Trim
        currency.SYMBOL = Sage50FileLayout.ReadCp1252String(buf, &H23, 3).Trim
        Return currency
    End Function

    ''' <summary>
    ''' Unlike ReadSupplier, the customer key is read from the buffer (8 bytes at 0) and then
    ''' validated. A rejected key stops the method before any other field is read.
    ''' </summary>
    Friend Function ReadCustomer(ByVal buf As [Byte]()) As CustomerFunctions.Customer

        Dim customer As New CustomerFunctions.Customer

        customer.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(buf, 0, 8).Trim
        ' Same character-255 and string-table rejection as ReadBankCode, applied here to the
        ' trimmed key taken from the buffer.
        If customer.ACCOUNT_REF.Contains(Chr(255)) Or customer.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then Throw New InvalidRecordException(StringTable.GetString(-54333386))
        ' ACCOUNT_ON_HOLD, CURRENCY (&H45C), DISCOUNT_TYPE (&H45D) and OVERRIDE_PRODUCT_TAX
        ' (&H45F) are neighbouring raw bytes, stored without translation.
        customer.ACCOUNT_ON_HOLD = buf(&H45E)
        customer.ACCOUNT_STATUS = Sage50FileLayout.ReadInt16(buf, &H697)
        ' The invoice address lines start at 70 and step by 61 (&H3D). The delivery address lines
        ' from &H211 use the same stride.
        customer.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(buf, 70, 60).Trim
        customer.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(buf, &H83, 60).Trim
        customer.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(buf, &HC0, 60).Trim
        customer.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(buf, &HFD, 60).Trim
        customer.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(buf, &H13A, 60).Trim
        ' BALANCE is the anchor of the version-dependent block. Every field below that adds a
        ' delta to BaseOffset comes from the same block, so these reads shift as one when
        ' BaseOffset changes.
        customer.BALANCE = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset))
        customer.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(buf, &H39F, 30).Trim
        customer.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(buf, &H3BE, 30).Trim
        customer.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(buf, &H3DD, 30).Trim
        customer.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(buf, &H177, 30).Trim
        ' The country code is 2 bytes at &HA3E. CREDIT_POSITION is read from &HA41, just past it.
        customer.COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(buf, &HA3E, 2).Trim
        customer.CURRENCY = buf(&H45C)
        customer.DEF_NOM_CODE = Sage50FileLayout.ReadCp1252String(buf, &H41B, 8).Trim
        customer.DEF_TAX_CODE = Sage50FileLayout.ReadInt16(buf, &H689)
        customer.DEL_NAME = Sage50FileLayout.ReadCp1252String(buf, &H1D4, 60).Trim
        customer.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(buf, &H211, 60).Trim
        customer.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(buf, &H24E, 60).Trim
        customer.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(buf, &H28B, 60).Trim
        customer.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(buf, &H2C8, 60).Trim
        customer.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(buf, &H305, 60).Trim
        customer.DEPT_NUMBER = Sage50FileLayout.ReadInt16(buf, &H687)
        customer.DISCOUNT_RATE = CDec(Sage50FileLayout.ReadDouble(buf, &H67B))
        customer.DISCOUNT_TYPE = buf(&H45D)
        customer.E_MAIL = Sage50FileLayout.ReadCp1252String(buf, &H69D, 255).Trim
        customer.E_MAIL2 = Sage50FileLayout.ReadCp1252String(buf, &HC5A, 255).Trim
        customer.E_MAIL3 = Sage50FileLayout.ReadCp1252String(buf, &HD5A, 255).Trim
        ' FIRST_HEADER and LAST_HEADER are four-byte links at BaseOffset + &H164 and + &H168.
        ' NO_OF_HEADER, however, is read from the fixed position &H1443 and does not move with
        ' BaseOffset.
        customer.FIRST_HEADER = Sage50FileLayout.ReadInt32(buf, BaseOffset + &H164)
        customer.INACTIVE_FLAG = buf(&HEA7)
        customer.LAST_HEADER = Sage50FileLayout.ReadInt32(buf, BaseOffset + &H168)
        ' LAST_INV_DATE and LAST_PAY_DATE are two-byte dates at BaseOffset + 8 and + 10. They sit
        ' just after BALANCE's eight bytes and before INVOICE_MTH1 at + 20.
        customer.LAST_INV_DATE = Sage50FileLayout.ReadDate(buf, BaseOffset + 8)
        customer.LAST_PAY_DATE = Sage50FileLayout.ReadDate(buf, BaseOffset + 10)
        customer.NAME = Sage50FileLayout.ReadCp1252String(buf, 9, 60).Trim
        customer.NO_OF_HEADER = Sage50FileLayout.ReadInt32(buf, &H1443)
        customer.OVERRIDE_PRODUCT_NOMINAL = buf(&HA51)
        customer.OVERRIDE_PRODUCT_TAX = buf(&H45F)
        customer.PRICE_LIST_REF = Sage50FileLayout.ReadCp1252String(buf, &HA26, 8).Trim
        ' Both record dates fall back to day zero on any exception, so a damaged timestamp never
        ' blocks loading the rest of the customer.
        Try : customer.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(buf, &H14C9) : Catch : customer.RECORD_CREATE_DATE = #12/30/1899# : End Try
        Try : customer.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(buf, &H14D1) : Catch : customer.RECORD_MODIFY_DATE = #12/30/1899# : End Try
        customer.SETTLEMENT_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(buf, &H653))
        customer.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(buf, &H685)
        customer.TELEPHONE = Sage50FileLayout.ReadCp1252String(buf, &H196, 30).Trim
        customer.TELEPHONE_2 = Sage50FileLayout.ReadCp1252String(buf, &H89D, 30).Trim
        ' TRADER_FOREIGN_BALANCE is at BaseOffset + 482 (&H1E2), past the end of the receipt
        ' months.
        customer.TRADER_FOREIGN_BALANCE = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + 482))
        customer.VAT_REG_NUMBER = Sage50FileLayout.ReadCp1252String(buf, &H424, 20).Trim
        customer.WWW = Sage50FileLayout.ReadCp1252String(buf, &H79D, 255).Trim

        customer.ACCOUNT_MANAGER = Sage50FileLayout.ReadCp1252String(buf, &H9C4, 60).Trim
        customer.CREDIT_LIMIT = CDec(Sage50FileLayout.ReadDouble(buf, &H65B))
        ' The twelve credit months are consecutive doubles from BaseOffset + &H84 to + &HDC. Month
        ' k is at + &H84 + 8 × (k − 1), so month 5 is at + &HA4.
        customer.CREDIT_MTH1 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H84))
        customer.CREDIT_MTH2 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H8C))
        customer.CREDIT_MTH3 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H94))
        customer.CREDIT_MTH4 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H9C))
        customer.CREDIT_MTH5 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &HA4))
        customer.CREDIT_MTH6 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &HAC))
        customer.CREDIT_MTH7 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &HB4))
        customer.CREDIT_MTH8 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &HBC))
        customer.CREDIT_MTH9 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &HC4))
        customer.CREDIT_MTH10 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &HCC))
        customer.CREDIT_MTH11 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &HD4))
        customer.CREDIT_MTH12 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &HDC))
        customer.CREDIT_POSITION = Sage50FileLayout.ReadInt16(buf, &HA41)
        ' Invoice month k is at BaseOffset + 20 + 8 × (k − 1). If BaseOffset were 1000,
        ' INVOICE_MTH1 would be read at 1020 and INVOICE_MTH12 at 1108.
        customer.INVOICE_MTH1 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + 20))
        customer.INVOICE_MTH2 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + 28))
        customer.INVOICE_MTH3 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + 36))
        customer.INVOICE_MTH4 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + 44))
        customer.INVOICE_MTH5 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + 52))
        customer.INVOICE_MTH6 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + 60))
        customer.INVOICE_MTH7 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + 68))
        customer.INVOICE_MTH8 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + 76))
        customer.INVOICE_MTH9 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + 84))
        customer.INVOICE_MTH10 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + 92))
        customer.INVOICE_MTH11 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + 100))
        customer.INVOICE_MTH12 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + 108))
        ' PAYMENT_CF is at the fixed offset &H143B, eight bytes before NO_OF_HEADER at &H1443, and
        ' does not follow BaseOffset.
        customer.PAYMENT_CF = CDec(Sage50FileLayout.ReadDouble(buf, &H143B))
        customer.PAYMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(buf, &H683)
        ' PAYMENT_DUE_FROM is read unsigned, so the two bytes give 0 to 65535 with no negative
        ' values.
        customer.PAYMENT_DUE_FROM = Sage50FileLayout.ReadUInt16(buf, &H10E5)
        ' The payment months run from BaseOffset + &HF4 to + &H14C in steps of 8. The receipt
        ' months follow the same pattern from + &H174 to + &H1CC, with the header links at + &H164
        ' and + &H168 between the two groups.
        customer.PAYMENT_MTH1 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &HF4))
        customer.PAYMENT_MTH2 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &HFC))
        customer.PAYMENT_MTH3 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H104))
        customer.PAYMENT_MTH4 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H10C))
        customer.PAYMENT_MTH5 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H114))
        customer.PAYMENT_MTH6 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H11C))
        customer.PAYMENT_MTH7 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H124))
        customer.PAYMENT_MTH8 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H12C))
        customer.PAYMENT_MTH9 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H134))
        customer.PAYMENT_MTH10 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H13C))
        customer.PAYMENT_MTH11 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H144))
        customer.PAYMENT_MTH12 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H14C))
        customer.RECEIPT_MTH1 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H174))
        customer.RECEIPT_MTH2 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H17C))
        customer.RECEIPT_MTH3 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H184))
        customer.RECEIPT_MTH4 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H18C))
        customer.RECEIPT_MTH5 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H194))
        customer.RECEIPT_MTH6 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H19C))
        customer.RECEIPT_MTH7 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H1A4))
        customer.RECEIPT_MTH8 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H1AC))
        customer.RECEIPT_MTH9 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H1B4))
        customer.RECEIPT_MTH10 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H1BC))
        customer.RECEIPT_MTH11 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H1C4))
        customer.RECEIPT_MTH12 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H1CC))
        customer.SALES_REP = Sage50FileLayout.ReadCp1252String(buf, &H987, 60).Trim
        customer.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(buf, &H685)

        '------------------------------------------------------
        '   Populate supportive properties
        '------------------------------------------------------
        customer.new_ACCOUNT_REF = customer.ACCOUNT_REF
        ' The new_ copies start equal to the loaded values, so right after loading they match
        ' ACCOUNT_REF, NAME and INACTIVE_FLAG exactly.
        customer.new_NAME = customer.NAME
        customer.new_INACTIVE_FLAG = customer.INACTIVE_FLAG

        ' Set last, after every read has succeeded. If a read throws part-way, the caller never
        ' receives the object.
        customer.fullyLoaded = True
        Return customer

    End Function


    ''' <summary>
    ''' Load a Department record from the contents of a buffer that contains a Sage 50 DEPTS.DTA record.
    ''' </summary>
    ''' <param name="buf">Reference to a buffer that contains a .DTA record.</param>
    ''' <returns>A DepartmentCode object.</returns>
    Friend Function ReadDepartment(ByVal buf As Byte()) As DepartmentFunctions.DepartmentCode

        ' Department records hold a 60-byte name at 4 and an 8-byte reference at 65. Both are
        ' trimmed, and the reference is mirrored into new_DEPT_REF.
        Dim departmentCode As New DepartmentFunctions.DepartmentCode

        departmentCode.NAME = Sage50FileLayout.ReadCp1252String(buf, 4, 60).Trim
        departmentCode.DEPT_REF = Sage50FileLayout.ReadCp1252String(buf, 65, 8).Trim

        ' new_DEPT_REF starts equal to DEPT_REF, matching the new_ copies the customer, nominal,
        ' product and supplier readers make.
        departmentCode.new_DEPT_REF = departmentCode.DEPT_REF

        Return departmentCode

    End Function

    ''' <summary>
    ''' Load a Budget record from the contents of a buffer that contains a Sage50 HisBudg.DTA or CurBudg.DTA record.
    ''' </summary>
    ''' <param name="buf">Reference to a buffer that contains a budget record.</param>
    ''' <param name="nominalRef">Nominal reference of the record in the buffer.</param>
    ''' <returns>A Budget object.</returns>
    Friend Function ReadFinancialBudget(ByVal buf As Byte(), ByVal nominalRef As String) As FinancialBudgetFunctions.FinancialBudget

        ' The nominal reference comes from the caller. The numbers are read from a compact layout:
        ' DepartmentID Int32 at 9, Year Int16 at 13, budget double at 15, Period Int16 at 23,
        ' actual double at 25 and NomCategory byte at 41.
        Dim budget As New FinancialBudgetFunctions.FinancialBudget

        ' The Persisted values keep the sign stored in the file. Actual and Budget below are
        ' derived from them, so code needing the direction of the amount should use the Persisted
        ' fields.
        budget.PersistedActual = CDec(Sage50FileLayout.ReadDouble(buf, 25))
        budget.PersistedBudget = CDec(Sage50FileLayout.ReadDouble(buf, 15))
        budget.DepartmentID = Sage50FileLayout.ReadInt32(buf, 9)
        budget.NomCategory = buf(41)
        budget.NominalRefn = nominalRef
        budget.Period = Sage50FileLayout.ReadInt16(buf, 23)
        budget.Year = Sage50FileLayout.ReadInt16(buf, 13)

        ' Abs then Math.Round to 2 places. Decimal rounding uses round-half-to-even, so a
        ' persisted −1234.567 becomes 1234.57, and 2.345 becomes 2.34 rather than 2.35.
        budget.Actual = Math.Abs(budget.PersistedActual)
        budget.Budget = Math.Abs(budget.PersistedBudget)
        budget.Actual = Math.Round(budget.Actual, 2)
        budget.Budget = Math.Round(budget.Budget, 2)

        Return budget

    End Function

    Friend Function ReadGoodsReceivedNote(ByVal reference As String, ByVal buf As Byte(), ByVal headerOnly As Boolean) As GoodsNoteFunctions.GoodsReceivedNote

        ' The goods received note is read from fixed offsets. Its REFERENCE is rebuilt from
        ' ORDER_NO, GOODS_NO and ITEM_NO at the end, so the reference argument does not survive
        ' into the result.
        Dim grn As New GoodsNoteFunctions.GoodsReceivedNote

        ' Overwritten by the composite key at the end of the method, so this assignment only
        ' matters if a read in between throws.
        grn.REFERENCE = reference
        ' ACCOUNT_REF is 8 bytes at &HC. ORDER_NO (0), GOODS_NO (4) and ITEM_NO (8) are the three
        ' four-byte integers before it.
        grn.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(buf, &HC, 8).Trim
        grn.GOODS_NO = Sage50FileLayout.ReadInt32(buf, 4)
        ' GRN_NEXT and GRN_PREV are four-byte links at &HB2 and &HB6. They are stored as read,
        ' without being followed.
        grn.GRN_NEXT = Sage50FileLayout.ReadInt32(buf, &HB2)
        grn.GRN_PREV = Sage50FileLayout.ReadInt32(buf, &HB6)
        grn.ITEM_NO = Sage50FileLayout.ReadInt32(buf, 8)
        grn.ORDER_NO = Sage50FileLayout.ReadInt32(buf, 0)
        ' POP_ITEM_NO is unsigned at &H15. STOCK_CODE starts at 23, two bytes later.
        grn.POP_ITEM_NO = Sage50FileLayout.ReadUInt16(buf, &H15)
        ' Any failure reading the date falls back to 30 Dec 1899. That is OLE Automation day zero.
        ' The date is two bytes wide, ending where QTY_AMOUNT starts at 0x8A.
        Try : grn.POSTED_DATE = Sage50FileLayout.ReadDate(buf, &H88) : Catch : grn.POSTED_DATE = #12/30/1899# : End Try
        ' The quantities are consecutive doubles: QTY_AMOUNT &H8A, QTY_ORDERED &H92,
        ' QTY_TO_DELIVER &H9A, QTY_RECEIVED &HA2 and QTY_BALANCE &HAA. The assignment order here
        ' does not follow the byte order.
        grn.QTY_AMOUNT = CDec(Sage50FileLayout.ReadDouble(buf, &H8A))
        grn.QTY_BALANCE = CDec(Sage50FileLayout.ReadDouble(buf, &HAA))
        grn.QTY_ORDERED = CDec(Sage50FileLayout.ReadDouble(buf, &H92))
        grn.QTY_RECEIVED = CDec(Sage50FileLayout.ReadDouble(buf, &HA2))
        grn.QTY_TO_DELIVER = CDec(Sage50FileLayout.ReadDouble(buf, &H9A))
        grn.STOCK_CODE = Sage50FileLayout.ReadCp1252String(buf, 23, 30).Trim
        grn.STOCK_DESC = Sage50FileLayout.ReadCp1252String(buf, 54, 60).Trim
        grn.SUPPLIER_GRN = Sage50FileLayout.ReadCp1252String(buf, &H73, 20).Trim
        ' The record dates are eight-byte values at &HCE and &HD6, with the same day-zero fallback
        ' as POSTED_DATE.
        Try : grn.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(buf, &HCE) : Catch : grn.RECORD_CREATE_DATE = #12/30/1899# : End Try
        Try : grn.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(buf, &HD6) : Catch : grn.RECORD_MODIFY_DATE = #12/30/1899# : End Try

        ' Builds a 23-character key from the order number padded to 7 digits, the goods number
        ' padded to 8 and ITEM_NO − 1 padded to 8. For ORDER_NO 42, GOODS_NO 3 and ITEM_NO 5 the
        ' result is "0000042" & "00000003" & "00000004". PadLeft never truncates, and ITEM_NO 0
        ' gives "000000-1".
        grn.REFERENCE = CType(grn.ORDER_NO, String).PadLeft(7, "0"c) & CType(grn.GOODS_NO, String).PadLeft(8, "0"c) & CType(grn.ITEM_NO - 1, String).PadLeft(8, "0"c)
        Return grn

    End Function

    Friend Function ReadHeader(ByVal accountRef As String, ByVal buf As Byte()) As HeaderData

        ' Reads a transaction header, then derives its type label, outstanding amounts and age.
        ' The account reference comes from the caller and is not validated here.
        Dim currentHeaderData As New HeaderData

        currentHeaderData.ACCOUNT_REF = accountRef
        ' The amounts are doubles converted with CDec: NET_AMOUNT &H98, TAX_AMOUNT &HA0,
        ' AMOUNT_PAID &HA8, then the foreign net, tax and paid amounts at &HB0, &HB8 and &HC0.
        currentHeaderData.AMOUNT_PAID = CDec(Sage50FileLayout.ReadDouble(buf, &HA8))
        currentHeaderData.BANK_CODE = Sage50FileLayout.ReadCp1252String(buf, 10, 8).Trim
        ' DATE (&H94) and POSTED_DATE (&H96) are adjacent two-byte dates. DATE_DUE is read
        ' separately at &HF1.
        currentHeaderData.DATE = Sage50FileLayout.ReadDate(buf, &H94)
        currentHeaderData.DATE_DUE = Sage50FileLayout.ReadDate(buf, &HF1)
        currentHeaderData.DELETED_FLAG = Sage50FileLayout.ReadInt16(buf, &HEC)
        currentHeaderData.DETAILS = Sage50FileLayout.ReadCp1252String(buf, &H32, 60).Trim
        currentHeaderData.EURO_GROSS = CDec(Sage50FileLayout.ReadDouble(buf, &H141))
        ' FIRST_SPLIT, LAST_SPLIT and NO_OF_SPLIT are four-byte integers at &HCC, &HD0 and &HD4.
        currentHeaderData.FIRST_SPLIT = Sage50FileLayout.ReadInt32(buf, &HCC)
        currentHeaderData.FOREIGN_AMOUNT_PAID = CDec(Sage50FileLayout.ReadDouble(buf, &HC0))
        currentHeaderData.FOREIGN_GROSS = CDec(Sage50FileLayout.ReadDouble(buf, &H151))
        currentHeaderData.FOREIGN_NET_AMOUNT = CDec(Sage50FileLayout.ReadDouble(buf, &HB0))
        currentHeaderData.FOREIGN_RATE = CDec(Sage50FileLayout.ReadDouble(buf, &H159))
        currentHeaderData.FOREIGN_TAX_AMOUNT = CDec(Sage50FileLayout.ReadDouble(buf, &HB8))
        currentHeaderData.INV_REF = Sage50FileLayout.ReadCp1252String(buf, &H13, 30).Trim
        currentHeaderData.ISP_REFERENCE = Sage50FileLayout.ReadInt32(buf, &H2D8)
        currentHeaderData.LAST_SPLIT = Sage50FileLayout.ReadInt32(buf, &HD0)
        currentHeaderData.NET_AMOUNT = CDec(Sage50FileLayout.ReadDouble(buf, &H98))
        ' The next and previous links for the account chain (&HD8, &HDC) and the bank chain (&HE0,
        ' &HE4) are stored as raw integers and not followed here.
        currentHeaderData.NEXT_ACCOUNT = Sage50FileLayout.ReadInt32(buf, &HD8)
        currentHeaderData.NEXT_BANK = Sage50FileLayout.ReadInt32(buf, &HE0)
        currentHeaderData.NO_OF_SPLIT = Sage50FileLayout.ReadInt32(buf, &HD4)
        ' CUShort of a negative Int16 raises OverflowException when integer overflow checks are
        ' on, which is the Visual Basic default. A stored −1 would therefore stop the read.
        currentHeaderData.PAID_FLAG = CUShort(Sage50FileLayout.ReadInt16(buf, &H71))
        currentHeaderData.POSTED_DATE = Sage50FileLayout.ReadDate(buf, &H96)
        currentHeaderData.PREV_ACCOUNT = Sage50FileLayout.ReadInt32(buf, &HDC)
        currentHeaderData.PREV_BANK = Sage50FileLayout.ReadInt32(buf, &HE4)
        ' Unlike the Try-wrapped record dates in other readers, this read has no fallback. An
        ' exception from ReadOADate at byte 961 propagates out of ReadHeader.
        currentHeaderData.RECORD_MODIFY_DATE = CType(Sage50FileLayout.ReadOADate(buf, 961), Date)
        currentHeaderData.TAX_AMOUNT = CDec(Sage50FileLayout.ReadDouble(buf, &HA0))
        currentHeaderData.UNIQUE_REF = Sage50FileLayout.ReadInt32(buf, &HC8)
        ' username is 32 bytes at 115, after PAID_FLAG's two bytes at &H71 (113).
        currentHeaderData.username = Sage50FileLayout.ReadCp1252String(buf, 115, 32).Trim

        ' The first byte is the transaction type. HeaderData.sdoIntegerToType turns it into a
        ' label whose type and name are copied out; the same call is used by ReadSplit,
        ' ReadHistory and ReadTimeEntry.
        currentHeaderData.typeAsSdoInteger = buf(0)
        Dim tmp As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(currentHeaderData.typeAsSdoInteger)
        currentHeaderData.type = tmp.type
        currentHeaderData.typeName = tmp.name

        ' Outstanding is net plus tax minus paid. For example, 100 + 20 − 50 = 70, a fully paid
        ' 120 gives 0, and an overpayment gives a negative figure. The foreign line applies the
        ' same formula to the foreign amounts.
        currentHeaderData.outstandingAmount = currentHeaderData.NET_AMOUNT + currentHeaderData.TAX_AMOUNT - currentHeaderData.AMOUNT_PAID
        currentHeaderData.outstandingAmountForeign = currentHeaderData.FOREIGN_NET_AMOUNT + currentHeaderData.FOREIGN_TAX_AMOUNT - currentHeaderData.FOREIGN_AMOUNT_PAID
        ' TotalDays includes the time of day of Date.Now, and CInt rounds half to even. Ten days
        ' and 18 hours gives 10.75, which becomes 11, while exactly 10.5 becomes 10. A header
        ' dated in the future gives a negative count.
        currentHeaderData.numberOfDaysOutstanding = CInt((Date.Now - currentHeaderData.DATE).TotalDays)

        Return currentHeaderData

    End Function

    Friend Function ReadSalesInvoice(ByVal invoiceNumber As Integer, ByVal buf As [Byte](), ByVal skipLineItems As Boolean) As SalesInvoiceFunctions.Invoice

        ' Reads a sales invoice header. The same header layout is used by ReadPurchaseOrder and
        ' ReadSalesOrder, which read address, analysis, carriage, note and total fields at
        ' identical offsets. Line items are loaded last unless skipLineItems is True.
        Dim invoice As New SalesInvoiceFunctions.Invoice

        ' The caller's number is kept twice, as a string in INVOICE_NUMBER and as an integer in
        ' INVOICE_NUMBER_FOR_INVOICES. Neither value is read from the buffer.
        invoice.INVOICE_NUMBER = CType(invoiceNumber, String)
        invoice.INVOICE_NUMBER_FOR_INVOICES = invoiceNumber
        invoice.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(buf, 4, 8).Trim
        ' Invoice address lines start at &H4A and step by &H3D. Delivery lines start at &H1B8 with
        ' the same stride, after DELIVERY_NAME at &H17B.
        invoice.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(buf, &H4A, 60).Trim
        invoice.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(buf, &H87, 60).Trim
        invoice.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(buf, &HC4, 60).Trim
        invoice.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(buf, &H101, 60).Trim
        invoice.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(buf, &H13E, 60).Trim
        invoice.AMOUNT_PREPAID = CDec(Sage50FileLayout.ReadDouble(buf, &H4FD))
        invoice.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(buf, &H797, &H1E).Trim
        invoice.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(buf, &H7B6, &H1E).Trim
        invoice.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(buf, &H7D5, &H1E).Trim
        invoice.BANK_CODE = Sage50FileLayout.ReadCp1252String(buf, &H493, 8).Trim
        invoice.BASE_AMOUNT_PAID = CDec(Sage50FileLayout.ReadDouble(buf, &H535))
        invoice.BASE_CARR_NET = CDec(Sage50FileLayout.ReadDouble(buf, &H53D))
        invoice.BASE_CARR_TAX = CDec(Sage50FileLayout.ReadDouble(buf, &H545))
        ' The decimal offsets mix with hex ones: 1785 is &H6F9, 1293 (CARR_TAX) is &H50D, 1420
        ' (CURRENCYID) is &H58C, and 1422 and 1430 (the euro fields) are &H58E and &H596.
        invoice.BASE_NETVALUE_DISCOUNT = CDec(Sage50FileLayout.ReadDouble(buf, 1785))
        invoice.BASE_SETT_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(buf, &H52D))
        ' BASE_TOT_NET &H51D, BASE_TOT_TAX &H525, BASE_SETT_DISC_RATE &H52D, BASE_AMOUNT_PAID
        ' &H535, then BASE_CARR_NET and BASE_CARR_TAX at &H53D and &H545 form one run of
        ' consecutive doubles.
        invoice.BASE_TOT_NET = CDec(Sage50FileLayout.ReadDouble(buf, &H51D))
        invoice.BASE_TOT_TAX = CDec(Sage50FileLayout.ReadDouble(buf, &H525))
        invoice.CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(buf, &H55D)
        invoice.CARR_NET = CDec(Sage50FileLayout.ReadDouble(buf, &H505))
        invoice.CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(buf, &H48A, 8).Trim
        invoice.CARR_TAX = CDec(Sage50FileLayout.ReadDouble(buf, 1293))
        invoice.CARR_TAX_CODE = Sage50FileLayout.ReadInt16(buf, &H55B)
        invoice.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(buf, &H2E9, &H1E).Trim
        invoice.CURRENCYID = buf(1420)
        invoice.CUST_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(buf, &H515))
        invoice.CUST_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(buf, &H358, &H3C).Trim
        invoice.CUST_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(buf, &H395, &H1E).Trim
        invoice.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(buf, &H1B8, &H3C).Trim
        invoice.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(buf, &H1F5, &H3C).Trim
        invoice.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(buf, &H232, &H3C).Trim
        invoice.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(buf, &H26F, &H3C).Trim
        invoice.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(buf, &H2AC, &H3C).Trim
        invoice.DELETED_FLAG = Sage50FileLayout.ReadInt16(buf, &H5B2)
        invoice.DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(buf, &H17B, &H3C).Trim
        invoice.DISCOUNT_COMMENT1 = Sage50FileLayout.ReadCp1252String(buf, &H67F, &H3C).Trim
        invoice.DISCOUNT_COMMENT2 = Sage50FileLayout.ReadCp1252String(buf, &H6BC, &H3C).Trim
        invoice.DISCOUNT_TYPE = buf(&H4E3)
        ' EURO_GROSS, EURO_RATE, FOREIGN_GROSS (&H59E) and FOREIGN_RATE (&H5A6) are four
        ' consecutive doubles starting at 1422.
        invoice.EURO_GROSS = CDec(Sage50FileLayout.ReadDouble(buf, 1422))
        invoice.EURO_RATE = CDec(Sage50FileLayout.ReadDouble(buf, 1430))
        invoice.EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(buf, &H5AE)
        invoice.FIRST_ITEM = Sage50FileLayout.ReadInt32(buf, &H567)
        invoice.FOREIGN_GROSS = CDec(Sage50FileLayout.ReadDouble(buf, &H59E))
        invoice.FOREIGN_RATE = CDec(Sage50FileLayout.ReadDouble(buf, &H5A6))
        invoice.GDN_NUMBER = Sage50FileLayout.ReadInt32(buf, &H793)
        invoice.GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(buf, &H561)
        ' INVOICE_DATE is the two-byte date at &H555. SETTLEMENT_DUE_DAYS starts right after it at
        ' &H557.
        invoice.INVOICE_DATE = Sage50FileLayout.ReadDate(buf, &H555)
        invoice.INTRASTAT_STATUS = Sage50FileLayout.ReadInt16(buf, &H92E)
        invoice.INVOICE_TYPE_CODE = buf(&H4E2)
        invoice.ITEMS_NET = CDec(Sage50FileLayout.ReadDouble(buf, &H4E5))
        invoice.ITEMS_TAX = CDec(Sage50FileLayout.ReadDouble(buf, &H4ED))
        invoice.LAST_NETVALUE_DISCOUNT = CDec(Sage50FileLayout.ReadDouble(buf, &H602))
        invoice.NAME = Sage50FileLayout.ReadCp1252String(buf, 13, &H3C).Trim
        invoice.NETVALUE_DESCRIPTION = Sage50FileLayout.ReadCp1252String(buf, &H642, &H3C).Trim
        invoice.NETVALUE_DISCOUNT = CDec(Sage50FileLayout.ReadDouble(buf, &H632))
        invoice.NETVALUE_DISCOUNT_PERCENT = CDec(Sage50FileLayout.ReadDouble(buf, &H63A))
        invoice.NOTES_1 = Sage50FileLayout.ReadCp1252String(buf, &H3B4, &H3C).Trim
        invoice.NOTES_2 = Sage50FileLayout.ReadCp1252String(buf, &H3F1, &H3C).Trim
        invoice.NOTES_3 = Sage50FileLayout.ReadCp1252String(buf, &H42E, &H3C).Trim
        invoice.ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(buf, &H313, 7).Trim
        invoice.PAYMENT_DUE_DATE = Sage50FileLayout.ReadDate(buf, &H7F4)
        invoice.PAYMENT_REF = Sage50FileLayout.ReadCp1252String(buf, &H46B, &H1E).Trim
        invoice.PAYMENT_TAX_CODE = Sage50FileLayout.ReadInt16(buf, &H5F6)
        invoice.PAYMENT_TYPE = buf(&H4E4)
        ' PRINTED_CODE, POSTED_CODE and STATUS are single bytes at &H92B, &H92C and &H92D.
        ' INTRASTAT_STATUS starts at &H92E.
        invoice.POSTED_CODE = buf(&H92C)
        invoice.PRINTED_CODE = buf(&H92B)
        ' Both record dates fall back to day zero on any failure, so a damaged timestamp never
        ' blocks loading the invoice.
        Try : invoice.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(buf, &H940) : Catch : invoice.RECORD_CREATE_DATE = #12/30/1899# : End Try
        Try : invoice.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(buf, &H948) : Catch : invoice.RECORD_MODIFY_DATE = #12/30/1899# : End Try
        invoice.SEND_VIA_EMAIL = buf(&H626)
        invoice.SETTLEMENT_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(buf, &H4F5))
        invoice.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(buf, &H557)
        invoice.STATUS = buf(&H92D)
        invoice.TAKEN_BY = Sage50FileLayout.ReadCp1252String(buf, &H31B, 60).Trim
        invoice.UNALLOCATED_NETVALUE_DISCOUNT = CDec(Sage50FileLayout.ReadDouble(buf, &H5FA))

        ' Runs only after every header field is assigned, so the loader receives a fully filled
        ' invoice. Passing skipLineItems True leaves lineItems at its default, which is useful for
        ' list views that only need headers.
        If Not skipLineItems Then invoice.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(invoice, Nothing)

        Return invoice
    End Function

    Friend Function ReadLineItem(ByVal buf As Byte(), ByVal documentType As LedgerDocumentFunctions.SageDocumentType) As LineItemFunctions.LineItem

        ' Reads one line of a ledger document. The document type decides two of the fields, and a
        ' service-item text lookup plus a rounded gross amount are added at the end.
        Dim lineItem As New LineItemFunctions.LineItem

        ' Assigned before any buffer read, because the documentType tests further down read it
        ' from the parameter, and callers may inspect this field.
        lineItem.documentType = documentType

        lineItem.ADD_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(buf, &H15C))
        lineItem.BASE_FULL_NET = CDec(Sage50FileLayout.ReadDouble(buf, &H164))
        lineItem.BASE_NET = CDec(Sage50FileLayout.ReadDouble(buf, &H16C))
        lineItem.BASE_NETVALUE_DISCOUNT = CDec(Sage50FileLayout.ReadDouble(buf, &H22C))
        lineItem.BASE_TAX = CDec(Sage50FileLayout.ReadDouble(buf, &H174))
        ' COMMENT_1 and COMMENT_2 are 60 bytes each at &H5C and &H99, one &H3D stride apart.
        ' DESCRIPTION is at &H1F, right after the 30-byte STOCK_CODE at 0.
        lineItem.COMMENT_1 = Sage50FileLayout.ReadCp1252String(buf, &H5C, &H3C).Trim
        lineItem.COMMENT_2 = Sage50FileLayout.ReadCp1252String(buf, &H99, &H3C).Trim
        lineItem.COST_CODE_ID = Sage50FileLayout.ReadInt32(buf, &H1FE)
        lineItem.DELIVERY_DATE = Sage50FileLayout.ReadDate(buf, &H11F)
        lineItem.DEPT_NUMBER = Sage50FileLayout.ReadInt16(buf, &H186)
        lineItem.DESCRIPTION = Sage50FileLayout.ReadCp1252String(buf, &H1F, &H3C).Trim
        ' DISCOUNT_RATE (&H10F) and DISCOUNT_AMOUNT (&H117) are consecutive doubles, following
        ' QTY_ORDER &HDF, QTY_ALLOCATED &HE7, QTY_DELIVERED &HEF, QTY_DESPATCH &HF7 and UNIT_PRICE
        ' &HFF.
        lineItem.DISCOUNT_AMOUNT = CDec(Sage50FileLayout.ReadDouble(buf, &H117))
        lineItem.DISCOUNT_RATE = CDec(Sage50FileLayout.ReadDouble(buf, &H10F))
        lineItem.DUE_DATE = Sage50FileLayout.ReadDate(buf, &H21A)
        lineItem.EXT_ORDER_LINE_REF = Sage50FileLayout.ReadInt32(buf, &H1F6)
        lineItem.EXT_ORDER_REF = Sage50FileLayout.ReadCp1252String(buf, &H1D7, &H1E).Trim
        lineItem.FULL_NET_AMOUNT = CDec(Sage50FileLayout.ReadDouble(buf, &H144))
        lineItem.FUND_NUMBER = Sage50FileLayout.ReadInt32(buf, &H216)
        lineItem.INVOICE_NUMBER = Sage50FileLayout.ReadInt32(buf, &H131)
        ' Compares with the enumeration value 0. Only that document type reads the unsigned flag
        ' at &H240; every other type leaves IS_NEGATIVE_LINE at its default.
        If documentType = 0 Then lineItem.IS_NEGATIVE_LINE = Sage50FileLayout.ReadUInt16(buf, &H240)
        lineItem.ITEM_NUMBER = Sage50FileLayout.ReadInt16(buf, &H135)
        lineItem.ITEMID = Sage50FileLayout.ReadInt32(buf, &H21C)
        lineItem.JOB_REFERENCE = Sage50FileLayout.ReadCp1252String(buf, &H192, &H3C).Trim
        ' NET_AMOUNT (&H14C) and TAX_AMOUNT (&H154) are the two values used for grossAmount below.
        ' FULL_NET_AMOUNT at &H144 is a separate field.
        lineItem.NET_AMOUNT = CDec(Sage50FileLayout.ReadDouble(buf, &H14C))
        lineItem.NETVALUE_DISCOUNT = CDec(Sage50FileLayout.ReadDouble(buf, &H220))
        ' NEXT_ITEM and PREV_ITEM are four-byte links at &H18E and &H18A, stored for the caller to
        ' follow.
        lineItem.NEXT_ITEM = Sage50FileLayout.ReadInt32(buf, &H18E)
        lineItem.NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(buf, &H17C, 8).Trim
        ' OFFSET drives the service-item lookup below. Zero or negative values skip it.
        lineItem.OFFSET = Sage50FileLayout.ReadInt32(buf, &H138)
        lineItem.PREV_ITEM = Sage50FileLayout.ReadInt32(buf, &H18A)
        lineItem.PROJECT_ID = Sage50FileLayout.ReadInt32(buf, &H1FA)
        lineItem.QTY_ALLOCATED = CDec(Sage50FileLayout.ReadDouble(buf, &HE7))
        lineItem.QTY_DELIVERED = CDec(Sage50FileLayout.ReadDouble(buf, &HEF))
        lineItem.QTY_DESPATCH = CDec(Sage50FileLayout.ReadDouble(buf, &HF7))
        lineItem.QTY_INTRASTAT_CONFIRMED = CDec(Sage50FileLayout.ReadDouble(buf, &H121))
        ' Only purchase-order lines read QTY_INVOICED at &H1CF. Lines of any other document type
        ' keep its default.
        If documentType = LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER Then lineItem.QTY_INVOICED = CDec(Sage50FileLayout.ReadDouble(buf, &H1CF))
        lineItem.QTY_ORDER = CDec(Sage50FileLayout.ReadDouble(buf, &HDF))
        lineItem.SERVICE_FLAG = buf(&H137)
        lineItem.SERVICE_ITEM_LINES = Sage50FileLayout.ReadInt32(buf, &H11F)
        lineItem.STOCK_CODE = Sage50FileLayout.ReadCp1252String(buf, 0, &H1E).Trim
        lineItem.TAX_AMOUNT = CDec(Sage50FileLayout.ReadDouble(buf, &H154))
        lineItem.TAX_CODE = Sage50FileLayout.ReadInt16(buf, &H188)
        lineItem.TAX_FLAG = buf(&H185)
        lineItem.TAX_RATE = CDec(Sage50FileLayout.ReadDouble(buf, &H13C))
        lineItem.UNIT_OF_SALE = Sage50FileLayout.ReadCp1252String(buf, &HD6, 8).Trim
        lineItem.UNIT_PRICE = CDec(Sage50FileLayout.ReadDouble(buf, &HFF))

        ' additional derived values
        If lineItem.OFFSET > 0 Then
            ' pull description for our Sage service item if the side-linked dimension is populated
            lineItem.serviceItemText = LineItemFunctions.LineItem.getServiceItemText(lineItem.OFFSET)
        End If
        ' Net plus tax, rounded to 2 places half to even. For example, 10.005 + 2.001 = 12.006
        ' gives 12.01, and 12.345 gives 12.34.
        lineItem.grossAmount = Math.Round(lineItem.NET_AMOUNT + lineItem.TAX_AMOUNT, 2)

        ' Marks the line as loaded from the data file, as opposed to one built in memory.
        lineItem.existsInAccounts = True
        Return lineItem

    End Function

    Friend Function ReadNominal(ByVal buf As Byte(), ByVal accountRef As String, ByVal connectionMode As ZenneRo.Constants.ConnectionMode) As NominalFunctions.NominalCode

        ' The caller's account reference is checked first. The stored reference is then taken from
        ' the buffer, and the rest of the nominal record is mapped, including bank details when
        ' the account type is bank.
        Dim nominalCode As New NominalFunctions.NominalCode

        nominalCode.ACCOUNT_REF = accountRef

        ' The rejection test applies to the caller's accountRef. The next line replaces
        ' ACCOUNT_REF with the buffer's own 8-byte key, so the returned reference is always the
        ' one in the record.
        If nominalCode.ACCOUNT_REF.Contains(Chr(255)) Or nominalCode.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then Throw New InvalidRecordException(StringTable.GetString(-54333386))

        nominalCode.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(buf, 0, 8).Trim
        ' The raw byte at 91 is cast to NominalAccountType without a range check. Values with no
        ' named member are kept as plain numbers.
        nominalCode.ACCOUNT_TYPE = CType(buf(91), NominalFunctions.NominalAccountType)
        ' BALANCE, BALANCE_BF, twelve months and BALANCE_FUTURE are 15 consecutive doubles from
        ' &H40F to &H47F. Month k is at &H41F + 8 × (k − 1).
        nominalCode.BALANCE = CDec(Sage50FileLayout.ReadDouble(buf, &H40F))
        nominalCode.BALANCE_BF = CDec(Sage50FileLayout.ReadDouble(buf, &H417))
        nominalCode.BALANCE_MTH1 = CDec(Sage50FileLayout.ReadDouble(buf, &H41F))
        nominalCode.BALANCE_MTH2 = CDec(Sage50FileLayout.ReadDouble(buf, &H427))
        nominalCode.BALANCE_MTH3 = CDec(Sage50FileLayout.ReadDouble(buf, &H42F))
        nominalCode.BALANCE_MTH4 = CDec(Sage50FileLayout.ReadDouble(buf, &H437))
        nominalCode.BALANCE_MTH5 = CDec(Sage50FileLayout.ReadDouble(buf, &H43F))
        nominalCode.BALANCE_MTH6 = CDec(Sage50FileLayout.ReadDouble(buf, &H447))
        nominalCode.BALANCE_MTH7 = CDec(Sage50FileLayout.ReadDouble(buf, &H44F))
        nominalCode.BALANCE_MTH8 = CDec(Sage50FileLayout.ReadDouble(buf, &H457))
        nominalCode.BALANCE_MTH9 = CDec(Sage50FileLayout.ReadDouble(buf, &H45F))
        nominalCode.BALANCE_MTH10 = CDec(Sage50FileLayout.ReadDouble(buf, &H467))
        nominalCode.BALANCE_MTH11 = CDec(Sage50FileLayout.ReadDouble(buf, &H46F))
        nominalCode.BALANCE_MTH12 = CDec(Sage50FileLayout.ReadDouble(buf, &H477))
        nominalCode.BALANCE_FUTURE = CDec(Sage50FileLayout.ReadDouble(buf, &H47F))

        ' The credit block (brought-forward value, twelve months, future) follows directly at
        ' &H487 to &H4EF. It is 14 doubles, or 112 bytes.
        nominalCode.CREDIT_BF = CDec(Sage50FileLayout.ReadDouble(buf, &H487))
        nominalCode.CREDIT_MTH1 = CDec(Sage50FileLayout.ReadDouble(buf, &H48F))
        nominalCode.CREDIT_MTH2 = CDec(Sage50FileLayout.ReadDouble(buf, &H497))
        nominalCode.CREDIT_MTH3 = CDec(Sage50FileLayout.ReadDouble(buf, &H49F))
        nominalCode.CREDIT_MTH4 = CDec(Sage50FileLayout.ReadDouble(buf, &H4A7))
        nominalCode.CREDIT_MTH5 = CDec(Sage50FileLayout.ReadDouble(buf, &H4AF))
        nominalCode.CREDIT_MTH6 = CDec(Sage50FileLayout.ReadDouble(buf, &H4B7))
        nominalCode.CREDIT_MTH7 = CDec(Sage50FileLayout.ReadDouble(buf, &H4BF))
        nominalCode.CREDIT_MTH8 = CDec(Sage50FileLayout.ReadDouble(buf, &H4C7))
        nominalCode.CREDIT_MTH9 = CDec(Sage50FileLayout.ReadDouble(buf, &H4CF))
        nominalCode.CREDIT_MTH10 = CDec(Sage50FileLayout.ReadDouble(buf, &H4D7))
        nominalCode.CREDIT_MTH11 = CDec(Sage50FileLayout.ReadDouble(buf, &H4DF))
        nominalCode.CREDIT_MTH12 = CDec(Sage50FileLayout.ReadDouble(buf, &H4E7))
        nominalCode.CREDIT_FUTURE = CDec(Sage50FileLayout.ReadDouble(buf, &H4EF))

        ' The debit block repeats that shape from &H4F7 to &H55F, ending just before NO_OF_SPLIT
        ' at &H567.
        nominalCode.DEBIT_BF = CDec(Sage50FileLayout.ReadDouble(buf, &H4F7))
        nominalCode.DEBIT_MTH1 = CDec(Sage50FileLayout.ReadDouble(buf, &H4FF))
        nominalCode.DEBIT_MTH2 = CDec(Sage50FileLayout.ReadDouble(buf, &H507))
        nominalCode.DEBIT_MTH3 = CDec(Sage50FileLayout.ReadDouble(buf, &H50F))
        nominalCode.DEBIT_MTH4 = CDec(Sage50FileLayout.ReadDouble(buf, &H517))
        nominalCode.DEBIT_MTH5 = CDec(Sage50FileLayout.ReadDouble(buf, &H51F))
        nominalCode.DEBIT_MTH6 = CDec(Sage50FileLayout.ReadDouble(buf, &H527))
        nominalCode.DEBIT_MTH7 = CDec(Sage50FileLayout.ReadDouble(buf, &H52F))
        nominalCode.DEBIT_MTH8 = CDec(Sage50FileLayout.ReadDouble(buf, &H537))
        nominalCode.DEBIT_MTH9 = CDec(Sage50FileLayout.ReadDouble(buf, &H53F))
        nominalCode.DEBIT_MTH10 = CDec(Sage50FileLayout.ReadDouble(buf, &H547))
        nominalCode.DEBIT_MTH11 = CDec(Sage50FileLayout.ReadDouble(buf, &H54F))
        nominalCode.DEBIT_MTH12 = CDec(Sage50FileLayout.ReadDouble(buf, &H557))
        nominalCode.DEBIT_FUTURE = CDec(Sage50FileLayout.ReadDouble(buf, &H55F))

        ' NO_OF_SPLIT, FIRST_SPLIT and LAST_SPLIT are consecutive four-byte integers at &H567,
        ' &H56B and &H56F.
        nominalCode.NO_OF_SPLIT = Sage50FileLayout.ReadInt32(buf, &H567)

        ' prior year balances
        nominalCode.PRIOR_YR_MTH1 = CDec(Sage50FileLayout.ReadDouble(buf, &H5D))
        ' The five prior years are 60 consecutive doubles from &H5D, with year y and month m at
        ' &H5D + 8 × (12 × (y − 1) + m − 1). PRIOR_YR3_MTH1 is therefore at 93 + 192 = 285
        ' (&H11D).
        nominalCode.PRIOR_YR_MTH2 = CDec(Sage50FileLayout.ReadDouble(buf, &H65))
        nominalCode.PRIOR_YR_MTH3 = CDec(Sage50FileLayout.ReadDouble(buf, &H6D))
        nominalCode.PRIOR_YR_MTH4 = CDec(Sage50FileLayout.ReadDouble(buf, &H75))
        nominalCode.PRIOR_YR_MTH5 = CDec(Sage50FileLayout.ReadDouble(buf, &H7D))
        nominalCode.PRIOR_YR_MTH6 = CDec(Sage50FileLayout.ReadDouble(buf, &H85))
        nominalCode.PRIOR_YR_MTH7 = CDec(Sage50FileLayout.ReadDouble(buf, &H8D))
        nominalCode.PRIOR_YR_MTH8 = CDec(Sage50FileLayout.ReadDouble(buf, &H95))
        nominalCode.PRIOR_YR_MTH9 = CDec(Sage50FileLayout.ReadDouble(buf, &H9D))
        nominalCode.PRIOR_YR_MTH10 = CDec(Sage50FileLayout.ReadDouble(buf, &HA5))
        nominalCode.PRIOR_YR_MTH11 = CDec(Sage50FileLayout.ReadDouble(buf, &HAD))
        nominalCode.PRIOR_YR_MTH12 = CDec(Sage50FileLayout.ReadDouble(buf, &HB5))
        nominalCode.PRIOR_YR2_MTH1 = CDec(Sage50FileLayout.ReadDouble(buf, &HBD))
        nominalCode.PRIOR_YR2_MTH2 = CDec(Sage50FileLayout.ReadDouble(buf, &HC5))
        nominalCode.PRIOR_YR2_MTH3 = CDec(Sage50FileLayout.ReadDouble(buf, &HCD))
        nominalCode.PRIOR_YR2_MTH4 = CDec(Sage50FileLayout.ReadDouble(buf, &HD5))
        nominalCode.PRIOR_YR2_MTH5 = CDec(Sage50FileLayout.ReadDouble(buf, &HDD))
        nominalCode.PRIOR_YR2_MTH6 = CDec(Sage50FileLayout.ReadDouble(buf, &HE5))
        nominalCode.PRIOR_YR2_MTH7 = CDec(Sage50FileLayout.ReadDouble(buf, &HED))
        nominalCode.PRIOR_YR2_MTH8 = CDec(Sage50FileLayout.ReadDouble(buf, &HF5))
        nominalCode.PRIOR_YR2_MTH9 = CDec(Sage50FileLayout.ReadDouble(buf, &HFD))
        nominalCode.PRIOR_YR2_MTH10 = CDec(Sage50FileLayout.ReadDouble(buf, &H105))
        nominalCode.PRIOR_YR2_MTH11 = CDec(Sage50FileLayout.ReadDouble(buf, &H10D))
        nominalCode.PRIOR_YR2_MTH12 = CDec(Sage50FileLayout.ReadDouble(buf, &H115))
        nominalCode.PRIOR_YR3_MTH1 = CDec(Sage50FileLayout.ReadDouble(buf, &H11D))
        nominalCode.PRIOR_YR3_MTH2 = CDec(Sage50FileLayout.ReadDouble(buf, &H125))
        nominalCode.PRIOR_YR3_MTH3 = CDec(Sage50FileLayout.ReadDouble(buf, &H12D))
        nominalCode.PRIOR_YR3_MTH4 = CDec(Sage50FileLayout.ReadDouble(buf, &H135))
        nominalCode.PRIOR_YR3_MTH5 = CDec(Sage50FileLayout.ReadDouble(buf, &H13D))
        nominalCode.PRIOR_YR3_MTH6 = CDec(Sage50FileLayout.ReadDouble(buf, &H145))
        nominalCode.PRIOR_YR3_MTH7 = CDec(Sage50FileLayout.ReadDouble(buf, &H14D))
        nominalCode.PRIOR_YR3_MTH8 = CDec(Sage50FileLayout.ReadDouble(buf, &H155))
        nominalCode.PRIOR_YR3_MTH9 = CDec(Sage50FileLayout.ReadDouble(buf, &H15D))
        nominalCode.PRIOR_YR3_MTH10 = CDec(Sage50FileLayout.ReadDouble(buf, &H165))
        nominalCode.PRIOR_YR3_MTH11 = CDec(Sage50FileLayout.ReadDouble(buf, &H16D))
        nominalCode.PRIOR_YR3_MTH12 = CDec(Sage50FileLayout.ReadDouble(buf, &H175))
        nominalCode.PRIOR_YR4_MTH1 = CDec(Sage50FileLayout.ReadDouble(buf, &H17D))
        nominalCode.PRIOR_YR4_MTH2 = CDec(Sage50FileLayout.ReadDouble(buf, &H185))
        nominalCode.PRIOR_YR4_MTH3 = CDec(Sage50FileLayout.ReadDouble(buf, &H18D))
        nominalCode.PRIOR_YR4_MTH4 = CDec(Sage50FileLayout.ReadDouble(buf, &H195))
        nominalCode.PRIOR_YR4_MTH5 = CDec(Sage50FileLayout.ReadDouble(buf, &H19D))
        nominalCode.PRIOR_YR4_MTH6 = CDec(Sage50FileLayout.ReadDouble(buf, &H1A5))
        nominalCode.PRIOR_YR4_MTH7 = CDec(Sage50FileLayout.ReadDouble(buf, &H1AD))
        nominalCode.PRIOR_YR4_MTH8 = CDec(Sage50FileLayout.ReadDouble(buf, &H1B5))
        nominalCode.PRIOR_YR4_MTH9 = CDec(Sage50FileLayout.ReadDouble(buf, &H1BD))
        nominalCode.PRIOR_YR4_MTH10 = CDec(Sage50FileLayout.ReadDouble(buf, &H1C5))
        nominalCode.PRIOR_YR4_MTH11 = CDec(Sage50FileLayout.ReadDouble(buf, &H1CD))
        nominalCode.PRIOR_YR4_MTH12 = CDec(Sage50FileLayout.ReadDouble(buf, &H1D5))
        nominalCode.PRIOR_YR5_MTH1 = CDec(Sage50FileLayout.ReadDouble(buf, &H1DD))
        nominalCode.PRIOR_YR5_MTH2 = CDec(Sage50FileLayout.ReadDouble(buf, &H1E5))
        nominalCode.PRIOR_YR5_MTH3 = CDec(Sage50FileLayout.ReadDouble(buf, &H1ED))
        nominalCode.PRIOR_YR5_MTH4 = CDec(Sage50FileLayout.ReadDouble(buf, &H1F5))
        nominalCode.PRIOR_YR5_MTH5 = CDec(Sage50FileLayout.ReadDouble(buf, &H1FD))
        nominalCode.PRIOR_YR5_MTH6 = CDec(Sage50FileLayout.ReadDouble(buf, &H205))
        nominalCode.PRIOR_YR5_MTH7 = CDec(Sage50FileLayout.ReadDouble(buf, &H20D))
        nominalCode.PRIOR_YR5_MTH8 = CDec(Sage50FileLayout.ReadDouble(buf, &H215))
        nominalCode.PRIOR_YR5_MTH9 = CDec(Sage50FileLayout.ReadDouble(buf, &H21D))
        nominalCode.PRIOR_YR5_MTH10 = CDec(Sage50FileLayout.ReadDouble(buf, &H225))
        nominalCode.PRIOR_YR5_MTH11 = CDec(Sage50FileLayout.ReadDouble(buf, &H22D))
        nominalCode.PRIOR_YR5_MTH12 = CDec(Sage50FileLayout.ReadDouble(buf, &H235))

        ' budgets
        nominalCode.BUDGET_MTH1 = CDec(Sage50FileLayout.ReadDouble(buf, &H23D))
        ' The twelve budget months follow the prior years directly, from &H23D to &H295 in steps
        ' of 8.
        nominalCode.BUDGET_MTH2 = CDec(Sage50FileLayout.ReadDouble(buf, &H245))
        nominalCode.BUDGET_MTH3 = CDec(Sage50FileLayout.ReadDouble(buf, &H24D))
        nominalCode.BUDGET_MTH4 = CDec(Sage50FileLayout.ReadDouble(buf, &H255))
        nominalCode.BUDGET_MTH5 = CDec(Sage50FileLayout.ReadDouble(buf, &H25D))
        nominalCode.BUDGET_MTH6 = CDec(Sage50FileLayout.ReadDouble(buf, &H265))
        nominalCode.BUDGET_MTH7 = CDec(Sage50FileLayout.ReadDouble(buf, &H26D))
        nominalCode.BUDGET_MTH8 = CDec(Sage50FileLayout.ReadDouble(buf, &H275))
        nominalCode.BUDGET_MTH9 = CDec(Sage50FileLayout.ReadDouble(buf, &H27D))
        nominalCode.BUDGET_MTH10 = CDec(Sage50FileLayout.ReadDouble(buf, &H285))
        nominalCode.BUDGET_MTH11 = CDec(Sage50FileLayout.ReadDouble(buf, &H28D))
        nominalCode.BUDGET_MTH12 = CDec(Sage50FileLayout.ReadDouble(buf, &H295))

        nominalCode.FIRST_SPLIT = Sage50FileLayout.ReadInt32(buf, &H56B)
        nominalCode.LAST_SPLIT = Sage50FileLayout.ReadInt32(buf, &H56F)
        nominalCode.NAME = Sage50FileLayout.ReadCp1252String(buf, 9, 60).Trim
        ' INACTIVE_FLAG is a raw byte at &H30B, copied into new_INACTIVE_FLAG below.
        nominalCode.INACTIVE_FLAG = buf(&H30B)

        ' Only bank-type accounts trigger the extra lookup, and it uses the buffer's key and the
        ' caller's connectionMode. This is the only use of connectionMode, and it makes reading a
        ' bank nominal more expensive than reading others.
        If nominalCode.ACCOUNT_TYPE = NominalFunctions.NominalAccountType.sdoTypeBank Then _
            nominalCode.bankRecord = BankFunctions.BankCode.findByAccountRef(nominalCode.ACCOUNT_REF, connectionMode, True)

        '------------------------------------------------------
        '   Populate supportive properties
        '------------------------------------------------------
        nominalCode.new_ACCOUNT_REF = nominalCode.ACCOUNT_REF
        ' The new_ copies start equal to the loaded values, mirroring ReadCustomer and
        ' ReadSupplier.
        nominalCode.new_NAME = nominalCode.NAME
        nominalCode.new_INACTIVE_FLAG = nominalCode.INACTIVE_FLAG

        Return nominalCode

    End Function

    Friend Function ReadPrice(ByVal buf As Byte(), ByVal reference As String) As Price

        ' The caller's reference is validated before any buffer read. The enum fields are then
        ' cast from raw bytes without a range check.
        Dim price As New Price

        price.reference = reference
        If price.reference.Contains(Chr(255)) Or price.reference.Equals(StringTable.GetString(-54304482)) Then Throw New InvalidRecordException(StringTable.GetString(-54333386))

        ' discountType, rounderMethod (&H65), rounderDirection (&H66) and type (byte 40) are
        ' single bytes cast directly to their enumerations.
        price.discountType = CType(buf(&H51), ZenneRo.Price.DiscountAppType)
        price.extRef = Sage50FileLayout.ReadCp1252String(buf, &H29, 8).Trim
        ' value (&H55), storedPrice (&H5D), rounderMultipleOf (&H67) and rounderAdjustment (&H6F)
        ' are doubles. The two rounder values sit on either side of the rounder method and
        ' direction bytes.
        price.rounderAdjustment = CDec(Sage50FileLayout.ReadDouble(buf, &H6F))
        price.rounderDirection = CType(buf(&H66), PriceFunctions.RounderDirection)
        price.rounderMethod = CType(buf(&H65), PriceFunctions.RounderMethod)
        price.rounderMultipleOf = CDec(Sage50FileLayout.ReadDouble(buf, &H67))
        price.stockCode = Sage50FileLayout.ReadCp1252String(buf, &H32, &H1E).Trim
        price.storedPrice = CDec(Sage50FileLayout.ReadDouble(buf, &H5D))
        price.type = CType(buf(40), PriceFunctions.PriceListType)
        price.value = CDec(Sage50FileLayout.ReadDouble(buf, &H55))

        Return price

    End Function

    Friend Function ReadPriceList(ByVal buf As Byte(), ByVal reference As String) As PriceList

        ' The caller's reference is validated the same way as in ReadPrice. Only four fields are
        ' read.
        Dim priceList As New PriceList
        priceList.reference = reference
        If priceList.reference.Contains(Chr(255)) Or priceList.reference.Equals(StringTable.GetString(-54304482)) Then Throw New InvalidRecordException(StringTable.GetString(-54333386))

        priceList.currency = buf(71)
        ' Only a byte exactly equal to 1 counts as True. A stored 2 or 255 gives False.
        priceList.hasStaticPrices = (buf(72) = 1)
        priceList.name = Sage50FileLayout.ReadCp1252String(buf, 10, 60).Trim()
        priceList.type = CType(buf(0), PriceFunctions.PriceListType)

        Return priceList

    End Function

    Friend Function ReadProduct(ByVal buf As [Byte](), ByVal stockCode As String) As ProductFunctions.ProductCode

        ' The caller's stock code is checked, then flat fields, up to 50 bill-of-material
        ' components and five discount tables are read, and the method ends with the usual new_
        ' copies.
        Dim productCode As New ProductFunctions.ProductCode

        productCode.STOCK_CODE = stockCode
        ' Same shape of check as the account readers, but compared against a different
        ' string-table value.
        If productCode.STOCK_CODE.Contains(Chr(255)) Or productCode.STOCK_CODE.Equals(StringTable.GetString(-54524460)) Then Throw New InvalidRecordException(StringTable.GetString(-54333386))

        productCode.ASSEMBLY_LEVEL = Sage50FileLayout.ReadInt16(buf, &HF23)
        productCode.AVERAGE_COST_PRICE = CDec(Sage50FileLayout.ReadDouble(buf, &H1610))
        productCode.CUSTOM_1 = Sage50FileLayout.ReadCp1252String(buf, &H1035, &H3C).Trim
        productCode.CUSTOM_2 = Sage50FileLayout.ReadCp1252String(buf, &H1072, &H3C).Trim
        productCode.CUSTOM_3 = Sage50FileLayout.ReadCp1252String(buf, &H10AF, &H3C).Trim
        productCode.DEPT_NUMBER = Sage50FileLayout.ReadInt16(buf, &HF1F)
        productCode.DESCRIPTION = Sage50FileLayout.ReadCp1252String(buf, &H1F, &H3C).Trim
        productCode.INACTIVE_FLAG = buf(&H158A)
        ' The raw byte becomes its decimal text, so a stored 1 is kept as "1".
        productCode.ITEM_TYPE = CType(buf(&HF1E), String)
        productCode.LINK_LEVEL = Sage50FileLayout.ReadInt16(buf, &HF25)
        productCode.LAST_PURCHASE_PRICE = CDec(Sage50FileLayout.ReadDouble(buf, 5648))
        productCode.LOCATION = Sage50FileLayout.ReadCp1252String(buf, &H88, &H10).Trim
        productCode.NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(buf, &H65, 8).Trim
        productCode.PURCHASE_NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(buf, &H1532, 8).Trim
        productCode.PURCHASE_REF = Sage50FileLayout.ReadCp1252String(buf, &H6E, 8).Trim
        productCode.QTY_ALLOCATED = Sage50FileLayout.ReadDouble(buf, &H1630)
        productCode.QTY_IN_STOCK = Sage50FileLayout.ReadDouble(buf, &H1620)
        productCode.QTY_ON_ORDER = Sage50FileLayout.ReadDouble(buf, &H1628)
        productCode.SALES_PRICE = Sage50FileLayout.ReadDouble(buf, &H6C6)
        productCode.STOCK_CAT = Sage50FileLayout.ReadInt16(buf, &HF27)
        productCode.SUPPLIER_PART_NUMBER = Sage50FileLayout.ReadCp1252String(buf, &H77, &H10).Trim
        productCode.TAX_CODE = Sage50FileLayout.ReadInt16(buf, &HF21)
        productCode.UNIT_OF_SALE = Sage50FileLayout.ReadCp1252String(buf, &H5C, 8).Trim
        ' now for some special handling.
        ' Load up the BOM components
        If (productCode.components Is Nothing) Then productCode.components = New Dictionary(Of Integer, ProductFunctions.BomComponent)
        productCode.isBom = False ' haven't tested if BOM yet, but initially set to false

        Dim i_comp As Integer
        ' At most 50 components. The loop stops at the first blank name, so names after a gap are
        ' never read.
        For i_comp = 1 To 50
            ' Component names are 30 bytes on a 31-byte stride from &H99 (153). Component 1 is at
            ' 153, component 2 at 184, and component 50 at 153 + 49 × 31 = 1672.
            Dim name_comp As String = Sage50FileLayout.ReadCp1252String(buf, &H99 + (i_comp - 1) * &H1F, &H1E).Trim

            If (name_comp = String.Empty) Then
                Exit For
            End If

            ' Quantities are doubles from &H9F6 (2550) in steps of 8, so component 50's quantity
            ' is at 2550 + 392 = 2942.
            Dim quant_comp As Decimal = CDec(Sage50FileLayout.ReadDouble(buf, &H9F6 + (i_comp - 1) * &H8))
            productCode.components.Add(i_comp, New ProductFunctions.BomComponent(name_comp, quant_comp))

            ' if only one component is non-blank, then this is a BOM and not just a default linked product
            If Not productCode.isBom AndAlso name_comp <> String.Empty Then
                productCode.isBom = True
            End If
        Next

        ' Load up the discount tables
        For i_table As Integer = 1 To 5
            ' Chr(64 + i_table) names the tables "A" to "E". Each table is registered before its
            ' ten breaks are set.
            Dim tableName As String = Chr(64 + i_table)
            productCode.addDiscountTable(tableName)
            For i_discount As Integer = 1 To 10
                ' index runs 0 to 49. Table C, break 4 gives index 23, with the threshold at &H6D6
                ' + 184 = 1934 and the value at &H866 + 184 = 2334. The two 50-double arrays are
                ' back to back, because &H866 − &H6D6 = 400 = 50 × 8.
                Dim index As Integer = (i_table - 1) * 10 + i_discount - 1
                Dim dt As Double = Sage50FileLayout.ReadDouble(buf, &H6D6 + 8 * index)
                Dim dd As Double = Sage50FileLayout.ReadDouble(buf, &H866 + 8 * index)

                productCode.setDiscountBreak(tableName, i_discount, dt, dd)
            Next
        Next

        productCode.new_STOCK_CODE = productCode.STOCK_CODE
        productCode.new_DESCRIPTION = productCode.DESCRIPTION
        productCode.new_INACTIVE_FLAG = productCode.INACTIVE_FLAG

        ' Set only after the components and discount tables are loaded. A failure in either loop
        ' means the caller never receives the object.
        productCode.fullyLoaded = True
        Return productCode
    End Function

    Friend Function ReadProject(ByVal buf As Byte()) As ProjectFunctions.Project

        ' Project records start with a four-byte ID at 0, a 12-byte reference at 4, a 60-byte name
        ' at 17 and a 255-byte description at 86. The status is resolved into name, reference and
        ' posting flag when its ID is not negative.
        Dim project As New ProjectFunctions.Project
        project.Reference = Sage50FileLayout.ReadCp1252String(buf, 4, 12).Trim
        project.Name = Sage50FileLayout.ReadCp1252String(buf, 17, 60).Trim
        project.ProjectID = Sage50FileLayout.ReadInt32(buf, 0)
        project.CustomerReference = Sage50FileLayout.ReadCp1252String(buf, &H156, 8).Trim
        project.Description = Sage50FileLayout.ReadCp1252String(buf, 86, 255).Trim
        project.OrderNumber = Sage50FileLayout.ReadCp1252String(buf, &H15F, &H1E).Trim
        ' StartDate and EndDate are adjacent two-byte dates at 82 and 84. They follow the
        ' four-byte status ID at &H4E (78).
        project.StartDate = Sage50FileLayout.ReadDate(buf, 82)
        project.EndDate = Sage50FileLayout.ReadDate(buf, 84)
        ' The money fields are doubles: BilledNet &H494, BilledVAT &H49C, TotalBudget &H4BC,
        ' ActualCost &H4CE and CommittedCost &H4EA.
        project.ActualCost = CDec(Sage50FileLayout.ReadDouble(buf, &H4CE))
        project.CommittedCost = CDec(Sage50FileLayout.ReadDouble(buf, &H4EA))
        project.TotalBudget = CDec(Sage50FileLayout.ReadDouble(buf, &H4BC))
        project.BilledNet = CDec(Sage50FileLayout.ReadDouble(buf, &H494))
        project.BilledVAT = CDec(Sage50FileLayout.ReadDouble(buf, &H49C))
        project.Address1 = Sage50FileLayout.ReadCp1252String(buf, &H1F9, 60).Trim
        project.Address2 = Sage50FileLayout.ReadCp1252String(buf, &H236, &H3C).Trim
        project.Address3 = Sage50FileLayout.ReadCp1252String(buf, &H273, 60).Trim
        project.Address4 = Sage50FileLayout.ReadCp1252String(buf, &H2B0, &H3C).Trim
        project.Address5 = Sage50FileLayout.ReadCp1252String(buf, &H2ED, &H3C).Trim
        project.Contact = Sage50FileLayout.ReadCp1252String(buf, &H32A, &H1E).Trim
        Dim statusId As Integer = Sage50FileLayout.ReadInt32(buf, &H4E)
        ' A negative status ID leaves StatusName, StatusReference and StatusPostings at their
        ' defaults. Any other value is looked up with getProjectStatusById, and its result is
        ' dereferenced directly.
        If statusId >= 0 Then
            Dim ps As ProjectStatus = ProjectStatus.getProjectStatusById(statusId)
            project.StatusName = ps.name
            project.StatusReference = ps.reference
            project.StatusPostings = ps.allowPostings
        End If

        Return project
    End Function

    Friend Function ReadProjectStatus(ByVal buf As Byte()) As ProjectStatus

        ' Status records hold a four-byte ID at 0, a 15-byte reference at 4, a 30-byte name at 20
        ' and a two-byte posting flag at &H35. Any nonzero flag means postings are allowed.
        Return New ProjectStatus() With {
            .id = Sage50FileLayout.ReadInt32(buf, 0),
            .reference = Sage50FileLayout.ReadCp1252String(buf, 4, &HF).Trim,
            .name = Sage50FileLayout.ReadCp1252String(buf, 20, &H1E).Trim,
            .allowPostings = Sage50FileLayout.ReadUInt16(buf, &H35) <> 0 ' so they are actually 0 or 1 values.
        }

    End Function

    Friend Function ReadTimeEntry(ByVal buf As Byte()) As SageTransaction

        ' Reads a time entry into a SageTransaction. The type byte at 4 is mapped to a label, and
        ' Amount is computed rather than read.
        Dim projectTran As New SageTransaction

        projectTran.Details = Sage50FileLayout.ReadCp1252String(buf, &H24, 60).Trim
        projectTran.Quantity = CDec(Sage50FileLayout.ReadDouble(buf, &H65))
        projectTran.Rate = CDec(Sage50FileLayout.ReadDouble(buf, &H6D))
        projectTran.Reference = Sage50FileLayout.ReadCp1252String(buf, 5, 30).Trim
        projectTran.Resource = Sage50FileLayout.ReadInt32(buf, &H61)
        projectTran.Type = CType(buf(4), Integer)
        ' Uses the same type mapping as ReadHeader, passing the byte widened to Integer.
        Dim ttl As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(projectTran.Type)
        projectTran.TypeMnemonic = ttl.type
        projectTran.typeName = ttl.name

        ' Amount is Quantity × Rate in Decimal, with no rounding. For example, 7.5 hours at 40
        ' gives 300, and 1.333 at 15 gives 19.995.
        projectTran.Amount = projectTran.Quantity * projectTran.Rate

        Return projectTran
    End Function

    Friend Function ReadProjectTransaction(ByVal buf As Byte()) As ProjectTransaction

        ' Reads a project transaction of five fields: AuditTrailID (4), StockTranID (8), Project
        ' (&HC), CostCode (16) and a two-byte date at 24.
        Dim pt As New ProjectTransaction

        pt.AuditTrailID = Sage50FileLayout.ReadInt32(buf, 4)
        pt.StockTranID = Sage50FileLayout.ReadInt32(buf, 8)
        pt.CostCode = Sage50FileLayout.ReadInt32(buf, 16)
        pt.transactionDate = Sage50FileLayout.ReadDate(buf, 24)
        pt.Project = Sage50FileLayout.ReadInt32(buf, &HC)

        Return pt
    End Function

    Friend Function ReadPurchaseOrder(ByVal orderNumber As Int32, ByVal buf As Byte(), ByVal skipLineItems As Boolean) As PurchaseOrderFunctions.PurchaseOrder

        ' Reads a purchase order with the shared document header layout used by ReadSalesInvoice,
        ' then sets grossTotal and optionally loads line items.
        Dim purchaseOrder As PurchaseOrderFunctions.PurchaseOrder

        purchaseOrder = New PurchaseOrderFunctions.PurchaseOrder

        ' documentType is set before anything else, so the object handed to the line-item loader
        ' at the end already carries it.
        purchaseOrder.documentType = LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER
        ' The purchase order keeps its number as a string, while ReadSalesOrder assigns the Int32
        ' directly.
        purchaseOrder.ORDER_NUMBER = CType(orderNumber, String)
        purchaseOrder.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(buf, 4, 8).Trim
        purchaseOrder.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(buf, &H4A, &H3C).Trim
        purchaseOrder.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(buf, &H87, &H3C).Trim
        purchaseOrder.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(buf, &HC4, &H3C).Trim
        purchaseOrder.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(buf, &H101, &H3C).Trim
        purchaseOrder.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(buf, &H13E, &H3C).Trim
        purchaseOrder.AMOUNT_PREPAID = CDec(Sage50FileLayout.ReadDouble(buf, &H4FD))
        purchaseOrder.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(buf, &H797, &H1E).Trim
        purchaseOrder.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(buf, &H7B6, &H1E).Trim
        purchaseOrder.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(buf, &H7D5, &H1E).Trim
        purchaseOrder.BASE_AMOUNT_PAID = CDec(Sage50FileLayout.ReadDouble(buf, &H535))
        purchaseOrder.BASE_CARR_NET = CDec(Sage50FileLayout.ReadDouble(buf, &H53D))
        purchaseOrder.BASE_CARR_TAX = CDec(Sage50FileLayout.ReadDouble(buf, &H545))
        purchaseOrder.BASE_SETT_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(buf, &H52D))
        purchaseOrder.BASE_TOT_NET = CDec(Sage50FileLayout.ReadDouble(buf, &H51D))
        purchaseOrder.BASE_TOT_TAX = CDec(Sage50FileLayout.ReadDouble(buf, &H525))
        purchaseOrder.CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(buf, &H55D)
        purchaseOrder.CARR_NET = CDec(Sage50FileLayout.ReadDouble(buf, &H505))
        purchaseOrder.CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(buf, &H48A, 8).Trim
        purchaseOrder.CARR_TAX = CDec(Sage50FileLayout.ReadDouble(buf, 1293))
        purchaseOrder.CARR_TAX_CODE = Sage50FileLayout.ReadInt16(buf, &H55B)
        ' CONSIGNMENT_REF is 30 bytes at &H56B and is not passed through Trim, so it keeps the
        ' width ReadCp1252String returns.
        purchaseOrder.CONSIGNMENT_REF = Sage50FileLayout.ReadCp1252String(buf, &H56B, 30)
        purchaseOrder.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(buf, &H2E9, &H1E).Trim
        purchaseOrder.COST_CODE_ID = Sage50FileLayout.ReadInt32(buf, &H610)
        purchaseOrder.COURIER = Sage50FileLayout.ReadInt16(buf, &H58A)
        purchaseOrder.CURRENCYID = buf(1420)
        purchaseOrder.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(buf, &H1B8, &H3C).Trim
        purchaseOrder.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(buf, &H1F5, &H3C).Trim
        purchaseOrder.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(buf, &H232, &H3C).Trim
        purchaseOrder.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(buf, &H26F, &H3C).Trim
        purchaseOrder.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(buf, &H2AC, &H3C).Trim
        purchaseOrder.DELIVERY_DATE = Sage50FileLayout.ReadDate(buf, &H559)
        purchaseOrder.DELETED_FLAG = Sage50FileLayout.ReadInt16(buf, &H5B2)
        purchaseOrder.DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(buf, &H17B, &H3C).Trim
        purchaseOrder.DISCOUNT_TYPE = buf(&H4E3)
        purchaseOrder.DUE_DATE = Sage50FileLayout.ReadDate(buf, &H559)
        purchaseOrder.EURO_GROSS = CDec(Sage50FileLayout.ReadDouble(buf, 1422))
        purchaseOrder.EURO_RATE = CDec(Sage50FileLayout.ReadDouble(buf, 1430))
        purchaseOrder.EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(buf, &H5AE)
        purchaseOrder.FIRST_ITEM = Sage50FileLayout.ReadInt32(buf, &H567)
        purchaseOrder.FOREIGN_GROSS = CDec(Sage50FileLayout.ReadDouble(buf, &H59E))
        purchaseOrder.FOREIGN_RATE = CDec(Sage50FileLayout.ReadDouble(buf, &H5A6))
        purchaseOrder.GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(buf, &H561)
        purchaseOrder.INTRASTAT_STATUS = Sage50FileLayout.ReadInt16(buf, &H92E)
        ' INVOICE_NUMBER is read as 7-byte text at &H313, the slot ReadSalesInvoice reads as
        ' ORDER_NUMBER.
        purchaseOrder.INVOICE_NUMBER = Sage50FileLayout.ReadCp1252String(buf, &H313, 7).Trim
        purchaseOrder.ITEMS_NET = CDec(Sage50FileLayout.ReadDouble(buf, &H4E5))
        purchaseOrder.ITEMS_TAX = CDec(Sage50FileLayout.ReadDouble(buf, &H4ED))
        purchaseOrder.NAME = Sage50FileLayout.ReadCp1252String(buf, 13, &H3C).Trim
        purchaseOrder.NOTES_1 = Sage50FileLayout.ReadCp1252String(buf, &H3B4, &H3C).Trim
        purchaseOrder.NOTES_2 = Sage50FileLayout.ReadCp1252String(buf, &H3F1, &H3C).Trim
        purchaseOrder.NOTES_3 = Sage50FileLayout.ReadCp1252String(buf, &H42E, &H3C).Trim
        purchaseOrder.ORDER_DATE = Sage50FileLayout.ReadDate(buf, &H555)
        purchaseOrder.ORDER_TYPE = buf(&H4E2)
        purchaseOrder.PAYMENT_REF = Sage50FileLayout.ReadCp1252String(buf, &H46B, &H1E).Trim
        purchaseOrder.PAYMENT_TYPE = buf(&H4E4)
        purchaseOrder.POSTED_CODE = buf(&H92C)
        purchaseOrder.PRINTED_CODE = buf(&H92B)
        purchaseOrder.PROJECT_ID = Sage50FileLayout.ReadInt32(buf, &H60C)
        ' These two reads have no Try fallback here, so an exception from ReadOADate propagates
        ' out of ReadPurchaseOrder. ReadSalesInvoice handles the same offsets with a fallback.
        purchaseOrder.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(buf, &H940)
        purchaseOrder.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(buf, &H948)
        purchaseOrder.SETTLEMENT_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(buf, &H4F5))
        purchaseOrder.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(buf, &H557)
        purchaseOrder.STATUS = buf(&H92D)
        purchaseOrder.SUPP_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(buf, &H515))
        purchaseOrder.SUPP_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(buf, &H358, &H3C).Trim
        purchaseOrder.SUPP_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(buf, &H395, &H1E).Trim
        purchaseOrder.TAKEN_BY = Sage50FileLayout.ReadCp1252String(buf, &H31B, &H3C).Trim

        ' grossTotal is ITEMS_NET + ITEMS_TAX only, so carriage (CARR_NET, CARR_TAX) is not
        ' included. Items of 100 net and 20 tax give 120 whatever the carriage is.
        purchaseOrder.grossTotal = purchaseOrder.ITEMS_NET + purchaseOrder.ITEMS_TAX

        ' Called after every header field is filled. A True skipLineItems leaves lineItems at its
        ' default.
        If Not skipLineItems Then purchaseOrder.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(purchaseOrder, Nothing)

        Return purchaseOrder

    End Function


    ''' <summary>
    ''' Reads a record into an ImportRecord. The key is 11 bytes at 0 and is validated before
    ''' anything else, followed by trimmed text fields and a record number.
    ''' </summary>
    Friend Function ReadContact(ByVal buf As [Byte]()) As ImportHelpers.ImportRecord

        Dim importRecord As ImportHelpers.ImportRecord
        importRecord = New ImportHelpers.ImportRecord

        ' The key is 11 (&HB) bytes, longer than the 8-byte keys used by the ledger readers.
        importRecord.AccountReference = Sage50FileLayout.ReadCp1252String(buf, &H0, &HB).Trim
        ' Rejected on character 255 or on equality with a string-table value of its own. It throws
        ' the same InvalidRecordException message as the other readers.
        If importRecord.AccountReference.Contains(Chr(255)) Or importRecord.AccountReference.Equals(StringTable.GetString(-54102024)) Then Throw New InvalidRecordException(StringTable.GetString(-54333386))

        importRecord.Name = Sage50FileLayout.ReadCp1252String(buf, &H61, &H8).Trim
        importRecord.Analysis2 = Sage50FileLayout.ReadCp1252String(buf, &H3B5, &H3C).Trim
        ' The address lines and the analysis, stock, job and taken-by texts are all 60 bytes on a
        ' &H3D stride, running from &H6A to &H309.
        importRecord.Address1 = Sage50FileLayout.ReadCp1252String(buf, &H6A, &H3C).Trim
        importRecord.Address2 = Sage50FileLayout.ReadCp1252String(buf, &HA7, &H3C).Trim
        importRecord.Address3 = Sage50FileLayout.ReadCp1252String(buf, &HE4, &H3C).Trim
        importRecord.Address4 = Sage50FileLayout.ReadCp1252String(buf, &H121, &H3C).Trim
        importRecord.Address5 = Sage50FileLayout.ReadCp1252String(buf, &H15E, &H3C).Trim
        importRecord.Analysis1 = Sage50FileLayout.ReadCp1252String(buf, &H19B, &H3C).Trim
        importRecord.Analysis3 = Sage50FileLayout.ReadCp1252String(buf, &H1D8, &H3C).Trim
        importRecord.Analysis4 = Sage50FileLayout.ReadCp1252String(buf, &H215, &H3C).Trim
        importRecord.Analysis5 = Sage50FileLayout.ReadCp1252String(buf, &H252, &H3C).Trim
        importRecord.StockCode = Sage50FileLayout.ReadCp1252String(buf, &H28F, &H3C).Trim
        importRecord.JobReference = Sage50FileLayout.ReadCp1252String(buf, &H2CC, &H3C).Trim
        importRecord.TakenBy = Sage50FileLayout.ReadCp1252String(buf, &H309, &H3C).Trim
        ' The record number goes through SetRecordNumber rather than a direct assignment, so any
        ' logic in that setter runs.
        importRecord.SetRecordNumber(Sage50FileLayout.ReadInt32(buf, &H5C4))

        Return importRecord

    End Function


    ''' <summary>
    ''' Reads a sales order with the shared document header layout, adds the quote fields, sets
    ''' grossTotal and optionally loads line items.
    ''' </summary>
    Friend Function ReadSalesOrder(ByVal orderNumber As Int32, ByVal buf As Byte(), ByVal skipLineItems As Boolean) As SalesOrderFunctions.SalesOrder

        Dim salesOrder As SalesOrderFunctions.SalesOrder

        salesOrder = New SalesOrderFunctions.SalesOrder

        salesOrder.documentType = LedgerDocumentFunctions.SageDocumentType.SALES_ORDER
        ' ORDER_NUMBER takes the Int32 from the caller, not the buffer.
        salesOrder.ORDER_NUMBER = orderNumber
        salesOrder.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(buf, 4, 8).Trim
        salesOrder.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(buf, &H4A, &H3C).Trim
        salesOrder.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(buf, &H87, &H3C).Trim
        salesOrder.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(buf, &HC4, &H3C).Trim
        salesOrder.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(buf, &H101, &H3C).Trim
        salesOrder.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(buf, &H13E, &H3C).Trim
        salesOrder.AMOUNT_PREPAID = CDec(Sage50FileLayout.ReadDouble(buf, &H4FD))
        salesOrder.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(buf, &H797, &H1E).Trim
        salesOrder.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(buf, &H7B6, &H1E).Trim
        salesOrder.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(buf, &H7D5, &H1E).Trim
        salesOrder.BANK_CODE = Sage50FileLayout.ReadCp1252String(buf, &H493, 8).Trim
        salesOrder.BASE_AMOUNT_PAID = CDec(Sage50FileLayout.ReadDouble(buf, &H535))
        salesOrder.BASE_CARR_NET = CDec(Sage50FileLayout.ReadDouble(buf, &H53D))
        salesOrder.BASE_CARR_TAX = CDec(Sage50FileLayout.ReadDouble(buf, &H545))
        salesOrder.BASE_NETVALUE_DISCOUNT = CDec(Sage50FileLayout.ReadDouble(buf, 1785))
        salesOrder.BASE_SETT_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(buf, &H52D))
        salesOrder.BASE_TOT_NET = CDec(Sage50FileLayout.ReadDouble(buf, &H51D))
        salesOrder.BASE_TOT_TAX = CDec(Sage50FileLayout.ReadDouble(buf, &H525))
        salesOrder.CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(buf, &H55D)
        salesOrder.CARR_NET = CDec(Sage50FileLayout.ReadDouble(buf, &H505))
        salesOrder.CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(buf, &H48A, 8).Trim
        salesOrder.CARR_TAX = CDec(Sage50FileLayout.ReadDouble(buf, 1293))
        salesOrder.CARR_TAX_CODE = Sage50FileLayout.ReadInt16(buf, &H55B)
        salesOrder.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(buf, &H2E9, &H1E).Trim
        salesOrder.CURRENCYID = buf(1420)
        salesOrder.CUST_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(buf, &H515))
        salesOrder.CUST_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(buf, &H358, &H3C).Trim
        salesOrder.CUST_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(buf, &H395, &H1E).Trim
        salesOrder.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(buf, &H1B8, &H3C).Trim
        salesOrder.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(buf, &H1F5, &H3C).Trim
        salesOrder.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(buf, &H232, &H3C).Trim
        salesOrder.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(buf, &H26F, &H3C).Trim
        salesOrder.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(buf, &H2AC, &H3C).Trim
        salesOrder.DELETED_FLAG = Sage50FileLayout.ReadInt16(buf, &H5B2)
        ' DELIVERY_DATE and DUE_DATE both come from the two-byte date at &H559.
        salesOrder.DELIVERY_DATE = Sage50FileLayout.ReadDate(buf, &H559)
        salesOrder.DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(buf, &H17B, &H3C).Trim
        salesOrder.DISCOUNT_COMMENT1 = Sage50FileLayout.ReadCp1252String(buf, &H67F, &H3C).Trim
        salesOrder.DISCOUNT_COMMENT2 = Sage50FileLayout.ReadCp1252String(buf, &H6BC, &H3C).Trim
        salesOrder.DISCOUNT_TYPE = buf(&H4E3)
        salesOrder.DUE_DATE = Sage50FileLayout.ReadDate(buf, &H559)
        ' The DUNS_NUMBER text is 9 bytes at &H628, just after SEND_VIA_EMAIL's byte at &H626.
        salesOrder.DUNS_NUMBER = Sage50FileLayout.ReadCp1252String(buf, &H628, 9).Trim
        salesOrder.EURO_GROSS = CDec(Sage50FileLayout.ReadDouble(buf, 1422))
        salesOrder.EURO_RATE = CDec(Sage50FileLayout.ReadDouble(buf, 1430))
        salesOrder.EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(buf, &H5AE)
        salesOrder.FIRST_ITEM = Sage50FileLayout.ReadInt32(buf, &H567)
        salesOrder.FOREIGN_GROSS = CDec(Sage50FileLayout.ReadDouble(buf, &H59E))
        salesOrder.FOREIGN_RATE = CDec(Sage50FileLayout.ReadDouble(buf, &H5A6))
        salesOrder.INTRASTAT_STATUS = Sage50FileLayout.ReadInt16(buf, &H92E)
        salesOrder.INVOICE_NUMBER = Sage50FileLayout.ReadCp1252String(buf, &H313, 7).Trim
        salesOrder.GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(buf, &H561)
        salesOrder.ITEMS_NET = CDec(Sage50FileLayout.ReadDouble(buf, &H4E5))
        salesOrder.ITEMS_TAX = CDec(Sage50FileLayout.ReadDouble(buf, &H4ED))
        salesOrder.LAST_NETVALUE_DISCOUNT = CDec(Sage50FileLayout.ReadDouble(buf, &H602))
        salesOrder.NAME = Sage50FileLayout.ReadCp1252String(buf, 13, &H3C).Trim
        salesOrder.NETVALUE_DESCRIPTION = Sage50FileLayout.ReadCp1252String(buf, &H642, &H3C).Trim
        salesOrder.NETVALUE_DISCOUNT = CDec(Sage50FileLayout.ReadDouble(buf, &H632))
        salesOrder.NETVALUE_DISCOUNT_PERCENT = CDec(Sage50FileLayout.ReadDouble(buf, &H63A))
        salesOrder.NOTES_1 = Sage50FileLayout.ReadCp1252String(buf, &H3B4, &H3C).Trim
        salesOrder.NOTES_2 = Sage50FileLayout.ReadCp1252String(buf, &H3F1, &H3C).Trim
        salesOrder.NOTES_3 = Sage50FileLayout.ReadCp1252String(buf, &H42E, &H3C).Trim
        salesOrder.ORDER_DATE = Sage50FileLayout.ReadDate(buf, &H555)
        salesOrder.ORDER_TYPE = buf(&H4E2)
        salesOrder.PAYMENT_REF = Sage50FileLayout.ReadCp1252String(buf, &H46B, &H1E).Trim
        salesOrder.PAYMENT_TAX_CODE = Sage50FileLayout.ReadInt16(buf, &H5F6)
        salesOrder.PAYMENT_TYPE = buf(&H4E4)
        salesOrder.PRINTED_CODE = buf(&H92B)
        ' QUOTE_EXPIRY is a two-byte date at &H614, and QUOTE_STATUS is the Int16 right after it
        ' at &H616.
        salesOrder.QUOTE_EXPIRY = Sage50FileLayout.ReadDate(buf, &H614)
        salesOrder.QUOTE_STATUS = Sage50FileLayout.ReadInt16(buf, &H616)
        ' As in ReadPurchaseOrder, these two dates have no fallback, and a failing ReadOADate ends
        ' the read.
        salesOrder.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(buf, &H940)
        salesOrder.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(buf, &H948)
        salesOrder.SEND_VIA_EMAIL = buf(&H626)
        salesOrder.SETTLEMENT_DISC_RATE = CDec(Sage50FileLayout.ReadDouble(buf, &H4F5))
        salesOrder.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(buf, &H557)
        salesOrder.STATUS = buf(&H92D)
        salesOrder.TAKEN_BY = Sage50FileLayout.ReadCp1252String(buf, &H31B, &H3C).Trim
        salesOrder.UNALLOCATED_NETVALUE_DISCOUNT = CDec(Sage50FileLayout.ReadDouble(buf, &H5FA))

        ' Same grossTotal rule as purchase orders: item net plus item tax, with carriage not
        ' included.
        salesOrder.grossTotal = salesOrder.ITEMS_NET + salesOrder.ITEMS_TAX

        ' Runs last so the loader sees a fully filled order. Skipping leaves lineItems at its
        ' default.
        If Not skipLineItems Then salesOrder.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(salesOrder, Nothing)

        Return salesOrder

    End Function

    ''' <summary>
    ''' Opens the setup file, maps its first record into a SetupData object and publishes that
    ''' object with SetupData.setSetupData. Log entries 27000, 27001 and 27002 mark open, read and
    ''' done.
    ''' </summary>
    Friend Sub LoadSetupData()

        Dim setupData As New SetupDataFunctions.SetupData

        '----------------------------------------------------------------------------------------------------------------------
        '   Open SETUP.DTA
        '----------------------------------------------------------------------------------------------------------------------
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102038), 27000US, 27S, 0)
        ' The file name and the log texts come from the string table. OpenRecords returns every
        ' record as its own byte array.
        Dim records As List(Of Byte()) = RecordFile.OpenRecords(StringTable.GetString(-54349602), Sage50FileLayout.Sage50AccountsDtaFile.SETUP, -1, -1)

        '----------------------------------------------------------------------------------------------------------------------
        '   select the relevant record in SETUP.DTA and collect all the fields that we're interested in
        '----------------------------------------------------------------------------------------------------------------------
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102072), 27001US, 27S, 0)
        ' records(0) is used without the count check LoadTaxCodes makes. An empty list raises
        ' ArgumentOutOfRangeException here, and Nothing raises NullReferenceException.
        Dim setupBuf As Byte() = records(0)
        ' The fields are filled inside With so every read targets the same local object. That
        ' object is not published until the block ends.
        With setupData
            ' The company address lines follow the 60-byte, &H3D stride pattern from &H40, after
            ' the 60-byte NAME at 3.
            .ADDRESS_1 = Sage50FileLayout.ReadCp1252String(setupBuf, &H40, &H3C).Trim()
            .ADDRESS_2 = Sage50FileLayout.ReadCp1252String(setupBuf, &H7D, &H3C).Trim()
            .ADDRESS_3 = Sage50FileLayout.ReadCp1252String(setupBuf, &HBA, &H3C).Trim()
            .ADDRESS_4 = Sage50FileLayout.ReadCp1252String(setupBuf, &HF7, &H3C).Trim()
            .ADDRESS_5 = Sage50FileLayout.ReadCp1252String(setupBuf, &H134, &H3C).Trim()
            ' The UInt16 is converted with CShort. Values above 32767 would overflow when integer
            ' checks are on.
            .ALLOW_NEGATIVE_STOCK = CShort(Sage50FileLayout.ReadUInt16(setupBuf, &H12A0))
            .BASE_CURRENCY = Sage50FileLayout.ReadInt16(setupBuf, &H129E)
            .BUDGETING_TYPE = Sage50FileLayout.ReadInt16(setupBuf, &H2A26)
            .CHARITY_ENABLED = setupBuf(&H29BC)
            .CLOSED_LEDGER_CHECK_DATE = Sage50FileLayout.ReadDate(setupBuf, &H2DC9)
            .CLOSED_LEDGER_DATE_CONTROL_ENABLED = setupBuf(&H2DC5)
            .COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(setupBuf, &H18DF, 2).Trim()
            .DEFAULT_CHART = Sage50FileLayout.ReadInt16(setupBuf, &H41F)
            .DEPARTMENTS_LABEL = Sage50FileLayout.ReadCp1252String(setupBuf, &H133D, 10).Trim()
            .E_MAIL = Sage50FileLayout.ReadCp1252String(setupBuf, &H105C, 255).Trim()
            ' The financial-year month is one raw byte at &H421. The year is an Int16 directly
            ' after it at &H422.
            .FINYEAR_MONTH = setupBuf(&H421)
            .FINYEAR_YEAR = Sage50FileLayout.ReadInt16(setupBuf, &H422)
            .FLAT_RATE_VAT_PERCENT = CDec(Sage50FileLayout.ReadDouble(setupBuf, &H2D5A))
            .INVOICE_ANALYSIS_1_LABEL = Sage50FileLayout.ReadCp1252String(setupBuf, &HEF2, 10).Trim()
            .INVOICE_ANALYSIS_2_LABEL = Sage50FileLayout.ReadCp1252String(setupBuf, &HEFD, 10).Trim()
            .INVOICE_ANALYSIS_3_LABEL = Sage50FileLayout.ReadCp1252String(setupBuf, &HF08, 10).Trim()
            .ITEM_AMENDABLE = Sage50FileLayout.ReadInt16(setupBuf, &H41B)
            ' The first byte of the record is kept as MAJOR_VERSION with no interpretation.
            .MAJOR_VERSION = setupBuf(0)
            ' The Int16 at 4756 (&H1294) is cast to SdoProgramType without a range check.
            .PROGRAM_TYPE = CType(Sage50FileLayout.ReadInt16(setupBuf, 4756), ZenneRo.Constants.SdoProgramType)
            .NAME = Sage50FileLayout.ReadCp1252String(setupBuf, 3, 60).Trim()
            .NON_VATABLE_TAX_CODE = Sage50FileLayout.ReadInt16(setupBuf, &HF44)
            .PO_ANALYSIS_1_LABEL = Sage50FileLayout.ReadCp1252String(setupBuf, &HF13, 10).Trim()
            .PO_ANALYSIS_2_LABEL = Sage50FileLayout.ReadCp1252String(setupBuf, &HF1E, 10).Trim()
            .PO_ANALYSIS_3_LABEL = Sage50FileLayout.ReadCp1252String(setupBuf, &HF29, 10).Trim()
            .PURCHASE_DEPARTMENT = Sage50FileLayout.ReadInt16(setupBuf, &H375)
            .PURCHASE_NOMINAL = Sage50FileLayout.ReadCp1252String(setupBuf, &H32A, 8).Trim()
            .PURCHASE_TAXCODE = CShort(Sage50FileLayout.ReadUInt16(setupBuf, &H37B))
            .SALES_NOMINAL = Sage50FileLayout.ReadCp1252String(setupBuf, &H1C9, 8).Trim()
            .STOCK_CATEGORY = Sage50FileLayout.ReadInt16(setupBuf, &H3F5)
            .STOCK_DEPARTMENT = Sage50FileLayout.ReadInt16(setupBuf, &H3F1)
            .STOCK_NOMINAL = Sage50FileLayout.ReadCp1252String(setupBuf, &H3DF, 8).Trim()
            .STOCK_PURCHASE_NOMINAL = Sage50FileLayout.ReadCp1252String(setupBuf, &H3F7, 8).Trim()
            .STOCK_QTYDP = Sage50FileLayout.ReadInt16(setupBuf, &H419)
            .STOCK_TAXCODE = Sage50FileLayout.ReadInt16(setupBuf, &H3F3)
            .STOCK_UNITDP = Sage50FileLayout.ReadInt16(setupBuf, &H417)
            .STOCK_UNITS = Sage50FileLayout.ReadCp1252String(setupBuf, &H3E8, 8).Trim()
            .TELEPHONE = Sage50FileLayout.ReadCp1252String(setupBuf, &HF64, &H1E).Trim()
            .VAT_CASH_FLAG = setupBuf(&H428)
            .VAT_REG_NUMBER = Sage50FileLayout.ReadCp1252String(setupBuf, &HFA2, 20).Trim()
            .VAT_REGISTERED_FLAG = setupBuf(&HF47)
            .VAT_SCHEME_FLAG = setupBuf(&H428)

            ' The ten thresholds are consecutive doubles from &H20C, threshold k at &H20C + 8 × (k
            ' − 1). Percentage k is &H50 (80) bytes further on, so threshold 3 is at &H21C and
            ' percentage 3 at &H26C.
            .DISCOUNT_THRESHOLD_1 = CDec(Sage50FileLayout.ReadDouble(setupBuf, &H20C))
            .DISCOUNT_THRESHOLD_2 = CDec(Sage50FileLayout.ReadDouble(setupBuf, &H214))
            .DISCOUNT_THRESHOLD_3 = CDec(Sage50FileLayout.ReadDouble(setupBuf, &H21C))
            .DISCOUNT_THRESHOLD_4 = CDec(Sage50FileLayout.ReadDouble(setupBuf, &H224))
            .DISCOUNT_THRESHOLD_5 = CDec(Sage50FileLayout.ReadDouble(setupBuf, &H22C))
            .DISCOUNT_THRESHOLD_6 = CDec(Sage50FileLayout.ReadDouble(setupBuf, &H234))
            .DISCOUNT_THRESHOLD_7 = CDec(Sage50FileLayout.ReadDouble(setupBuf, &H23C))
            .DISCOUNT_THRESHOLD_8 = CDec(Sage50FileLayout.ReadDouble(setupBuf, &H244))
            .DISCOUNT_THRESHOLD_9 = CDec(Sage50FileLayout.ReadDouble(setupBuf, &H24C))
            .DISCOUNT_THRESHOLD_10 = CDec(Sage50FileLayout.ReadDouble(setupBuf, &H254))

            .DISCOUNT_PERCENTAGE_1 = CDec(Sage50FileLayout.ReadDouble(setupBuf, &H25C))
            .DISCOUNT_PERCENTAGE_2 = CDec(Sage50FileLayout.ReadDouble(setupBuf, &H264))
            .DISCOUNT_PERCENTAGE_3 = CDec(Sage50FileLayout.ReadDouble(setupBuf, &H26C))
            .DISCOUNT_PERCENTAGE_4 = CDec(Sage50FileLayout.ReadDouble(setupBuf, &H274))
            .DISCOUNT_PERCENTAGE_5 = CDec(Sage50FileLayout.ReadDouble(setupBuf, &H27C))
            .DISCOUNT_PERCENTAGE_6 = CDec(Sage50FileLayout.ReadDouble(setupBuf, &H284))
            .DISCOUNT_PERCENTAGE_7 = CDec(Sage50FileLayout.ReadDouble(setupBuf, &H28C))
            .DISCOUNT_PERCENTAGE_8 = CDec(Sage50FileLayout.ReadDouble(setupBuf, &H294))
            .DISCOUNT_PERCENTAGE_9 = CDec(Sage50FileLayout.ReadDouble(setupBuf, &H29C))
            .DISCOUNT_PERCENTAGE_10 = CDec(Sage50FileLayout.ReadDouble(setupBuf, &H2A4))

            ' The three tax codes are consecutive Int16 values at &HEEC, &HEEE and &HEF0. The
            ' invoice analysis labels start right after them at &HEF2.
            .S1_TAX_CODE = Sage50FileLayout.ReadInt16(setupBuf, &HEEC)
            .S2_TAX_CODE = Sage50FileLayout.ReadInt16(setupBuf, &HEEE)
            .S3_TAX_CODE = Sage50FileLayout.ReadInt16(setupBuf, &HEF0)

        End With

        ' Published only after every field is read. If a read throws, setSetupData is never called
        ' and the log entry below is not written.
        SetupDataFunctions.SetupData.setSetupData(setupData)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102521), 27002US, 27S, 0)

    End Sub

    ''' <summary>
    ''' Load a SageSplit record from the contents of a buffer that contains a Sage 50 LED.DTA record.
    ''' </summary>
    ''' <param name="buf">Reference to a buffer that contains a .DTA record.</param>
    ''' <returns>A SageSplit object.</returns>
    Friend Function ReadSplit(ByVal buf As Byte()) As SplitData

        ' Reads one split: amounts, links, type label and outstanding amounts. Several Int16
        ' fields are narrowed to UShort.
        Dim sageSplit As New SplitData

        sageSplit.amountPaid = CDec(Sage50FileLayout.ReadDouble(buf, &H87))
        sageSplit.transactionDate = Sage50FileLayout.ReadDate(buf, &H6B)
        ' As in ReadHeader, CType to UShort of a negative Int16 raises OverflowException under the
        ' default overflow checks.
        sageSplit.DELETED_FLAG = CType(Sage50FileLayout.ReadInt16(buf, &HCF), UShort)
        sageSplit.departmentCode = CType(Sage50FileLayout.ReadInt16(buf, &H6F), UShort)
        sageSplit.details = Sage50FileLayout.ReadCp1252String(buf, 10, 60).Trim
        sageSplit.extraRef = Sage50FileLayout.ReadCp1252String(buf, &HD4, &H1E).Trim
        sageSplit.FIRST_USAGE = Sage50FileLayout.ReadInt32(buf, &HBB)
        sageSplit.foreignNetAmount = CDec(Sage50FileLayout.ReadDouble(buf, &H8F))
        sageSplit.foreignTaxAmount = CDec(Sage50FileLayout.ReadDouble(buf, &H97))
        sageSplit.foreignAmountPaid = CDec(Sage50FileLayout.ReadDouble(buf, &H9F))
        sageSplit.fundNumber = Sage50FileLayout.ReadInt32(buf, &H125)
        sageSplit.GIFT_AID = Sage50FileLayout.ReadUInt16(buf, &H13D)
        ' HEADER_NUMBER (&HAF), NEXT_SPLIT (&HB3) and PREV_SPLIT (&HB7) link the split into its
        ' header's chain. FIRST_USAGE, LAST_USAGE and NO_OF_USAGE sit around them.
        sageSplit.HEADER_NUMBER = Sage50FileLayout.ReadInt32(buf, &HAF)
        sageSplit.netAmount = CDec(Sage50FileLayout.ReadDouble(buf, &H77))
        sageSplit.LAST_USAGE = Sage50FileLayout.ReadInt32(buf, &HBF)
        sageSplit.NO_OF_USAGE = Sage50FileLayout.ReadInt32(buf, &HAB)
        sageSplit.NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(buf, 1, 8).Trim
        ' NEXT_NOMINAL and PREV_NOMINAL at &HC3 and &HC7 link the split into a second chain,
        ' stored as raw numbers.
        sageSplit.NEXT_NOMINAL = Sage50FileLayout.ReadInt32(buf, &HC3)
        sageSplit.NEXT_SPLIT = Sage50FileLayout.ReadInt32(buf, &HB3)
        sageSplit.PAID_FLAG = Sage50FileLayout.ReadUInt16(buf, &H68)
        sageSplit.POSTED_DATE = Sage50FileLayout.ReadDate(buf, &H6D)
        sageSplit.PREV_NOMINAL = Sage50FileLayout.ReadInt32(buf, &HC7)
        sageSplit.PREV_SPLIT = Sage50FileLayout.ReadInt32(buf, &HB7)
        sageSplit.PROJECT_ID = Sage50FileLayout.ReadUInt16(buf, &H119)
        sageSplit.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(buf, &H248)
        sageSplit.taxAmount = CDec(Sage50FileLayout.ReadDouble(buf, &H7F))
        sageSplit.taxCode = CType(Sage50FileLayout.ReadInt16(buf, &H73), UShort)
        sageSplit.TRAN_NUMBER = Sage50FileLayout.ReadInt32(buf, &H115)
        ' The leading byte is mapped with the same type lookup ReadHeader uses, keeping split and
        ' header labels consistent.
        sageSplit.typeAsSdoInteger = buf(0)
        Dim tmp As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(sageSplit.typeAsSdoInteger)
        sageSplit.type = tmp.type
        sageSplit.typeName = tmp.name

        sageSplit.projectId = Sage50FileLayout.ReadInt32(buf, &H119)
        sageSplit.costCodeId = Sage50FileLayout.ReadInt32(buf, &H11D)

        ' Same rule as headers: net plus tax minus paid, in base and foreign currency. For
        ' example, 80 + 16 − 96 = 0 for a fully paid split.
        sageSplit.outstandingAmount = sageSplit.netAmount + sageSplit.taxAmount - sageSplit.amountPaid
        sageSplit.foreignOutstandingAmount = sageSplit.foreignNetAmount + sageSplit.foreignTaxAmount - sageSplit.foreignAmountPaid

        Return sageSplit

    End Function

    Friend Function ReadHistory(ByVal buf As Byte()) As LedgerRecord

        ' Reads one history record, mapping its first byte to a type code and title.
        Dim ledgerRecord As New LedgerRecord

        ' Amount (&H80) and Balance (&H88) are adjacent doubles. Amount is converted with CDec,
        ' and Balance is assigned without CDec.
        ledgerRecord.Amount = CDec(Sage50FileLayout.ReadDouble(buf, &H80))
        ledgerRecord.PostDate = Sage50FileLayout.ReadDate(buf, &H7E)
        ledgerRecord.Period = CInt(Sage50FileLayout.ReadInt16(buf, &HB4))
        ledgerRecord.Description = Sage50FileLayout.ReadCp1252String(buf, &H20, &H3C).Trim
        ledgerRecord.Flags = Sage50FileLayout.ReadInt32(buf, &HB0)
        ledgerRecord.Balance = Sage50FileLayout.ReadDouble(buf, &H88)
        ledgerRecord.Department = Sage50FileLayout.ReadInt32(buf, &H9C)
        ledgerRecord.Project = Sage50FileLayout.ReadInt32(buf, &HA8)
        ledgerRecord.Category = Sage50FileLayout.ReadInt32(buf, &HAC)
        ledgerRecord.DueDate = Sage50FileLayout.ReadDate(buf, &H145)
        ledgerRecord.CreatedDate = Sage50FileLayout.ReadDate(buf, &H14D)
        ledgerRecord.Note = Sage50FileLayout.ReadCp1252String(buf, 1, &H1E).Trim
        ledgerRecord.BlockNumber = Sage50FileLayout.ReadInt32(buf, &HA0)
        ledgerRecord.LinkNumber = Sage50FileLayout.ReadInt32(buf, &HA4)
        ' The first byte is stored as Sequence and is also what the type lookup receives.
        ledgerRecord.Sequence = CInt(buf(0))
        Dim typeLabel As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(ledgerRecord.Sequence)
        ledgerRecord.Code = typeLabel.type
        ledgerRecord.Title = typeLabel.name
        ledgerRecord.Checksum = CInt(Sage50FileLayout.ReadInt16(buf, &H98))
        ledgerRecord.Memo = Sage50FileLayout.ReadCp1252String(buf, &H5D, &H20).Trim

        Return ledgerRecord

    End Function

    ''' <summary>
    ''' Returns the first 30 bytes of the buffer as trimmed text and ignores the rest.
    ''' </summary>
    Friend Function ReadText(ByVal buf As [Byte]()) As String

        Dim text As String
        text = Sage50FileLayout.ReadCp1252String(buf, 0, &H1E).Trim

        Return text

    End Function

    Friend Function ReadStockTransaction(ByVal stockCode As String, ByVal buf As [Byte]()) As StockUpdateFunctions.StockTransaction

        ' Reads a stock transaction. STOCK_CODE comes from the caller, not the buffer.
        Dim stockTransaction As New StockUpdateFunctions.StockTransaction

        ' ARTEFACT_TYPE is the byte at &HFA. The GDN and GRN numbers follow at &HFB and &HFF.
        stockTransaction.ARTEFACT_TYPE = CType(buf(&HFA), Integer)
        stockTransaction.COST_PRICE = CDec(Sage50FileLayout.ReadDouble(buf, &H83))
        stockTransaction.DATE = Sage50FileLayout.ReadDate(buf, &HA5)
        stockTransaction.DETAILS = Sage50FileLayout.ReadCp1252String(buf, &H1F, &H3C).Trim
        stockTransaction.DISCOUNT_COST_PRICE = CDec(Sage50FileLayout.ReadDouble(buf, &H8B))
        stockTransaction.GDN_NUMBER = Sage50FileLayout.ReadInt32(buf, &HFB)
        stockTransaction.GRN_NUMBER = Sage50FileLayout.ReadInt32(buf, &HFF)
        stockTransaction.ISP_REFERENCE = Sage50FileLayout.ReadInt32(buf, &HF6)
        stockTransaction.NEXT_ITEM = Sage50FileLayout.ReadInt32(buf, &HA7)
        stockTransaction.PREV_ITEM = Sage50FileLayout.ReadInt32(buf, &HAB)
        stockTransaction.QTY_USED = CDec(Sage50FileLayout.ReadDouble(buf, &H9B))
        ' The quantities and prices are consecutive doubles: QUANTITY &H7B, COST_PRICE &H83,
        ' DISCOUNT_COST_PRICE &H8B, SALES_PRICE &H93 and QTY_USED &H9B.
        stockTransaction.QUANTITY = CDec(Sage50FileLayout.ReadDouble(buf, &H7B))
        stockTransaction.REFERENCE = Sage50FileLayout.ReadCp1252String(buf, &H5C, &H1E).Trim
        stockTransaction.SALES_PRICE = CDec(Sage50FileLayout.ReadDouble(buf, &H93))
        stockTransaction.STOCK_CODE = stockCode
        stockTransaction.TYPE = buf(&HA3)
        stockTransaction.costCodeId = Sage50FileLayout.ReadInt32(buf, &HF0)
        stockTransaction.projectId = Sage50FileLayout.ReadInt32(buf, &HEC)

        Return stockTransaction

    End Function


    Friend Function ReadSupplier(ByVal buf As [Byte](), ByVal accountRef As String) As SupplierFunctions.SupplierCode

        ' Mirrors ReadCustomer's layout and BaseOffset block. The key comes from the caller and is
        ' validated, and the record also includes bank, fund and payment-type fields.
        Dim supplierCode As New SupplierFunctions.SupplierCode

        supplierCode.ACCOUNT_REF = accountRef
        ' Same character-255 and string-table rejection as the other account readers, applied
        ' before any byte of buf is read.
        If supplierCode.ACCOUNT_REF.Contains(Chr(255)) Or supplierCode.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then Throw New InvalidRecordException(StringTable.GetString(-54333386))

        supplierCode.ACCOUNT_ON_HOLD = buf(&H45E)
        supplierCode.ACCOUNT_STATUS = Sage50FileLayout.ReadInt16(buf, &H697)
        supplierCode.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(buf, &H46, &H3C).Trim
        supplierCode.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(buf, &H83, &H3C).Trim
        supplierCode.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(buf, &HC0, &H3C).Trim
        supplierCode.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(buf, &HFD, &H3C).Trim
        supplierCode.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(buf, &H13A, &H3C).Trim
        supplierCode.ANALYSIS_1 = Sage50FileLayout.ReadCp1252String(buf, &H39F, &H1E).Trim
        supplierCode.ANALYSIS_2 = Sage50FileLayout.ReadCp1252String(buf, &H3BE, &H1E).Trim
        supplierCode.ANALYSIS_3 = Sage50FileLayout.ReadCp1252String(buf, &H3DD, &H1E).Trim
        ' BALANCE is the start of the version-dependent block. The months, dates and header links
        ' below use the same deltas as in ReadCustomer.
        supplierCode.BALANCE = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset))
        ' The bank details are 60-byte texts: account name &H460, bank name &H49D, then the
        ' address lines from &H4DA on the &H3D stride. The sort code is 10 bytes at &H60B, just
        ' before the account number at &H616.
        supplierCode.BANK_ACCOUNT_NAME = Sage50FileLayout.ReadCp1252String(buf, &H460, &H3C).Trim
        supplierCode.BANK_ACCOUNT_NUMBER = Sage50FileLayout.ReadCp1252String(buf, &H616, &H3C).Trim
        supplierCode.BANK_ADDITIONAL_REF1 = Sage50FileLayout.ReadCp1252String(buf, &HB11, &H3C).Trim
        supplierCode.BANK_ADDITIONAL_REF2 = Sage50FileLayout.ReadCp1252String(buf, &HB4E, &H3C).Trim
        supplierCode.BANK_ADDITIONAL_REF3 = Sage50FileLayout.ReadCp1252String(buf, &HB8B, &H3C).Trim
        supplierCode.BANK_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(buf, &H4DA, &H3C).Trim
        supplierCode.BANK_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(buf, &H517, &H3C).Trim
        supplierCode.BANK_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(buf, &H554, &H3C).Trim
        supplierCode.BANK_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(buf, &H591, &H3C).Trim
        supplierCode.BANK_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(buf, &H5CE, &H3C).Trim
        supplierCode.BANK_BICSWIFT = Sage50FileLayout.ReadCp1252String(buf, &HA97, &H3C).Trim
        supplierCode.BANK_IBAN = Sage50FileLayout.ReadCp1252String(buf, &HA5A, &H3C).Trim
        supplierCode.BANK_NAME = Sage50FileLayout.ReadCp1252String(buf, &H49D, &H3C).Trim
        supplierCode.BANK_ROLL_NUMBER = Sage50FileLayout.ReadCp1252String(buf, &HAD4, &H3C).Trim
        supplierCode.BANK_SORT_CODE = Sage50FileLayout.ReadCp1252String(buf, &H60B, &HA).Trim
        supplierCode.BUILD_SOCIETY_REF = Sage50FileLayout.ReadCp1252String(buf, &H8FD, &H3C).Trim
        supplierCode.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(buf, &H177, &H1E).Trim
        supplierCode.COUNTRY_CODE = Sage50FileLayout.ReadCp1252String(buf, &HA3E, 2).Trim
        supplierCode.CURRENCY = buf(&H45C)
        ' DEF_FUND_NUMBER is a four-byte integer at &HA52, just after the OVERRIDE_PRODUCT_NOMINAL
        ' byte at &HA51.
        supplierCode.DEF_FUND_NUMBER = Sage50FileLayout.ReadInt32(buf, &HA52)
        supplierCode.DEF_NOM_CODE = Sage50FileLayout.ReadCp1252String(buf, &H41B, 8).Trim
        supplierCode.DEF_TAX_CODE = Sage50FileLayout.ReadInt16(buf, &H689)
        supplierCode.DEPT_NUMBER = Sage50FileLayout.ReadInt16(buf, &H687)
        supplierCode.DISCOUNT_RATE = Sage50FileLayout.ReadDouble(buf, &H67B)
        supplierCode.E_MAIL = Sage50FileLayout.ReadCp1252String(buf, &H69D, &HFF).Trim
        supplierCode.E_MAIL2 = Sage50FileLayout.ReadCp1252String(buf, &HC5A, &HFF).Trim
        supplierCode.E_MAIL3 = Sage50FileLayout.ReadCp1252String(buf, &HD5A, &HFF).Trim
        supplierCode.INACTIVE_FLAG = buf(&HEA7)
        ' The header links use the same deltas as in ReadCustomer, while NO_OF_HEADER stays fixed
        ' at &H1443.
        supplierCode.FIRST_HEADER = Sage50FileLayout.ReadInt32(buf, BaseOffset + &H164)
        supplierCode.LAST_HEADER = Sage50FileLayout.ReadInt32(buf, BaseOffset + &H168)
        supplierCode.LAST_INV_DATE = Sage50FileLayout.ReadDate(buf, BaseOffset + 8)
        supplierCode.LAST_PAY_DATE = Sage50FileLayout.ReadDate(buf, BaseOffset + 10)
        supplierCode.NAME = Sage50FileLayout.ReadCp1252String(buf, 9, &H3C).Trim
        supplierCode.NO_OF_HEADER = Sage50FileLayout.ReadInt32(buf, &H1443)
        supplierCode.OVERRIDE_PRODUCT_NOMINAL = buf(&HA51)
        supplierCode.OVERRIDE_PRODUCT_TAX = buf(&H45F)
        supplierCode.PRICE_LIST_REF = Sage50FileLayout.ReadCp1252String(buf, &HA26, 8).Trim
        supplierCode.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(buf, &H653)
        supplierCode.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(buf, &H685)
        supplierCode.TELEPHONE = Sage50FileLayout.ReadCp1252String(buf, &H196, &H1E).Trim
        supplierCode.TELEPHONE_2 = Sage50FileLayout.ReadCp1252String(buf, &H89D, &H1E).Trim
        supplierCode.VAT_REG_NUMBER = Sage50FileLayout.ReadCp1252String(buf, &H424, &H14).Trim
        supplierCode.WWW = Sage50FileLayout.ReadCp1252String(buf, &H79D, &HFF).Trim

        supplierCode.ACCOUNT_MANAGER = Sage50FileLayout.ReadCp1252String(buf, &H9C4, &H3C).Trim()
        supplierCode.CREDIT_LIMIT = CDec(Sage50FileLayout.ReadDouble(buf, &H65B))
        ' The credit, invoice, payment and receipt months follow the same BaseOffset pattern as
        ' ReadCustomer. Credit month k is at + &H84 + 8 × (k − 1).
        supplierCode.CREDIT_MTH1 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H84))
        supplierCode.CREDIT_MTH2 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H8C))
        supplierCode.CREDIT_MTH3 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H94))
        supplierCode.CREDIT_MTH4 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H9C))
        supplierCode.CREDIT_MTH5 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &HA4))
        supplierCode.CREDIT_MTH6 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &HAC))
        supplierCode.CREDIT_MTH7 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &HB4))
        supplierCode.CREDIT_MTH8 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &HBC))
        supplierCode.CREDIT_MTH9 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &HC4))
        supplierCode.CREDIT_MTH10 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &HCC))
        supplierCode.CREDIT_MTH11 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &HD4))
        supplierCode.CREDIT_MTH12 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &HDC))
        supplierCode.CREDIT_POSITION = Sage50FileLayout.ReadInt16(buf, &HA41)
        supplierCode.INVOICE_MTH1 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + 20))
        supplierCode.INVOICE_MTH2 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + 28))
        supplierCode.INVOICE_MTH3 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + 36))
        supplierCode.INVOICE_MTH4 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + 44))
        supplierCode.INVOICE_MTH5 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + 52))
        supplierCode.INVOICE_MTH6 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + 60))
        supplierCode.INVOICE_MTH7 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + 68))
        supplierCode.INVOICE_MTH8 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + 76))
        supplierCode.INVOICE_MTH9 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + 84))
        supplierCode.INVOICE_MTH10 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + 92))
        supplierCode.INVOICE_MTH11 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + 100))
        supplierCode.INVOICE_MTH12 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + 108))
        supplierCode.PAYMENT_CF = CDec(Sage50FileLayout.ReadDouble(buf, &H143B))
        supplierCode.PAYMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(buf, &H683)
        supplierCode.PAYMENT_DUE_FROM = Sage50FileLayout.ReadUInt16(buf, &H10E5)
        supplierCode.PAYMENT_MTH1 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &HF4))
        supplierCode.PAYMENT_MTH2 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &HFC))
        supplierCode.PAYMENT_MTH3 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H104))
        supplierCode.PAYMENT_MTH4 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H10C))
        supplierCode.PAYMENT_MTH5 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H114))
        supplierCode.PAYMENT_MTH6 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H11C))
        supplierCode.PAYMENT_MTH7 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H124))
        supplierCode.PAYMENT_MTH8 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H12C))
        supplierCode.PAYMENT_MTH9 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H134))
        supplierCode.PAYMENT_MTH10 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H13C))
        supplierCode.PAYMENT_MTH11 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H144))
        supplierCode.PAYMENT_MTH12 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H14C))
        supplierCode.RECEIPT_MTH1 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H174))
        supplierCode.RECEIPT_MTH2 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H17C))
        supplierCode.RECEIPT_MTH3 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H184))
        supplierCode.RECEIPT_MTH4 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H18C))
        supplierCode.RECEIPT_MTH5 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H194))
        supplierCode.RECEIPT_MTH6 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H19C))
        supplierCode.RECEIPT_MTH7 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H1A4))
        supplierCode.RECEIPT_MTH8 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H1AC))
        supplierCode.RECEIPT_MTH9 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H1B4))
        supplierCode.RECEIPT_MTH10 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H1BC))
        supplierCode.RECEIPT_MTH11 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H1C4))
        supplierCode.RECEIPT_MTH12 = CDec(Sage50FileLayout.ReadDouble(buf, BaseOffset + &H1CC))
        supplierCode.SALES_REP = Sage50FileLayout.ReadCp1252String(buf, &H987, &H3C).Trim
        supplierCode.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(buf, &H685)
        ' BACS is a raw byte at &H8BC and PAYMENT_TYPE an unsigned 16-bit value at &HC32.
        ' TRADE_CONTACT at &HA01 is not trimmed.
        supplierCode.BACS = buf(&H8BC)
        supplierCode.PAYMENT_TYPE = Sage50FileLayout.ReadUInt16(buf, &HC32)
        supplierCode.TRADE_CONTACT = Sage50FileLayout.ReadCp1252String(buf, &HA01, &H1E)

        '------------------------------------------------------
        '   Populate supportive properties
        '------------------------------------------------------
        supplierCode.new_ACCOUNT_REF = supplierCode.ACCOUNT_REF
        ' The new_ copies start equal to the loaded values, as in ReadCustomer.
        supplierCode.new_NAME = supplierCode.NAME
        supplierCode.new_INACTIVE_FLAG = supplierCode.INACTIVE_FLAG

        Return supplierCode

    End Function

    ''' <summary>
    ''' Reads the single account record: first the control account numbers, then a table of 100 tax
    ''' codes. Both are published through their setters, and log entries 25000 to 25006 mark each
    ''' stage.
    ''' </summary>
    Friend Sub LoadTaxCodes()

        Dim taxCollector As New List(Of TaxFunctions.TaxCode)

        '-------------------------------------------------------------------------------------------------------------------------
        '    Open ACCOUNT.DTA and process all the records (there should only be 1 record in ACCOUNT.DTA)
        '-------------------------------------------------------------------------------------------------------------------------
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102433), 25000US, 25S, 0)
        ' OpenRecords is given a string-table file name and returns one byte array per record.
        Dim ll As List(Of Byte()) = RecordFile.OpenRecords(StringTable.GetString(-54347828), Sage50FileLayout.Sage50AccountsDtaFile.ACCOUNT, -1, -1)
        ' Anything other than exactly one record is treated as recoverable. A warning is logged
        ' and RecoverableException is thrown before any data is published.
        If (ll Is Nothing OrElse ll.Count <> 1) Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54102337), 25006US, 25S, 0)
            Throw New AdvantageCommonCode.RecoverableException()
        End If

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102382), 25001US, 25S, 0)
        ' The single record holds both the control numbers and the whole tax table, so it must be
        ' long enough for the last description. That description ends past byte 20060, and
        ' LAST_GRN is at &H4EF0 (20208).
        Dim buf As [Byte]() = ll(0)

        ' The control numbers are four-byte integers at multiples of 4 from 0 to 68, plus LAST_GRN
        ' far out at &H4EF0. They are published as one object before the tax loop runs.
        TaxFunctions.ControlData.setControlData(New TaxFunctions.ControlData() With {
             .ACCRUALS_NO = Sage50FileLayout.ReadInt32(buf, 36),
             .BADDEBTS_NO = Sage50FileLayout.ReadInt32(buf, 44),
             .CREDITORS_NO = Sage50FileLayout.ReadInt32(buf, 4),
             .DEBTORS_NO = Sage50FileLayout.ReadInt32(buf, 0),
             .DEFBANK_NO = Sage50FileLayout.ReadInt32(buf, 8),
             .DEFFINANCE_NO = Sage50FileLayout.ReadInt32(buf, 56),
             .DEFREVALUE_NO = Sage50FileLayout.ReadInt32(buf, 60),
             .DEFSALES_NO = Sage50FileLayout.ReadInt32(buf, 32),
             .LAST_GRN = Sage50FileLayout.ReadInt32(buf, &H4EF0),
             .MANUALADJUSTMENTS_NO = Sage50FileLayout.ReadInt32(buf, 68),
             .MISPOSTINGS_NO = Sage50FileLayout.ReadInt32(buf, 48),
             .PDISCOUNT_NO = Sage50FileLayout.ReadInt32(buf, 24),
             .PLYEARAC_NO = Sage50FileLayout.ReadInt32(buf, 28),
             .PREPAYMENTS_NO = Sage50FileLayout.ReadInt32(buf, 40),
             .PTAX_NO = Sage50FileLayout.ReadInt32(buf, 16),
             .SDISCOUNT_NO = Sage50FileLayout.ReadInt32(buf, 20),
             .STAX_NO = Sage50FileLayout.ReadInt32(buf, 12),
             .SUSPENSE_NO = Sage50FileLayout.ReadInt32(buf, 52),
             .VATLIABILITY_NO = Sage50FileLayout.ReadInt32(buf, 64)
        })

        '-------------------------------------------------------------------------------------------------------------------------
        '                   Now process the tax codes data.
        '-------------------------------------------------------------------------------------------------------------------------
        Const taxBase As Integer = &H64 'offset for start of TaxCd[X] items

        ' Each tax code takes 201 bytes. Within one entry, the rate double starts 8 bytes before
        ' the in-use byte and the description starts 4 bytes after it.
        Dim recordLength As Integer = 201 'SOAS 0xC9
        Dim rateNumber As Integer
        ' Always 100 codes, 0 to 99, added in order, so a code's position in the list equals its
        ' taxRateNumber.
        For rateNumber = 0 To 99
            ' For code 2, the in-use byte is at 100 + 402 = 502, the description at 506 and the
            ' rate at 494. For code 99, the in-use byte is at 19999 and the rate at 19991.
            Dim inUseOffset As Integer = taxBase + rateNumber * recordLength
            Dim descriptionOffset As Integer = taxBase + 4 + rateNumber * recordLength 'offset of start of Description (always a 60-length string)
            Dim rateOffset As Integer = taxBase - 8 + rateNumber * recordLength 'offset of start of rate
            Dim taxCode As New TaxFunctions.TaxCode
            With taxCode
                .taxRateNumber = rateNumber
                ' Any nonzero byte counts as in use. Unused codes are still added, with their
                ' description and rate as stored.
                .IN_USE = buf(inUseOffset) <> 0
                .DESCRIPTION = Sage50FileLayout.ReadCp1252String(buf, descriptionOffset, &H3C).Trim
                .RATE = CDec(Sage50FileLayout.ReadDouble(buf, rateOffset))
            End With
            taxCollector.Add(taxCode)
        Next

        ' The whole list is handed over at once, after all 100 entries are built. A failure
        ' part-way leaves the previous tax codes in place and skips the completion log entry.
        TaxFunctions.TaxCode.setTaxCodes(taxCollector)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102285), 25002US, 25S, 0)

    End Sub

End Module
