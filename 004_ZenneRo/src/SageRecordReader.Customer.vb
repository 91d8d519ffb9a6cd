' Builds a fully populated CustomerFunctions.Customer from one customer account record. The
' account reference is read and validated first, so a bad record throws InvalidRecordException
' before any other field is touched. Contact, address and setting fields use fixed offsets, while
' the balance, monthly history and header links are read relative to RecordBaseOffset, which
' shifts them together by one computed amount. The builder ends by copying reference, name and
' inactive flag into the new_ fields and setting fullyLoaded.
Imports Sage50FileLayout

Partial Module SageRecordReader

    Friend Function BuildCustomer(_data As Byte()) As CustomerFunctions.Customer

        Dim _customer As New CustomerFunctions.Customer


        _customer.ACCOUNT_REF = ReadCp1252String(_data, 0, 8).Trim

        ' The reference must neither contain a Chr(255) character nor equal the string-table entry
        ' compared here; either case throws InvalidRecordException.
        If _customer.ACCOUNT_REF.Contains(Chr(255)) Or _customer.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If

        ' CURRENCY, DISCOUNT_TYPE, ACCOUNT_ON_HOLD and OVERRIDE_PRODUCT_TAX are four consecutive
        ' raw bytes at 1116 to 1119, copied without range checks.
        _customer.ACCOUNT_ON_HOLD = _data(1118)
        _customer.ACCOUNT_STATUS = ReadInt16(_data, 1687)
        ' Address lines are 60-character fields 61 bytes apart (70, 131, 192, 253, 314); the
        ' delivery address uses the same stride from 529.
        _customer.ADDRESS_1 = ReadCp1252String(_data, 70, 60).Trim
        _customer.ADDRESS_2 = ReadCp1252String(_data, 131, 60).Trim
        _customer.ADDRESS_3 = ReadCp1252String(_data, 192, 60).Trim
        _customer.ADDRESS_4 = ReadCp1252String(_data, 253, 60).Trim
        _customer.ADDRESS_5 = ReadCp1252String(_data, 314, 60).Trim
        ' BALANCE opens the relocatable block: every read written as RecordBaseOffset + n moves
        ' with it, so with RecordBaseOffset at 10, LAST_INV_DATE would come from byte 18.
        _customer.BALANCE = New Decimal(ReadDouble(_data, RecordBaseOffset))
        _customer.ANALYSIS_1 = ReadCp1252String(_data, 927, 30).Trim
        _customer.ANALYSIS_2 = ReadCp1252String(_data, 958, 30).Trim
        _customer.ANALYSIS_3 = ReadCp1252String(_data, 989, 30).Trim
        _customer.CONTACT_NAME = ReadCp1252String(_data, 375, 30).Trim
        _customer.COUNTRY_CODE = ReadCp1252String(_data, 2622, 2).Trim
        _customer.CURRENCY = _data(1116)
        _customer.DEF_NOM_CODE = ReadCp1252String(_data, 1051, 8).Trim
        _customer.DEF_TAX_CODE = ReadInt16(_data, 1673)
        _customer.DEL_NAME = ReadCp1252String(_data, 468, 60).Trim
        _customer.DEL_ADDRESS_1 = ReadCp1252String(_data, 529, 60).Trim
        _customer.DEL_ADDRESS_2 = ReadCp1252String(_data, 590, 60).Trim
        _customer.DEL_ADDRESS_3 = ReadCp1252String(_data, 651, 60).Trim
        _customer.DEL_ADDRESS_4 = ReadCp1252String(_data, 712, 60).Trim
        _customer.DEL_ADDRESS_5 = ReadCp1252String(_data, 773, 60).Trim
        _customer.DEPT_NUMBER = ReadInt16(_data, 1671)
        _customer.DISCOUNT_RATE = New Decimal(ReadDouble(_data, 1659))
        _customer.DISCOUNT_TYPE = _data(1117)
        ' E_MAIL sits at 1693, while E_MAIL2 and E_MAIL3 are 256 bytes apart at 3162 and 3418,
        ' each 255 characters.
        _customer.E_MAIL = ReadCp1252String(_data, 1693, 255).Trim
        _customer.E_MAIL2 = ReadCp1252String(_data, 3162, 255).Trim
        _customer.E_MAIL3 = ReadCp1252String(_data, 3418, 255).Trim
        _customer.FIRST_HEADER = ReadInt32(_data, RecordBaseOffset + 356)
        _customer.INACTIVE_FLAG = _data(3751)
        _customer.LAST_HEADER = ReadInt32(_data, RecordBaseOffset + 360)
        ' LAST_INV_DATE and LAST_PAY_DATE are only two bytes apart.
        _customer.LAST_INV_DATE = ReadDate(_data, RecordBaseOffset + 8)
        _customer.LAST_PAY_DATE = ReadDate(_data, RecordBaseOffset + 10)
        _customer.NAME = ReadCp1252String(_data, 9, 60).Trim
        _customer.NO_OF_HEADER = ReadInt32(_data, 5187)
        _customer.OVERRIDE_PRODUCT_NOMINAL = _data(2641)
        _customer.OVERRIDE_PRODUCT_TAX = _data(1119)
        _customer.PRICE_LIST_REF = ReadCp1252String(_data, 2598, 8).Trim

        Try
            ' The untyped Catch turns any failed OA date read into the OLE Automation zero date,
            ' so a damaged audit timestamp never stops the customer from loading.
            _customer.RECORD_CREATE_DATE = ReadOADate(_data, 5321)
        Catch
            _customer.RECORD_CREATE_DATE = New Date(1899, 12, 30)
        End Try
        Try
            _customer.RECORD_MODIFY_DATE = ReadOADate(_data, 5329)
        Catch
            _customer.RECORD_MODIFY_DATE = New Date(1899, 12, 30)
        End Try

        _customer.SETTLEMENT_DISC_RATE = New Decimal(ReadDouble(_data, 1619))
        _customer.SETTLEMENT_DUE_DAYS = ReadInt16(_data, 1669)
        _customer.TELEPHONE = ReadCp1252String(_data, 406, 30).Trim
        _customer.TELEPHONE_2 = ReadCp1252String(_data, 2205, 30).Trim
        _customer.TRADER_FOREIGN_BALANCE = New Decimal(ReadDouble(_data, RecordBaseOffset + 482))
        _customer.VAT_REG_NUMBER = ReadCp1252String(_data, 1060, 20).Trim
        _customer.WWW = ReadCp1252String(_data, 1949, 255).Trim

        _customer.ACCOUNT_MANAGER = ReadCp1252String(_data, 2500, 60).Trim
        _customer.CREDIT_LIMIT = New Decimal(ReadDouble(_data, 1627))
        ' The twelve monthly credit totals are consecutive doubles: month n is at RecordBaseOffset
        ' + 132 + (n - 1) * 8, so month 7 is at + 180 and month 12 at + 220.
        _customer.CREDIT_MTH1 = New Decimal(ReadDouble(_data, RecordBaseOffset + 132))
        _customer.CREDIT_MTH2 = New Decimal(ReadDouble(_data, RecordBaseOffset + 140))
        _customer.CREDIT_MTH3 = New Decimal(ReadDouble(_data, RecordBaseOffset + 148))
        _customer.CREDIT_MTH4 = New Decimal(ReadDouble(_data, RecordBaseOffset + 156))
        _customer.CREDIT_MTH5 = New Decimal(ReadDouble(_data, RecordBaseOffset + 164))
        _customer.CREDIT_MTH6 = New Decimal(ReadDouble(_data, RecordBaseOffset + 172))
        _customer.CREDIT_MTH7 = New Decimal(ReadDouble(_data, RecordBaseOffset + 180))
        _customer.CREDIT_MTH8 = New Decimal(ReadDouble(_data, RecordBaseOffset + 188))
        _customer.CREDIT_MTH9 = New Decimal(ReadDouble(_data, RecordBaseOffset + 196))
        _customer.CREDIT_MTH10 = New Decimal(ReadDouble(_data, RecordBaseOffset + 204))
        _customer.CREDIT_MTH11 = New Decimal(ReadDouble(_data, RecordBaseOffset + 212))
        _customer.CREDIT_MTH12 = New Decimal(ReadDouble(_data, RecordBaseOffset + 220))
        _customer.CREDIT_POSITION = ReadInt16(_data, 2625)
        ' Invoice history uses the same eight-byte stride from + 20: month 12 is at 20 + 11 * 8 =
        ' + 108.
        _customer.INVOICE_MTH1 = New Decimal(ReadDouble(_data, RecordBaseOffset + 20))
        _customer.INVOICE_MTH2 = New Decimal(ReadDouble(_data, RecordBaseOffset + 28))
        _customer.INVOICE_MTH3 = New Decimal(ReadDouble(_data, RecordBaseOffset + 36))
        _customer.INVOICE_MTH4 = New Decimal(ReadDouble(_data, RecordBaseOffset + 44))
        _customer.INVOICE_MTH5 = New Decimal(ReadDouble(_data, RecordBaseOffset + 52))
        _customer.INVOICE_MTH6 = New Decimal(ReadDouble(_data, RecordBaseOffset + 60))
        _customer.INVOICE_MTH7 = New Decimal(ReadDouble(_data, RecordBaseOffset + 68))
        _customer.INVOICE_MTH8 = New Decimal(ReadDouble(_data, RecordBaseOffset + 76))
        _customer.INVOICE_MTH9 = New Decimal(ReadDouble(_data, RecordBaseOffset + 84))
        _customer.INVOICE_MTH10 = New Decimal(ReadDouble(_data, RecordBaseOffset + 92))
        _customer.INVOICE_MTH11 = New Decimal(ReadDouble(_data, RecordBaseOffset + 100))
        _customer.INVOICE_MTH12 = New Decimal(ReadDouble(_data, RecordBaseOffset + 108))
        ' PAYMENT_CF at 5179 and NO_OF_HEADER at 5187 are fixed offsets outside the relocatable
        ' block, even though FIRST_HEADER and LAST_HEADER move with RecordBaseOffset.
        _customer.PAYMENT_CF = New Decimal(ReadDouble(_data, 5179))
        _customer.PAYMENT_DUE_DAYS = ReadInt16(_data, 1667)
        _customer.PAYMENT_DUE_FROM = ReadUInt16(_data, 4325)
        ' Payment history runs from + 244 to + 332 and receipt history from + 372 to + 460, each
        ' twelve doubles eight bytes apart; FIRST_HEADER at + 356 and LAST_HEADER at + 360 sit
        ' between them.
        _customer.PAYMENT_MTH1 = New Decimal(ReadDouble(_data, RecordBaseOffset + 244))
        _customer.PAYMENT_MTH2 = New Decimal(ReadDouble(_data, RecordBaseOffset + 252))
        _customer.PAYMENT_MTH3 = New Decimal(ReadDouble(_data, RecordBaseOffset + 260))
        _customer.PAYMENT_MTH4 = New Decimal(ReadDouble(_data, RecordBaseOffset + 268))
        _customer.PAYMENT_MTH5 = New Decimal(ReadDouble(_data, RecordBaseOffset + 276))
        _customer.PAYMENT_MTH6 = New Decimal(ReadDouble(_data, RecordBaseOffset + 284))
        _customer.PAYMENT_MTH7 = New Decimal(ReadDouble(_data, RecordBaseOffset + 292))
        _customer.PAYMENT_MTH8 = New Decimal(ReadDouble(_data, RecordBaseOffset + 300))
        _customer.PAYMENT_MTH9 = New Decimal(ReadDouble(_data, RecordBaseOffset + 308))
        _customer.PAYMENT_MTH10 = New Decimal(ReadDouble(_data, RecordBaseOffset + 316))
        _customer.PAYMENT_MTH11 = New Decimal(ReadDouble(_data, RecordBaseOffset + 324))
        _customer.PAYMENT_MTH12 = New Decimal(ReadDouble(_data, RecordBaseOffset + 332))
        _customer.RECEIPT_MTH1 = New Decimal(ReadDouble(_data, RecordBaseOffset + 372))
        _customer.RECEIPT_MTH2 = New Decimal(ReadDouble(_data, RecordBaseOffset + 380))
        _customer.RECEIPT_MTH3 = New Decimal(ReadDouble(_data, RecordBaseOffset + 388))
        _customer.RECEIPT_MTH4 = New Decimal(ReadDouble(_data, RecordBaseOffset + 396))
        _customer.RECEIPT_MTH5 = New Decimal(ReadDouble(_data, RecordBaseOffset + 404))
        _customer.RECEIPT_MTH6 = New Decimal(ReadDouble(_data, RecordBaseOffset + 412))
        _customer.RECEIPT_MTH7 = New Decimal(ReadDouble(_data, RecordBaseOffset + 420))
        _customer.RECEIPT_MTH8 = New Decimal(ReadDouble(_data, RecordBaseOffset + 428))
        _customer.RECEIPT_MTH9 = New Decimal(ReadDouble(_data, RecordBaseOffset + 436))
        _customer.RECEIPT_MTH10 = New Decimal(ReadDouble(_data, RecordBaseOffset + 444))
        _customer.RECEIPT_MTH11 = New Decimal(ReadDouble(_data, RecordBaseOffset + 452))
        _customer.RECEIPT_MTH12 = New Decimal(ReadDouble(_data, RecordBaseOffset + 460))
        _customer.SALES_REP = ReadCp1252String(_data, 2439, 60).Trim
        _customer.SETTLEMENT_DUE_DAYS = ReadInt16(_data, 1669)

        ' The new_ fields are copied after every read, so they hold the final reference, name and
        ' inactive flag.
        _customer.new_ACCOUNT_REF = _customer.ACCOUNT_REF
        _customer.new_NAME = _customer.NAME
        _customer.new_INACTIVE_FLAG = _customer.INACTIVE_FLAG

        ' fullyLoaded is set only after all reads succeed; any earlier exception means no customer
        ' is returned at all.
        _customer.fullyLoaded = True

        Return _customer

    End Function

End Module
