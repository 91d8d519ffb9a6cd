Imports System.IO
Imports AdvantageCommonCode

Partial Public NotInheritable Class RecordFile


    ''' <summary>
    ''' The physical file name of the RecordFile object.
    ''' </summary>
    Private _fullFilename As String

    ''' <summary>
    ''' The temporary full file name of the RecordFile object. On
    ''' Windows, it uses the same folder as _fullFilename by default.
    ''' </summary>
    Private _tempfullFilename As String

    ''' <summary>
    ''' The record length in bytes
    ''' </summary>
    Private _recordLength As Integer

    Friend _isLoaded As Boolean

    ''' <summary>
    ''' Element i holds record number i + 1.
    ''' </summary>
    Friend _records As List(Of Byte())

    ''' <summary>Set once the key index has been built from the file</summary>
    Private _indexBuilt As Boolean

    ''' <summary>The optional cache for fast row access</summary>
    Friend _indexedRecords As SortedList(Of String, Byte())

    ''' <summary>The optional cache for fast multidimensional row access</summary>
    Friend _compositeRecords As SortedList(Of RecordKey, Byte())

    Protected Sub New()
    End Sub


    ''' <summary>
    ''' Initialise the file access object
    ''' </summary>
    ''' <param name="filePath">The fully qualified filename of the file to process</param>
    ''' <param name="recordLength">Length of a record in bytes</param>
    ''' <remarks></remarks>
    Public Sub New(filePath As String, recordLength As Integer)
        Me.New(filePath, Settings.getValue(ResourceStrings.GetString(-95973415)) & ResourceStrings.GetString(-96072889) & Path.GetFileNameWithoutExtension(filePath) & ResourceStrings.GetString(-96072910), recordLength)
    End Sub

    Public Sub New(filePath As String, tempFilePath As String, recordLength As Integer)
        _fullFilename = filePath
        _tempfullFilename = tempFilePath
        _recordLength = recordLength
        _isLoaded = False
        _records = Nothing
        _indexBuilt = False
        _indexedRecords = Nothing
    End Sub

    ''' <summary>
    ''' Makes sure the file exists. If passed the file doesn't exist, FileNotFoundException is thrown. 
    ''' This checks whether a file exists.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub _checkFile()
        'Just open and close the file to test for existance
        Dim filenum As Integer = FreeFile()
        FileOpen(filenum, _fullFilename, OpenMode.Random, ,, _recordLength)
        FileClose(filenum)
    End Sub

    ''' <summary>
    ''' Returns the number of records in the file plus one
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetRecordCount() As Long
        Dim filenum As Integer = FreeFile()

        'Count records the classic way and add 1 (VB record numbers start at 1)
        FileOpen(filenum, _fullFilename, OpenMode.Random, OpenAccess.Read, , _recordLength)
        ' This gives the next free 1-based record number, not the count. For example, 1000 bytes
        ' with 100-byte records gives 10 + 1 = 11. AppendRecord writes at that position.
        GetRecordCount = CLng(LOF(filenum) / _recordLength) + 1
        FileClose(filenum)
    End Function

    Public Function ReadRecords(startIndex As Integer, count As Integer) As List(Of Byte())
        ' The cached list is returned unread only when the file is already loaded and both
        ' arguments are -1. Any range request always rereads the file and replaces the cache.
        If _isLoaded = False Or startIndex <> -1 Or count <> -1 Then
            Const maxRetries As Integer = 20
            Dim retryCount As Integer = 0
via_brute_force:
            Try
                ReadRecordsInto(startIndex, count)
            Catch ex As Exception
                ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Exception, ResourceStrings.GetString(-96072899) & Me._fullFilename & ResourceStrings.GetString(-96072935) & ex.Message, 24004, 0, 0)
                retryCount += 1
                ' This allows up to 20 attempts with 19 pauses of 100 ms between them, about 1.9
                ' seconds, before giving up with the exclusive-mode exception.
                If retryCount < maxRetries Then
                    System.Threading.Thread.Sleep(100)
                    GoTo via_brute_force
                Else
                    ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Exception, ResourceStrings.GetString(-96072724) & Me._fullFilename & ResourceStrings.GetString(-96072756) & CStr(maxRetries) & ResourceStrings.GetString(-96072815) & ex.GetType.ToString & ResourceStrings.GetString(-95975528) & ex.Message, 24002, 24, 0)
                    Throw New SageAccountsExclusiveModeException()
                End If
            End Try
        End If
        Return _records
    End Function


    ''' <summary>
    ''' Load the file from the file system
    ''' </summary>
    ''' <param name="startIndex">The record number to start reading at, or -1 to read from the start</param>
    ''' <param name="count">The number of records to read, or -1 to read to the end of the file</param>
    ''' <remarks></remarks>
    Public Sub ReadRecordsInto(startIndex As Integer, count As Integer)

        Dim recordBuf(_recordLength - 1) As Byte
        ' The cache is replaced before reading starts. If the read fails, _records holds a partial
        ' list and _isLoaded keeps its previous value.
        _records = New List(Of Byte())
        Dim filenum As Integer = -1
        Dim recordNumber As Int32 = startIndex

        Try
            filenum = FreeFile()
            FileOpen(filenum, _fullFilename, OpenMode.Random, OpenAccess.Read, OpenShare.Shared, _recordLength)


            Do Until EOF(filenum)

                'We have to wrap the call to FileGet in a test for an ARgumentException exception - it is a BUG that when the row
                'to load exceeds the size of the file, an exception is thrown, even though there is no problem reading random files
                'past the end of the file length. Doh.
                '
                'This should know it is not to return any ARGUMENT exceptions. If an ARGUMENTException is thrown, the row count is
                'is off the end of the file (using random number access to the file, not the LOF() function) so end this code.
                Try
                    ' When startIndex is -1, recordNumber stays -1, which makes FileGet read the
                    ' next record in sequence instead of a fixed record number.
                    FileGet(filenum, recordBuf, recordNumber, 0)
                Catch ae As ArgumentException
                    ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Exception, ResourceStrings.GetString(-96073107) & CStr(recordNumber) & ResourceStrings.GetString(-96003004), 24005, 0, 0)
                    Throw 'rethrow the exception!!!!!
                Catch ex As Exception
                    'Rethrow all other exceptions
                    Throw
                End Try

                _records.Add(CType(recordBuf.Clone(), Byte()))

                If startIndex <> -1 Then
                    recordNumber = recordNumber + 1
                End If

                ' A count of -1 or 0 never matches, because the list holds at least one record at
                ' this point, so the whole file is read to EOF.
                If _records.Count = count Then
                    Exit Do
                End If
            Loop

            _isLoaded = True
        Catch ex As Exception
            Throw
        Finally
            FileClose(filenum)
        End Try
    End Sub

    ''' <summary>
    ''' Load the given records from the file system
    ''' </summary>
    ''' <remarks></remarks>
    Friend Function ReadRecordsByIndex(fromRecord As List(Of Int32)) As Dictionary(Of Int32, Byte())

        Dim recordBuf(_recordLength - 1) As Byte
        ReadRecordsByIndex = New Dictionary(Of Int32, Byte())
        Dim filenum As Integer = -1

        Try
            filenum = FreeFile()
            FileOpen(filenum, _fullFilename, OpenMode.Random, OpenAccess.Read, OpenShare.Shared, _recordLength)

            For Each recordNumber As Int32 In fromRecord
                'We have to wrap the call to FileGet in a test for an ARgumentException exception - it is a BUG that when the row
                'to load exceeds the size of the file, an exception is thrown, even though there is no problem reading random files
                'past the end of the file length. Doh.
                '
                'This should know it is not to return any ARGUMENT exceptions. If an ARGUMENTException is thrown, the row count is
                'is off the end of the file (using random number access to the file, not the LOF() function) so end this code.
                Try
                    FileGet(filenum, recordBuf, recordNumber, 0)
                Catch ae As ArgumentException
                    ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Exception, ResourceStrings.GetString(-96073107) & CStr(recordNumber) & ResourceStrings.GetString(-96003004), 24008, 0, 0)
                    Throw 'rethrow the exception!!!!!
                Catch ex As Exception
                    'Rethrow all other exceptions
                    Throw
                End Try

                ' A record number listed twice makes Dictionary.Add throw. An empty list returns
                ' an empty dictionary.
                ReadRecordsByIndex.Add(recordNumber, CType(recordBuf.Clone(), Byte()))
            Next

        Catch ex As Exception
            Throw
        Finally
            FileClose(filenum)
        End Try
    End Function

    ''' <summary>
    ''' Build the key index of the file once, keyed on the given character field
    ''' </summary>
    ''' <param name="keyStart">The start of the key in the record</param>
    ''' <param name="keyWidth">The width of the key in bytes</param>
    ''' <returns>The records of the file keyed on the given field</returns>
    Private Function BuildKeyIndex(keyStart As Integer, keyWidth As Integer) As SortedList(Of String, Byte())
        ' The index is built only once. Later calls return the cached index even if keyStart or
        ' keyWidth differ.
        If Not _indexBuilt Then
            Dim recordBuf(_recordLength - 1) As Byte
            _indexedRecords = New SortedList(Of String, Byte())
            Dim filenum As Integer = FreeFile()
            FileOpen(filenum, _fullFilename, OpenMode.Random, OpenAccess.Read, OpenShare.Shared, _recordLength)
            Try

                ' Record numbering here is 0-based, unlike the 1-based positions used by ReadRecord
                ' and WriteRecord.
                Dim recordNumber As Integer = 0
                Do Until EOF(filenum)
                    Dim key As String
                    FileGet(filenum, recordBuf)
                    key = DtaFormat.ReadCp1252String(recordBuf, keyStart, keyWidth)
                    ' The suffix keeps records with equal field values distinct. It is five
                    ' characters wide, or the whole record number when that has more than five
                    ' digits.
                    key &= Right(ResourceStrings.GetString(-96073178) & CStr(recordNumber), Math.Max(5, CStr(recordNumber).Length))
                    Try
                        _indexedRecords.Add(key, CType(recordBuf.Clone(), Byte()))
                    Catch ex As Exception
                        Throw
                    End Try
                    recordNumber += 1
                Loop

            Finally
                FileClose(filenum)
            End Try
            _indexBuilt = True
        End If

        Return _indexedRecords
    End Function

    ''' <summary>
    ''' Get a single record, from the cache if the file has been loaded, otherwise from the file system
    ''' </summary>
    ''' <param name="position">The record number (1 based) to read</param>
    ''' <returns>The record</returns>
    Public Function ReadRecord(position As Long) As Byte()
        If _isLoaded Then
            ' When loaded, this returns the cached array itself, so a caller that changes it
            ' changes the cache.
            ReadRecord = _records(CInt(position - 1))
        Else
            Dim recordBuf(_recordLength - 1) As Byte
            Dim filenum As Integer = FreeFile()
            FileOpen(filenum, _fullFilename, OpenMode.Random, OpenAccess.Read, OpenShare.Shared, _recordLength)

            Try
                FileGet(filenum, recordBuf, position, 0)
            Catch ae As ArgumentException
                ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Exception, ResourceStrings.GetString(-96073107) & CStr(position) & ResourceStrings.GetString(-96003004), 24006, 0, 0)
                Throw 'rethrow the exception!!!!!
            Catch ex As Exception
                'Rethrow all other exceptions
                Throw
            Finally
                FileClose(filenum)
            End Try

            ReadRecord = recordBuf
        End If
    End Function

    Public Function ReadRecordList(fromRecord As List(Of Int32)) As List(Of Byte())
        Dim records As New List(Of Byte())
        Dim recordBuf(_recordLength - 1) As Byte
        Dim recordNumber As Integer
        Dim filenum As Integer = FreeFile()

        Try
            FileOpen(filenum, _fullFilename, OpenMode.Random, OpenAccess.Read, OpenShare.Shared, _recordLength)


            For Each recordNumber In fromRecord
                'We have to wrap the call to FileGet in a test for an ARgumentException exception - it is a BUG that when the row
                'to load exceeds the size of the file, an exception is thrown, even though there is no problem reading random files
                'past the end of the file length. Doh.
                '
                'This should know it is not to return any ARGUMENT exceptions. If an ARGUMENTException is thrown, the row count is
                'is off the end of the file (using random number access to the file, not the LOF() function) so end this code.
                Try
                    FileGet(filenum, recordBuf, recordNumber, 0)
                Catch ae As ArgumentException
                    ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Exception, ResourceStrings.GetString(-96073107) & CStr(recordNumber) & ResourceStrings.GetString(-96003004), 24007, 0, 0)
                    Throw 'rethrow the exception!!!!!
                Catch ex As Exception
                    'Rethrow all other exceptions
                    Throw
                End Try

                records.Add(CType(recordBuf.Clone(), Byte()))
            Next

        Catch ex As Exception
            ' Errors are logged and then rethrown, so the caller never gets a partial list as a
            ' complete result.
            ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Exception, ResourceStrings.GetString(-96072899) & _fullFilename & ResourceStrings.GetString(-96073199) & ex.Message, 24005, 0, 0)
            Throw
        Finally
            FileClose(filenum)
        End Try
        Return records
    End Function


    Public Function ReadMatchingRecords(fromEnumeration As HashSet(Of Int32), section As Integer) As List(Of Byte())
        Dim records As New List(Of Byte())
        Dim recordBuf(_recordLength - 1) As Byte

        Dim filenum As Integer
        Dim fieldValue As Integer
        Dim recordCount As Integer = 0

        Try
            filenum = FreeFile()


            FileOpen(filenum, _fullFilename, OpenMode.Random, OpenAccess.Read, OpenShare.Shared, _recordLength)


            ' An empty set returns an empty list without reading any record.
            Do Until EOF(filenum) OrElse fromEnumeration.Count = 0
                recordCount += 1
                FileGet(filenum, recordBuf)
                ' The section argument is the byte offset of a 32-bit field, not a field number.
                fieldValue = DtaFormat.ReadInt32(recordBuf, section)
                If fromEnumeration.Contains(fieldValue) Then
                    records.Add(CType(recordBuf.Clone(), Byte()))
                End If
            Loop


        Catch ex As Exception
            ' As in ReadRecordList, a failure is logged and then rethrown.
            ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Exception, ResourceStrings.GetString(-96072899) & _fullFilename & ResourceStrings.GetString(-96073199) & ex.Message, 24006, 0, 0)
            Throw
        Finally
            FileClose(filenum)
        End Try
        Return records
    End Function


    Public Function FindRecordIndex(value As String, field As Integer, width As Integer, resultField As Integer) As Integer
        Dim bytesRead As Integer

        'The value of the result field of the record that matches the request
        Dim record As Integer = 0

        'Flag set to stop processing once the target has been reached.
        Dim found As Boolean = False

        'The array byte that reads data from the file
        Dim recordBuf(_recordLength - 1) As Byte

        ' FileShare.None makes this open fail while any other process holds the file.
        Dim filestrm As New FileStream(_fullFilename, FileMode.Open, FileAccess.Read, FileShare.None)
        Try

            bytesRead = filestrm.Read(recordBuf, 0, recordBuf.Length)

            ' This scans whole records only. A trailing partial record is ignored, and the result
            ' stays 0 when no record matches.
            Do While Not found And bytesRead = recordBuf.Length
                ' The field is trimmed before comparison, so value must be passed without padding.
                If DtaFormat.ReadCp1252String(recordBuf, field, width).Trim = value Then
                    found = True
                    record = DtaFormat.ReadInt32(recordBuf, resultField)
                Else
                    bytesRead = filestrm.Read(recordBuf, 0, recordBuf.Length)
                End If
            Loop
        Finally
            filestrm.Dispose()
        End Try

        FindRecordIndex = record
    End Function


    ''' <summary>
    ''' Appends the record to the end of the file and, when the file has been loaded, to the in-memory record list.
    ''' </summary>
    ''' <param name="theRecord">Record to write to disk</param>
    ''' <remarks></remarks>
    Friend Sub AppendRecord(ByVal theRecord As Byte(), mode As WriteMode)
        ' The next record number is taken before the file is opened for writing. FilePut at that
        ' position then extends the file by one record.
        Dim recbytes As Int64 = GetRecordCount()
        Dim filenum As Integer = FreeFile()

        ' UPDT_INSERT writes to both the file and the cache, and UPDT_INSERT_OR_AMMEND writes only
        ' to the file. Any other mode only updates the cache, and only when the file is loaded.
        If mode = WriteMode.UPDT_INSERT Or mode = WriteMode.UPDT_INSERT_OR_AMMEND Then
            'Commit the record to the file system
            FileOpen(filenum, _fullFilename, OpenMode.Random, , , _recordLength)
            FilePut(filenum, theRecord, recbytes)
            FileClose(filenum)
        End If


        'Only UPDT_INSERT_OR_AMMEND leaves the internal "records" array untouched
        If Not mode = WriteMode.UPDT_INSERT_OR_AMMEND Then
            'Add to the records collection
            If _isLoaded Then
                _records.Add(theRecord)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Put a replacement record into the RecordFile object at the given position.
    ''' </summary>
    ''' <param name="theRecord">The replacement data</param>
    ''' <param name="position">The record position of the replacement</param>
    ''' <remarks></remarks>
    Friend Sub WriteRecord(ByVal theRecord As Byte(), ByVal position As Long, mode As WriteMode)
        ' Writes follow the same mode rules as AppendRecord. Position is 1-based and the cache
        ' index is position - 1.
        If mode = WriteMode.UPDT_INSERT Or mode = WriteMode.UPDT_INSERT_OR_AMMEND Then
            Dim filenum As Integer = FreeFile()
            FileOpen(filenum, _fullFilename, OpenMode.Random, , , _recordLength)
            FilePut(filenum, theRecord, position)
            FileClose(filenum)
        End If

        If Not mode = WriteMode.UPDT_INSERT_OR_AMMEND Then
            If _isLoaded Then
                _records(CInt(position - 1)) = theRecord
            End If
        End If
    End Sub


    ''' <summary>
    ''' Delete a record from file system and optionally from the array of files, or just the array of files ignoring the file system
    ''' </summary>
    ''' <param name="position">The position of the record to delete</param>
    ''' <remarks></remarks>
    Public Sub DeleteRecord(position As Int64)
        Dim recBuf() As Byte

        Try
            ' Any temp file left from an earlier run is removed first. If it cannot be removed,
            ' the delete stops before the data file is touched.
            If IO.File.Exists(_tempfullFilename) Then
                Kill(_tempfullFilename)
            End If
        Catch ex As Exception
            ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Caution, ResourceStrings.GetString(-96072988) & _tempfullFilename & ResourceStrings.GetString(-96073012), 0, 0, 0)
            Throw New RecoverableException()
        End Try


        ' FileShare.None makes this fail if any other process has the file open.
        ' DeleteRecordAndReindex uses ReadWrite instead.
        Using srcfstream As New FileStream(_fullFilename, FileMode.Open, FileAccess.Read, FileShare.None)
            Using dstfstream As New FileStream(_tempfullFilename, FileMode.Create, FileAccess.Write, FileShare.None)

                ' Read in new recBuf in the temp file, leaving out the record to be deleted
                Dim readLength As Int64
                Dim bytesRead As Integer

                readLength = srcfstream.Length

                'Copy all the records leading up to the one to delete into the temp file (eg records 1 - 2 when record 3 must be deleted)
                ReDim recBuf(CInt(_recordLength * (position - 1)) - 1)
                bytesRead = srcfstream.Read(recBuf, 0, recBuf.Length)
                If bytesRead > 0 Then
                    dstfstream.Write(recBuf, 0, bytesRead)
                End If

                'Copy the record to be deleted from the file stream to avoid writing to the target file
                ReDim recBuf(_recordLength - 1)
                ' This reads the record being deleted only to move the stream past it. Its bytes
                ' are never written to the temp file.
                srcfstream.Read(recBuf, 0, recBuf.Length)

                'Copy the records after the one to be deleted into the temp file. eg  record 3 was to be deleted 4 to n are copied.
                ReDim recBuf(CInt(readLength - (bytesRead + _recordLength + 1)))
                bytesRead = srcfstream.Read(recBuf, 0, recBuf.Length)
                If bytesRead > 0 Then
                    dstfstream.Write(recBuf, 0, bytesRead)
                End If

            End Using
        End Using


        ' Delete old file and rename the new temp file
        Kill(_fullFilename)
        Rename(_tempfullFilename, _fullFilename)

        ' Delete from cache if it is initialised.
        If _isLoaded Then
            _records.RemoveAt(CInt(position - 1))
        End If
    End Sub

    ''' <summary>
    ''' Delete a record, decrement the given numeric field of every following record and commit
    ''' the changes to the file system immediately.
    ''' </summary>
    ''' <param name="position">The position of the record to remove</param>
    ''' <param name="fileField">The numeric field to decrement in the following records</param>
    ''' <remarks></remarks>
    Public Sub DeleteRecordAndReindex(ByVal position As Long, fileField As Integer)
        Dim recBuf() As Byte

        Try
            If IO.File.Exists(_tempfullFilename) Then
                Kill(_tempfullFilename)
            End If
        Catch ex As Exception
            ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Caution, ResourceStrings.GetString(-96072988) & _tempfullFilename & ResourceStrings.GetString(-96073012), 0, 0, 0)
            Throw New RecoverableException()
        End Try


        Using srcfstream As New FileStream(_fullFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Using dstfstream As New FileStream(_tempfullFilename, FileMode.Create, FileAccess.Write, FileShare.ReadWrite)

                ' Read in new recBuf in the temp file, leaving out the record to be deleted
                Dim readLength As Int64 = srcfstream.Length

                Dim bytesRead As Integer

                'Copy all the records leading up to the one to delete into the temp file (eg records 1 - 2 when record 3 must be deleted)
                ReDim recBuf(CInt(_recordLength * (position - 1)) - 1)
                bytesRead = srcfstream.Read(recBuf, 0, recBuf.Length)
                If bytesRead > 0 Then
                    dstfstream.Write(recBuf, 0, bytesRead)
                End If

                ReDim recBuf(_recordLength - 1)
                srcfstream.Read(recBuf, 0, recBuf.Length)
                ' The first Read above skips the deleted record. This Read fetches the first
                ' following record.
                bytesRead = srcfstream.Read(recBuf, 0, recBuf.Length)

                'Take off the key field and copy the rest of the records into the temp file
                While bytesRead = recBuf.Length
                    Dim keyOffset As Integer = DtaFormat.ReadInt32(recBuf, fileField)
                    ' Each following record's field drops by one. Values 4, 5, 6 after deleted
                    ' record 3 become 3, 4, 5.
                    keyOffset = keyOffset - 1
                    DtaFormat.WriteInt32(recBuf, keyOffset, fileField)
                    If bytesRead > 0 Then
                        dstfstream.Write(recBuf, 0, bytesRead)
                    End If
                    bytesRead = srcfstream.Read(recBuf, 0, recBuf.Length)
                End While

            End Using
        End Using

        ' Delete old file and rename the new temp file
        Kill(_fullFilename)
        Rename(_tempfullFilename, _fullFilename)

        ' Delete from cache if it is initialised.
        If _isLoaded Then
            ' The deleted entry leaves the cache, and the cached following records get the same
            ' decrement as the records written to disk.
            _records.RemoveAt(CInt(position - 1))
            For i As Integer = CInt(position - 1) To _records.Count - 1
                DtaFormat.WriteInt32(_records(i), DtaFormat.ReadInt32(_records(i), fileField) - 1, fileField)
            Next
        End If
    End Sub


    ''' <summary>
    ''' Stuff the key of the record with the given byte and write the record back to the file.
    ''' </summary>
    ''' <param name="position">The record number (1 based) to process</param>
    ''' <param name="markByte">The byte to fill the key with</param>
    ''' <returns>True if the record was marked</returns>
    ''' <remarks></remarks>
    Friend Function TryMarkRecord(ByVal position As Integer, markByte As Byte) As Boolean
        TryMarkRecord = True

        Try
            'Ensure the record is in memory
            Dim theRecord As Byte() = ReadRecord(position)
            ' Thirty-two bytes at the primary key offset are overwritten with markByte. When the
            ' file is loaded, the cached record is changed in place before being written.
            DtaFormat.FillBytes(theRecord, DtaFormat.GetRecordKindOffset(DtaFormat.RecordKind.PrimaryKey), 32, markByte)
            WriteRecord(theRecord, position, WriteMode.UPDT_INSERT)

        Catch ex As Exception
            ' Any failure in reading or writing is reported only through the False result.
            TryMarkRecord = False
        End Try
    End Function

    ''' <summary>
    ''' Order the file according to a character key. Suitable for
    ''' preparation of files for purge procedures or ordering of files by
    ''' a characteristic.
    ''' </summary>
    ''' <param name="priKeyOffsetStart">The start of the key in the record</param>
    ''' <param name="priKeyWidth">The width of the key in bytes</param>
    ''' <remarks></remarks>
    Friend Sub BuildSortedIndex(priKeyOffsetStart As Integer, priKeyWidth As Integer)
        'Once the file is ordered you can rely on indexOf character lookups - not that indexOf numerical lookups are not enabled
        'on this class yet.
        _indexedRecords = New SortedList(Of String, Byte())(_records.Count, New KeyComparer)

        For ptr As Integer = 0 To (_records.Count - 1)
            Dim key As String = DtaFormat.ReadCp1252String(_records(ptr), priKeyOffsetStart, priKeyWidth)
            Dim refField As String = New String("z"c, priKeyWidth)

            ' Only a key made entirely of 'z' is rewritten. Keys that merely contain 'z' keep
            ' their characters.
            If key.Equals(refField) Then
                Dim newValue As String = New String(Chr(128), priKeyWidth)
                key = key.Replace(refField, newValue)
            End If

            ' The suffix from ptr keeps equal keys distinct. Right(…, 8) keeps only eight
            ' characters of it.
            key = key & Right(ResourceStrings.GetString(-96073084) & CStr(ptr), 8)
            Try
                _indexedRecords.Add(key, _records(ptr))
            Catch ex As Exception
                Throw New ProcessingException(ResourceStrings.GetString(-96074382) & key & ResourceStrings.GetString(-96074410) & _fullFilename & ResourceStrings.GetString(-96074464))
            End Try
        Next

        ' After sorting, the cache is in key order. Positions passed to ReadRecord, WriteRecord
        ' and the deletes refer to this order while the file on disk does not.
        _records = _indexedRecords.Values.ToList
    End Sub

    ''' <summary>
    ''' Sort the file according to a numeric compound key, suitable for 
    ''' preparation for purge procedures etc.
    ''' </summary>
    ''' <param name="priKeyOffsetStart">The offset of the primary key</param>
    ''' <param name="secKeyOffsetStart">The offset of the secondary key</param>
    ''' <remarks></remarks>
    Friend Sub BuildCompositeIndex(priKeyOffsetStart As Integer, secKeyOffsetStart As Integer)
        'Order the file by the compound key, assuming there are no duplicate keys
        _compositeRecords = New SortedList(Of RecordKey, Byte())(_records.Count)

        For index As Integer = 0 To (_records.Count - 1)
            Dim key As New RecordKey
            key.item1stLevelKey(DtaFormat.ReadInt32(_records(index), priKeyOffsetStart))
            key.item2ndLevelKey(DtaFormat.ReadInt32(_records(index), secKeyOffsetStart))

            'Empty keys sort to the end
            Dim emptyKey As Integer = -1
            ' Only a record with both keys equal to -1 is moved to the end. Two such records get
            ' the same MaxValue pair, and the second Add throws a ProcessingException.
            If key.item1stLevelKey().Equals(emptyKey) And key.item2ndLevelKey().Equals(emptyKey) Then
                key.item1stLevelKey(Integer.MaxValue)
                key.item2ndLevelKey(Integer.MaxValue)
            End If

            Try
                _compositeRecords.Add(key, _records(index))
            Catch ex As Exception
                Throw New ProcessingException(ResourceStrings.GetString(-96074382) & CStr(key.item1stLevelKey()) & ResourceStrings.GetString(-96003048) & CStr(key.item2ndLevelKey()) & ResourceStrings.GetString(-96074410) & _fullFilename & ResourceStrings.GetString(-96074464))
            End Try
        Next

        'Reload the sorted field array
        _records = _compositeRecords.Values.ToList
    End Sub

    ''' <summary>
    ''' Find the first record whose character field equals the given key
    ''' </summary>
    ''' <param name="records">The records to search</param>
    ''' <param name="key">The key to search for</param>
    ''' <param name="keyStart">The start of the field in the record</param>
    ''' <param name="keyWidth">The width of the field in bytes</param>
    ''' <returns>The search result with the record and its 1 based position</returns>
    Friend Shared Function FindRecordByKey(records As List(Of Byte()), key As String, keyStart As Integer, keyWidth As Integer) As SearchResult
        ' When nothing matches, Found is False, Record is Nothing and Index is 0.
        Dim result As New SearchResult

        For index As Integer = 0 To (records.Count - 1)
            ' This is an exact comparison with no trimming, so key must include any padding of the
            ' field.
            If DtaFormat.ReadCp1252String(records(index), keyStart, keyWidth) = key Then
                result.Record = records(index)
                ' Index is 1-based so it can be passed to ReadRecord or WriteRecord.
                result.Index = index + 1
                result.Found = True
                Exit For
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Write the file to the file system.
    ''' </summary>
    Friend Sub SaveRecords()
        Dim fileAndPath As String = _fullFilename

        'Before writing - delete if existant to clear existing file lock
        If (My.Computer.FileSystem.FileExists(fileAndPath)) Then
            My.Computer.FileSystem.DeleteFile(fileAndPath)
        End If

        'If records.Count = 0 then Create a zero length file (eg. for no sorted records written to disk)
        If _records.Count = 0 Then
            Dim fileInfoFiscal As New IO.FileInfo(fileAndPath)
            fileInfoFiscal.Create.Close()
        Else

            For Each theRecord As Byte() In _records
                ' Each record is appended in turn, so the file on disk follows the current order
                ' of _records.
                My.Computer.FileSystem.WriteAllBytes(fileAndPath, theRecord, True)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns the global data file path
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetDataDirectory() As String
        Dim path As String = Nothing

        Try
            ' An entity handle of -1 selects the global data path setting. Otherwise the setting
            ' name carries the entity's suffix.
            If (AppState.Instance.GetCompanyId() = -1) Then
                path = Settings.getValue(ResourceStrings.GetString(-96074322))
            Else
                path = Settings.getValue(ResourceStrings.GetString(-96074639) & CompanySettings.BuildSettingsSuffix(AppState.Instance.GetCompanyId()))
            End If

        Catch ex As FatalException
            path = Settings.getValue(ResourceStrings.GetString(-96074322))
        End Try

        ' The terminator string is added unless it is already the last character, because callers
        ' append file names straight onto the result.
        If Not Right(path, 1) = ResourceStrings.GetString(-96008086) Then
            path = path & ResourceStrings.GetString(-96008086)
        End If

        Return path

    End Function

    Friend Sub LoadRecords(startIndex As Integer, count As Integer)
        _records = ReadRecordsWithRetry(startIndex, count)
    End Sub

    ''' <summary>
    ''' Read a general data file into a list of records
    ''' </summary>
    ''' <param name="filename">The name of the file to read without the path</param>
    ''' <param name="dtaFile">The data file whose record length is used</param>
    ''' <param name="startIndex">The record number to start reading at, or -1 to read from the start</param>
    ''' <param name="count">The number of records to read, or -1 to read to the end of the file</param>
    ''' <returns>A list of byte arrays containing the records</returns>
    ''' <remarks></remarks>
    Friend Shared Function OpenRecords(filename As String, dtaFile As DtaFormat.Sage50AccountsDtaFile, startIndex As Integer, count As Integer) As List(Of Byte())
        Dim globalPath As String = GetDataDirectory()

        ' The record length for the file comes from DtaFormat.GetFileOffset.
        Dim fileAccessOBJ As New RecordFile(globalPath & filename, DtaFormat.GetFileOffset(dtaFile))

        Return fileAccessOBJ.ReadRecordsWithRetry(startIndex, count)
    End Function

    Friend Function ReadRecordsWithRetry(startIndex As Integer, count As Integer) As List(Of Byte())
        Const maxRetries As Integer = 20
        Dim result As List(Of Byte()) = Nothing
        Dim retryCount As Integer = 0
retryRead:
        Try
            ' ReadRecords retries internally as well, and its final exception is caught here too.
            ' Worst case is 20 × 20 = 400 attempts with 399 sleeps of 100 ms, about 40 seconds.
            result = ReadRecords(startIndex, count)
        Catch ex As Exception
            ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Exception, ResourceStrings.GetString(-96074662) & _fullFilename & ResourceStrings.GetString(-96074681) & ex.ToString(), 24001, 24, 0)
            retryCount += 1
            If retryCount >= maxRetries Then
                ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Exception, ResourceStrings.GetString(-96072724) & _fullFilename & ResourceStrings.GetString(-96072756) & CStr(maxRetries) & ResourceStrings.GetString(-96072815) & ex.GetType.ToString & ResourceStrings.GetString(-95975528) & ex.Message, 24002, 24, 0)
                Throw New SageAccountsExclusiveModeException()
            End If
            System.Threading.Thread.Sleep(100)
            GoTo retryRead
        End Try
        Return result
    End Function

    Friend Shared Function ReadIndexedRecords(filename As String, dtaFile As DtaFormat.Sage50AccountsDtaFile, recordNumbers As List(Of Integer)) As Dictionary(Of Integer, Byte())
        Const maxRetries As Integer = 20
        Dim retryCount As Integer
        Dim result As Dictionary(Of Integer, Byte())
        Dim globalPath As String = GetDataDirectory()
        result = Nothing
        retryCount = 0
retryRead:
        Try
            ' A new RecordFile is built on each attempt. There are up to 20 attempts with 100 ms
            ' between them, about 1.9 seconds in total.
            Dim recordLength As Integer = DtaFormat.GetFileOffset(dtaFile)
            Dim fileAccessOBJ As New RecordFile(globalPath & filename, recordLength)
            result = fileAccessOBJ.ReadRecordsByIndex(recordNumbers)
        Catch ex As Exception
            ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Exception, ResourceStrings.GetString(-96074662) & filename & ResourceStrings.GetString(-96074681) & ex.ToString(), 24001, 24, 0)
            retryCount += 1
            If retryCount >= maxRetries Then
                ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Exception, ResourceStrings.GetString(-96072724) & filename & ResourceStrings.GetString(-96072756) & CStr(maxRetries) & ResourceStrings.GetString(-96072815) & ex.GetType.ToString & ResourceStrings.GetString(-95975528) & ex.Message, 24002, 24, 0)
                Throw New SageAccountsExclusiveModeException()
            End If
            System.Threading.Thread.Sleep(100)
            GoTo retryRead
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Read a number of bytes from the given offset of a stream
    ''' </summary>
    ''' <param name="stream">The stream to read</param>
    ''' <param name="offset">The offset to start reading at</param>
    ''' <param name="count">The number of bytes to read</param>
    ''' <returns>The bytes read, padded with zeros if the stream ends early</returns>
    Public Shared Function ReadBytes(ByRef stream As FileStream, offset As Integer, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim totalRead As Integer = 0

        ' The offset is from the start of the stream. A short stream leaves the rest of the buffer
        ' as zeros, and a count of 0 returns an empty array.
        stream.Seek(offset, SeekOrigin.Begin)
        While count > 0
            Dim bytesRead As Integer = stream.Read(buffer, totalRead, count)
            If bytesRead = 0 Then
                Exit While
            End If
            totalRead += bytesRead
            count -= bytesRead
        End While

        Return buffer
    End Function

    Private NotInheritable Class KeyComparer
        Implements IComparer(Of String)

        Public Sub New()
        End Sub

        Public Function Compare(x As String, y As String) As Integer Implements IComparer(Of String).Compare
            Dim xStartsWithArrowChar = x.StartsWith(Chr(255))
            Dim yStartsWithArrowChar = y.StartsWith(Chr(255))

            ' Ordinal comparison orders by character code, independent of culture.
            Return String.Compare(x, y, StringComparison.Ordinal)
        End Function
    End Class

    Friend NotInheritable Class SearchResult
        Friend Found As Boolean
        Friend Record As Byte()
        Friend Index As Integer

        Friend Sub New()
            Found = False
        End Sub
    End Class

    Partial Public NotInheritable Class RecordKey
        Implements IComparable(Of RecordKey)

        Private _key1 As Integer
        Private _key2 As Integer

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The second-level key decides only when the first-level keys are equal.
        ''' </summary>
        Public Function CompareTo(obj As RecordKey) As Integer Implements IComparable(Of RecordKey).CompareTo
            Dim result As Integer

            If Not obj.item1stLevelKey() = item1stLevelKey() Then
                result = item1stLevelKey().CompareTo(obj.item1stLevelKey())
            Else
                result = item2ndLevelKey().CompareTo(obj.item2ndLevelKey())
            End If

            Return result
        End Function
    End Class

End Class
