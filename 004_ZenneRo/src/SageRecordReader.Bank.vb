' Turns raw bank records into objects: BuildBankCode fills a BankFunctions.BankCode from one bank
' account record plus the key the caller already holds, and BuildBankRemittance fills a
' BankRemittanceData from one remittance line. Both read every field at a fixed byte offset
' through the module's shared Read helpers, so each offset must match the record the caller passes
' in. BuildBankCode rejects an unusable key with InvalidRecordException before reading any bytes;
' BuildBankRemittance has no such check.
Imports Sage50FileLayout

Partial Module SageRecordReader


    Friend Function BuildBankCode(_data As Byte(), _accountRef As String) As BankFunctions.BankCode


        Dim _bankCode As New BankFunctions.BankCode

        _bankCode.ACCOUNT_REF = _accountRef

        ' The key tested comes from the caller, not from the record bytes: a Chr(255) character or
        ' a match with the string-table entry aborts the build, and Or evaluates both tests even
        ' when the first is true.
        If _bankCode.ACCOUNT_REF.Contains(Chr(255)) Or _bankCode.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If

        _bankCode.ACCOUNT_TYPE = _data(534)
        _bankCode.CURRENCY = _data(497)
        _bankCode.FOREIGN_BALANCE = New Decimal(ReadDouble(_data, 1164))
        _bankCode.NAME = ReadCp1252String(_data, 9, 60).Trim
        ' The split counters are 32-bit integers: NO_OF_TRAN at 1785, then NO_OF_SPLIT,
        ' FIRST_SPLIT and LAST_SPLIT back to back at 1793, 1797 and 1801.
        _bankCode.FIRST_SPLIT = ReadInt32(_data, 1797)
        _bankCode.LAST_SPLIT = ReadInt32(_data, 1801)
        _bankCode.NO_OF_SPLIT = ReadInt32(_data, 1793)
        _bankCode.NO_OF_TRAN = ReadInt32(_data, 1785)

        Return _bankCode

    End Function

    Friend Function BuildBankRemittance(_data As Byte()) As BankRemittanceData

        Dim _bankRemittanceData As New BankRemittanceData

        ' No text is trimmed in this builder, so each string comes back exactly as
        ' ReadCp1252String returns it; the five 60-character address fields start 61 bytes apart
        ' (283, 344, 405, 466, 527).
        _bankRemittanceData.ACCOUNT_REF = ReadCp1252String(_data, 27, 8)
        _bankRemittanceData.ADDRESS_1 = ReadCp1252String(_data, 283, 60)
        _bankRemittanceData.ADDRESS_2 = ReadCp1252String(_data, 344, 60)
        _bankRemittanceData.ADDRESS_3 = ReadCp1252String(_data, 405, 60)
        _bankRemittanceData.ADDRESS_4 = ReadCp1252String(_data, 466, 60)
        _bankRemittanceData.ADDRESS_5 = ReadCp1252String(_data, 527, 60)
        _bankRemittanceData.BANK = ReadCp1252String(_data, 18, 8)
        _bankRemittanceData.CHEQUE_NO = ReadCp1252String(_data, 36, 30)
        _bankRemittanceData.DATE = ReadDate(_data, 76)
        _bankRemittanceData.DETAILS = ReadCp1252String(_data, 109, 60)
        _bankRemittanceData.FAX = ReadCp1252String(_data, 619, 30)
        _bankRemittanceData.FOREIGN_RATE = New Decimal(ReadDouble(_data, 206))
        ' GROSS_AMOUNT, PAYMENT_AMOUNT, NET_AMOUNT, VAT_AMOUNT and FOREIGN_RATE are consecutive
        ' doubles from 174 to 206; New Decimal throws OverflowException on a NaN, infinite or
        ' out-of-range value, which ends the build.
        _bankRemittanceData.GROSS_AMOUNT = New Decimal(ReadDouble(_data, 174))
        _bankRemittanceData.INDEX = ReadCp1252String(_data, 9, 8)
        _bankRemittanceData.INV_REF = ReadCp1252String(_data, 78, 30)
        _bankRemittanceData.LASTLINE_FLAG = ReadInt16(_data, 218)
        _bankRemittanceData.NAME = ReadCp1252String(_data, 222, 60)
        _bankRemittanceData.NET_AMOUNT = New Decimal(ReadDouble(_data, 190))
        _bankRemittanceData.PAYMENT_AMOUNT = New Decimal(ReadDouble(_data, 182))
        _bankRemittanceData.PAYMENT_DATE = ReadDate(_data, 67)
        _bankRemittanceData.PAYMENT_FLAG = ReadInt16(_data, 216)
        _bankRemittanceData.PAYMENT_NO = ReadInt32(_data, 69)
        _bankRemittanceData.PRINTED_FLAG = ReadInt16(_data, 214)
        _bankRemittanceData.TAX_CODE = ReadCp1252String(_data, 170, 3)
        _bankRemittanceData.TELEPHONE = ReadCp1252String(_data, 588, 30)
        _bankRemittanceData.TRAN_TYPE = ReadCp1252String(_data, 73, 2)
        _bankRemittanceData.URN = ReadCp1252String(_data, 0, 8)
        _bankRemittanceData.VAT_AMOUNT = New Decimal(ReadDouble(_data, 198))

        Return _bankRemittanceData

    End Function

End Module
