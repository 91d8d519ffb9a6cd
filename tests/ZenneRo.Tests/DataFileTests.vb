Imports System.IO
Imports AdvantageCommonCode

''' <summary>
''' These tests share the "Data file session" collection with CacheTests, so xUnit never runs them
''' in parallel with those tests. Both classes set the session singleton, the current company and
''' the settings store, which are shared static state.
''' </summary>
<Collection("Data file session")>
Public Class DataFileTests

    ''' <summary>
    ''' One customer record of the version-26 layout: reference, name, balance (at the version's
    ''' base offset), the last-invoice day number and the e-mail address.
    ''' </summary>
    Friend Shared Function CustomerRecord(accountRef As String, name As String, balance As Double, lastInvoice As Date) As Byte()
        ' The record is sized from the layout's SALES entry, so it has the length that RecordFile
        ' and BuildCustomer expect for one customer. Every byte not written below stays zero.
        Dim record(Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.SALES) - 1) As Byte
        Sage50FileLayout.WriteFixedString(record, accountRef, 0, 8)
        Sage50FileLayout.WriteFixedString(record, name, 9, 60)
        ' The balance is written as a double at the version's base offset, and the day number goes
        ' 8 bytes after it, right behind that double.
        Sage50FileLayout.WriteDouble(record, balance, SageRecordReader.RecordBaseOffset)
        Sage50FileLayout.WriteDayNumber(record, lastInvoice, SageRecordReader.RecordBaseOffset + 8)
        Sage50FileLayout.WriteFixedString(record, accountRef.ToLower() & "@example.com", 1693, 255)
        ' The modify date is stored as an OLE automation date at 5329. The first test reads it
        ' back as RECORD_MODIFY_DATE.
        Sage50FileLayout.WriteOADate(record, New Date(2024, 3, 1, 9, 30, 0), 5329)
        Return record
    End Function

    ''' <summary>
    ''' Writes the records back to back into a file named SALES, so record n starts at (n - 1) times
    ''' the record size. Returns the file's path.
    ''' </summary>
    Private Shared Function WriteDataFile(folder As String, ParamArray records As Byte()()) As String
        Dim path As String = IO.Path.Combine(folder, "SALES")
        Using stream As New FileStream(path, FileMode.Create)
            For Each record In records
                stream.Write(record, 0, record.Length)
            Next
        End Using
        Return path
    End Function

    <Fact>
    Public Sub ReadsVersion26CustomerRecordsThroughRecordFileAndItsParser()
        ' The session's version is set to 26 before any record is written or parsed, so the
        ' builders work with the version-26 layout.
        UseProductCode(26)
        Dim path As String = WriteDataFile(NewDataFolder(),
                                           CustomerRecord("ACME01", "Acme Supplies Ltd", 1520.75, New Date(2024, 2, 14)),
                                           CustomerRecord("BETA02", "Beta Traders", -40.5, New Date(2023, 11, 30)))

        Dim file As New RecordFile(path, Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.SALES))
        ' Passing -1, -1 reads the whole file. Two records of the layout size come back as two
        ' byte arrays, in file order.
        Dim records As List(Of Byte()) = file.LoadWithRetry(-1, -1)
        Dim customers = records.Select(Function(r) SageRecordReader.BuildCustomer(r)).ToList()

        Assert.Equal(2, customers.Count)
        Assert.Equal("ACME01", customers(0).ACCOUNT_REF)
        Assert.Equal("Acme Supplies Ltd", customers(0).NAME)
        Assert.Equal(1520.75D, customers(0).BALANCE)
        Assert.Equal(New Date(2024, 2, 14), customers(0).LAST_INV_DATE)
        Assert.Equal("acme01@example.com", customers(0).E_MAIL)
        Assert.Equal(New Date(2024, 3, 1, 9, 30, 0), customers(0).RECORD_MODIFY_DATE)
        Assert.True(customers(0).fullyLoaded)
        Assert.Equal("BETA02", customers(1).toCode())
        Assert.Equal(-40.5D, customers(1).BALANCE)
    End Sub

    <Fact>
    Public Sub ADeletedCustomerRecordIsRejected()
        UseProductCode(26)
        Dim record As Byte() = CustomerRecord("GONE01", "Deleted", 0, New Date(2024, 1, 1))
        ' A first byte of 255 marks the record as deleted. BuildCustomer throws for it instead of
        ' returning a customer.
        record(0) = 255
        Assert.Throws(Of InvalidRecordException)(Function() SageRecordReader.BuildCustomer(record))
    End Sub

    <Fact>
    Public Sub ReadsARangeOfRecordsFromAGivenRecordNumber()
        UseProductCode(26)
        Dim path As String = WriteDataFile(NewDataFolder(),
                                           CustomerRecord("A1", "First", 1, New Date(2024, 1, 1)),
                                           CustomerRecord("A2", "Second", 2, New Date(2024, 1, 1)),
                                           CustomerRecord("A3", "Third", 3, New Date(2024, 1, 1)))
        Dim file As New RecordFile(path, Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.SALES))
        ' Start at record 2 and read at most 1000 records, as the batch loader does.
        Dim names = file.LoadWithRetry(2, 1000).Select(Function(r) SageRecordReader.BuildCustomer(r).NAME).ToList()
        ' Record numbers start at 1, so starting at 2 skips "First". The limit of 1000 is more
        ' than the two records left, so reading stops at the end of the file.
        Assert.Equal(New String() {"Second", "Third"}, names)
    End Sub

    <Fact>
    Public Sub WritesGoToTheFileTheListOrBoth()
        UseProductCode(26)
        Dim path As String = WriteDataFile(NewDataFolder(),
                                           CustomerRecord("A1", "First", 1, New Date(2024, 1, 1)),
                                           CustomerRecord("A2", "Second", 2, New Date(2024, 1, 1)))
        Dim size As Integer = Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.SALES)
        Dim file As New RecordFile(path, size)
        ' This load fills the in-memory list that the two write modes below act on.
        file.LoadWithRetry(-1, -1)

        ' FileOnly leaves the loaded list as it was; FileAndMemory changes both.
        file.WriteRecord(CustomerRecord("A2", "Renamed", 2, New Date(2024, 1, 1)), 2, RecordFile.DataFileWriteMode.FileOnly)
        file.AppendRecord(CustomerRecord("A3", "Third", 3, New Date(2024, 1, 1)), RecordFile.DataFileWriteMode.FileAndMemory)
        ' ReadRecords returns the loaded list. It still has "Second" because the FileOnly write
        ' left memory alone, and it gains "Third" from the FileAndMemory append.
        Assert.Equal(New String() {"First", "Second", "Third"}, file.ReadRecords(-1, -1).Select(Function(r) SageRecordReader.BuildCustomer(r).NAME).ToArray())

        ' A fresh RecordFile reads the file itself, which holds both writes: record 2 renamed and
        ' record 3 appended.
        Dim reread As New RecordFile(path, size)
        Assert.Equal(New String() {"First", "Renamed", "Third"}, reread.LoadWithRetry(-1, -1).Select(Function(r) SageRecordReader.BuildCustomer(r).NAME).ToArray())
    End Sub

    ''' <summary>
    ''' A nominal account is found through the index file, then read from the data file at the
    ''' record number the index gives. The folder setting's key and the index name are the
    ''' program's own expressions.
    ''' </summary>
    <Fact>
    Public Sub TheLastAccountInTheNominalIndexIsFound()
        UseProductCode(26)
        ' The folder ends in a separator because the file paths below are made by appending a name
        ' to RecordFile.GetDataDirectory().
        Dim folder As String = NewDataFolder() & IO.Path.DirectorySeparatorChar
        Globals.CurrentCompany = New Company()
        Globals.CurrentCompany.SetId(0)
        Settings.addParameter(StringTable.GetString(-54343222), StringTable.GetString(-54343222), folder, "", Settings.ParameterType.FOLDER, False, False, Settings.SettingsSection.GLOBALS, False, Nothing)

        Dim indexSize As Integer = Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.NOMINDEX)
        ' Two index entries. Each holds an account reference in its first 8 bytes and, at byte 9,
        ' the 1-based number of that account's record in the nominal data file.
        Dim index(2 * indexSize - 1) As Byte
        Dim nominalSize As Integer = Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.NOMINAL)
        Dim nominals(2 * nominalSize - 1) As Byte
        For i As Integer = 0 To 1
            ' With i = 0 the account is 1000 at record 1; with i = 1 it is 2000 at record 2. The
            ' nominal record carries the same reference, so the lookup's result can be checked.
            Dim accountRef As String = CStr(1000 * (i + 1))
            Sage50FileLayout.WriteFixedString(index, accountRef, i * indexSize, 8)
            Sage50FileLayout.WriteInt32(index, i + 1, i * indexSize + 9)
            Sage50FileLayout.WriteFixedString(nominals, accountRef, i * nominalSize, 8)
        Next
        IO.File.WriteAllBytes(RecordFile.GetDataDirectory() & "loadNominalCodesThroughDirectAccess", index)
        IO.File.WriteAllBytes(RecordFile.GetDataDirectory() & "NOMINAL.DTA", nominals)

        ' 2000 is the last index entry, so the lookup has to reach the end of the index. It then
        ' reads record 2 of the nominal file, starting at byte nominalSize.
        Dim nominal = NominalFunctions.NominalCode.loadRecordByDirectFileAccess("2000")

        Assert.NotNull(nominal)
        Assert.Equal("2000", nominal.ACCOUNT_REF)
    End Sub

    ' A direct-file save of a bank, a project or a ledger record reaches the data file with each
    ' value at its own field, and leaves the rest of the record as it was.
    <Fact>
    Public Sub ABankUpdateWritesEachFieldAtItsOwnOffset()
        ' CompanyDataFolder gives company 0 a new data folder, and the version is then set to 26
        ' directly.
        CacheTests.CompanyDataFolder()
        UseProductCode(26)
        ' Only the name is written here. It is checked after the save to show that the update left
        ' the rest of the record untouched.
        Dim record(Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.BANK) - 1) As Byte
        Sage50FileLayout.WriteFixedString(record, "Current Account", 9, 60)
        IO.File.WriteAllBytes(RecordFile.GetDataDirectory() & Sage50FileNames.ACCOUNTS_BANK_DTA, record)
        Dim bank = SageRecordReader.BuildBankCode(record, "1200")
        ' Record number 1 places the write at the start of the one-record data file.
        bank.RecordNumber = 1
        bank.FIRST_SPLIT = 11 : bank.LAST_SPLIT = 22 : bank.NO_OF_SPLIT = 3 : bank.NO_OF_TRAN = 4 : bank.FOREIGN_BALANCE = 99.5D

        BankFunctions.BankCode.updateRecordByDirectFileAccess(bank)

        Dim saved = SageRecordReader.BuildBankCode(IO.File.ReadAllBytes(RecordFile.GetDataDirectory() & Sage50FileNames.ACCOUNTS_BANK_DTA), "1200")
        ' Each changed field has its own value, so a write to a wrong or overlapping offset shows
        ' up as a wrong value. The name checks that the other bytes kept their contents.
        Assert.Equal(New Object() {"Current Account", 11, 22, 3, 4, 99.5D}, New Object() {saved.NAME, saved.FIRST_SPLIT, saved.LAST_SPLIT, saved.NO_OF_SPLIT, saved.NO_OF_TRAN, saved.FOREIGN_BALANCE})
    End Sub

    <Fact>
    Public Sub AProjectUpdateWritesEachCostAtItsOwnOffset()
        CacheTests.CompanyDataFolder()
        UseProductCode(26)
        Dim record(Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.PROJECT) - 1) As Byte
        ' The record gets a reference at 4, -1 at 78 and a committed cost of 400 at 1258. The
        ' update sets only the other costs, so 400 must read back unchanged.
        Sage50FileLayout.WriteFixedString(record, "PRJ1", 4, 12)
        Sage50FileLayout.WriteInt32(record, -1, 78)
        Sage50FileLayout.WriteDouble(record, 400.0, 1258)
        IO.File.WriteAllBytes(RecordFile.GetDataDirectory() & "PROJECT", record)
        Dim project = SageRecordReader.BuildProject(record)
        project.RecordNumber = 1
        project.ActualCost = 1500 : project.BilledNet = 1000 : project.BilledVAT = 200

        ProjectFunctions.Project.updateProjectByDirectFileAccess(project)

        Dim saved = SageRecordReader.BuildProject(IO.File.ReadAllBytes(RecordFile.GetDataDirectory() & "PROJECT"))
        Assert.Equal(New Object() {"PRJ1", 1500D, 1000D, 200D, 400D}, New Object() {saved.Reference, saved.ActualCost, saved.BilledNet, saved.BilledVAT, saved.CommittedCost})
    End Sub

    <Fact>
    Public Sub ASavedLedgerRecordKeepsItsNewProjectAndCategory()
        CacheTests.CompanyDataFolder()
        UseProductCode(26)
        Dim record(Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.USAGE) - 1) As Byte
        ' The description goes at byte 32. It is parsed as version 26, record 1, and must survive
        ' the save.
        Sage50FileLayout.WriteFixedString(record, "Office rent", 32, 60)
        IO.File.WriteAllBytes(RecordFile.GetDataDirectory() & LedgerRecord._dataFileName, record)
        Dim ledger = LedgerRecord.ParseRecord(26, record, 1, False)
        ledger.Project = 7 : ledger.Category = 9

        ' SaveRecord reports success. The reread below checks what it actually wrote into the
        ' ledger data file.
        Assert.True(LedgerRecord.SaveRecord(ledger))

        Dim saved = LedgerRecord.ParseRecord(26, IO.File.ReadAllBytes(RecordFile.GetDataDirectory() & LedgerRecord._dataFileName), 1, False)
        ' The description comes back unchanged, while Project 7 and Category 9 are the new values.
        ' This shows the save writes those fields and keeps the rest.
        Assert.Equal(New Object() {"Office rent", 7, 9}, New Object() {saved.Description, saved.Project, saved.Category})
    End Sub

    ' The goods received note date is a two-byte day number just before the quantity.
    <Theory>
    <InlineData(26)>
    <InlineData(28)>
    Public Sub GoodsReceivedNoteDateIsReadAsADayNumber(version As Integer)
        ' A plain 256-byte buffer holds only the fields this parse needs. The same offsets serve
        ' versions 26 and 28.
        Dim record(255) As Byte
        Sage50FileLayout.WriteInt32(record, 42, 0)
        ' The day number takes two bytes at 136, directly before the quantity double at 138.
        Sage50FileLayout.WriteDayNumber(record, New Date(2024, 5, 17), 136)
        Sage50FileLayout.WriteDouble(record, 4.0, 138)

        Dim note = CType(GoodsNoteFunctions.GoodsReceivedNote.getGoodsReceivedNoteFromDtaRecord(version, record, Nothing, 1, True), GoodsNoteFunctions.GoodsReceivedNote)

        Assert.Equal(New Date(2024, 5, 17), note.POSTED_DATE)
        Assert.Equal(4D, note.QTY_AMOUNT)
    End Sub

    ' A version-26 or version-31 invoice line keeps the negative-line flag stored at 576 (636 in 31).
    <Theory>
    <InlineData(26, 0)>
    <InlineData(31, 60)>
    Public Sub AnInvoiceLineKeepsItsNegativeLineFlag(version As Integer, shift As Integer)
        UseProductCode(version)
        Dim record(Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.INVITEM) - 1) As Byte
        Sage50FileLayout.WriteFixedString(record, "REFUND", 0, 30)
        ' For version 31 each field sits 60 bytes later: the net amount at 392 and the flag at
        ' 636, against 332 and 576 for version 26.
        Sage50FileLayout.WriteDouble(record, 25.0, 332 + shift)
        record(576 + shift) = 1

        Dim line = LineItemFunctions.LineItem.getLineItemObjectFromDtaRecord(version, record, Nothing, 1, LedgerDocumentFunctions.SageDocumentType.INVOICE)

        Assert.Equal(25D, line.NET_AMOUNT)
        ' The flag byte of 1 comes back as the unsigned short 1.
        Assert.Equal(1US, line.IS_NEGATIVE_LINE)
    End Sub

    ' A date written with an afternoon time keeps its own day.
    <Fact>
    Public Sub AnAfternoonTimeDoesNotMoveTheStoredDay()
        Dim buffer(3) As Byte
        ' The time is 15:30. The day number must come from the date alone, so reading it back
        ' gives midnight of 17 May, not another day.
        Sage50FileLayout.WriteDayNumber(buffer, New Date(2024, 5, 17, 15, 30, 0), 2)
        Assert.Equal(New Date(2024, 5, 17), Sage50FileLayout.ReadDate(buffer, 2))
    End Sub

End Class
