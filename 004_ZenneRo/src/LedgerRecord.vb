
''' <summary>
''' Holds one accounting record as plain properties and keeps a shared cache of all such records,
''' indexed by LinkNumber and by SequenceNumber. The cache is filled either by reading the data file
''' directly, where the product code picks a byte parser, or by walking a late-bound object from the
''' accounts session field by field. Both paths end in CacheRecords, which swaps in the new list and
''' indexes under a lock. Lookups load the cache on first use. Other helpers read single records or
''' follow record chains straight from the file, SaveRecord patches two integer fields back into the
''' stored bytes, and Refresh pushes an instance's properties back through the session object.
''' </summary>
Public NotInheritable Class LedgerRecord
    Inherits SageDataObject



    ''' <summary>
    ''' Leaves every field at its default value; the loaders set each property after construction.
    ''' </summary>
    Public Sub New()
        ' empty constructor

    End Sub


    Private _code As String

    Public Property Code() As String
        Get
            Return _code
        End Get
        Set(ByVal value As String)
            _code = value
        End Set
    End Property


    Private _sequence As Integer

    Public Property Sequence() As Integer
        Get
            Return _sequence
        End Get
        Set(ByVal value As Integer)
            _sequence = value
        End Set
    End Property


    Private _title As String

    Public Property Title() As String
        Get
            Return _title
        End Get
        Set(ByVal value As String)
            _title = value
        End Set
    End Property


    Private _amount As Decimal

    Public Property Amount() As Decimal
        Get
            Return _amount
        End Get
        Set(ByVal value As Decimal)
            _amount = value
        End Set
    End Property


    Private _postDate As Date

    Public Property PostDate() As Date
        Get
            Return _postDate
        End Get
        Set(ByVal value As Date)
            _postDate = value
        End Set
    End Property


    Private _period As Integer

    Public Property Period() As Integer
        Get
            Return _period
        End Get
        Set(ByVal value As Integer)
            _period = value
        End Set
    End Property


    Private _description As String

    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property


    Private _flags As Integer

    ''' <summary>
    ''' LoadCache reads Flags, but setAllChangedFields does not write it back, so changes to it are
    ''' not sent by Refresh.
    ''' </summary>
    Public Property Flags() As Integer
        Get
            Return _flags
        End Get
        Set(ByVal value As Integer)
            _flags = value
        End Set
    End Property


    Private _balance As Double

    Public Property Balance() As Double
        Get
            Return _balance
        End Get
        Set(ByVal value As Double)
            _balance = value
        End Set
    End Property


    Private _department As Integer

    Public Property Department() As Integer
        Get
            Return _department
        End Get
        Set(ByVal value As Integer)
            _department = value
        End Set
    End Property


    Private _project As Integer

    ''' <summary>
    ''' Besides its loaded value, ReadRecordChain treats Project as the number of the next record in
    ''' a chain, with 0 ending the chain. It is also one of the two fields SaveRecord writes back to
    ''' the file.
    ''' </summary>
    Public Property Project() As Integer
        Get
            Return _project
        End Get
        Set(ByVal value As Integer)
            _project = value
        End Set
    End Property


    Private _category As Integer

    ''' <summary>
    ''' Category is the second of the two fields SaveRecord writes into the stored bytes.
    ''' </summary>
    Public Property Category() As Integer
        Get
            Return _category
        End Get
        Set(ByVal value As Integer)
            _category = value
        End Set
    End Property


    Private _dueDate As Date

    Public Property DueDate() As Date
        Get
            Return _dueDate
        End Get
        Set(ByVal value As Date)
            _dueDate = value
        End Set
    End Property


    Private _kind As Integer

    Public Property Kind() As Integer
        Get
            Return _kind
        End Get
        Set(ByVal value As Integer)
            _kind = value
        End Set
    End Property


    Private _createdDate As Date

    Public Property CreatedDate() As Date
        Get
            Return _createdDate
        End Get
        Set(ByVal value As Date)
            _createdDate = value
        End Set
    End Property


    Private _note As String

    Public Property Note() As String
        Get
            Return _note
        End Get
        Set(ByVal value As String)
            _note = value
        End Set
    End Property


    Private _blockNumber As Integer

    ''' <summary>
    ''' FindParentRecord passes this value to SplitData to find where a chain starts. It also
    ''' compares each chain member's BlockNumber against another record's LinkNumber.
    ''' </summary>
    Public Property BlockNumber() As Integer
        Get
            Return _blockNumber
        End Get
        Set(ByVal value As Integer)
            _blockNumber = value
        End Set
    End Property


    Private _linkNumber As Integer

    ''' <summary>
    ''' Key of _recordsByGroup: records with equal LinkNumber share one list in the cache.
    ''' </summary>
    Public Property LinkNumber() As Integer
        Get
            Return _linkNumber
        End Get
        Set(ByVal value As Integer)
            _linkNumber = value
        End Set
    End Property


    Private _checksum As Integer

    Public Property Checksum() As Integer
        Get
            Return _checksum
        End Get
        Set(ByVal value As Integer)
            _checksum = value
        End Set
    End Property


    Private _memo As String

    Public Property Memo() As String
        Get
            Return _memo
        End Get
        Set(ByVal value As String)
            _memo = value
        End Set
    End Property


    Private _sequenceNumber As Integer

    ''' <summary>
    ''' Record number in the data file. ParseRecord sets it from the caller's record number and
    ''' LoadCache reads it from the session object. It keys _recordsByNumber, is matched by
    ''' FindRecord, and addresses the record in SaveRecord, Refresh and getRecordNumber.
    ''' </summary>
    Public Property SequenceNumber() As Integer
        Get
            Return _sequenceNumber
        End Get
        Set(ByVal value As Integer)
            _sequenceNumber = value
        End Set
    End Property


    ''' <summary>
    ''' Full list of cached records. CacheRecords stores the caller's own list object here and
    ''' builds both dictionaries from it.
    ''' </summary>
    Private Shared _records As List(Of LedgerRecord)

    ''' <summary>
    ''' File name appended to RecordFile.GetDataDirectory() by the methods that open the data file
    ''' themselves. LoadRecordsFromFile passes the same lookup straight to RecordFile.OpenRecords.
    ''' </summary>
    Friend Shared _dataFileName As String = StringTable.GetString(-54101506)

    ''' <summary>
    ''' Set by CacheRecords and reset by ClearCache and at the start of LoadCache.
    ''' GetRecordsForGroup and FindRecord load the cache whenever it is False.
    ''' </summary>
    Private Shared _cachePopulated As Boolean = False

    ''' <summary>
    ''' key=LinkNumber, value=records sharing that link number
    ''' </summary>
    Private Shared _recordsByGroup As New Dictionary(Of Integer, List(Of LedgerRecord))

    ''' <summary>
    ''' Only CacheRecords takes this lock, so two cache replacements never interleave. Readers do
    ''' not take it.
    ''' </summary>
    Private Shared _cacheLock As New Object

    ''' <summary>
    ''' key=SequenceNumber, value=LedgerRecord
    ''' </summary>
    Private Shared _recordsByNumber As Dictionary(Of Integer, LedgerRecord) = Nothing


    ''' <summary>
    ''' Returns the cached records that share the input link number,
    ''' populating the cache first if needed.
    ''' </summary>
    ''' <param name="companyNumber"></param>
    ''' <param name="includeInactive"></param>
    ''' <returns></returns>
    Friend Shared Function GetRecordsForGroup(companyNumber As Integer,
                                              includeInactive As Boolean) As List(Of LedgerRecord)

        ' Starts as a fresh empty list, so a key with no group yields an empty list rather than
        ' Nothing.
        Dim listOfRecords As New List(Of LedgerRecord)

        If Not _cachePopulated Then
            ' The first use loads through the Normal connection mode. Later calls reuse the cache
            ' until it is cleared or replaced.
            LoadCache(ZenneRo.Constants.ConnectionMode.Normal)
        End If

        ' companyNumber is looked up as a LinkNumber key. The list returned is the cache's own
        ' group list, not a copy, so changes the caller makes to it show in the cache.
        If _recordsByGroup.ContainsKey(companyNumber) Then
            listOfRecords = _recordsByGroup(companyNumber)
        End If

        Return listOfRecords

    End Function


    ''' <summary>
    ''' Finds and returns a single record using the input link number
    ''' and record number.
    ''' </summary>
    ''' <param name="companyNumber"></param>
    ''' <param name="recordNumber"></param>
    ''' <param name="refreshRecord">passing true re-populates the cache</param>
    ''' <returns></returns>
    Friend Shared Function FindRecord(companyNumber As Integer,
                                      recordNumber As Integer,
                                      refreshRecord As Boolean) As LedgerRecord

        Dim foundRecord As LedgerRecord = Nothing

        ' A True refreshRecord forces a full reload even when the cache is already filled, so the
        ' lookup sees current data.
        If Not _cachePopulated Or refreshRecord Then
            LoadCache(ZenneRo.Constants.ConnectionMode.Normal)
        End If

        Dim listOfRecords As List(Of LedgerRecord)

        If _recordsByGroup.ContainsKey(companyNumber) Then

            listOfRecords = _recordsByGroup(companyNumber)
            ' Scans the whole group without stopping, so if two records share recordNumber the
            ' last one wins. For example, with group 7 holding records numbered 3, 8 and 12,
            ' asking for 8 returns the second record and asking for 5 returns Nothing.
            For Each record As LedgerRecord In listOfRecords
                If record.SequenceNumber = recordNumber Then
                    foundRecord = record
                End If
            Next

        End If

        Return foundRecord

    End Function


    ''' <summary>
    ''' Rebuilds the whole cache, either from the data file or from the session object, and always
    ''' ends in CacheRecords.
    ''' </summary>
    Private Shared Sub LoadCache(mode As ZenneRo.Constants.ConnectionMode)
        _cachePopulated = False

        Dim listOfRecords As List(Of LedgerRecord)
        Dim dom As Object

        ' Unless the setting named by this lookup is True, product codes 21 to 31 read the data
        ' file directly and skip the session-object path. Any other code, or the setting being
        ' True, falls through to the late-bound path.
        If Not AdvantageCommonCode.Settings.getBooleanValue(StringTable.GetString(-54304161)) Then

            Dim sdfVersion As Integer = SageAccountsSession.GetProductCode()
            Select Case sdfVersion

                Case 21 To 31
                    LoadRecordsFromFile(sdfVersion)
                    Exit Sub

            End Select

        End If

        listOfRecords = New List(Of LedgerRecord)

        ' Fetches the late-bound record object through a property of the session handle for the
        ' given mode. The argument passed is the same key SaveRecord gives to
        ' Sage50FileLayout.GetFieldSize and Refresh gives to the session handle.
        dom = CallByName(SageAccountsSession.GetHandle(mode, False), StringTable.GetString(-54101522), CallType.Get, StringTable.GetString(-54443564))

        ' This method call is made once, before the count check and before any field is read, and
        ' the loop below works from the state it leaves in dom.
        CallByName(dom, StringTable.GetString(-54326975), CallType.Method)

        ' The property read here is also stored as each record's SequenceNumber. A value of 0 or
        ' less means no record, skips the loop and caches an empty list.
        If CallByName(dom, StringTable.GetString(-54326900), CallType.Get) > 0 Then

            ' Each pass reads every field through the same three-step chain: a collection property
            ' of dom, then an item indexed by a field key, then its value. Each value is converted
            ' with CDec, CDate, CInt, CDbl or CStr, and these conversions throw if it cannot be
            ' converted.
            Do
                Dim record As New LedgerRecord
                record.Amount = CDec(CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54101541)), StringTable.GetString(-54304304), CallType.Get))
                record.PostDate = CDate(CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54296764)), StringTable.GetString(-54304304), CallType.Get))
                record.Period = CInt(CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54381066)), StringTable.GetString(-54304304), CallType.Get))
                record.Description = CStr(CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54296696)), StringTable.GetString(-54304304), CallType.Get))
                record.Flags = CInt(CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54101546)), StringTable.GetString(-54304304), CallType.Get))
                record.Balance = CDbl(CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54442537)), StringTable.GetString(-54304304), CallType.Get))
                record.Department = CInt(CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54442781)), StringTable.GetString(-54304304), CallType.Get))
                record.Project = CInt(CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54442798)), StringTable.GetString(-54304304), CallType.Get))
                record.Category = CInt(CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54442811)), StringTable.GetString(-54304304), CallType.Get))
                record.DueDate = CDate(CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54277218)), StringTable.GetString(-54304304), CallType.Get))
                record.Kind = CInt(CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54277127)), StringTable.GetString(-54304304), CallType.Get))
                record.CreatedDate = CDate(CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54277140)), StringTable.GetString(-54304304), CallType.Get))
                record.Note = CStr(CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54296655)), StringTable.GetString(-54304304), CallType.Get))
                record.BlockNumber = CInt(CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54443212)), StringTable.GetString(-54304304), CallType.Get))
                record.LinkNumber = CInt(CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54443237)), StringTable.GetString(-54304304), CallType.Get))
                record.Code = CStr(CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54353148)), StringTable.GetString(-54304304), CallType.Get))
                record.Checksum = CInt(CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54416149)), StringTable.GetString(-54304304), CallType.Get))
                record.Memo = CStr(CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54416166)), StringTable.GetString(-54304304), CallType.Get))
                ' Taken from dom itself rather than from a field, so it reflects whichever record
                ' dom is on during this pass.
                record.SequenceNumber = CInt(CallByName(dom, StringTable.GetString(-54326900), CallType.Get))
                ' Records are added in the order dom yields them. The loop ends once the property
                ' tested in the Loop Until clause is False, so at least one record is read
                ' whenever the first check passed.
                listOfRecords.Add(record)

            Loop Until Not CallByName(dom, StringTable.GetString(-54326799), CallType.Get)

        End If

        ' An empty list is still passed on, so the previous cache is always replaced here.
        CacheRecords(listOfRecords)

        If _recordsByGroup.Count > 0 Then
            _cachePopulated = True
        End If

    End Sub


    ''' <summary>
    ''' Loads all of the records from the accounts data file and passes them to CacheRecords,
    ''' which replaces the cached list and dictionaries.
    ''' </summary>
    ''' <param name="sdfVersion">integer value representing the SDF file version number</param>
    Friend Shared Sub LoadRecordsFromFile(sdfVersion As Integer)

        Dim recordNumber As Integer
        Dim record As LedgerRecord
        Dim listOfRecords As New List(Of LedgerRecord)

        ' Log events 30000 and 30001 bracket the bulk read of the file, and 30002 follows caching.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54101960), 30000, 29, 0)

        ' Reads the USAGE-layout records from the data file in one call, one byte array per
        ' record.
        Dim listOfRecordsBytes As List(Of Byte()) = RecordFile.OpenRecords(StringTable.GetString(-54101506), Sage50FileLayout.Sage50AccountsDtaFile.USAGE, -1, -1)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54101978), 30001, 29, 0)

        ' Record numbers are 1-based: list index i holds record i+1, and that number becomes the
        ' record's SequenceNumber in ParseRecord. For example, the third byte array gets
        ' SequenceNumber 3.
        For recordNumber = 1 To listOfRecordsBytes.Count

            Dim recordBytes As Byte() = listOfRecordsBytes(recordNumber - 1)

            ' ParseRecord is called outside the Try, so an exception from a parser ends the whole
            ' load before CacheRecords runs and the old cache stays in place.
            record = ParseRecord(sdfVersion,
                                 recordBytes,
                                 recordNumber,
                                 False)
            Try

                If record IsNot Nothing Then
                    listOfRecords.Add(record)
                End If

            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54018253) & record.SequenceNumber & StringTable.GetString(-54018293), 30002, 29, 0)
            End Try

        Next

        ' Replaces the cache and marks it populated, even when the file yielded no records.
        CacheRecords(listOfRecords)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54102011), 30002, 29, 0)

    End Sub


    ''' <summary>
    ''' Follows a chain of records in the data file from firstUsageRecordNumber, using each record's
    ''' Project as the next record number. It stops when that number is 0 or a read does not return
    ''' exactly one record. For example, start 5, where record 5 has Project 9 and record 9 has
    ''' Project 0, returns records 5 and 9 in that order. It reads straight from the file and
    ''' neither uses nor changes the cache.
    ''' </summary>
    Friend Shared Function ReadRecordChain(firstUsageRecordNumber As Integer,
                                           refreshRecord As Boolean) As List(Of LedgerRecord)

        Dim nextUsageRecordNumber As Integer
        Dim listOfRecordsBytes As List(Of Byte())
        Dim recordsList As New List(Of LedgerRecord)
        Dim record As LedgerRecord

        ' need to determine the SDF version that is currently active
        Dim currentVersion As Integer = SageAccountsSession.GetProductCode()
        Dim dataStorageLocation As String = RecordFile.GetDataDirectory()

        ' The file is opened with the USAGE record size, the same layout that LoadRecordsFromFile,
        ' ReadRecordByNumber and SaveRecord use.
        Dim dataFile As New RecordFile(dataStorageLocation & _dataFileName,
                                       Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.USAGE))

        ' start getting the records using the first and next usage record numbers
        nextUsageRecordNumber = firstUsageRecordNumber

        ' A starting value of 0 returns an empty list without reading the file.
        While nextUsageRecordNumber <> 0

            listOfRecordsBytes = dataFile.LoadWithRetry(nextUsageRecordNumber, 1)

            If listOfRecordsBytes IsNot Nothing AndAlso listOfRecordsBytes.Count = 1 Then

                ' just load the first value in the array which should be the one and only object in the list
                Dim recordBytes As Byte() = listOfRecordsBytes.First()

                record = ParseRecord(currentVersion,
                                     recordBytes,
                                     nextUsageRecordNumber,
                                     False)

                recordsList.Add(record)

                ' follow the chain to the next record
                nextUsageRecordNumber = record.Project

            Else
                ' A failed or short read ends the chain early, returning the records gathered so
                ' far.
                Exit While
            End If

        End While

        Return recordsList

    End Function


    ''' <summary>
    ''' Reads the SplitData record at this record's BlockNumber and follows the chain starting at
    ''' its FIRST_USAGE. It returns the last chain member whose BlockNumber equals this record's
    ''' LinkNumber, or Nothing when none matches.
    ''' </summary>
    Friend Shared Function FindParentRecord(record As LedgerRecord) As LedgerRecord

        Dim parentRecord As LedgerRecord = Nothing

        Dim recordsList As List(Of LedgerRecord) = ReadRecordChain(SplitData.loadSingleRecordByDirectFileAccess(record.BlockNumber).FIRST_USAGE, True)

        For Each candidate As LedgerRecord In recordsList

            If candidate.BlockNumber = record.LinkNumber Then
                parentRecord = candidate
            End If

        Next

        Return parentRecord

    End Function


    ''' <summary>
    ''' Returns a record for the input record number from the accounts data file.
    ''' </summary>
    ''' <param name="recordNumber"></param>
    ''' <returns></returns>
    Friend Shared Function ReadRecordByNumber(recordNumber As Integer) As LedgerRecord

        ' Stays Nothing when the read fails or does not return exactly one record.
        Dim record As LedgerRecord = Nothing

        ' Uses the current product code, so the parser chosen matches the active file layout.
        Dim sdfVersion As Integer = SageAccountsSession.GetProductCode()

        Dim dataStorageLocation As String = RecordFile.GetDataDirectory()
        Dim dataFile As New RecordFile(dataStorageLocation & _dataFileName, Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.USAGE))

        ' load the record by its record number
        Dim listOfRecordsBytes As List(Of Byte()) = dataFile.LoadWithRetry(recordNumber, 1)

        If listOfRecordsBytes IsNot Nothing AndAlso listOfRecordsBytes.Count = 1 Then

            Dim recordBytes As Byte() = listOfRecordsBytes.First()

            record = ParseRecord(sdfVersion, recordBytes, recordNumber, False)

        End If

        Return record

    End Function


    ''' <summary>
    ''' Chooses a byte parser by product code: 21 to 25 share one, and 26 to 31 each have their own.
    ''' A code outside 21 to 31 matches no case and builds no record, so callers must pass a handled
    ''' code.
    ''' </summary>
    Friend Shared Function ParseRecord(sdfVersion As Integer,
                                       recordBytes As Byte(),
                                       recordNumber As Integer,
                                       refreshRecord As Boolean) As LedgerRecord

        Dim record As LedgerRecord = Nothing

        Select Case sdfVersion
            Case 21
                record = SageRecordParser2.ParseTransactionRecord(recordBytes)
            Case 22
                record = SageRecordParser2.ParseTransactionRecord(recordBytes)
            Case 23
                record = SageRecordParser2.ParseTransactionRecord(recordBytes)
            Case 24
                record = SageRecordParser2.ParseTransactionRecord(recordBytes)
            Case 25
                record = SageRecordParser2.ParseTransactionRecord(recordBytes)
            Case 26
                record = SageRecordReader.BuildTransactionSummary(recordBytes)
            Case 27
                record = SageRecordMapper.MapTransactionRecord(recordBytes)
            Case 28
                record = RecordMapper.ReadHistory(recordBytes)
            Case 29
                record = RecordLoader.LoadTransactionRecord(recordBytes)
            Case 30
                record = SageRecordMapper2.ParseLegacyRecord(recordBytes)
            Case 31
                record = RecordParser2.ParseJournalRecord(recordBytes)
        End Select

        ' Replaces whatever sequence number the parser produced with the caller's record number.
        ' For example, file position 42 gives SequenceNumber 42, so file records are keyed by
        ' position.
        record.SequenceNumber = recordNumber

        Return record

    End Function


    ''' <summary>
    ''' Patches only Project and Category into the stored bytes of the record at
    ''' record.SequenceNumber, then writes the whole record back in Overwrite mode. All other stored
    ''' fields keep their file values, and the cache is not updated. Returns False, writing nothing,
    ''' when that record cannot be read as exactly one byte array.
    ''' </summary>
    Friend Shared Function SaveRecord(record As LedgerRecord) As Boolean

        Dim result As Boolean = True

        SageAccountsSession.GetProductCode()

        Dim fieldOffset As Integer

        Dim dataStorageLocation As String = RecordFile.GetDataDirectory()
        Dim dataFile As New RecordFile(dataStorageLocation & _dataFileName, Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.USAGE))

        Dim listOfRecordsBytes As List(Of Byte()) = dataFile.LoadWithRetry(record.SequenceNumber, 1)

        If listOfRecordsBytes IsNot Nothing AndAlso listOfRecordsBytes.Count = 1 Then

            Dim recordBytes As Byte() = listOfRecordsBytes.First()

            ' The value GetFieldSize returns for the layout and field keys is used as the byte
            ' position for WriteInt32, so each Int32 is written where that lookup points.
            fieldOffset = Sage50FileLayout.GetFieldSize(StringTable.GetString(-54443564), StringTable.GetString(-54442798))
            Sage50FileLayout.WriteInt32(recordBytes, record.Project, fieldOffset)

            fieldOffset = Sage50FileLayout.GetFieldSize(StringTable.GetString(-54443564), StringTable.GetString(-54442811))
            Sage50FileLayout.WriteInt32(recordBytes, record.Category, fieldOffset)

            dataFile._isLoaded = False
            dataFile.WriteRecord(recordBytes, record.SequenceNumber, RecordFile.DataFileWriteMode.Overwrite)

        Else
            result = False
        End If

        Return result

    End Function


    ''' <summary>
    ''' Replaces the cached list and dictionaries with the input records.
    ''' </summary>
    ''' <param name="listOfRecords"></param>
    Friend Shared Sub CacheRecords(listOfRecords As List(Of LedgerRecord))

        ' A Nothing list leaves the existing cache and _cachePopulated unchanged.
        If listOfRecords IsNot Nothing Then

            ' only one thread at a time may replace the cache
            SyncLock _cacheLock

                ' clear the list of maps in case it wasn't already done.
                ClearCache()

                ' The caller's list object itself is kept. The next ClearCache empties it, so the
                ' caller should not rely on its contents after the cache is replaced again.
                _records = listOfRecords

                ' populate the dictionary keyed by link number
                IndexRecordsByGroup(_records)

                ' populate the dictionary keyed by record number
                _recordsByNumber = _records.ToDictionary(Function(r) r.SequenceNumber)

                ' Reached only if ToDictionary succeeds. Two records with the same SequenceNumber
                ' make it throw, which leaves _recordsByNumber Nothing and _cachePopulated False,
                ' so the next lookup reloads.
                _cachePopulated = True

            End SyncLock

        End If

    End Sub


    ''' <summary>
    ''' use the item's LinkNumber property as the dictionary key.
    ''' the value for the key/value pair will be the list of records sharing it.
    ''' </summary>
    ''' <param name="listOfRecords"></param>
    Friend Shared Sub IndexRecordsByGroup(listOfRecords As List(Of LedgerRecord))

        ' Builds a new dictionary rather than clearing the old one, and each group keeps input
        ' order. For example, records with LinkNumber 4, 7, 4 give key 4 holding the first and
        ' third records and key 7 holding the second.
        _recordsByGroup = New Dictionary(Of Integer, List(Of LedgerRecord))
        For Each record As LedgerRecord In listOfRecords
            If _recordsByGroup.ContainsKey(record.LinkNumber) Then
                _recordsByGroup(record.LinkNumber).Add(record)
            Else
                Dim tempRecordList As New List(Of LedgerRecord)
                tempRecordList.Add(record)
                _recordsByGroup.Add(record.LinkNumber, tempRecordList)
            End If

        Next

    End Sub


    ''' <summary>
    ''' reset the cache to initial state, basically empty. call before repopulating.
    ''' </summary>
    Friend Shared Sub ClearCache()

        ' Each collection is emptied before its reference is dropped, so any other code still
        ' holding one of these objects sees it empty.
        If _records IsNot Nothing Then
            _records.Clear()
        End If

        If _recordsByGroup IsNot Nothing Then
            _recordsByGroup.Clear()
        End If

        If _recordsByNumber IsNot Nothing Then
            _recordsByNumber.Clear()
        End If

        ' All three are left as Nothing. Until CacheRecords runs again, GetRecordsForGroup and
        ' FindRecord depend on _cachePopulated being False to reload before they touch
        ' _recordsByGroup.
        _records = Nothing
        _recordsByGroup = Nothing
        _recordsByNumber = Nothing

        _cachePopulated = False
    End Sub


    ''' <summary>
    ''' Sends this instance's values to the accounts session: one late-bound call finds the record
    ''' by SequenceNumber, a second opens it, and setAllChangedFields writes and saves it. Each call
    ''' passes SequenceNumber in an argument array and reads it back, so a value the member writes
    ''' into its argument replaces the property. A False from either call raises
    ''' InvalidRecordException with a message that includes the number.
    ''' </summary>
    Friend Sub Refresh()

        Dim dom As Object = CallByName(SageAccountsSession.GetHandle(False, False), StringTable.GetString(-54101923), CallType.Get, StringTable.GetString(-54443564))

        Dim args As Object() = {SequenceNumber}
        Dim found As Object = CallByName(dom, StringTable.GetString(-54276976), CallType.Get, args)
        SequenceNumber = CInt(args(0))

        If CBool(found) Then

            args = New Object() {SequenceNumber}
            Dim opened As Object = CallByName(dom, StringTable.GetString(-54418699), CallType.Get, args)
            SequenceNumber = CInt(args(0))

            If CBool(opened) Then

                Me.setAllChangedFields(dom)
                ' This is the only path that returns normally; every other path ends in one of the
                ' exceptions below.
                Exit Sub

            End If

            Throw New InvalidRecordException(StringTable.GetString(-54101930) & SequenceNumber & StringTable.GetString(-54419144))

        End If

        Throw New InvalidRecordException(StringTable.GetString(-54101855) & SequenceNumber & StringTable.GetString(-54419078))

    End Sub


    ''' <summary>
    ''' Writes every loaded property except Flags back through the same item-value chain LoadCache
    ''' reads, using CallType.Let. It then calls a save member on dom, passing and reading back
    ''' SequenceNumber as Refresh does. A False result raises InvalidRecordException.
    ''' </summary>
    Private Sub setAllChangedFields(ByRef dom As Object)

        CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54101541)), StringTable.GetString(-54304304), CallType.Let, Amount)
        CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54296764)), StringTable.GetString(-54304304), CallType.Let, PostDate)
        CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54381066)), StringTable.GetString(-54304304), CallType.Let, Period)
        CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54296696)), StringTable.GetString(-54304304), CallType.Let, Description)
        CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54442537)), StringTable.GetString(-54304304), CallType.Let, Balance)
        CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54442781)), StringTable.GetString(-54304304), CallType.Let, Department)
        CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54442798)), StringTable.GetString(-54304304), CallType.Let, Project)
        CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54442811)), StringTable.GetString(-54304304), CallType.Let, Category)
        CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54277218)), StringTable.GetString(-54304304), CallType.Let, DueDate)
        CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54277127)), StringTable.GetString(-54304304), CallType.Let, Kind)
        CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54277140)), StringTable.GetString(-54304304), CallType.Let, CreatedDate)
        CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54296655)), StringTable.GetString(-54304304), CallType.Let, Note)
        CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54443212)), StringTable.GetString(-54304304), CallType.Let, BlockNumber)
        CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54443237)), StringTable.GetString(-54304304), CallType.Let, LinkNumber)
        CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54353148)), StringTable.GetString(-54304304), CallType.Let, Code)
        CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54416149)), StringTable.GetString(-54304304), CallType.Let, Checksum)
        CallByName(CallByName(CallByName(dom, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54101768)), StringTable.GetString(-54304304), CallType.Let, Memo)

        Dim args As Object() = {SequenceNumber}
        Dim saved As Object = CallByName(dom, StringTable.GetString(-54419126), CallType.Get, args)
        SequenceNumber = CInt(args(0))

        If Not saved Then
            Throw New InvalidRecordException(StringTable.GetString(-54101783))
        End If

    End Sub


    Public Overrides Function toCode() As String
        Return Code
    End Function


    ''' <summary>
    ''' Reports SequenceNumber as the record number, the same value that addresses the record in the
    ''' data file and keys _recordsByNumber.
    ''' </summary>
    Friend Overrides Function getRecordNumber() As Integer
        Return SequenceNumber
    End Function

End Class
