''' <summary>
''' Reads and writes the company's fixed-length data records, the 13-byte code index file and the
''' matching database tables. Paths are built by appending to CompanyPaths.getCompanyDirectory().
''' </summary>
Friend Module DtaFileStore

    ''' <summary>
    ''' Reads and writes the current company's records carrying cost, depreciation and nominal
    ''' fields, kept in two stores: fixed-length binary records in ASTDATA.DTA with a
    ''' 13-byte-per-entry code index in ASTIDX.INI, and tables in the company database. The database
    ''' is reached through late-bound CallByName calls whose member names come from
    ''' StringResolver.ResolveString. Each such access is bracketed by CompanyData.loadCompanyTables
    ''' and unloadCompanyTables. File readers take each record's number from its 1-based place in
    ''' the file, and dates are stored as day counts from BaseDate. SaveTransactionWithIndex writes
    ''' a data record, updates or appends its index entry, then has RewriteIndexSorted rewrite the
    ''' whole index in code order. Other readers scan the category, access and header files into
    ''' lists.
    ''' </summary>
    Private Const BaseDate As Date = #12/31/1969#
    Friend TransactionCache As List(Of TransactionRecord) = Nothing
    Friend TransactionIndex As Dictionary(Of Integer, TransactionRecord) = Nothing

    ''' <summary>
    ''' Builds a light list holding only Code, Description and RecordNumber for each row, and copies
    ''' Code into LookupKey. CBool turns any non-zero lineNumber into True, which selects the
    ''' database passed to getCompanyDatabase. Because this is a Do…Loop Until, the first row is
    ''' read before the advance call at the bottom is first checked.
    ''' </summary>
    Friend Function LoadTransactionsFromRecordset(ByVal lineNumber As AdvantageMaintenanceService.Constants.lineNumberConstants) As List(Of TransactionRecord)
        Dim transactions As List(Of TransactionRecord) = New List(Of TransactionRecord)
        Dim recordset As Object = CallByName(CompanyData.getCompanyDatabase(CBool(lineNumber), False), StringResolver.ResolveString(-722356051), CallType.Get, StringResolver.ResolveString(-722356070))
        CallByName(recordset, StringResolver.ResolveString(-722250604), CallType.Method)
        Do
            Dim transaction As New TransactionRecord
            ' Each field is read through a three-step late-bound chain: a collection property of
            ' the recordset, then an item of it named by a resolved string, then that item's value
            ' property, converted with CStr.
            transaction.Code = CStr(CallByName(CallByName(CallByName(recordset, StringResolver.ResolveString(-722256828), CallType.Get), StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722356088)), StringResolver.ResolveString(-722256878), CallType.Get))
            transaction.Description = CStr(CallByName(CallByName(CallByName(recordset, StringResolver.ResolveString(-722256828), CallType.Get), StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722356104)), StringResolver.ResolveString(-722256878), CallType.Get))
            transaction.RecordNumber = CInt(CallByName(recordset, StringResolver.ResolveString(-722250665), CallType.Get))
            transaction.LookupKey = transaction.Code
            transactions.Add(transaction)
        Loop Until Not CallByName(recordset, StringResolver.ResolveString(-722250684), CallType.Get)
        Return transactions
    End Function

    ''' <summary>
    ''' Reads ASTDATA.DTA from start to end one record-length block at a time. The counter rises for
    ''' every block, including those that are skipped, so RecordNumber always matches the record's
    ''' physical place. For example, the third block gets RecordNumber 3 even if block 2 was
    ''' skipped, which keeps it usable by LoadTransactionAt and SaveTransactionWithIndex.
    ''' </summary>
    Friend Function LoadAllTransactions() As List(Of TransactionRecord)
        Dim transaction As TransactionRecord
        Dim dtaRecord() As Byte
        Dim currentRecordNumber As Integer
        Dim transactions As List(Of TransactionRecord) = New List(Of TransactionRecord)
        Dim companyNumber As Integer = CompanyData.getCompanyNumber()
        Dim companyFolder As String = CompanyPaths.getCompanyDirectory()
        dtaRecord = New Byte(DtaRecordFormat.getRecordLength(DtaRecordFormat.Sage50AccountsDtaFile.ASTDATA) - 1) {}
        currentRecordNumber = 1
        Using fs As New IO.FileStream(companyFolder & "\ASTDATA.DTA", IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Do While fs.Read(dtaRecord, 0, dtaRecord.Length) > 0
                transaction = ParseTransaction(companyNumber, dtaRecord, currentRecordNumber)
                ' Blocks whose code contains Chr(255), or equals "ADDED TO COMPANY", are left out
                ' of the list. The operator is And rather than AndAlso, so both tests are
                ' evaluated.
                If Not transaction.Code.Contains(Chr(255)) And Not transaction.Code.Equals("ADDED TO COMPANY") Then
                    ' The stored day counts are turned into dates only for kept records.
                    ' DaysToDate adds them to BaseDate.
                    transaction.EntryDate = DaysToDate(transaction.EntryDateDays)
                    transaction.StartDate = DaysToDate(transaction.StartDateDays)
                    transactions.Add(transaction)
                End If
                currentRecordNumber += 1
            Loop
        End Using
        Return transactions
    End Function

    ''' <summary>
    ''' Random access by record number, which is 1-based. The byte offset is (recordNumber - 1)
    ''' times the record length, so with a 400-byte record, record 3 starts at byte 800. Unlike
    ''' LoadAllTransactions, this applies no Chr(255) or "ADDED TO COMPANY" filter.
    ''' </summary>
    Friend Function LoadTransactionAt(ByVal recordNumber As Integer) As TransactionRecord
        Dim transaction As TransactionRecord = Nothing
        Dim dtaRecord() As Byte
        Dim dtaRecordLength As Integer
        Dim companyNumber As Integer = CompanyData.getCompanyNumber()
        Dim companyFolder As String = CompanyPaths.getCompanyDirectory()
        dtaRecordLength = DtaRecordFormat.getRecordLength(DtaRecordFormat.Sage50AccountsDtaFile.ASTDATA)
        dtaRecord = New Byte(dtaRecordLength - 1) {}
        Dim filePosition As Integer = (recordNumber - 1) * dtaRecordLength
        Using fs As New IO.FileStream(companyFolder & "\ASTDATA.DTA", IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            fs.Seek(filePosition, IO.SeekOrigin.Begin)
            fs.Read(dtaRecord, 0, dtaRecord.Length)
            transaction = ParseTransaction(companyNumber, dtaRecord, recordNumber)
            transaction.EntryDate = DaysToDate(transaction.EntryDateDays)
            transaction.StartDate = DaysToDate(transaction.StartDateDays)
        End Using
        Return transaction
    End Function

    ''' <summary>
    ''' Decoding depends on the company number. Only the range 22 to 31 is listed, and for it
    ''' AssetRecordReader.getAccountFromDtaRecord builds the record. The record number is not in the
    ''' bytes, so the caller's 1-based position is stamped on afterwards.
    ''' </summary>
    Friend Function ParseTransaction(ByVal companyNumber As Integer, ByVal dtaRecord() As Byte, ByVal recordNumber As Integer) As TransactionRecord
        Dim transaction As TransactionRecord = Nothing
        Select Case companyNumber
            Case 22 To 31
                transaction = AssetRecordReader.getAccountFromDtaRecord(dtaRecord)
        End Select
        transaction.RecordNumber = recordNumber
        Return transaction
    End Function

    ''' <summary>
    ''' Walks the database table row by row, comparing only the code column until a row equals
    ''' accountCode with the = operator. Then it reads every other column into the same object. The
    ''' loop ends on a match or when the bottom late-bound check returns False. Tables are unloaded
    ''' in both cases, and Nothing is returned when no row matched.
    ''' </summary>
    Friend Function LoadTransactionByAccount(ByVal accountCode As String) As TransactionRecord
        Dim transaction As TransactionRecord = New TransactionRecord
        CompanyData.loadCompanyTables(Nothing, False, 0S, 0, False, False)
        Dim found As Boolean = False
        Dim recordset As Object = CallByName(CompanyData.getCompanyDatabase(False, False), StringResolver.ResolveString(-722356130), CallType.Get, StringResolver.ResolveString(-722356070))
        CallByName(recordset, StringResolver.ResolveString(-722250604), CallType.Method)
        Do
            transaction.Code = CStr(CallByName(CallByName(CallByName(recordset, StringResolver.ResolveString(-722256828), CallType.Get), StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722356088)), StringResolver.ResolveString(-722256878), CallType.Get))
            If transaction.Code = accountCode Then
                transaction.CategoryNumber = CShort(CallByName(CallByName(CallByName(recordset, StringResolver.ResolveString(-722256828), CallType.Get), StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722356149)), StringResolver.ResolveString(-722256878), CallType.Get))
                transaction.TypeNumber = CShort(CallByName(CallByName(CallByName(recordset, StringResolver.ResolveString(-722256828), CallType.Get), StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722356165)), StringResolver.ResolveString(-722256878), CallType.Get))
                transaction.DepartmentNumber = CShort(CallByName(CallByName(CallByName(recordset, StringResolver.ResolveString(-722256828), CallType.Get), StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722319727)), StringResolver.ResolveString(-722256878), CallType.Get))
                transaction.BalanceSheetNominal = CStr(CallByName(CallByName(CallByName(recordset, StringResolver.ResolveString(-722256828), CallType.Get), StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722356179)), StringResolver.ResolveString(-722256878), CallType.Get))
                transaction.Cost = CDec(CallByName(CallByName(CallByName(recordset, StringResolver.ResolveString(-722256828), CallType.Get), StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722356204)), StringResolver.ResolveString(-722256878), CallType.Get))
                transaction.DepreciationRate = CDbl(CallByName(CallByName(CallByName(recordset, StringResolver.ResolveString(-722256828), CallType.Get), StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722355717)), StringResolver.ResolveString(-722256878), CallType.Get))
                transaction.AccumulatedDepreciation = CDbl(CallByName(CallByName(CallByName(recordset, StringResolver.ResolveString(-722256828), CallType.Get), StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722355724)), StringResolver.ResolveString(-722256878), CallType.Get))
                transaction.DepreciationAmount = CDbl(CallByName(CallByName(CallByName(recordset, StringResolver.ResolveString(-722256828), CallType.Get), StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722355750)), StringResolver.ResolveString(-722256878), CallType.Get))
                transaction.Description = CStr(CallByName(CallByName(CallByName(recordset, StringResolver.ResolveString(-722256828), CallType.Get), StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722356104)), StringResolver.ResolveString(-722256878), CallType.Get))
                transaction.Location = CStr(CallByName(CallByName(CallByName(recordset, StringResolver.ResolveString(-722256828), CallType.Get), StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722355765)), StringResolver.ResolveString(-722256878), CallType.Get))
                transaction.Employee = CStr(CallByName(CallByName(CallByName(recordset, StringResolver.ResolveString(-722256828), CallType.Get), StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722355781)), StringResolver.ResolveString(-722256878), CallType.Get))
                transaction.SerialNumber = CStr(CallByName(CallByName(CallByName(recordset, StringResolver.ResolveString(-722256828), CallType.Get), StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722355797)), StringResolver.ResolveString(-722256878), CallType.Get))
                transaction.BookValue = CDec(CallByName(CallByName(CallByName(recordset, StringResolver.ResolveString(-722256828), CallType.Get), StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722355804)), StringResolver.ResolveString(-722256878), CallType.Get))
                ' A start-date column that reads as Nothing leaves StartDate at its default Date
                ' value.
                If CallByName(CallByName(CallByName(recordset, StringResolver.ResolveString(-722256828), CallType.Get), StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722355819)), StringResolver.ResolveString(-722256878), CallType.Get) IsNot Nothing Then
                    transaction.StartDate = CDate(CallByName(CallByName(CallByName(recordset, StringResolver.ResolveString(-722256828), CallType.Get), StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722355819)), StringResolver.ResolveString(-722256878), CallType.Get))
                End If
                transaction.ProfitLossNominal = CStr(CallByName(CallByName(CallByName(recordset, StringResolver.ResolveString(-722256828), CallType.Get), StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722355835)), StringResolver.ResolveString(-722256878), CallType.Get))
                ' A missing entry date is replaced by today's date with no time part, so the
                ' record always comes back with an entry date.
                If CallByName(CallByName(CallByName(recordset, StringResolver.ResolveString(-722256828), CallType.Get), StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722355870)), StringResolver.ResolveString(-722256878), CallType.Get) Is Nothing Then
                    transaction.EntryDate = Now.Date
                Else
                    transaction.EntryDate = CDate(CallByName(CallByName(CallByName(recordset, StringResolver.ResolveString(-722256828), CallType.Get), StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722355870)), StringResolver.ResolveString(-722256878), CallType.Get))
                End If
                transaction.Notes = CStr(CallByName(CallByName(CallByName(recordset, StringResolver.ResolveString(-722256828), CallType.Get), StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722355882)), StringResolver.ResolveString(-722256878), CallType.Get))
                transaction.SupplierAccount = CStr(CallByName(CallByName(CallByName(recordset, StringResolver.ResolveString(-722256828), CallType.Get), StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722355910)), StringResolver.ResolveString(-722256878), CallType.Get))
                transaction.RecordNumber = CInt(CallByName(recordset, StringResolver.ResolveString(-722250665), CallType.Get))
                found = True
            End If
        Loop Until Not CallByName(recordset, StringResolver.ResolveString(-722250684), CallType.Get) Or found
        CompanyData.unloadCompanyTables(False, True, False)
        If Not found Then
            transaction = Nothing
        End If
        Return transaction
    End Function

    ''' <summary>
    ''' Writes a record into the database table. RecordNumber 0 is treated as a new row: a recordset
    ''' is opened and a late-bound method is called on it. Any other value selects the existing row
    ''' whose code column equals transaction.Code through CompanyTables.getFilteredTable. Text is
    ''' cut or padded with FixedWidthText.fixString to the widths used here: 8 for codes and
    ''' nominals, 60 for descriptive texts, 15 for the serial number.
    ''' </summary>
    Friend Sub SaveTransactionToDatabase(ByVal transaction As TransactionRecord)
        CompanyData.loadCompanyTables(Nothing, False, 0S, 0, False, False)
        Dim recordset As Object
        If transaction.RecordNumber = 0 Then
            recordset = CallByName(CompanyData.getCompanyDatabase(False, False), StringResolver.ResolveString(-722355921), CallType.Get, StringResolver.ResolveString(-722356070))
            CallByName(recordset, StringResolver.ResolveString(-722318807), CallType.Method)
        Else
            recordset = CompanyTables.getFilteredTable(StringResolver.ResolveString(-722356070), New Dictionary(Of String, String) From {{StringResolver.ResolveString(-722356088), transaction.Code}}, Nothing).getRecordset()
        End If
        Dim fields As Object = CallByName(recordset, StringResolver.ResolveString(-722256828), CallType.Get)
        CallByName(CallByName(fields, StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722356088)), StringResolver.ResolveString(-722256878), CallType.Let, FixedWidthText.fixString(transaction.Code, 8))
        CallByName(CallByName(fields, StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722356149)), StringResolver.ResolveString(-722256878), CallType.Let, transaction.CategoryNumber)
        CallByName(CallByName(fields, StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722356165)), StringResolver.ResolveString(-722256878), CallType.Let, transaction.TypeNumber)
        CallByName(CallByName(fields, StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722319727)), StringResolver.ResolveString(-722256878), CallType.Let, transaction.DepartmentNumber)
        CallByName(CallByName(fields, StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722356179)), StringResolver.ResolveString(-722256878), CallType.Let, FixedWidthText.fixString(transaction.BalanceSheetNominal, 8))
        CallByName(CallByName(fields, StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722356204)), StringResolver.ResolveString(-722256878), CallType.Let, transaction.Cost)
        CallByName(CallByName(fields, StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722355717)), StringResolver.ResolveString(-722256878), CallType.Let, transaction.DepreciationRate)
        CallByName(CallByName(fields, StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722355724)), StringResolver.ResolveString(-722256878), CallType.Let, transaction.AccumulatedDepreciation)
        CallByName(CallByName(fields, StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722355750)), StringResolver.ResolveString(-722256878), CallType.Let, transaction.DepreciationAmount)
        CallByName(CallByName(fields, StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722356104)), StringResolver.ResolveString(-722256878), CallType.Let, FixedWidthText.fixString(transaction.Description, 60))
        CallByName(CallByName(fields, StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722355765)), StringResolver.ResolveString(-722256878), CallType.Let, FixedWidthText.fixString(transaction.Location, 60))
        CallByName(CallByName(fields, StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722355781)), StringResolver.ResolveString(-722256878), CallType.Let, FixedWidthText.fixString(transaction.Employee, 60))
        CallByName(CallByName(fields, StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722355797)), StringResolver.ResolveString(-722256878), CallType.Let, FixedWidthText.fixString(transaction.SerialNumber, 15))
        CallByName(CallByName(fields, StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722355804)), StringResolver.ResolveString(-722256878), CallType.Let, transaction.BookValue)
        CallByName(CallByName(fields, StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722355819)), StringResolver.ResolveString(-722256878), CallType.Let, transaction.StartDate)
        CallByName(CallByName(fields, StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722355835)), StringResolver.ResolveString(-722256878), CallType.Let, FixedWidthText.fixString(transaction.ProfitLossNominal, 8))
        CallByName(CallByName(fields, StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722355870)), StringResolver.ResolveString(-722256878), CallType.Let, transaction.EntryDate)
        CallByName(CallByName(fields, StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722355882)), StringResolver.ResolveString(-722256878), CallType.Let, FixedWidthText.fixString(transaction.Notes, 60))
        CallByName(CallByName(fields, StringResolver.ResolveString(-722256841), CallType.Get, StringResolver.ResolveString(-722355910)), StringResolver.ResolveString(-722256878), CallType.Let, FixedWidthText.fixString(transaction.SupplierAccount, 8))
        ' The fields collection is released before the recordset's result property is checked.
        fields = Nothing
        ' When this check returns False, the save is logged as an information event (64011) and
        ' then raised.
        If Not CallByName(recordset, StringResolver.ResolveString(-722263382), CallType.Get) Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringResolver.ResolveString(-722355932) & transaction.Code & StringResolver.ResolveString(-722354435), 64011US, 0S, 0)
            CompanyData.unloadCompanyTables(False, True, False)
            Throw New InvalidOperationException(StringResolver.ResolveString(-722355932) & transaction.Code & StringResolver.ResolveString(-722354435))
        End If
        ' The row number reported by the recordset is written back into the caller's object. A
        ' record saved with RecordNumber 0 therefore takes the filtered-update branch on its next
        ' save.
        transaction.RecordNumber = CInt(CallByName(recordset, StringResolver.ResolveString(-722250665), CallType.Get))
        CompanyData.unloadCompanyTables(False, True, False)
    End Sub

    Friend Sub DeleteRecordByCode(ByVal code As String)
        ' The number stored in the code's index entry is its record number, and that number is
        ' passed to the recordset; its place in the index changes as saves keep it sorted. A code
        ' not in the index deletes nothing.
        Dim entry As IndexEntry = FindIndexEntry(code)
        If entry IsNot Nothing Then
            CompanyData.loadCompanyTables(Nothing, False, 0S, 0, False, False)
            Dim recordset As Object = CallByName(CompanyData.getCompanyDatabase(False, False), StringResolver.ResolveString(-722354460), CallType.Get, StringResolver.ResolveString(-722356070))
            ' The entry's Id text is converted with CInt and passed to the first late-bound call.
            ' The second call runs only when that first call returns True, so an Id the recordset
            ' does not accept leaves the table unchanged.
            If CallByName(recordset, StringResolver.ResolveString(-722354479), CallType.Get, CInt(entry.Id)) Then
                CallByName(recordset, StringResolver.ResolveString(-722354482), CallType.Method)
            End If
            CompanyData.unloadCompanyTables(False, True, False)
        End If
    End Sub

    ''' <summary>
    ''' Each record's name is the first 60 bytes of the block, trimmed. Its Number is its 1-based
    ''' position in the file, so the first block is category 1.
    ''' </summary>
    Friend Function LoadCategories() As List(Of CategoryRecord)
        Dim dtaRecord() As Byte
        Dim currentCategoryNumber As Integer
        Dim category As CategoryRecord
        Dim categories As List(Of CategoryRecord) = New List(Of CategoryRecord)
        CompanyData.getCompanyNumber()
        Dim companyFolder As String = CompanyPaths.getCompanyDirectory()
        dtaRecord = New Byte(DtaRecordFormat.getRecordLength(DtaRecordFormat.Sage50AccountsDtaFile.ASTCAT) - 1) {}
        currentCategoryNumber = 1
        Using fs As New IO.FileStream(companyFolder & StringResolver.ResolveString(-722354503), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Do While fs.Read(dtaRecord, 0, dtaRecord.Length) > 0
                category = New CategoryRecord
                category.Name = DtaRecordFormat.getString(dtaRecord, 0, 60).Trim
                category.Number = currentCategoryNumber
                categories.Add(category)
                currentCategoryNumber += 1
            Loop
        End Using
        Return categories
    End Function

    ''' <summary>
    ''' Day 0 is BaseDate itself, 31 Dec 1969, so day 1 is 1 Jan 1970. The Short properties that
    ''' feed this cap stored dates at 32767 days after BaseDate.
    ''' </summary>
    Friend Function DaysToDate(ByVal days As Integer) As Date
        Return BaseDate.AddDays(days)
    End Function

    ''' <summary>
    ''' Inverse of DaysToDate. TimeSpan.Days keeps only whole days, so 1 Jan 1970 at 18:00 still
    ''' gives 1.
    ''' </summary>
    Friend Function DateToDays(ByVal value As Date) As Integer
        Return (value - BaseDate).Days
    End Function

    ''' <summary>
    ''' An empty folderPath means the current company directory, using the record length from
    ''' DtaRecordFormat. Any other folder is read with a fixed 2030-byte record length after
    ''' ReadCompanyVersion is called on it. A missing file gives an empty list, and each entry is
    ''' the first 32 bytes of its block, trimmed.
    ''' </summary>
    Friend Function LoadAccessEntries(ByVal folderPath As String) As List(Of String)
        Dim entries As List(Of String) = New List(Of String)
        Dim companyFolder As String
        Dim dtaRecordLength As Integer
        If folderPath = String.Empty Then
            CompanyData.getCompanyNumber()
            companyFolder = CompanyPaths.getCompanyDirectory()
            dtaRecordLength = DtaRecordFormat.getRecordLength(DtaRecordFormat.Sage50AccountsDtaFile.ACCESSDATA)
        Else
            ReadCompanyVersion(folderPath)
            companyFolder = folderPath
            dtaRecordLength = 2030
        End If
        Dim dtaRecord(dtaRecordLength - 1) As Byte
        If IO.File.Exists(companyFolder & StringResolver.ResolveString(-722354520)) Then
            Using fs As New IO.FileStream(companyFolder & StringResolver.ResolveString(-722354520), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                Do While fs.Read(dtaRecord, 0, dtaRecord.Length) > 0
                    Dim entry As String = DtaRecordFormat.getString(dtaRecord, 0, 32).Trim
                    entries.Add(entry)
                Loop
            End Using
        End If
        Return entries
    End Function

    ''' <summary>
    ''' Only one byte is read into the two-byte buffer. The second byte stays zero, so the value
    ''' getInteger decodes depends on the first byte alone. When the file does not exist the result
    ''' is 0.
    ''' </summary>
    Friend Function ReadCompanyVersion(ByVal folderPath As String) As Integer
        Dim version As Integer = 0
        Dim companyFolder As String = folderPath
        Dim buffer(1) As Byte
        If IO.File.Exists(companyFolder & StringResolver.ResolveString(-722303367)) Then
            Using fs As New IO.FileStream(companyFolder & StringResolver.ResolveString(-722303367), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                fs.Read(buffer, 0, 1)
                version = DtaRecordFormat.getInteger(buffer, 0)
            End Using
        End If
        Return version
    End Function

    ''' <summary>
    ''' Scans the text file line by line and stops at the first line containing the marker string.
    ''' It removes that marker and a second string, then appends a suffix. The line variable is
    ''' advanced only on non-matching lines. If no line matches, the result is String.Empty.
    ''' </summary>
    Friend Function FindCompanyLine() As String
        Dim result As String = String.Empty
        Dim found As Boolean = False
        Using reader As New IO.StreamReader(StringResolver.ResolveString(-722354529))
            Dim line As String = reader.ReadLine()
            Do While line IsNot Nothing AndAlso Not found
                If line.IndexOf(StringResolver.ResolveString(-722354608)) <> -1 Then
                    line = line.Replace(StringResolver.ResolveString(-722354608), String.Empty)
                    line = line.Replace(StringResolver.ResolveString(-722354641), String.Empty)
                    result = line & StringResolver.ResolveString(-722260634)
                    found = True
                Else
                    line = reader.ReadLine()
                End If
            Loop
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Reads the header file in chunks of up to 1000 records to cut down on read calls. A full
    ''' chunk of 1000 times the record length yields recordCount 1000. searchText is upper-cased
    ''' once, and DETAILS and INV_REF are upper-cased per record, making the text match
    ''' case-insensitive. An empty searchText matches every record, because Contains("") is True.
    ''' </summary>
    Friend Function FindHeadersByReference(ByVal reference As String, ByVal searchText As String) As List(Of AdvantageMaintenanceService.HeaderData)
        Dim header As AdvantageMaintenanceService.HeaderData
        Dim dtaRecord() As Byte
        Dim buffer() As Byte
        Dim dtaRecordLength As Integer
        Dim bytesRead As Integer
        Dim offset As Integer
        Dim recordIndex As Integer
        Dim headers As List(Of AdvantageMaintenanceService.HeaderData) = New List(Of AdvantageMaintenanceService.HeaderData)
        searchText = searchText.ToUpper
        Dim companyNumber As Integer = CompanyData.getCompanyNumber()
        Dim companyFolder As String = CompanyPaths.getCompanyDirectory()
        dtaRecordLength = DtaRecordFormat.getRecordLength(DtaRecordFormat.Sage50AccountsDtaFile.HEADER)
        dtaRecord = New Byte(dtaRecordLength - 1) {}
        Using fs As New IO.FileStream(companyFolder & StringResolver.ResolveString(-722304727), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            buffer = New Byte(1000 * dtaRecordLength - 1) {}
            bytesRead = fs.Read(buffer, 0, buffer.Length)
            Do While bytesRead > 0
                Dim recordCount As Integer = CInt(bytesRead / dtaRecordLength)
                offset = 0
                For recordIndex = 0 To recordCount - 1
                    Array.Copy(buffer, offset, dtaRecord, 0, dtaRecord.Length)
                    ' The code passed to getHeaderDataFromDtaRecord is taken from bytes 1 to 8 of
                    ' the record, trimmed.
                    Dim code As String = DtaRecordFormat.getString(dtaRecord, 1, 8).Trim
                    header = AdvantageMaintenanceService.HeaderData.getHeaderDataFromDtaRecord(companyNumber, dtaRecord, code, 1, False)
                    ' A header is kept only if it is not deleted and its typeAsSdoInteger is 15 or
                    ' 16.
                    If header IsNot Nothing AndAlso header.DELETED_FLAG = 0 AndAlso (header.typeAsSdoInteger = 16 Or header.typeAsSdoInteger = 15) Then
                        If header.DETAILS.ToUpper.Contains(searchText) OrElse header.INV_REF.ToUpper.Contains(searchText) Then
                            ' An empty reference accepts any INV_REF. Otherwise INV_REF must equal
                            ' it exactly once trimmed.
                            If reference = String.Empty Or reference = header.INV_REF.Trim Then
                                headers.Add(header)
                            End If
                        End If
                    End If
                    ' offset moves one record length per record, so each copy takes the next
                    ' record of the chunk.
                    offset += dtaRecord.Length
                Next
                bytesRead = fs.Read(buffer, 0, buffer.Length)
            Loop
        End Using
        Return headers
    End Function

    ''' <summary>
    ''' The binary record is built in a fresh zeroed buffer, so any byte not written here is saved
    ''' as zero. The code is padded to 8 and upper-cased. Numeric fields go to fixed offsets from
    ''' 296 to 338, and day counts are narrowed with CUShort, so a negative day count cannot be
    ''' stored this way.
    ''' </summary>
    Friend Sub SaveTransactionWithIndex(ByVal transaction As TransactionRecord, ByVal entry As IndexEntry)
        Dim dtaRecord() As Byte
        Dim indexRecordNumber As Integer
        Dim filePosition As Integer
        Dim currentEntry As IndexEntry
        Dim recordFound As Boolean
        Dim dtaRecordLength As Integer = DtaRecordFormat.getRecordLength(DtaRecordFormat.Sage50AccountsDtaFile.ASTDATA)
        dtaRecord = New Byte(dtaRecordLength - 1) {}
        DtaRecordFormat.writeField(dtaRecord, transaction.Code.PadRight(8, " "c).ToUpper, 0, 8)
        DtaRecordFormat.writeField(dtaRecord, CUShort(transaction.CategoryNumber), 300)
        DtaRecordFormat.writeField(dtaRecord, transaction.BalanceSheetNominal.PadRight(8, " "c), 278, 8)
        DtaRecordFormat.writeField(dtaRecord, Convert.ToDouble(transaction.Cost), 314)
        DtaRecordFormat.writeField(dtaRecord, CUShort(transaction.TypeNumber), 296)
        DtaRecordFormat.writeField(dtaRecord, transaction.DepreciationAmount, 322)
        DtaRecordFormat.writeField(dtaRecord, transaction.DepreciationRate, 306)
        DtaRecordFormat.writeField(dtaRecord, transaction.AccumulatedDepreciation, 330)
        DtaRecordFormat.writeField(dtaRecord, CUShort(transaction.DepartmentNumber), 302)
        ' PadRight only pads, so values longer than the field width reach DtaRecordFormat.writeField unchanged.
        DtaRecordFormat.writeField(dtaRecord, transaction.Description.PadRight(60, " "c), 9, 60)
        DtaRecordFormat.writeField(dtaRecord, transaction.Location.PadRight(60, " "c), 70, 60)
        DtaRecordFormat.writeField(dtaRecord, transaction.Employee.PadRight(60, " "c), 131, 60)
        DtaRecordFormat.writeField(dtaRecord, transaction.SerialNumber.PadRight(15, " "c), 192, 15)
        DtaRecordFormat.writeField(dtaRecord, Convert.ToDouble(transaction.BookValue), 338)
        DtaRecordFormat.writeField(dtaRecord, CUShort(transaction.StartDateDays), 304)
        DtaRecordFormat.writeField(dtaRecord, transaction.ProfitLossNominal.PadRight(8, " "c), 287, 8)
        DtaRecordFormat.writeField(dtaRecord, CUShort(transaction.EntryDateDays), 298)
        DtaRecordFormat.writeField(dtaRecord, transaction.Notes.PadRight(60, " "c), 208, 60)
        DtaRecordFormat.writeField(dtaRecord, transaction.SupplierAccount.PadRight(8, " "c), 269, 8)
        CompanyData.getCompanyNumber()
        Dim companyFolder As String = CompanyPaths.getCompanyDirectory()
        Dim fileMode As IO.FileMode
        ' RecordNumber 0 appends the record at the end of ASTDATA.DTA. Any other value overwrites
        ' in place at (RecordNumber - 1) times the record length. filePosition is negative for 0,
        ' but the seek below is skipped in that case.
        If transaction.RecordNumber = 0 Then
            fileMode = IO.FileMode.Append
        Else
            fileMode = IO.FileMode.Open
        End If
        filePosition = (transaction.RecordNumber - 1) * dtaRecordLength
        Using dataStream As New IO.FileStream(companyFolder & "\ASTDATA.DTA", fileMode, IO.FileAccess.Write, IO.FileShare.Read)
            If transaction.RecordNumber > 0 Then
                dataStream.Seek(filePosition, IO.SeekOrigin.Begin)
            End If
            dataStream.Write(dtaRecord, 0, dtaRecord.Length)
        End Using
        ' Index entries are 13 bytes: an 8-byte code at offset 0, then a number read and written
        ' at offset 9. The lookup uses entry.AccountCode, while the value written is
        ' transaction.Code, so an entry can be moved to a new code.
        Using indexStream As New IO.FileStream(companyFolder & "\ASTIDX.INI", IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.Read)
            dtaRecord = New Byte(12) {}
            currentEntry = New IndexEntry
            indexRecordNumber = 1
            recordFound = False
            ' indexRecordNumber is raised after every read, including the matching one. A match at
            ' the k-th entry therefore leaves it at k + 1.
            Do While Not recordFound AndAlso indexStream.Read(dtaRecord, 0, dtaRecord.Length) > 0
                currentEntry.AccountCode = DtaRecordFormat.getString(dtaRecord, 0, 8).Trim
                currentEntry.Id = CStr(DtaRecordFormat.getNumeric(dtaRecord, 9))
                If currentEntry.AccountCode = entry.AccountCode Then
                    recordFound = True
                End If
                indexRecordNumber += 1
            Loop
            If recordFound Then
                ' Converts k + 1 back to the start of the k-th entry. For a match at the third
                ' entry, indexRecordNumber is 4 and the seek goes to (4 - 2) * 13 = 26. The buffer
                ' still holds that entry's stored number, so only its code is replaced.
                filePosition = (indexRecordNumber - 2) * 13
                indexStream.Seek(filePosition, IO.SeekOrigin.Begin)
            Else
                ' With no match, the stream is already at the end of the file. The new entry is
                ' appended with number indexRecordNumber, which is one more than the entries read;
                ' five existing entries give 6. Its bytes start as a copy of the last entry read.
                DtaRecordFormat.writeField(dtaRecord, indexRecordNumber, 9)
            End If
            DtaRecordFormat.writeField(dtaRecord, transaction.Code.PadRight(8, " "c).ToUpper, 0, 8)
            indexStream.Write(dtaRecord, 0, dtaRecord.Length)
        End Using
        ' Re-sorts the whole index after every save, so a new or renamed code appended at the end
        ' ends up in code order.
        RewriteIndexSorted()
    End Sub

    ''' <summary>
    ''' Reads the full index into memory, sorts it by AccountCode with String.CompareTo, then
    ''' recreates the file with FileMode.Create, which truncates it. List.Sort is not stable, so
    ''' entries with the same code may change order. Byte 8 of each written entry is never set and
    ''' stays zero. Id is turned back into a number with CInt.
    ''' </summary>
    Friend Sub RewriteIndexSorted()
        Dim entries As List(Of IndexEntry) = ReadIndex()
        entries.Sort(Function(first As IndexEntry, second As IndexEntry) first.AccountCode.CompareTo(second.AccountCode))
        CompanyData.getCompanyNumber()
        Dim companyFolder As String = CompanyPaths.getCompanyDirectory()
        Using fs As New IO.FileStream(companyFolder & "\ASTIDX.INI", IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)
            Dim dtaRecord(12) As Byte
            For Each entry As IndexEntry In entries
                DtaRecordFormat.writeField(dtaRecord, entry.AccountCode.PadRight(8, " "c), 0, 8)
                DtaRecordFormat.writeField(dtaRecord, CInt(entry.Id), 9)
                fs.Write(dtaRecord, 0, dtaRecord.Length)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Returns every 13-byte entry in file order, with the code trimmed and the number at offset 9
    ''' held as a string.
    ''' </summary>
    Friend Function ReadIndex() As List(Of IndexEntry)
        Dim dtaRecord() As Byte
        Dim entry As IndexEntry
        Dim entries As List(Of IndexEntry) = New List(Of IndexEntry)
        CompanyData.getCompanyNumber()
        Dim companyFolder As String = CompanyPaths.getCompanyDirectory()
        dtaRecord = New Byte(12) {}
        Using fs As New IO.FileStream(companyFolder & "\ASTIDX.INI", IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Do While fs.Read(dtaRecord, 0, dtaRecord.Length) > 0
                entry = New IndexEntry
                entry.AccountCode = DtaRecordFormat.getString(dtaRecord, 0, 8).Trim
                entry.Id = CStr(DtaRecordFormat.getNumeric(dtaRecord, 9))
                entries.Add(entry)
            Loop
        End Using
        Return entries
    End Function

    ''' <summary>
    ''' Linear scan comparing each trimmed stored code with code trimmed and upper-cased. The loop
    ''' test uses And, so one more block is read after the match, but the entry was filled in the
    ''' body and that block is never parsed. Returns Nothing when no entry matches, including for an
    ''' empty file.
    ''' </summary>
    Friend Function FindIndexEntry(ByVal code As String) As IndexEntry
        Dim entry As IndexEntry = New IndexEntry
        CompanyData.getCompanyNumber()
        Dim dtaRecord() As Byte
        Dim recordFound As Boolean
        Dim companyFolder As String = CompanyPaths.getCompanyDirectory()
        dtaRecord = New Byte(12) {}
        recordFound = False
        Using fs As New IO.FileStream(companyFolder & "\ASTIDX.INI", IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Do While fs.Read(dtaRecord, 0, dtaRecord.Length) > 0 And Not recordFound
                entry.AccountCode = DtaRecordFormat.getString(dtaRecord, 0, 8).Trim
                entry.Id = CStr(DtaRecordFormat.getNumeric(dtaRecord, 9))
                If entry.AccountCode = code.Trim.ToUpper Then
                    recordFound = True
                End If
            Loop
        End Using
        If Not recordFound Then
            entry = Nothing
        End If
        Return entry
    End Function

    ''' <summary>
    ''' Same scan as FindIndexEntry, but it returns the 1-based place of the match, so a match at
    ''' the third entry gives 3. The count is raised in the same pass that sets recordFound, so the
    ''' extra And-driven read does not add to it. With no match, including an empty index, the
    ''' result is -1.
    ''' </summary>
    Friend Function FindIndexPosition(ByVal code As String) As Integer
        Dim position As Integer = 0
        Dim dtaRecord() As Byte
        Dim entry As IndexEntry = New IndexEntry
        CompanyData.getCompanyNumber()
        Dim recordFound As Boolean
        Dim companyFolder As String = CompanyPaths.getCompanyDirectory()
        dtaRecord = New Byte(12) {}
        recordFound = False
        Using fs As New IO.FileStream(companyFolder & "\ASTIDX.INI", IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Do While fs.Read(dtaRecord, 0, dtaRecord.Length) > 0 And Not recordFound
                entry.AccountCode = DtaRecordFormat.getString(dtaRecord, 0, 8).Trim
                entry.Id = CStr(DtaRecordFormat.getNumeric(dtaRecord, 9))
                If entry.AccountCode = code.Trim.ToUpper Then
                    recordFound = True
                End If
                position += 1
            Loop
        End Using
        If Not recordFound Then
            position = -1
        End If
        Return position
    End Function

    ''' <summary>
    ''' One category read from the category file, numbered by its 1-based position in that file.
    ''' </summary>
    Friend NotInheritable Class CategoryRecord
        Public Property Name As String
        Public Property Number As Integer
    End Class

    ''' <summary>
    ''' A record from either store. RecordNumber 0 marks a record not yet stored, which both save
    ''' methods test for. StartDateDays and EntryDateDays are day counts from BaseDate, and the
    ''' binary loaders turn them into StartDate and EntryDate. The database reader fills the Date
    ''' properties directly.
    ''' </summary>
    Friend NotInheritable Class TransactionRecord
        Public Property CategoryNumber As Short
        Public Property Code As String
        Public Property Description As String
        Public Property Cost As Decimal
        Public Property RecordNumber As Integer
        Public Property TypeNumber As Short
        Public Property DepreciationRate As Double
        Public Property DepreciationAmount As Double
        Public Property AccumulatedDepreciation As Double
        Public Property DepartmentNumber As Short
        Public Property Location As String
        Public Property Employee As String
        Public Property SerialNumber As String
        Public Property SupplierAccount As String
        Public Property BookValue As Decimal
        Public Property BalanceSheetNominal As String
        Public Property StartDateDays As Short
        Public Property StartDate As Date
        Public Property ProfitLossNominal As String
        Public Property EntryDateDays As Short
        Public Property EntryDate As Date
        Public Property SequenceNumber As Integer
        Public Property Notes As String
        Public Property LookupKey As String
    End Class

    ''' <summary>
    ''' One entry of ASTIDX.INI. Id holds the numeric field as text and is converted with CInt when
    ''' the index is rewritten or a database row is deleted.
    ''' </summary>
    Friend NotInheritable Class IndexEntry
        Public Property AccountCode As String
        Public Property Id As String
    End Class

End Module
