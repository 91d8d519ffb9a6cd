''' <summary>
''' Represents one project transaction read from the project transaction files, and keeps a shared
''' cache of all of them grouped by project id. EnsureLoaded fills the cache in one of two ways. It
''' can read each index record to find the transaction number and the 1-based position of its data
''' record, then hand that data to a parser chosen by product code. Otherwise, when direct reading
''' is switched off or the code is outside 21 to 31, it loads from ImportReader. GetAllTransactions
''' and GetTransactionsByProject load on first use and read from the cache, ResetList empties it,
''' and BuildBatch passes the same file keys, ids and record readers to LoadBatch.
''' </summary>
Friend NotInheritable Class ProjectTransaction
    Inherits SageDataObject

#Region " Meta Constants "

    ''' <summary>
    ''' Set once by the shared constructor; the two keys are the same table strings LoadTransactions
    ''' opens, and BuildBatch passes keys and ids together to LoadBatch.
    ''' </summary>
    Private Shared _indexFileKey As String
    Private Shared _indexFileId As Integer
    Friend Shared _transactionFileKey As String
    Private Shared _transactionFileId As Integer

#End Region

    Private _amount As Decimal
    Private _description As String
    Private _statusCode As Short
    Private _batchReference As String
    Private _postingReference As String
    Private _note As String
    Private _debitAmount As Decimal
    Private _creditAmount As Decimal
    Private _reference As String
    Private _lineNumber As Integer
    Private _sourceCode As String
    Private _quantity As Integer
    Private _unitId As Integer
    Private _transactionGroup As Integer
    Private _detail As String
    Private _memo As String

    ''' <summary>
    ''' _listLoaded tells the getters whether _listCache is filled; _listCache maps a project id to
    ''' that project's transactions in index-file order.
    ''' </summary>
    Private Shared _listLoaded As Boolean
    Private Shared _listLock As Object
    Private Shared _listCache As Dictionary(Of Integer, List(Of ProjectTransaction))

    ''' <summary>
    ''' Runs before any shared member is used, so the file keys, ids, lock and an unloaded, empty
    ''' cache exist before the first load.
    ''' </summary>
    Shared Sub New()
        SetIndexFileKey(StringTable.GetString(-54503834))
        SetIndexFileId(39)
        _transactionFileKey = StringTable.GetString(-54348706)
        SetTransactionFileId(40)
        SetListLoaded(False)
        _listLock = New Object
        _listCache = Nothing
    End Sub

    Friend Shared Function GetIndexFileKey() As String
        Return _indexFileKey
    End Function

    Friend Shared Sub SetIndexFileKey(value As String)
        _indexFileKey = value
    End Sub

    Friend Shared Function GetIndexFileId() As Integer
        Return _indexFileId
    End Function

    Friend Shared Sub SetIndexFileId(value As Integer)
        _indexFileId = value
    End Sub

    Friend Shared Function GetTransactionFileId() As Integer
        Return _transactionFileId
    End Function

    Friend Shared Sub SetTransactionFileId(value As Integer)
        _transactionFileId = value
    End Sub

    Friend Function GetAmount() As Decimal
        Return _amount
    End Function

    Friend Sub SetAmount(value As Decimal)
        _amount = value
    End Sub

    Public Property AuditTrailID As Integer
    Public Property CostCode As Integer

    Friend Function GetDescription() As String
        Return _description
    End Function

    Friend Sub SetDescription(value As String)
        _description = value
    End Sub

    Public Property transactionDate As DateTime

    Friend Function GetStatusCode() As Short
        Return _statusCode
    End Function

    Friend Sub SetStatusCode(value As Short)
        _statusCode = value
    End Sub

    Friend Function GetBatchReference() As String
        Return _batchReference
    End Function

    Friend Sub SetBatchReference(value As String)
        _batchReference = value
    End Sub

    Friend Function GetPostingReference() As String
        Return _postingReference
    End Function

    Friend Sub SetPostingReference(value As String)
        _postingReference = value
    End Sub

    Friend Function GetNote() As String
        Return _note
    End Function

    Friend Sub SetNote(value As String)
        _note = value
    End Sub

    ''' <summary>
    ''' Project is the key under which LoadTransactions files the transaction in the cache.
    ''' </summary>
    Public Property Project As Integer

    Friend Function GetDebitAmount() As Decimal
        Return _debitAmount
    End Function

    Friend Sub SetDebitAmount(value As Decimal)
        _debitAmount = value
    End Sub

    Friend Function GetCreditAmount() As Decimal
        Return _creditAmount
    End Function

    Friend Sub SetCreditAmount(value As Decimal)
        _creditAmount = value
    End Sub

    Friend Function GetReference() As String
        Return _reference
    End Function

    Friend Sub SetReference(value As String)
        _reference = value
    End Sub

    Friend Function GetLineNumber() As Integer
        Return _lineNumber
    End Function

    Friend Sub SetLineNumber(value As Integer)
        _lineNumber = value
    End Sub

    Public Property StockTranID As Integer

    Friend Function GetSourceCode() As String
        Return _sourceCode
    End Function

    Friend Sub SetSourceCode(value As String)
        _sourceCode = value
    End Sub

    Friend Function GetQuantity() As Integer
        Return _quantity
    End Function

    Friend Sub SetQuantity(value As Integer)
        _quantity = value
    End Sub

    Friend Function GetUnitId() As Integer
        Return _unitId
    End Function

    Friend Sub SetUnitId(value As Integer)
        _unitId = value
    End Sub

    ''' <summary>
    ''' Overwritten in CreateTransaction with the number read from the index record, whatever the
    ''' parser set.
    ''' </summary>
    Public Property TransactionID As Integer

    Friend Function GetTransactionGroup() As Integer
        Return _transactionGroup
    End Function

    Friend Sub SetTransactionGroup(value As Integer)
        _transactionGroup = value
    End Sub

    Friend Function GetDetail() As String
        Return _detail
    End Function

    Friend Sub SetDetail(value As String)
        _detail = value
    End Sub

    Friend Function GetMemo() As String
        Return _memo
    End Function

    Friend Sub SetMemo(value As String)
        _memo = value
    End Sub

    ''' <summary>
    ''' recordNumber is the 1-based position of the data record in the transaction file, set in
    ''' CreateTransaction and returned by getRecordNumber.
    ''' </summary>
    Public Property recordNumber As Integer

    Private Shared Function IsListLoaded() As Boolean
        Return _listLoaded
    End Function

    Private Shared Sub SetListLoaded(value As Boolean)
        _listLoaded = value
    End Sub

  Friend Overrides Function getRecordNumber() As Integer
    Return Me.recordNumber
  End Function

  ''' <summary>
  ''' When direct reading applies, it reloads from the files on every call regardless of the loaded
  ''' flag; only the ImportReader path skips loading when the cache is already filled. The getters
  ''' call it only while the flag is False.
  ''' </summary>
  Friend Shared Sub EnsureLoaded()
    If Not AdvantageCommonCode.Settings.getBooleanValue(StringTable.GetString(-54304161)) Then
      Dim sageVersion As Integer = SageAccountsSession.GetProductCode()
      Select Case sageVersion
        Case 21 To 31
          LoadTransactions(sageVersion)
          Return
      End Select
    End If
    If Not IsListLoaded() Then
      SetTransactionsByProject(ImportReader.LoadProjectTransactions())
    End If
  End Sub

  ''' <summary>
  ''' Nothing is ignored, leaving both the cache and the flag unchanged; otherwise the dictionary
  ''' itself is stored, not copied, and marked loaded under the lock.
  ''' </summary>
  Friend Shared Sub SetTransactionsByProject(value As Dictionary(Of Integer, List(Of ProjectTransaction)))
    If value IsNot Nothing Then
      SyncLock _listLock
        _listCache = value
        SetListLoaded(True)
      End SyncLock
    End If
  End Sub

  ''' <summary>
  ''' Flattens every project's list into one new list in dictionary enumeration order; e.g. project
  ''' 3 with two transactions and project 7 with one give three items.
  ''' </summary>
  Friend Shared Function GetAllTransactions() As List(Of ProjectTransaction)
    If Not IsListLoaded() Then
      EnsureLoaded()
    End If
    Dim result As New List(Of ProjectTransaction)
    For Each kvp In _listCache
      result.AddRange(kvp.Value)
    Next
    Return result
  End Function

  ''' <summary>
  ''' Returns the cached list itself for a known project, so changes to it alter the cache; an
  ''' unknown project gets a fresh empty list that is not stored.
  ''' </summary>
  Friend Shared Function GetTransactionsByProject(ByVal projectId As Integer) As List(Of ProjectTransaction)
    If Not IsListLoaded() Then
      EnsureLoaded()
    End If
    If _listCache.Keys.Contains(projectId) Then
      Return _listCache.Item(projectId)
    Else
      Return New List(Of ProjectTransaction)
    End If
  End Function

  ''' <summary>
  ''' Drops the cache and the flag so the next getter call loads again.
  ''' </summary>
  Friend Shared Sub ResetList()
    _listCache = Nothing
    SetListLoaded(False)
  End Sub

  ''' <summary>
  ''' Both files are read fully into memory before matching; the index file drives the loop, so a
  ''' transaction record that no index entry points at never enters the cache.
  ''' </summary>
  Friend Shared Sub LoadTransactions(sageVersion As Integer)
    Dim listCache As New Dictionary(Of Integer, List(Of ProjectTransaction))

    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54520852), 43200, 0, 0)

    Dim i As Integer
    Dim transactionIndex As Integer
    Dim transaction As ProjectTransaction

    Dim pctranixByteList As List(Of Byte()) = RecordFile.OpenRecords(StringTable.GetString(-54503834), Sage50FileLayout.Sage50AccountsDtaFile.PCTRANIX, -1, -1)

    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54521285), 43201, 0, 0)
    Dim pctransByteList As List(Of Byte()) = RecordFile.OpenRecords(StringTable.GetString(-54348706), Sage50FileLayout.Sage50AccountsDtaFile.PCTRANS, -1, -1)

    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54521245), 43202, 0, 0)

    For i = 0 To pctranixByteList.Count - 1
      Dim indexData As Byte() = pctranixByteList.Item(i)
      Dim transactionNumber As Integer = 0
      Try
        ' If reading the first integer throws, that index record is skipped instead of failing the
        ' load; the second read is outside the Try, so a failure there ends the load.
        transactionNumber = ReadFirstIndexInt(indexData)
      Catch
        Continue For
      End Try
      transactionIndex = ReadSecondIndexInt(indexData)

      ' The second integer is a 1-based position in the transaction record list, checked against 1
      ' to Count; e.g. with 10 data records a value of 5 reads item 4, while 0 or 11 skips the
      ' index entry.
      If Not (transactionIndex < 1 Or transactionIndex > pctransByteList.Count) Then

        Dim transactionData As Byte() = pctransByteList.Item(transactionIndex - 1)
        transaction = CreateTransaction(sageVersion, transactionData, transactionNumber, transactionIndex, False)

        ' Lists are created on first sight of a project, so each key has at least one transaction
        ' and its entries keep index-file order.
        If Not listCache.Keys.Contains(transaction.Project) Then
          listCache.Add(transaction.Project, New List(Of ProjectTransaction))
        End If
        listCache.Item(transaction.Project).Add(transaction)

      End If
    Next

    ' Replaces the cache only after every index record is processed, so a failure part way leaves
    ' the previous cache in place.
    SetTransactionsByProject(listCache)

    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54520653), 43204, 0, 0)

  End Sub

  ''' <summary>
  ''' Reads the transaction number as a 32-bit integer at byte offset 0 of an index record; offset 4
  ''' holds the data record position read by ReadSecondIndexInt.
  ''' </summary>
  Friend Shared Function ReadFirstIndexInt(pctranixData As Byte()) As Integer
    Return Sage50FileLayout.ReadInt32(pctranixData, 0)
  End Function

  Friend Shared Function ReadSecondIndexInt(pctranixData As Byte()) As Integer
    Return Sage50FileLayout.ReadInt32(pctranixData, 4)
  End Function

  ''' <summary>
  ''' Picks the parser for product codes 21 to 31, then overwrites TransactionID with the index
  ''' number and recordNumber with the record position, so those two come from the index file rather
  ''' than the parsed bytes. BuildBatch passes it to LoadBatch by AddressOf, so its parameter list
  ''' has to stay compatible with the parameter LoadBatch declares.
  ''' </summary>
  Friend Shared Function CreateTransaction(sageVersion As Integer, projectTransactionData As Byte(), ByVal transactionNumber As Integer, recordIndex As Integer, dummyParameter As Boolean) As ProjectTransaction
    Dim transaction As ProjectTransaction = Nothing
    Select Case sageVersion
      Case 21
        transaction = SageRecordParser3.ParseProjectTransaction(projectTransactionData)
      Case 22
        transaction = RecordParser.ParseProjectTransaction(projectTransactionData)
      Case 23
        transaction = SageRecordParser4.ParseProjectTransaction(projectTransactionData)
      Case 24
        transaction = RecordParsers.ParseProjectTransaction(projectTransactionData)
      Case 25
        transaction = SageRecordParser2.ParseProjectTransaction(projectTransactionData)
      Case 26
        transaction = SageRecordReader.BuildProjectTransaction(projectTransactionData)
      Case 27
        transaction = SageRecordMapper.MapProjectTransaction(projectTransactionData)
      Case 28
        transaction = RecordMapper.ReadProjectTransaction(projectTransactionData)
      Case 29
        transaction = RecordLoader.LoadProjectTransaction(projectTransactionData)
      Case 30
        transaction = SageRecordMapper2.ParseProjectTransaction(projectTransactionData)
      Case 31
        transaction = RecordParser2.ParseProjectTransaction(projectTransactionData)
    End Select

    transaction.TransactionID = transactionNumber
    transaction.recordNumber = recordIndex

    Return transaction
  End Function

  Public Overrides Function toCode() As String
    ' Uses TransactionID, so a transaction's code is its index-file number, e.g. 1042 gives
    ' "1042".
    Return TransactionID.ToString
  End Function

  ''' <summary>
  ''' Hands LoadBatch the database version, the index and transaction file keys and ids, the two
  ''' index readers, Nothing for the next argument, and CreateTransaction, the same pieces
  ''' LoadTransactions uses for its own read.
  ''' </summary>
  Friend Shared Function BuildBatch(ByVal databaseVersion As Integer) As SageDataBatch
    Return LoadBatch(databaseVersion, GetIndexFileKey(), GetIndexFileId(), _transactionFileKey, GetTransactionFileId(), AddressOf ReadFirstIndexInt, AddressOf ReadSecondIndexInt, Nothing, AddressOf CreateTransaction)
  End Function

End Class
