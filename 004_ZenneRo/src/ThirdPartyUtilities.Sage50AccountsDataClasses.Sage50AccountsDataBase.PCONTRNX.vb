''' <summary>
''' Represents one project transaction and keeps the full set in a shared list that loads on first
''' use. GetRecords triggers EnsureRecordsLoaded. Unless disableSageDirectAccess is set, that method
''' asks SageAccountsSession for a product code and, for codes 21 to 31, reads the PCONTRNX header
''' file and the PCONTRNS detail file; otherwise it installs an empty list if nothing is loaded yet.
''' LoadRecords pairs each header with the detail at the 1-based index stored in the header, parses
''' the detail bytes with the parser chosen by product code, and stamps the header's id and index
''' onto the result. CreateBatch gives the same readers and parser to SageDataObject.LoadBatch.
''' </summary>
Friend NotInheritable Class SageTransaction
    Inherits SageDataObject

    Private Shared m_dataPath As String
    Private Shared m_dataVersion As Integer
    ''' <summary>
    ''' The shared constructor sets CompanyCode to the detail file name PCONTRNS, and CreateBatch
    ''' passes it to LoadBatch after the data version.
    ''' </summary>
    Friend Shared CompanyCode As String
    Private Shared m_blockSize As Integer
    Private m_lineNumber As Integer
    Private m_sequence As Integer
    Private m_note As String
    Private m_postDate As DateTime
    Private m_flags As Short
    Private m_accountCode As String
    Private m_customerName As String
    Private m_jobNumber As Integer
    Private m_unitName As String
    Private m_unitCount As Integer
    Private m_batchNumber As Integer
    ''' <summary>
    ''' m_loaded and m_records are shared by all instances, and SetRecords changes them together
    ''' under m_lock.
    ''' </summary>
    Private Shared m_loaded As Boolean
    Private Shared m_lock As Object
    Private Shared m_records As List(Of SageTransaction)

    Shared Sub New()
        SetDataPath("PCONTRNX")
        SetDataVersion(37)
        CompanyCode = "PCONTRNS"
        SetBlockSize(36)
        ' Starting unloaded with no list makes the first GetRecords call read the files.
        SetLoaded(False)
        m_lock = New Object()
        m_records = Nothing
    End Sub

    Friend Shared Function GetDataPath() As String
        Return m_dataPath
    End Function

    Friend Shared Sub SetDataPath(ByVal dataPath As String)
        m_dataPath = dataPath
    End Sub

    Friend Shared Function GetDataVersion() As Integer
        Return m_dataVersion
    End Function

    Friend Shared Sub SetDataVersion(ByVal dataVersion As Integer)
        m_dataVersion = dataVersion
    End Sub

    Friend Shared Function GetBlockSize() As Integer
        Return m_blockSize
    End Function

    Friend Shared Sub SetBlockSize(ByVal blockSize As Integer)
        m_blockSize = blockSize
    End Sub

    Public Property Amount As Decimal

    Friend Function GetLineNumber() As Integer
        Return m_lineNumber
    End Function

    Friend Sub SetLineNumber(ByVal lineNumber As Integer)
        m_lineNumber = lineNumber
    End Sub

    Friend Function GetSequence() As Integer
        Return m_sequence
    End Function

    Friend Sub SetSequence(ByVal sequence As Integer)
        m_sequence = sequence
    End Sub

    Friend Function GetNote() As String
        Return m_note
    End Function

    Friend Sub SetNote(ByVal note As String)
        m_note = note
    End Sub

    Friend Function GetPostDate() As DateTime
        Return m_postDate
    End Function

    Friend Sub SetPostDate(ByVal postDate As DateTime)
        m_postDate = postDate
    End Sub

    Friend Function GetFlags() As Short
        Return m_flags
    End Function

    Friend Sub SetFlags(ByVal flags As Short)
        m_flags = flags
    End Sub

    Public Property Details As String

    Friend Function GetAccountCode() As String
        Return m_accountCode
    End Function

    Friend Sub SetAccountCode(ByVal accountCode As String)
        m_accountCode = accountCode
    End Sub

    Friend Function GetCustomerName() As String
        Return m_customerName
    End Function

    Friend Sub SetCustomerName(ByVal customerName As String)
        m_customerName = customerName
    End Sub

    Friend Function GetJobNumber() As Integer
        Return m_jobNumber
    End Function

    Friend Sub SetJobNumber(ByVal jobNumber As Integer)
        m_jobNumber = jobNumber
    End Sub

    Public Property Quantity As Decimal

    Public Property Rate As Decimal

    Public Property Reference As String

    Public Property Resource As Integer

    Friend Function GetUnitName() As String
        Return m_unitName
    End Function

    Friend Sub SetUnitName(ByVal unitName As String)
        m_unitName = unitName
    End Sub

    Friend Function GetUnitCount() As Integer
        Return m_unitCount
    End Function

    Friend Sub SetUnitCount(ByVal unitCount As Integer)
        m_unitCount = unitCount
    End Sub

    Friend Function GetBatchNumber() As Integer
        Return m_batchNumber
    End Function

    Friend Sub SetBatchNumber(ByVal batchNumber As Integer)
        m_batchNumber = batchNumber
    End Sub

    Public Property TransactionID As Integer

    Public Property [Type] As Integer

    Public Property TypeMnemonic As String

    Public Property typeName As String

    Public Property recordNumber As Integer

    Private Shared Function IsLoaded() As Boolean
        Return m_loaded
    End Function

    Private Shared Sub SetLoaded(ByVal loaded As Boolean)
        m_loaded = loaded
    End Sub

    Friend Overrides Function getRecordNumber() As Integer
        ' recordNumber is the 1-based detail index that ParseRecord assigns.
        Return recordNumber
    End Function

    Friend Shared Sub EnsureRecordsLoaded()
        ' When direct access is disabled, the product code is never requested and no file is read.
        If Not AdvantageCommonCode.Settings.getBooleanValue("disableSageDirectAccess") Then
            Dim productCode As Integer = SageAccountsSession.GetProductCode()
            Select Case productCode
                ' Codes 21 to 31 also act as the parser version. In this range the files are read
                ' again on every call, even when records are already loaded; for example, code 25
                ' reloads and parses with SageRecordParser2.ParseJournalLine.
                Case 21 To 31
                    LoadRecords(productCode)
                    Return
            End Select
        End If
        ' Out-of-range codes such as 20 or 32, or disabled access, install an empty list only when
        ' nothing is loaded, so records loaded earlier are kept.
        If Not IsLoaded() Then
            SetRecords(New List(Of SageTransaction)())
        End If
    End Sub

    Friend Shared Sub SetRecords(ByVal newRecords As List(Of SageTransaction))
        ' A Nothing list is ignored, leaving the current list and the loaded flag as they were.
        If newRecords IsNot Nothing Then
            SyncLock m_lock
                m_records = newRecords
                SetLoaded(True)
            End SyncLock
        End If
    End Sub

    Friend Shared Function GetRecords() As List(Of SageTransaction)
        ' The list itself is returned, so all callers share the same cached records and see any
        ' changes made to it.
        If Not IsLoaded() Then
            EnsureRecordsLoaded()
        End If
        Return m_records
    End Function

    Friend Shared Sub ClearRecords()
        ' Clearing the flag makes the next GetRecords call run EnsureRecordsLoaded again.
        m_records = Nothing
        SetLoaded(False)
    End Sub

    Friend Shared Sub LoadRecords(ByVal version As Integer)
        Dim index, recordIndex As Integer
        Dim transactions As New List(Of SageTransaction)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Reading PCONTRNX records", 43300, 0, 0)
        ' Both files are read whole into lists of raw records before any parsing starts.
        Dim headerRecords As List(Of Byte()) = RecordFile.OpenRecords("PCONTRNX", Sage50FileLayout.Sage50AccountsDtaFile.PCONTRNX, -1, -1)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Reading PCONTRNS records", 43301, 0, 0)
        Dim detailRecords As List(Of Byte()) = RecordFile.OpenRecords("PCONTRNS", Sage50FileLayout.Sage50AccountsDtaFile.PCONTRNS, -1, -1)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Parsing project transactions", 43302, 0, 0)
        For index = 0 To headerRecords.Count - 1
            Dim header As Byte() = headerRecords(index)
            Dim transactionId As Integer = 0
            ' A header whose id read throws is skipped rather than failing the whole load.
            Try
                transactionId = ReadRecordKind(header)
            Catch ex As Exception
                Continue For
            End Try
            recordIndex = ReadRecordIndex(header)
            ' The stored index is 1-based. With 10 detail records, index 10 reads
            ' detailRecords(9), while index 0 or 11 skips the header.
            If Not (recordIndex < 1 Or recordIndex > detailRecords.Count) Then
                Dim detail As Byte() = detailRecords(recordIndex - 1)
                Dim transaction As SageTransaction = ParseRecord(version, detail, transactionId, recordIndex, False)
                transactions.Add(transaction)
            End If
        Next
        ' The new list replaces the old one in a single SetRecords call, made only after every
        ' header has been processed.
        SetRecords(transactions)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Project transactions loaded", 43304, 0, 0)
    End Sub

    Friend Shared Function ReadRecordKind(ByVal data As Byte()) As Integer
        ' Reads the Int32 at offset 0 as the transaction id; ReadRecordIndex reads the next one,
        ' at offset 4, as the detail index.
        Return Sage50FileLayout.ReadInt32(data, 0)
    End Function

    Friend Shared Function ReadRecordIndex(ByVal data As Byte()) As Integer
        Return Sage50FileLayout.ReadInt32(data, 4)
    End Function

    Friend Shared Function ParseRecord(ByVal version As Integer, ByVal data As Byte(), ByVal transactionId As Integer,
                                       ByVal recordIndex As Integer, ByVal validate As Boolean) As SageTransaction
        Dim transaction As SageTransaction = Nothing
        ' Each product code from 21 to 31 selects its own parser. Any other value leaves
        ' transaction as Nothing, and the assignment below then throws NullReferenceException, so
        ' callers must stay within that range.
        Select Case version
            Case 21
                transaction = SageRecordParser3.ParseProjectRecord(data)
            Case 22
                transaction = RecordParser.ParseProjectRecord(data)
            Case 23
                transaction = SageRecordParser4.ParseProjectRecord(data)
            Case 24
                transaction = RecordParsers.ParseDirectoryRecord(data)
            Case 25
                transaction = SageRecordParser2.ParseJournalLine(data)
            Case 26
                transaction = SageRecordReader.BuildJournalLine(data)
            Case 27
                transaction = SageRecordMapper.MapTimeEntry(data)
            Case 28
                transaction = RecordMapper.ReadTimeEntry(data)
            Case 29
                transaction = RecordLoader.LoadResourceEntry(data)
            Case 30
                transaction = SageRecordMapper2.ParseResourceEntry(data)
            Case 31
                transaction = RecordParser2.ParseTransaction(data)
        End Select
        ' The header's id and 1-based index overwrite whatever the parser set, so toCode and
        ' getRecordNumber reflect the header.
        transaction.TransactionID = transactionId
        transaction.recordNumber = recordIndex
        Return transaction
    End Function

    Public Overrides Function toCode() As String
        ' The code is the header's transaction id as text; for example, 1207 gives "1207".
        Return TransactionID.ToString()
    End Function

    Friend Shared Function CreateBatch(ByVal batchSize As Integer) As SageDataBatch
        ' Passes the file settings from the shared constructor together with the same id, index
        ' and parse functions that LoadRecords uses. The parse lambda converts the Object id with
        ' CInt.
        Return SageDataObject.LoadBatch(batchSize, GetDataPath(), GetDataVersion(), CompanyCode, GetBlockSize(),
                                        Function(raw As Byte()) ReadRecordKind(raw),
                                        Function(raw As Byte()) ReadRecordIndex(raw),
                                        Nothing,
                                        Function(version As Integer, raw As Byte(), transactionId As Object, number As Integer, validate As Boolean) _
                                            ParseRecord(version, raw, CInt(transactionId), number, validate))
    End Function

End Class
