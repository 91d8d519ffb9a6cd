' Reads and writes a file of fixed-length records, addressing them by 1-based record number
' through VB random-access file I/O, and can keep an in-memory copy of them in _records. Loading
' goes through LoadWithRetry or ReadRecords, which retry ReadRecordRange at 100 ms intervals and
' raise SageAccountsExclusiveModeException after 20 failures. Once the records are loaded,
' ReadRecord serves them from the list, and WriteRecord, AppendRecord, DeleteRecord and
' RewriteRecordField change the list along with the file. List position is the record number minus
' one. Deletion copies the file to a temp path, swaps the copy in, and then drops the list entry.
' RebuildStringIndex and RebuildKeyIndex reorder _records by a key, and Save writes that list back
' over the file in its current order.
Option Explicit On

Imports AdvantageCommonCode
Imports System.IO
Imports Sage50FileLayout

Partial Public Class RecordFile
#Region "Declarations"
    ''' <summary>
    ''' Path of the data file, set by the constructor and used by every read and write.
    ''' </summary>
    Private _fileName As String
    ''' <summary>
    ''' Scratch path where DeleteRecord and RewriteRecordField build the shortened copy before it
    ''' replaces _fileName.
    ''' </summary>
    Private _tempFileName As String
    ''' <summary>
    ''' Byte size of one record; it sets the random-access record length and the size of every read
    ''' buffer.
    ''' </summary>
    Private _recordLength As Integer
    ''' <summary>
    ''' Set to True once ReadRecordRange completes; while it is set, ReadRecord serves from _records
    ''' and the write methods also update the list.
    ''' </summary>
    Friend _isLoaded As Boolean
    ''' <summary>
    ''' In-memory records, where list index equals record number minus one until a Rebuild method
    ''' reorders the list.
    ''' </summary>
    Friend _records As List(Of Byte())
    ''' <summary>
    ''' Caches the result of ReadSortedRecords: once True, later calls return the existing
    ''' _indexedRecords whatever offsets they pass.
    ''' </summary>
    Private _isIndexed As Boolean
    ''' <summary>
    ''' String-keyed sorted view built by ReadSortedRecords or RebuildStringIndex; each key is the
    ''' field text plus a record-counter suffix.
    ''' </summary>
    Friend _indexedRecords As SortedList(Of String, Byte())
    ''' <summary>
    ''' Sorted view keyed by segment and total, built by RebuildKeyIndex.
    ''' </summary>
    Friend _keyedRecords As SortedList(Of RecordKey, Byte())
#End Region
    ''' <summary>
    ''' Parameterless constructor that leaves every field at its default, so _fileName and
    ''' _recordLength stay unset.
    ''' </summary>
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Derives the temp path from a settings value, fixed separator strings and the data file's
    ''' name without its extension, so each data file gets its own temp name.
    ''' </summary>
    Public Sub New(ByVal PsFileName As String, ByVal PnRecordLength As Integer)
        Me.New(PsFileName, Settings.getValue(StringTable.GetString(-54407179)) & StringTable.GetString(-54039514) & Path.GetFileNameWithoutExtension(PsFileName) & StringTable.GetString(-54039533), PnRecordLength)
    End Sub

    ''' <summary>
    ''' Sets the paths and record length and marks nothing as loaded or indexed, so the first
    ''' ReadRecords call goes to disk.
    ''' </summary>
    Public Sub New(ByVal PsDatafileName As String, ByVal PsTempFilename As String, ByVal PnRecordLength As Integer)
        MyBase.New()
        Me._fileName = PsDatafileName
        Me._tempFileName = PsTempFilename
        Me._recordLength = PnRecordLength

        Me._isLoaded = False
        Me._records = Nothing
        Me._isIndexed = False
        Me._indexedRecords = Nothing
    End Sub

    ''' <summary>
    ''' Opens and closes the file in random mode with default access and sharing, so it throws only
    ''' if that open fails.
    ''' </summary>
    Private Sub TestOpen()
        Dim hFile As Integer = FreeFile()
        FileOpen(hFile, Me._fileName, OpenMode.Random, OpenAccess.Default, OpenShare.Default, Me._recordLength)
        FileClose(hFile)
    End Sub

    ''' <summary>
    ''' Returns the file length divided by the record length, rounded by CLng, plus one: a 300-byte
    ''' file with 100-byte records gives 4, which is the number the next appended record takes.
    ''' </summary>
    Public Function GetRecordCount() As Long
        Dim nCount As Long
        Dim hFile As Integer = FreeFile()
        FileOpen(hFile, Me._fileName, OpenMode.Random, OpenAccess.Read, OpenShare.Default, Me._recordLength)
        nCount = CLng(LOF(hFile) / Me._recordLength) + 1
        FileClose(hFile)
        Return nCount
    End Function

    ''' <summary>
    ''' PnFieldOffset is a start record number and PnFieldLength a record count for ReadRecordRange,
    ''' with -1 meaning from the start and to the end. The file is read again when nothing is loaded
    ''' or a range is asked for; a -1/-1 call on a loaded object just returns the cached list.
    ''' </summary>
    Public Function ReadRecords(ByVal PnFieldOffset As Integer, _
                        ByVal PnFieldLength As Integer) As List(Of Byte())
        If Not Me._isLoaded Or (PnFieldOffset <> -1) Or (PnFieldLength <> -1) Then
            Dim nErrors As Integer = 0
            ' Each failure is logged and retried after 100 ms; the 20th consecutive failure
            ' becomes SageAccountsExclusiveModeException, so a locked file costs roughly two
            ' seconds of waits before the call gives up.
            Do While True
                Try
                    Me.ReadRecordRange(PnFieldOffset, PnFieldLength)
                Catch lx As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54039540) & Me._fileName & StringTable.GetString(-54039448) & lx.Message, 24004, 0, 0)
                    nErrors += 1
                    If nErrors >= 20 Then
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54039363) & Me._fileName & StringTable.GetString(-54039395) & CStr(20) _
                                  & StringTable.GetString(-54039312) & lx.GetType.ToString & StringTable.GetString(-54265416) & lx.Message, 24002, 24, 0)
                        Throw New SageAccountsExclusiveModeException
                    Else
                        Threading.Thread.Sleep(100)
                        Continue Do
                    End If
                End Try
                Exit Do
            Loop
        End If
        Return Me._records
    End Function

    ''' <summary>
    ''' Replaces _records with a fresh list before reading, so a call that fails partway leaves a
    ''' partial list in _records while _isLoaded is not set.
    ''' </summary>
    Public Sub ReadRecordRange(ByVal PnFieldOffset As Integer, _
                    ByVal PnFieldLength As Integer)

        Dim byt(Me._recordLength - 1) As Byte
        Me._records = New List(Of Byte())
        Dim hFile As Integer = -1

        ' With -1, FileGet reads the next record in sequence; otherwise nOffset is an explicit
        ' 1-based record number advanced on each pass, so an offset of 10 with a count of 5 reads
        ' records 10 to 14.
        Dim nOffset As Integer = PnFieldOffset
        Try
            hFile = FreeFile()
            FileOpen(hFile, Me._fileName, OpenMode.Random, OpenAccess.Read, OpenShare.Shared, Me._recordLength)
            Do While Not EOF(hFile)
                Try
                    FileGet(hFile, byt, nOffset)
                Catch ae As ArgumentException
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54039748) & CStr(nOffset) & StringTable.GetString(-54298159), 24005, 0, 0)
                    Throw
                Catch ex As Exception
                    Throw
                End Try

                ' Cloned because byt is reused for the next FileGet; storing it directly would
                ' make every list entry the same array.
                Me._records.Add(CType(byt.Clone(), Byte()))
                If PnFieldOffset <> -1 Then
                    nOffset += 1
                End If

                ' A count of -1 never equals Count, so in that case the loop runs to EOF.
                If Me._records.Count = PnFieldLength Then
                    Exit Do
                End If
            Loop
            ' Set only after the loop finishes without error; the Finally closes the handle either
            ' way.
            Me._isLoaded = True
        Catch ex As Exception
            Throw
        Finally
            FileClose(hFile)
        End Try
    End Sub

    ''' <summary>
    ''' Keys are the requested record numbers; a number listed twice makes Dictionary.Add throw
    ''' ArgumentException, which ends the read just as a FileGet failure does.
    ''' </summary>
    Friend Function ReadRecordsAt(ByVal PoList As List(Of Integer)) As Dictionary(Of Integer, Byte())
        'Read requested records into a Dictionary object.

        Dim byt(Me._recordLength - 1) As Byte
        Dim oRecords As New Dictionary(Of Integer, Byte())
        Dim hFile As Integer = -1

        Try
            hFile = FreeFile()
            FileOpen(hFile, Me._fileName, OpenMode.Random, OpenAccess.Read, OpenShare.Shared, Me._recordLength)

            ' Each entry is an explicit 1-based record number, and records are read in list order
            ' rather than file order.
            For Each lnOffset As Integer In PoList
                Try
                    FileGet(hFile, byt, lnOffset)
                Catch ae As ArgumentException
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54039748) & CStr(lnOffset) & StringTable.GetString(-54298159), 24008, 0, 0)
                    Throw
                Catch ex As Exception
                    Throw
                End Try

                oRecords.Add(lnOffset, CType(byt.Clone(), Byte()))
            Next

        Catch ex As Exception
            Throw
        Finally
            FileClose(hFile)
        End Try

        Return oRecords

    End Function

    ''' <summary>
    ''' Ignores the file's record numbers and counts from 0 as records are read in sequence.
    ''' </summary>
    Private Function ReadSortedRecords(ByVal PnFieldOffset As Integer, ByVal PnFieldLength As Integer) As SortedList(Of String, Byte())
        'Read all records into a SortedList, using the specified fields as a key.

        If Not Me._isIndexed Then
            Dim byt(Me._recordLength - 1) As Byte
            Me._indexedRecords = New SortedList(Of String, Byte())

            Dim hFile As Integer = FreeFile()
            FileOpen(hFile, Me._fileName, OpenMode.Random, OpenAccess.Read, OpenShare.Shared, Me._recordLength)
            Try
                Dim nRecordCounter As Integer = 0
                Do While Not EOF(hFile)
                    FileGet(hFile, byt)
                    Dim psRecordKey As String = ReadCp1252String(byt, PnFieldOffset, PnFieldLength)

                    'Key format:
                    '   Key:            field value
                    '   Record Number:  5 chars (zero-padded), or all its digits above 99999
                    'Adding these trailing zeroes only affects the sort.
                    psRecordKey &= Right(StringTable.GetString(-54039801) & CStr(nRecordCounter), Math.Max(5, CStr(nRecordCounter).Length))

                    ' The counter suffix keeps keys unique when two records share a field value,
                    ' so equal values sort by file order instead of making Add throw.
                    Try
                        Me._indexedRecords.Add(psRecordKey, CType(byt.Clone(), Byte()))
                    Catch lx As Exception
                        Throw
                    End Try

                    nRecordCounter += 1
                Loop
            Finally
                FileClose(hFile)
            End Try

            ' Set only after the whole file has been indexed; if reading fails, the flag stays
            ' False and the next call starts over.
            Me._isIndexed = True

        End If

        Return Me._indexedRecords

    End Function

    ''' <summary>
    ''' PnRecord is 1-based. When the records are loaded, this returns the array held in _records
    ''' itself, so a caller that changes it changes the cached record; otherwise it reads a fresh
    ''' buffer from disk.
    ''' </summary>
    Public Function ReadRecord(ByVal PnRecord As Long) As Byte()
        Dim retval() As Byte

        If Me._isLoaded Then
            retval = Me._records(CInt(PnRecord - 1)) ' Lists start at 0, the datafile starts at 1
        Else
            ReDim retval(Me._recordLength - 1)
            Dim hFile As Integer = FreeFile()
            FileOpen(hFile, Me._fileName, OpenMode.Random, OpenAccess.Read, OpenShare.Shared, Me._recordLength)
            Try
                FileGet(hFile, retval, PnRecord)
            Catch ae As ArgumentException
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54039748) & CStr(PnRecord) & StringTable.GetString(-54298159), 24006, 0, 0)
                Throw
            Catch ex As Exception
                Throw
            Finally
                FileClose(hFile)
            End Try
        End If

        Return retval
    End Function

    ''' <summary>
    ''' Unlike ReadRecordsAt, errors never reach the caller. The inner handler logs a bad record
    ''' number and rethrows to the outer handler, which logs again and returns the records read
    ''' before the failure, in request order.
    ''' </summary>
    Public Function TryReadRecords(ByVal PoRecords As List(Of Integer)) As List(Of Byte())
        Dim oRecords As New List(Of Byte())
        Dim byt(Me._recordLength - 1) As Byte
        Dim hFile As Integer = FreeFile()
        Try
            FileOpen(hFile, Me._fileName, OpenMode.Random, OpenAccess.Read, OpenShare.Shared, Me._recordLength)
            For Each offset As Integer In PoRecords
                Try
                    FileGet(hFile, byt, CLng(offset))
                Catch ae As ArgumentException
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54039748) & CStr(offset) & StringTable.GetString(-54298159), 24007, 0, 0)
                    Throw
                Catch ex As Exception
                    Throw
                End Try
                oRecords.Add(CType(byt.Clone(), Byte()))
            Next
        Catch ex As Exception

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54039540) & Me._fileName & StringTable.GetString(-54039696) & ex.Message, 24005, 0, 0)


        Finally
            FileClose(hFile)
        End Try

        Return oRecords
    End Function

    ''' <summary>
    ''' The field at PnFieldOffset is read as an Int32, and the record is kept if that value is in
    ''' PoValues; its 1-based record number goes to PoRecordNumbers in the same order. Errors are
    ''' logged as 24006 and the matches found so far are returned.
    ''' </summary>
    Public Function FindRecords(ByVal PoValues As HashSet(Of Integer), ByVal PnFieldOffset As Integer, ByVal PoRecordNumbers As List(Of Integer)) As List(Of Byte())
        'Select all records that match PoValues.
        Dim values As New List(Of Byte())
        ' One buffer is reused for every record, which is why a kept match is cloned.
        Dim data(Me._recordLength - 1) As Byte

        Dim nOffset As Integer = 0
        Dim hFile As Integer
        Try
            hFile = FreeFile()
            FileOpen(hFile, Me._fileName, OpenMode.Random, OpenAccess.Read, OpenShare.Shared, Me._recordLength)
            ' PoValues is never changed here, so the Count check only skips the scan when the set
            ' is empty; otherwise every record is read.
            Do While Not EOF(hFile) AndAlso PoValues.Count > 0
                ' Incremented before FileGet so the first record is numbered 1, matching
                ' random-access numbering.
                nOffset += 1
                FileGet(hFile, data)
                Dim ivalue As Integer = ReadInt32(data, PnFieldOffset)
                If PoValues.Contains(ivalue) Then
                    'Tagged to be in the output file.
                    values.Add(CType(data.Clone(), Byte()))
                    PoRecordNumbers.Add(nOffset)
                End If
            Loop
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54039540) & _fileName & StringTable.GetString(-54039696) & ex.Message, 24006, 0, 0)
        Finally
            FileClose(hFile)
        End Try
        Return values
    End Function

    ''' <summary>
    ''' Returns 0 both when no record matches and when the matching record holds 0 at
    ''' PnReturnOffset.
    ''' </summary>
    Public Function FindRecordValue(ByVal PsTargetValue As String, ByVal PnStartOffset As Integer, ByVal PnFieldLength As Integer, ByVal PnReturnOffset As Integer) As Integer
        'Read records in order until the target value is found, and return the integer at the return offset.

        Dim nValue As Integer = 0

        Dim byt(Me._recordLength - 1) As Byte
        ' Opened with FileShare.None, so the call fails if another process has the file open; the
        ' stream reads raw record-sized chunks without random-access numbering.
        Dim oInput As FileStream = New FileStream(Me._fileName, FileMode.Open, FileAccess.Read, FileShare.None)
        Try
            Dim nBytesRead As Integer = oInput.Read(byt, 0, byt.Length)
            Dim bFound As Boolean = False

            ' Stops on a match or on a short read, so a trailing partial record is never compared.
            While Not bFound And nBytesRead = byt.Length
                ' Only the stored field is trimmed, so PsTargetValue must already be free of
                ' surrounding spaces to match.
                If ReadCp1252String(byt, PnStartOffset, PnFieldLength).Trim = PsTargetValue Then
                    bFound = True
                    nValue = ReadInt32(byt, PnReturnOffset)
                Else
                    nBytesRead = oInput.Read(byt, 0, byt.Length)
                End If
            End While

        Finally
            oInput.Dispose()
        End Try

        Return nValue

    End Function

    ''' <summary>
    ''' Writes to record number GetRecordCount(), one past the last whole record: for a 300-byte
    ''' file with 100-byte records that is record 4, starting at byte 300.
    ''' </summary>
    Friend Sub AppendRecord(ByVal PoBuffer() As Byte, ByVal PnWriteType As DataFileWriteMode)

        Dim nOffset As Long = GetRecordCount()
        Dim hFile As Integer = FreeFile()
        If PnWriteType = DataFileWriteMode.FileAndMemory Or PnWriteType = DataFileWriteMode.FileOnly Then
            FileOpen(hFile, Me._fileName, OpenMode.Random, OpenAccess.Default, OpenShare.Default, Me._recordLength)
            FilePut(hFile, PoBuffer, nOffset)
            FileClose(hFile)
        End If

        ' Any mode other than FileOnly updates memory, but only when the list is loaded, and the
        ' caller's array is stored rather than a copy.
        If PnWriteType <> DataFileWriteMode.FileOnly Then
            If Me._isLoaded Then
                Me._records.Add(PoBuffer)
            End If
        End If

    End Sub

    ''' <summary>
    ''' PnRecord is 1-based; the file write and the list replacement use the same number, so the two
    ''' stay aligned while list order matches file order.
    ''' </summary>
    Friend Sub WriteRecord(ByVal PoBuffer() As Byte, ByVal PnRecord As Long, ByVal PnWriteType As DataFileWriteMode)
        'generic addbuffer version to handle modification of data file and in-memory list as seperate "write" types.

        If PnWriteType = DataFileWriteMode.FileAndMemory Or PnWriteType = DataFileWriteMode.FileOnly Then
            Dim hFile As Integer = FreeFile()
            FileOpen(hFile, Me._fileName, OpenMode.Random, OpenAccess.Default, OpenShare.Default, Me._recordLength)
            FilePut(hFile, PoBuffer, PnRecord)
            FileClose(hFile)
        End If

        If PnWriteType <> DataFileWriteMode.FileOnly Then
            If Me._isLoaded Then
                Me._records(CInt(PnRecord - 1)) = PoBuffer ' LISTS start at 0, Records start at 1. So adjust record # to reflect actual list position.
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes one record by streaming everything except its bytes into _tempFileName and then
    ''' replacing the data file; every later record moves down by one number.
    ''' </summary>
    Public Sub DeleteRecord(ByVal PnRecordNumber As Long)

        ' A leftover temp file is removed first; if that fails, RecoverableException is thrown
        ' before the data file is touched.
        If File.Exists(Me._tempFileName) Then
            'Delete the temp file if it exists
            Try
                Kill(Me._tempFileName)
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54039739) & Me._tempFileName & StringTable.GetString(-54039651), 0, 0, 0)
                Throw New RecoverableException()
            End Try
        End If

        ' FileShare.None on both streams keeps other processes out of either file during the copy.
        Using oInput As FileStream = New FileStream(Me._fileName, FileMode.Open, FileAccess.Read, FileShare.None)
            Using oOutput As FileStream = New FileStream(Me._tempFileName, FileMode.Create, FileAccess.Write, FileShare.None)
                Dim nDatafileLen As Long = oInput.Length

                'First copy from the start of the old file until the original location of the record we are removing
                Dim byt(CInt(Me._recordLength * (PnRecordNumber - 1)) - 1) As Byte
                ' For record 3 with 100-byte records this reads bytes 0 to 199; for record 1 the
                ' buffer is empty and nothing is written.
                Dim nBytesCopied As Integer = oInput.Read(byt, 0, byt.Length)
                If nBytesCopied > 0 Then
                    oOutput.Write(byt, 0, nBytesCopied)
                End If

                'Next, discard the record being removed, by reading it but not writing it
                ReDim byt(Me._recordLength - 1)
                oInput.Read(byt, 0, byt.Length)

                'Copy the rest of the file 
                ReDim byt(CInt(nDatafileLen - (nBytesCopied + Me._recordLength + 1)))
                ' The ReDim bound above gives a buffer of the file length minus the copied bytes
                ' minus one record, which is exactly the tail: deleting record 3 from a 500-byte
                ' file copies the last 200 bytes.
                nBytesCopied = oInput.Read(byt, 0, byt.Length)
                If nBytesCopied > 0 Then
                    oOutput.Write(byt, 0, nBytesCopied)
                End If
            End Using
        End Using

        ' Remove the old file and rename the temp file to take its place
        Kill(Me._fileName)
        ' Kill and Rename run only after both Using blocks have closed their streams; if either
        ' call fails, the temp copy stays beside the data file.
        Rename(Me._tempFileName, Me._fileName)

        ' Only the list entry is removed; _indexedRecords and _keyedRecords are left as they were.
        If Me._isLoaded Then
            Me._records.RemoveAt(CInt(PnRecordNumber - 1)) ' LISTS start at 0, Records start at 1. So adjust record # to reflect actual list position.
        End If

    End Sub

    ''' <summary>
    ''' Uses the same copy-and-swap as DeleteRecord, but every record after the removed one has its
    ''' Int32 at PnFieldOffset lowered by one, so a record holding 7 is written back with 6.
    ''' </summary>
    Public Sub RewriteRecordField(ByVal PnRecordNumber As Long, ByVal PnFieldOffset As Integer)
        ' Removes a record from the datafile by:
        '   generating a copy of the datafile w/o the record in question (but still on disc)
        '   decrementing the pointer value of every following record
        '   deleting the original datafile
        '   renaming the copy with the original file's name
        '   removing the specified entry from the in-memory list copy of the datafile
        '
        ' Used in conjunction with a Key File that points to the record being removed. 
        ' Requires the field offset to retrieve the pointer value.

        If File.Exists(Me._tempFileName) Then
            'Delete the temp file if it exists
            Try
                Kill(Me._tempFileName)
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54039739) & Me._tempFileName & StringTable.GetString(-54039651), 0, 0, 0)
                Throw New RecoverableException()
            End Try
        End If

        ' Unlike DeleteRecord, both streams allow other readers and writers during the copy.
        Using oInput As FileStream = New FileStream(Me._fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Using oOutput As FileStream = New FileStream(Me._tempFileName, FileMode.Create, FileAccess.Write, FileShare.ReadWrite)
                Dim nDatafileLen As Long = oInput.Length

                'First copy from the start of the old file until the original location of the record we are removing
                Dim byt(CInt(Me._recordLength * (PnRecordNumber - 1)) - 1) As Byte
                Dim nBytesCopied As Integer = oInput.Read(byt, 0, byt.Length)
                If nBytesCopied > 0 Then
                    oOutput.Write(byt, 0, nBytesCopied)
                End If

                'Next, discard the record being removed, by reading it but not writing it
                ReDim byt(Me._recordLength - 1)
                ' This read discards the removed record; the next read loads the first record to
                ' rewrite.
                oInput.Read(byt, 0, byt.Length)
                nBytesCopied = oInput.Read(byt, 0, byt.Length)
                ' Only full records are rewritten; a trailing partial record ends the loop and is
                ' left out of the new file.
                Do While nBytesCopied = byt.Length
                    Dim nNewKey As Integer = ReadInt32(byt, PnFieldOffset)
                    nNewKey -= 1
                    WriteInt32(byt, nNewKey, PnFieldOffset)
                    If nBytesCopied > 0 Then
                        oOutput.Write(byt, 0, nBytesCopied)
                    End If
                    nBytesCopied = oInput.Read(byt, 0, byt.Length)

                Loop
            End Using
        End Using

        ' Remove the old file and rename the temp file to take its place
        Kill(Me._fileName)
        Rename(Me._tempFileName, Me._fileName)

        If Me._isLoaded Then
            Me._records.RemoveAt(CInt(PnRecordNumber - 1)) ' LISTS start at 0, Records start at 1. So adjust record # to reflect actual list position.
        End If

    End Sub

    ''' <summary>
    ''' Returns False instead of throwing on any failure, including an unreadable record; the change
    ''' goes to both the file and the list through WriteRecord.
    ''' </summary>
    Friend Function TryScrambleRecord(ByVal PnRecord As Integer, ByVal PyStatus As Byte) As Boolean

        Dim bRetVal As Boolean = True

        Try
            Dim byt() As Byte
            byt = Me.ReadRecord(PnRecord)
            ' FillBytes is given the header record size, 32 and PyStatus, and the result is
            ' written back under the same record number.
            FillBytes(byt, GetRecordSizeByKind(RecordKind.Header), 32, PyStatus)
            Me.WriteRecord(byt, PnRecord, DataFileWriteMode.FileAndMemory)
        Catch ex As Exception
            bRetVal = False
        End Try

        Return bRetVal

    End Function

    ''' <summary>
    ''' Works only on the loaded _records list; nothing is read from disk.
    ''' </summary>
    Friend Sub RebuildStringIndex(ByVal PnFieldOffset As Integer, ByVal PnFieldLength As Integer)
        'Key format:
        '   Key:            field value
        '   Record Number:  8 chars (zero-padded)
        'The list contains references to the original values, not copies. So adding these trailing
        '   zeroes only affects the sort.

        Me._indexedRecords = New SortedList(Of String, Byte())(Me._records.Count(), New PrefixedStringComparer)

        ' The counter is the record's current list position, and the 8-character suffix turns
        ' equal field values into distinct keys.
        For nRecordCounter As Integer = 0 To Me._records.Count - 1
            Dim psRecordKey As String = ReadCp1252String(Me._records.Item(nRecordCounter), PnFieldOffset, PnFieldLength)
            ' A field made entirely of 'z' characters is treated as blank and replaced with
            ' Chr(&H80) characters of the same length, which changes where it falls under the
            ' ordinal comparer.
            Dim blankvaluereplacement As String = New String("z"c, PnFieldLength)
            If psRecordKey.Equals(blankvaluereplacement) Then
                'Blank value. Replace it with the equivalent # of Chr(128) chars.
                Dim fillerString As New String(Chr(&H80S), PnFieldLength)
                psRecordKey = psRecordKey.Replace(blankvaluereplacement, fillerString)
            End If
            psRecordKey &= Right(StringTable.GetString(-54039579) & CStr(nRecordCounter), 8)
            Try
                ' Stores the same array that _records holds, not a copy; a duplicate key is
                ' reported as ReportDataException naming the key and the file.
                Me._indexedRecords.Add(psRecordKey, Me._records.Item(nRecordCounter))
            Catch lx As Exception
                Throw New ReportDataException(StringTable.GetString(-54039597) & psRecordKey & StringTable.GetString(-54040009) & Me._fileName & StringTable.GetString(-54040063))
            End Try
        Next

        ' From here on, list position follows key order rather than file order, so record-number
        ' access to _records and Save both use the sorted sequence.
        Me._records = Me._indexedRecords.Values.ToList

    End Sub

    ''' <summary>
    ''' Sorts _records by segment value, then by total value. With (2,5), (-1,-1) and (1,9), the
    ''' result is (1,9), (2,5), then the former (-1,-1) as (MaxValue, MaxValue); a pair such as
    ''' (-1,3) is not replaced and sorts first.
    ''' </summary>
    Friend Sub RebuildKeyIndex(ByVal PnSegmentOffset As Integer, ByVal PnTotalOffset As Integer)
        'For SepTotDtl records, the primary sort order is by segment value first, and then by total value within segment.
        'If a datarecord contains a segment and total value that match a dte_NoMatch, move those records to the end of 
        '   the list.
        Me._keyedRecords = New SortedList(Of RecordKey, Byte())(Me._records.Count)

        For nRecordCounter As Integer = 0 To Me._records.Count - 1
            Dim value As New RecordKey
            value.SegmentValue(ReadInt32(Me._records.Item(nRecordCounter), PnSegmentOffset))
            value.TotalValue(ReadInt32(Me._records.Item(nRecordCounter), PnTotalOffset))
            Dim nomatch As New Integer
            nomatch = -1
            ' Both values must be -1; the replacement MaxValue pair then sorts after every real
            ' key.
            If value.SegmentValue().Equals(nomatch) And value.TotalValue().Equals(nomatch) Then
                value.SegmentValue(Integer.MaxValue)
                value.TotalValue(Integer.MaxValue)
            End If

            Try
                ' A duplicate segment/total pair ends the rebuild with ReportDataException naming
                ' both values and the file.
                Me._keyedRecords.Add(value, Me._records.Item(nRecordCounter))
            Catch lx As Exception
                Throw New ReportDataException(StringTable.GetString(-54039597) & CStr(value.SegmentValue()) & StringTable.GetString(-54370969) & CStr(value.TotalValue()) & StringTable.GetString(-54040009) & Me._fileName & StringTable.GetString(-54040063))
            End Try
        Next

        ' _records now follows key order, and each entry is the same array the sorted list holds.
        Me._records = Me._keyedRecords.Values.ToList

    End Sub

    ''' <summary>
    ''' Linear scan for an exact, untrimmed field match. Index is 1-based, so the first list item
    ''' gives 1; with no match, Found stays False, Record stays Nothing and Index stays 0.
    ''' </summary>
    Friend Shared Function FindFirstMatch(ByVal PoList As List(Of Byte()), ByVal PsKey As String, ByVal PnStartOffset As Integer, ByVal PnFieldLength As Integer) As SearchResult

        Dim structRetVal As New SearchResult

        For nLoop As Integer = 0 To PoList.Count - 1
            If ReadCp1252String(PoList.Item(nLoop), PnStartOffset, PnFieldLength) = PsKey Then
                structRetVal.Record = PoList.Item(nLoop)
                structRetVal.Index = nLoop + 1
                structRetVal.Found = True
                Exit For
            End If
        Next

        Return structRetVal

    End Function

    ''' <summary>
    ''' Deletes the data file and writes _records back in list order, one append per record, so a
    ''' sorted list produces a sorted file; an empty list still leaves a zero-length file.
    ''' </summary>
    Friend Sub Save()

        Dim lsFullFilename As String = Me._fileName

        If My.Computer.FileSystem.FileExists(lsFullFilename) Then
            My.Computer.FileSystem.DeleteFile(lsFullFilename)
        End If


        If Me._records.Count = 0 Then
            'Empty Datafile.
            Dim fhand As New FileInfo(lsFullFilename)
            fhand.Create().Close()
        Else
            'Write every member of the list to the file.
            For Each item As Byte() In Me._records
                ' Append = True adds each record after the previous one, and since the file was
                ' deleted just before, nothing old remains.
                My.Computer.FileSystem.WriteAllBytes(lsFullFilename, item, True)
            Next
        End If

    End Sub

#Region "Shared Methods"
    ''' <summary>
    ''' Company id -1 and a FatalException both fall back to the general setting; otherwise the key
    ''' carries the company suffix. The separator string is appended when the path does not already
    ''' end with it.
    ''' </summary>
    Friend Shared Function GetDataDirectory() As String
        Dim DatafilePath As String = Nothing
        Try
            If Globals.CurrentCompany.GetId() = -1 Then
                DatafilePath = Settings.getValue(StringTable.GetString(-54327060))
            Else
                DatafilePath = Settings.getValue(StringTable.GetString(-54343222) & CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId()))
            End If
        Catch ex As FatalException
            DatafilePath = Settings.getValue(StringTable.GetString(-54327060))
        End Try
        If Right(DatafilePath, 1) <> StringTable.GetString(-54300513) Then
            DatafilePath = DatafilePath & StringTable.GetString(-54300513)
        End If
        Return DatafilePath
    End Function

    ''' <summary>
    ''' The result replaces _records; ReadRecords already assigns _records itself, so this stores
    ''' the same list.
    ''' </summary>
    Friend Sub LoadAll(ByVal PnOffset As Integer, ByVal PnLength As Integer)
        Me._records = LoadWithRetry(PnOffset, PnLength) ' Read through the procedure that retries on failure
    End Sub

    ''' <summary>
    ''' Builds a new RecordFile on the data directory path with the record size for PoDatafile; the
    ''' temp path comes from the two-argument constructor.
    ''' </summary>
    Friend Shared Function OpenRecords(ByVal PsFilename As String, ByVal PoDatafile As Sage50AccountsDtaFile, _
                        ByVal PnFieldStartOffset As Integer, ByVal PnFieldLength As Integer) As List(Of Byte())

        Dim datafilePath As String = GetDataDirectory()

        Dim oDatafile As New RecordFile(datafilePath & PsFilename, GetRecordSize(PoDatafile))

        Return oDatafile.LoadWithRetry(PnFieldStartOffset, PnFieldLength)


    End Function

    ''' <summary>
    ''' Each failure from ReadRecords counts as one attempt here, but ReadRecords already retries 20
    ''' times before throwing, so a file that stays locked is tried up to 400 times before
    ''' SageAccountsExclusiveModeException.
    ''' </summary>
    Friend Function LoadWithRetry(ByVal PnFieldStartOffset As Integer, ByVal PnFieldLength As Integer) As List(Of Byte())
        ' Handles blocked write and file shared mode errors in Sage

        Dim listRecords As List(Of Byte()) = Nothing

        Dim nAttempts As Integer = 0
        Do While True
            Try
                listRecords = Me.ReadRecords(PnFieldStartOffset, PnFieldLength)
            Catch lx As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54355948) & Me._fileName & StringTable.GetString(-54039809) & lx.ToString, 24001, 24, 0)
                nAttempts += 1
                If nAttempts >= 20 Then
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54039363) & Me._fileName & StringTable.GetString(-54039395) & CStr(20) _
                              & StringTable.GetString(-54039312) & lx.GetType.ToString & StringTable.GetString(-54265416) & lx.Message, 24002, 24, 0)
                    Throw New SageAccountsExclusiveModeException
                Else
                    Threading.Thread.Sleep(100)
                    Continue Do
                End If
            End Try
            Exit Do
        Loop

        Return listRecords

    End Function

    ''' <summary>
    ''' Creates a new RecordFile on each attempt and retries the whole list read on any failure,
    ''' using the same 20-attempt, 100 ms policy.
    ''' </summary>
    Friend Shared Function ReadIndexedRecords(ByVal PsFilename As String, ByVal PoDatafile As Sage50AccountsDtaFile, ByVal poList As List(Of Integer)) As Dictionary(Of Integer, Byte())
        'Given a list of record numbers, read the requested records into Byte().
        'Return a dictionary of requested records.

        Dim datafilePath As String = GetDataDirectory()
        Dim oRecords As Dictionary(Of Integer, Byte()) = Nothing

        Dim nAttempts As Integer = 0
        Do While True
            Try
                Dim oDatafile As New RecordFile(datafilePath & PsFilename, GetRecordSize(PoDatafile))
                oRecords = oDatafile.ReadRecordsAt(poList)
            Catch lx As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54355948) & PsFilename & StringTable.GetString(-54039809) & lx.ToString, 24001, 24, 0)
                nAttempts += 1
                If nAttempts >= 20 Then
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54039363) & PsFilename & StringTable.GetString(-54039395) & CStr(20) _
                              & StringTable.GetString(-54039312) & lx.GetType.ToString & StringTable.GetString(-54265416) & lx.Message, 24002, 24, 0)
                    Throw New SageAccountsExclusiveModeException
                Else
                    Threading.Thread.Sleep(100)
                    Continue Do
                End If
            End Try
            Exit Do
        Loop

        Return oRecords

    End Function

    ''' <summary>
    ''' Seeks to the absolute byte offset and loops because Read may return fewer bytes than asked.
    ''' If the stream ends first, the rest stays zero: 10 bytes at offset 95 of a 100-byte file
    ''' gives 5 data bytes and 5 zeros, and the caller's stream is left positioned after the last
    ''' byte read.
    ''' </summary>
    Public Shared Function ReadBytes(ByRef roInput As FileStream, ByVal PnOffset As Integer, ByVal PnLength As Integer) As Byte()
        Dim bytRetVal(PnLength - 1) As Byte

        Dim nDestOffset As Integer = 0
        roInput.Seek(PnOffset, SeekOrigin.Begin)

        Do While PnLength > 0
            Dim nBytesRead As Integer = roInput.Read(bytRetVal, nDestOffset, PnLength)
            If nBytesRead = 0 Then
                Exit Do
            Else
                nDestOffset += nBytesRead
                PnLength -= nBytesRead
            End If
        Loop

        Return bytRetVal
    End Function
#End Region

    ''' <summary>
    ''' Comparer used by RebuildStringIndex; it orders whole keys by a plain ordinal comparison of
    ''' UTF-16 code values.
    ''' </summary>
    Private NotInheritable Class PrefixedStringComparer
        Implements IComparer(Of String)

        Public Function Compare(ByVal x As String, ByVal y As String) As Integer Implements System.Collections.Generic.IComparer(Of String).Compare

            Dim PsRecordKey1NotBlank As Boolean = x.StartsWith(Chr(&HFF))
            Dim PsRecordKey2NotBlank As Boolean = y.StartsWith(Chr(&HFF))

            Return String.Compare(x, y, StringComparison.Ordinal)
        End Function
    End Class

#Region "Structures"
    ''' <summary>
    ''' Result of FindFirstMatch; Record is the list's own array, not a copy.
    ''' </summary>
    Friend NotInheritable Class SearchResult
        Friend Found As Boolean = False
        Friend Record() As Byte
        Friend Index As Integer
    End Class

    Partial Public NotInheritable Class RecordKey
        Implements IComparable(Of RecordKey)

        Private _segmentValue, _totalValue As Integer

        ''' <summary>
        ''' Orders by SegmentValue() first and uses TotalValue() only on a tie. Equal pairs compare as 0, which
        ''' SortedList.Add rejects as a duplicate key.
        ''' </summary>
        Public Function CompareTo(ByVal other As RecordKey) As Integer Implements System.IComparable(Of RecordKey).CompareTo
            'Compare by the first value, then by the second.
            If other.SegmentValue() <> Me.SegmentValue() Then
                ' Integer.CompareTo is used instead of subtraction, so values such as the MaxValue
                ' pairs from RebuildKeyIndex can't overflow the result.
                Return Me.SegmentValue().CompareTo(other.SegmentValue())
            End If

            Return Me.TotalValue().CompareTo(other.TotalValue())

        End Function
    End Class
#End Region
End Class
