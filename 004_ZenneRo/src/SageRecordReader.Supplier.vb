' Builds a SupplierFunctions.SupplierCode from one supplier record and the account reference the
' caller supplies. After rejecting an unusable reference, it reads contact, bank and remittance
' details from fixed offsets, and the balance, monthly history and header links relative to
' RecordBaseOffset, in the same layout BuildCustomer uses for the fields they share. It finishes
' by copying reference, name and inactive flag into the new_ fields.
Imports Sage50FileLayout

Partial Module SageRecordReader

    Friend Function BuildSupplier(_data As Byte(), _accountRef As String) As SupplierFunctions.SupplierCode

        Dim _supplierCode As New SupplierFunctions.SupplierCode

        _supplierCode.ACCOUNT_REF = _accountRef

        ' The tested reference is the caller's argument and stays as ACCOUNT_REF; a Chr(255)
        ' character or a match with the string-table entry throws InvalidRecordException before
        ' any byte is read.
        If _supplierCode.ACCOUNT_REF.Contains(Chr(255)) Or _supplierCode.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If

        ' ACCOUNT_ON_HOLD at 1118, CURRENCY at 1116 and OVERRIDE_PRODUCT_TAX at 1119 are raw
        ' single bytes, as in BuildCustomer.
        _supplierCode.ACCOUNT_ON_HOLD = _data(1118)
        _supplierCode.ACCOUNT_STATUS = ReadInt16(_data, 1687)
        ' Address lines are 60-character fields at a 61-byte stride: 70, 131, 192, 253, 314.
        _supplierCode.ADDRESS_1 = ReadCp1252String(_data, 70, 60).Trim
        _supplierCode.ADDRESS_2 = ReadCp1252String(_data, 131, 60).Trim
        _supplierCode.ADDRESS_3 = ReadCp1252String(_data, 192, 60).Trim
        _supplierCode.ADDRESS_4 = ReadCp1252String(_data, 253, 60).Trim
        _supplierCode.ADDRESS_5 = ReadCp1252String(_data, 314, 60).Trim
        _supplierCode.ANALYSIS_1 = ReadCp1252String(_data, 927, 30).Trim
        _supplierCode.ANALYSIS_2 = ReadCp1252String(_data, 958, 30).Trim
        _supplierCode.ANALYSIS_3 = ReadCp1252String(_data, 989, 30).Trim
        ' BALANCE anchors the relocatable block: with RecordBaseOffset at 10, LAST_INV_DATE would
        ' come from byte 18 and FIRST_HEADER from 366.
        _supplierCode.BALANCE = New Decimal(ReadDouble(_data, RecordBaseOffset))
        ' Bank details fill 1120 to 1617: account name, bank name and five bank address lines at a
        ' 61-byte stride from 1120, then the ten-character sort code at 1547 and account number at
        ' 1558.
        _supplierCode.BANK_ACCOUNT_NAME = ReadCp1252String(_data, 1120, 60).Trim
        _supplierCode.BANK_ACCOUNT_NUMBER = ReadCp1252String(_data, 1558, 60).Trim
        _supplierCode.BANK_ADDITIONAL_REF1 = ReadCp1252String(_data, 2833, 60).Trim
        _supplierCode.BANK_ADDITIONAL_REF2 = ReadCp1252String(_data, 2894, 60).Trim
        _supplierCode.BANK_ADDITIONAL_REF3 = ReadCp1252String(_data, 2955, 60).Trim
        _supplierCode.BANK_ADDRESS_1 = ReadCp1252String(_data, 1242, 60).Trim
        _supplierCode.BANK_ADDRESS_2 = ReadCp1252String(_data, 1303, 60).Trim
        _supplierCode.BANK_ADDRESS_3 = ReadCp1252String(_data, 1364, 60).Trim
        _supplierCode.BANK_ADDRESS_4 = ReadCp1252String(_data, 1425, 60).Trim
        _supplierCode.BANK_ADDRESS_5 = ReadCp1252String(_data, 1486, 60).Trim
        ' The later bank fields sit apart at 2650 (IBAN), 2711 (BIC/SWIFT), 2772 (roll number) and
        ' 2833 to 2955 (three additional references), again 61 bytes apart.
        _supplierCode.BANK_BICSWIFT = ReadCp1252String(_data, 2711, 60).Trim
        _supplierCode.BANK_IBAN = ReadCp1252String(_data, 2650, 60).Trim
        _supplierCode.BANK_NAME = ReadCp1252String(_data, 1181, 60).Trim
        _supplierCode.BANK_ROLL_NUMBER = ReadCp1252String(_data, 2772, 60).Trim
        _supplierCode.BANK_SORT_CODE = ReadCp1252String(_data, 1547, 10).Trim
        _supplierCode.BUILD_SOCIETY_REF = ReadCp1252String(_data, 2301, 60).Trim
        _supplierCode.CONTACT_NAME = ReadCp1252String(_data, 375, 30).Trim

        _supplierCode.COUNTRY_CODE = ReadCp1252String(_data, 2622, 2).Trim
        _supplierCode.CURRENCY = _data(1116)
        ' DEF_FUND_NUMBER is a 32-bit value at 2642, just after the OVERRIDE_PRODUCT_NOMINAL byte
        ' at 2641.
        _supplierCode.DEF_FUND_NUMBER = ReadInt32(_data, 2642)
        _supplierCode.DEF_NOM_CODE = ReadCp1252String(_data, 1051, 8).Trim
        _supplierCode.DEF_TAX_CODE = ReadInt16(_data, 1673)
        _supplierCode.DEPT_NUMBER = ReadInt16(_data, 1671)
        _supplierCode.DISCOUNT_RATE = ReadDouble(_data, 1659)
        ' The e-mail fields are 255 characters each; E_MAIL2 and E_MAIL3 sit 256 bytes apart at
        ' 3162 and 3418.
        _supplierCode.E_MAIL = ReadCp1252String(_data, 1693, 255).Trim
        _supplierCode.E_MAIL2 = ReadCp1252String(_data, 3162, 255).Trim
        _supplierCode.E_MAIL3 = ReadCp1252String(_data, 3418, 255).Trim
        _supplierCode.INACTIVE_FLAG = _data(3751)
        _supplierCode.FIRST_HEADER = ReadInt32(_data, RecordBaseOffset + 356)
        _supplierCode.LAST_HEADER = ReadInt32(_data, RecordBaseOffset + 360)
        ' LAST_INV_DATE and LAST_PAY_DATE are two bytes apart in the relocatable block.
        _supplierCode.LAST_INV_DATE = ReadDate(_data, RecordBaseOffset + 8)
        _supplierCode.LAST_PAY_DATE = ReadDate(_data, RecordBaseOffset + 10)
        ' NAME is 60 characters from byte 9, after the record's first nine bytes.
        _supplierCode.NAME = ReadCp1252String(_data, 9, 60).Trim
        _supplierCode.NO_OF_HEADER = ReadInt32(_data, 5187)
        _supplierCode.OVERRIDE_PRODUCT_NOMINAL = _data(2641)
        _supplierCode.OVERRIDE_PRODUCT_TAX = _data(1119)
        _supplierCode.PRICE_LIST_REF = ReadCp1252String(_data, 2598, 8).Trim
        _supplierCode.SETTLEMENT_DISC_RATE = ReadDouble(_data, 1619)
        _supplierCode.SETTLEMENT_DUE_DAYS = ReadInt16(_data, 1669)
        _supplierCode.TELEPHONE = ReadCp1252String(_data, 406, 30).Trim
        _supplierCode.TELEPHONE_2 = ReadCp1252String(_data, 2205, 30).Trim
        _supplierCode.VAT_REG_NUMBER = ReadCp1252String(_data, 1060, 20).Trim

        _supplierCode.ACCOUNT_MANAGER = ReadCp1252String(_data, 2500, 60).Trim
        _supplierCode.CREDIT_LIMIT = New Decimal(ReadDouble(_data, 1627))
        ' Credit month n is at RecordBaseOffset + 132 + (n - 1) * 8, so month 12 is at + 220.
        _supplierCode.CREDIT_MTH1 = New Decimal(ReadDouble(_data, RecordBaseOffset + 132))
        _supplierCode.CREDIT_MTH2 = New Decimal(ReadDouble(_data, RecordBaseOffset + 140))
        _supplierCode.CREDIT_MTH3 = New Decimal(ReadDouble(_data, RecordBaseOffset + 148))
        _supplierCode.CREDIT_MTH4 = New Decimal(ReadDouble(_data, RecordBaseOffset + 156))
        _supplierCode.CREDIT_MTH5 = New Decimal(ReadDouble(_data, RecordBaseOffset + 164))
        _supplierCode.CREDIT_MTH6 = New Decimal(ReadDouble(_data, RecordBaseOffset + 172))
        _supplierCode.CREDIT_MTH7 = New Decimal(ReadDouble(_data, RecordBaseOffset + 180))
        _supplierCode.CREDIT_MTH8 = New Decimal(ReadDouble(_data, RecordBaseOffset + 188))
        _supplierCode.CREDIT_MTH9 = New Decimal(ReadDouble(_data, RecordBaseOffset + 196))
        _supplierCode.CREDIT_MTH10 = New Decimal(ReadDouble(_data, RecordBaseOffset + 204))
        _supplierCode.CREDIT_MTH11 = New Decimal(ReadDouble(_data, RecordBaseOffset + 212))
        _supplierCode.CREDIT_MTH12 = New Decimal(ReadDouble(_data, RecordBaseOffset + 220))
        _supplierCode.CREDIT_POSITION = ReadInt16(_data, 2625)
        ' Invoice history uses the same stride from + 20; month 6 is at 20 + 5 * 8 = + 60.
        _supplierCode.INVOICE_MTH1 = New Decimal(ReadDouble(_data, RecordBaseOffset + 20))
        _supplierCode.INVOICE_MTH2 = New Decimal(ReadDouble(_data, RecordBaseOffset + 28))
        _supplierCode.INVOICE_MTH3 = New Decimal(ReadDouble(_data, RecordBaseOffset + 36))
        _supplierCode.INVOICE_MTH4 = New Decimal(ReadDouble(_data, RecordBaseOffset + 44))
        _supplierCode.INVOICE_MTH5 = New Decimal(ReadDouble(_data, RecordBaseOffset + 52))
        _supplierCode.INVOICE_MTH6 = New Decimal(ReadDouble(_data, RecordBaseOffset + 60))
        _supplierCode.INVOICE_MTH7 = New Decimal(ReadDouble(_data, RecordBaseOffset + 68))
        _supplierCode.INVOICE_MTH8 = New Decimal(ReadDouble(_data, RecordBaseOffset + 76))
        _supplierCode.INVOICE_MTH9 = New Decimal(ReadDouble(_data, RecordBaseOffset + 84))
        _supplierCode.INVOICE_MTH10 = New Decimal(ReadDouble(_data, RecordBaseOffset + 92))
        _supplierCode.INVOICE_MTH11 = New Decimal(ReadDouble(_data, RecordBaseOffset + 100))
        _supplierCode.INVOICE_MTH12 = New Decimal(ReadDouble(_data, RecordBaseOffset + 108))
        ' PAYMENT_CF at 5179 and NO_OF_HEADER at 5187 use fixed offsets rather than
        ' RecordBaseOffset.
        _supplierCode.PAYMENT_CF = New Decimal(ReadDouble(_data, 5179))
        _supplierCode.PAYMENT_DUE_DAYS = ReadInt16(_data, 1667)
        _supplierCode.PAYMENT_DUE_FROM = ReadUInt16(_data, 4325)
        ' Payment history runs from + 244 to + 332 and receipts from + 372 to + 460; FIRST_HEADER
        ' and LAST_HEADER at + 356 and + 360 fall between them.
        _supplierCode.PAYMENT_MTH1 = New Decimal(ReadDouble(_data, RecordBaseOffset + 244))
        _supplierCode.PAYMENT_MTH2 = New Decimal(ReadDouble(_data, RecordBaseOffset + 252))
        _supplierCode.PAYMENT_MTH3 = New Decimal(ReadDouble(_data, RecordBaseOffset + 260))
        _supplierCode.PAYMENT_MTH4 = New Decimal(ReadDouble(_data, RecordBaseOffset + 268))
        _supplierCode.PAYMENT_MTH5 = New Decimal(ReadDouble(_data, RecordBaseOffset + 276))
        _supplierCode.PAYMENT_MTH6 = New Decimal(ReadDouble(_data, RecordBaseOffset + 284))
        _supplierCode.PAYMENT_MTH7 = New Decimal(ReadDouble(_data, RecordBaseOffset + 292))
        _supplierCode.PAYMENT_MTH8 = New Decimal(ReadDouble(_data, RecordBaseOffset + 300))
        _supplierCode.PAYMENT_MTH9 = New Decimal(ReadDouble(_data, RecordBaseOffset + 308))
        _supplierCode.PAYMENT_MTH10 = New Decimal(ReadDouble(_data, RecordBaseOffset + 316))
        _supplierCode.PAYMENT_MTH11 = New Decimal(ReadDouble(_data, RecordBaseOffset + 324))
        _supplierCode.PAYMENT_MTH12 = New Decimal(ReadDouble(_data, RecordBaseOffset + 332))
        _supplierCode.RECEIPT_MTH1 = New Decimal(ReadDouble(_data, RecordBaseOffset + 372))
        _supplierCode.RECEIPT_MTH2 = New Decimal(ReadDouble(_data, RecordBaseOffset + 380))
        _supplierCode.RECEIPT_MTH3 = New Decimal(ReadDouble(_data, RecordBaseOffset + 388))
        _supplierCode.RECEIPT_MTH4 = New Decimal(ReadDouble(_data, RecordBaseOffset + 396))
        _supplierCode.RECEIPT_MTH5 = New Decimal(ReadDouble(_data, RecordBaseOffset + 404))
        _supplierCode.RECEIPT_MTH6 = New Decimal(ReadDouble(_data, RecordBaseOffset + 412))
        _supplierCode.RECEIPT_MTH7 = New Decimal(ReadDouble(_data, RecordBaseOffset + 420))
        _supplierCode.RECEIPT_MTH8 = New Decimal(ReadDouble(_data, RecordBaseOffset + 428))
        _supplierCode.RECEIPT_MTH9 = New Decimal(ReadDouble(_data, RecordBaseOffset + 436))
        _supplierCode.RECEIPT_MTH10 = New Decimal(ReadDouble(_data, RecordBaseOffset + 444))
        _supplierCode.RECEIPT_MTH11 = New Decimal(ReadDouble(_data, RecordBaseOffset + 452))
        _supplierCode.RECEIPT_MTH12 = New Decimal(ReadDouble(_data, RecordBaseOffset + 460))
        _supplierCode.SALES_REP = ReadCp1252String(_data, 2439, 60).Trim
        _supplierCode.SETTLEMENT_DUE_DAYS = ReadInt16(_data, 1669)
        ' BACS is one raw byte at 2236 and PAYMENT_TYPE a 16-bit unsigned value at 3122.
        _supplierCode.BACS = _data(2236)
        _supplierCode.PAYMENT_TYPE = ReadUInt16(_data, 3122)
        _supplierCode.TRADE_CONTACT = ReadCp1252String(_data, 2561, 30)

        ' The new_ copies are taken after every read, so they match the final reference, name and
        ' inactive flag.
        _supplierCode.new_ACCOUNT_REF = _supplierCode.ACCOUNT_REF
        _supplierCode.new_NAME = _supplierCode.NAME
        _supplierCode.new_INACTIVE_FLAG = _supplierCode.INACTIVE_FLAG


        Return _supplierCode

    End Function

End Module
