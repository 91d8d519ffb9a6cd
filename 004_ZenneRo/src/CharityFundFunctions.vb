' Keeps a shared, lock-guarded cache of charity fund records and answers id lookups, dropdown
' fills and restricted lists from it. loadCharityFunds fills the cache in one of two ways. It
' reads the index and data files directly for product codes 21 to 31 when the grid cache setting
' is off, and otherwise walks rows 1 to 999 of the session's fund data object. Both paths end in
' setCharityFunds, which builds the id lookup and marks the cache loaded. A placeholder fund with
' id 0 and record number -1 stands for "no fund" in lists. getFundsAffectedByTransactions adjusts
' the cached balances from posted splits, and saveAffectedFundsBackToFundDtaFile writes those
' balances back into the fund data file by record number.
Imports System.Reflection

Module CharityFundFunctions

    <Obfuscation(Feature:="renaming", StripAfterObfuscation:=False, ApplyToMembers:=True, Exclude:=True), Serializable()>
    Public Class CharityFund

        Inherits SageDataObject

        ''' <summary>
        ''' These names and type numbers are what loadBatchFromSageFile passes to LoadBatch. The
        ''' direct-file loader uses the same names as literals.
        ''' </summary>
        Friend Shared Property INDEX_FILE_NAME As String = "FUNDIDX_ID"
        Friend Shared Property INDEX_FILE_TYPE As Integer = 23

        Friend Shared DATA_FILE_NAME As String = "FUND"
        Friend Shared Property DATA_FILE_TYPE As Integer = 22

        Public Property FUNDID As Integer
        Public Property DESCRIPTION As String
        Public Property FUNDTYPE As Integer
        Public Property CONTACT As String
        Public Property HELDBY As String
        Public Property NOMINAL As String
        Public Property BALANCE As Decimal
        Public Property OPENING_BALANCE As Decimal

        ''' <summary>
        ''' Holds the fund's record position in the data file, where loaded funds start at 1. It is
        ''' -1 for a new or placeholder fund, and that value makes ToString return an empty string.
        ''' </summary>
        Public Property recordNumber As Integer
        Friend Overrides Function getRecordNumber() As Integer
            Return recordNumber
        End Function

        Public Sub New()
            MyBase.New()
            FUNDID = 0
            DESCRIPTION = String.Empty
            recordNumber = -1
        End Sub

        ''' <summary>
        ''' Every read and replacement of the cached list goes through this lock in setCharityFunds
        ''' and getCharityFunds.
        ''' </summary>
        Private Shared charityFundLock As New Object
        ''' <summary>
        ''' After setCharityFunds this list holds no fund with id 0, because the placeholder takes
        ''' that id.
        ''' </summary>
        Private Shared charityFunds As List(Of CharityFund) = Nothing
        Private Shared charityFundsLookup As Dictionary(Of Integer, CharityFund) = Nothing
        Private Shared charityFundsLoaded As Boolean = False
        ''' <summary>
        ''' The placeholder is created lazily once and survives resetList, so the same instance is
        ''' returned across reloads.
        ''' </summary>
        Private Shared dummyCharityFund As CharityFund = Nothing

        Friend Shared Function isCharityFundListLoaded() As Boolean
            Return charityFundsLoaded
        End Function

        ''' <summary>
        ''' Clears the cache without taking the lock. The next call to getCharityFunds or to a
        ''' lookup then reloads.
        ''' </summary>
        Friend Shared Sub resetList()
            charityFunds = Nothing
            charityFundsLookup = Nothing
            charityFundsLoaded = False
        End Sub

        ''' <summary>
        ''' A Nothing argument is ignored and leaves the current cache in place.
        ''' </summary>
        Friend Shared Sub setCharityFunds(newCharityFunds As List(Of CharityFund))
            If newCharityFunds Is Nothing Then Return

            SyncLock charityFundLock
                ' Drops the previous list, so a list returned earlier by getCharityFunds
                ' without the dummy keeps its contents.
                resetList()
                charityFunds = newCharityFunds
                Try
                    ' ToDictionary throws when two funds share a FUNDID. For example, two funds
                    ' with id 3 leave an empty lookup while the list still shows both, so
                    ' getCharityFundFromList(3) then throws.
                    charityFundsLookup = charityFunds.ToDictionary(Function(c) c.FUNDID)
                Catch ex As Exception
                    charityFundsLookup = New Dictionary(Of Integer, CharityFund)
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, "Duplicate Id found in charity Fund list." & ex.Message, 46005, 0, 0)
                End Try
                If dummyCharityFund Is Nothing Then dummyCharityFund = New CharityFund
                charityFundsLoaded = True

                ' Takes a real fund with id 0 out of both the list and the lookup, so id 0 always
                ' resolves to the placeholder.
                If charityFundsLookup.ContainsKey(0) Then
                    charityFunds.Remove(charityFundsLookup(0))
                    charityFundsLookup.Remove(0)
                End If
            End SyncLock

        End Sub

        ''' <summary>
        ''' Loading happens before the lock is taken. restrict takes priority over
        ''' includeDummyCharityFund. Without the placeholder, the cached list instance itself is
        ''' returned rather than a new list.
        ''' </summary>
        Friend Shared Function getCharityFunds(connectionMode As Constants.ConnectionMode, forceReload As Boolean, includeDummyCharityFund As Boolean, Optional restrict As Boolean = False, Optional allowedList As List(Of String) = Nothing) As List(Of CharityFund)
            If forceReload Or Not charityFundsLoaded Then loadCharityFunds(connectionMode)
            SyncLock charityFundLock
                If restrict Then Return restrictByAllowedList(allowedList, includeDummyCharityFund)
                If includeDummyCharityFund Then Return (New List(Of CharityFund) From {dummyCharityFund}).Concat(charityFunds).ToList
                Return charityFunds
            End SyncLock
        End Function

        ''' <summary>
        ''' Binds late to an Items collection. The placeholder comes first, so the first entry shows
        ''' as an empty string.
        ''' </summary>
        Friend Shared Sub populateDropdown(ctl As Object)
            For Each fund As CharityFund In getCharityFunds(Constants.ConnectionMode.live, False, True)
                ctl.Items.Add(fund)
            Next
        End Sub

        ''' <summary>
        ''' Adds each fund's display text, so the first column entry is the placeholder's empty
        ''' string.
        ''' </summary>
        Friend Shared Sub populateColumnList(col As Object)
            For Each fund As CharityFund In getCharityFunds(Constants.ConnectionMode.live, False, True)
                col.Items.Add(fund.ToString)
            Next
        End Sub

        Friend Shared Sub loadCharityFunds(connectionMode As Constants.ConnectionMode)

            ' Direct file reading needs the grid cache setting off and a product code from 21 to
            ' 31. Any other case falls through to the session loop below.
            If Not AdvantageCommonCode.Settings.getBooleanValue(AdvantageCommonCode.settingList.gridCache) Then
                Dim sageVersion As Integer = SageAccountsSession.GetProductCode()
                Select Case sageVersion
                    Case 21 To 31
                        loadCharityFundsByDirectFileAccess(sageVersion)
                        Return
                End Select
            End If

            Dim charityFnds As New List(Of CharityFund)
            ' The first argument is True for any connection mode other than live.
            Dim adoDB As Object = SageAccountsSession.GetHandle(connectionMode <> Constants.ConnectionMode.live, False).FundData
            Dim f As Integer
            ' Rows where goToRow fails are skipped, and the row number becomes the record number.
            ' Only the id, description, nominal and balance are filled in here.
            For f = 1 To 999
                If adoDB.goToRow(f) Then
                    Dim fund As New CharityFund
                    fund.FUNDID = adoDB.FUNDID
                    fund.DESCRIPTION = adoDB.DESCRIPTION
                    fund.NOMINAL = adoDB.NOMINAL
                    fund.BALANCE = adoDB.BALANCE
                    fund.recordNumber = f
                    charityFnds.Add(fund)
                End If
            Next

            If dummyCharityFund Is Nothing Then dummyCharityFund = New CharityFund

            setCharityFunds(charityFnds)
        End Sub

        ''' <summary>
        ''' Each index record pairs a fund id with a 1-based record number in the data file, and the
        ''' loop follows that pointer into the data records.
        ''' </summary>
        Private Shared Sub loadCharityFundsByDirectFileAccess(sageVersion As Integer)

            Dim sageFunds As New List(Of CharityFund)

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Loading all charity funds from FUNDIDX_ID and FUND", 46000, 46, 0)
            Dim indexFileData As List(Of Byte()) = RecordFile.OpenRecords("FUNDIDX_ID", Sage50FileLayout.Sage50AccountsDtaFile.FUNDIDX, -1, -1)

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Loaded rows from FUNDIDX_ID", 46001, 46, 0)
            Dim dataFileData As List(Of Byte()) = RecordFile.OpenRecords("FUND", Sage50FileLayout.Sage50AccountsDtaFile.FUND, -1, -1)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Loaded rows from FUND", 46002, 46, 0)
            Dim charityFundIndexItem As Byte() = Nothing
            Dim charityFundDataFileRecordNumber As Integer
            Dim id As Integer

            Dim count As Integer
            For count = 0 To indexFileData.Count - 1
                charityFundIndexItem = indexFileData(count)
                id = getFundIdFromIndex(charityFundIndexItem)
                ' Index entries whose id reads as -1 are skipped.
                If id <> -1 Then
                    charityFundDataFileRecordNumber = getCharityFundDataFileRecordNumberFromIndex(charityFundIndexItem)
                    ' Pointers outside the loaded data are skipped. For example, with 5 data
                    ' records a pointer of 6 is dropped, while a pointer of 3 reads
                    ' dataFileData(2).
                    If charityFundDataFileRecordNumber < 1 Or charityFundDataFileRecordNumber > dataFileData.Count Then Continue For

                    Dim dataItem As Byte() = dataFileData(charityFundDataFileRecordNumber - 1)
                    Dim fund As CharityFund = getCharityFundFromDtaRecord(sageVersion, dataItem, id, charityFundDataFileRecordNumber, False)
                    sageFunds.Add(fund)
                End If
            Next
            setCharityFunds(sageFunds)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Loading all charity funds completed. 0 charity Funds matching fund in data files", 46004, 46, 0)
        End Sub

        ''' <summary>
        ''' Reads the fund id as an Int32 at byte 0 of the index record, and
        ''' getCharityFundDataFileRecordNumberFromIndex reads the record number at byte 4. Both
        ''' return Object so they fit the delegates that LoadBatch takes.
        ''' </summary>
        Friend Shared Function getFundIdFromIndex(indexRow As Byte()) As Object
            Return Sage50FileLayout.ReadInt32(indexRow, 0)
        End Function

        Friend Shared Function getCharityFundDataFileRecordNumberFromIndex(indexRow As Byte()) As Object
            Return Sage50FileLayout.ReadInt32(indexRow, 4)
        End Function

        ''' <summary>
        ''' Chooses the record parser by product code, then stamps the data file record number on
        ''' the result so later writes can find the record.
        ''' </summary>
        Friend Shared Function getCharityFundFromDtaRecord(sageVersion As Integer, dataFileRow As Byte(), indexKey As Object, dataFileRecordNumber As Integer, isDataCacheLoad As Boolean) As SageDataObject
            Dim fund As CharityFund = Nothing
            Select Case sageVersion
                Case 21
                    fund = SageRecordParser3.ParseCharityFund(dataFileRow, indexKey)
                Case 22
                    fund = RecordParser.ParseCharityFund(dataFileRow, indexKey)
                Case 23
                    fund = SageRecordParser4.ParseCharityFund(dataFileRow, indexKey)
                Case 24
                    fund = RecordParsers.ParseCharityFund(dataFileRow, indexKey)
                Case 25
                    fund = SageRecordParser2.ParseCharityFund(dataFileRow, indexKey)
                Case 26
                    fund = SageRecordReader.BuildCharityFund(dataFileRow, indexKey)
                Case 27
                    fund = SageRecordMapper.MapCharityFund(dataFileRow, indexKey)
                Case 28
                    fund = RecordMapper.ReadCharityFund(dataFileRow, indexKey)
                Case 29
                    fund = RecordLoader.LoadCharityFund(dataFileRow, indexKey)
                Case 30
                    fund = SageRecordMapper2.ParseCharityFund(dataFileRow, indexKey)
                Case 31
                    fund = RecordParser2.ParseCharityFund(dataFileRow, indexKey)
            End Select
            fund.recordNumber = dataFileRecordNumber
            Return fund
        End Function

        ''' <summary>
        ''' Id 0 counts as present only when the placeholder is requested. A real id-0 fund has
        ''' already been removed from the lookup.
        ''' </summary>
        Friend Shared Function charityFundListContainsFundId(fundIdToFind As Integer, includeDummyCharityFund As Boolean) As Boolean
            If Not charityFundsLoaded Then Call loadCharityFunds(Constants.ConnectionMode.live)
            If fundIdToFind = 0 And includeDummyCharityFund Then Return True
            Return charityFundsLookup.ContainsKey(fundIdToFind)
        End Function

        ''' <summary>
        ''' Id 0 with includeDummyCharityFund returns the shared placeholder. An unknown id raises
        ''' RecordFormatException instead of returning Nothing.
        ''' </summary>
        Friend Shared Function getCharityFundFromList(fundIdToFind As Integer, includeDummyCharityFund As Boolean) As CharityFund
            If Not charityFundsLoaded Then Call loadCharityFunds(Constants.ConnectionMode.live)
            If fundIdToFind = 0 And includeDummyCharityFund Then Return dummyCharityFund
            If charityFundsLookup.ContainsKey(fundIdToFind) Then Return charityFundsLookup(fundIdToFind)
            Throw New RecordExceptions.RecordFormatException("No Fund Type found matching Fund Id (" & fundIdToFind & "). Are you sure your database includes Funds?")
        End Function

        ''' <summary>
        ''' Matches on display text. For example, fund 4 described as "General" matches "4 -
        ''' General". A blank or Nothing string returns the placeholder.
        ''' </summary>
        Friend Shared Function getCharityFundStringFromList(fundStringToFind As String) As CharityFund
            If fundStringToFind Is Nothing OrElse fundStringToFind.Trim = String.Empty Then Return dummyCharityFund
            For Each fund As CharityFund In charityFunds
                If fund.ToString = fundStringToFind Then Return fund
            Next
            Throw New RecordExceptions.RecordFormatException("No Fund Type found matching Fund " & fundStringToFind & ". Are you sure your database includes Funds?")
        End Function

        ''' <summary>
        ''' For example, with allowed {"2","5"} and funds 1, 2 and 3, the result is the optional
        ''' placeholder followed by fund 2. A Nothing list yields only the placeholder, or an empty
        ''' list.
        ''' </summary>
        Friend Shared Function restrictByAllowedList(allowedCharityFunds As List(Of String), includeDummyCharityFund As Boolean) As List(Of CharityFund)
            If Not charityFundsLoaded Then Call loadCharityFunds(Constants.ConnectionMode.live)
            Dim charityFundsRestricted As New List(Of CharityFund)
            If includeDummyCharityFund Then charityFundsRestricted.Add(dummyCharityFund)

            If allowedCharityFunds IsNot Nothing Then
                For Each fund As CharityFund In charityFunds
                    If allowedCharityFunds.Contains(fund.FUNDID.ToString) Then charityFundsRestricted.Add(fund)
                Next
            End If
            Return charityFundsRestricted
        End Function

        Public Overrides Function ToString() As String
            ' Funds with a record number of 0 or above display as "id - description". The
            ' placeholder's -1 gives an empty string.
            If recordNumber >= 0 Then Return (FUNDID & " - " & DESCRIPTION).Trim
            Return String.Empty
        End Function

        Public Overrides Function toCode() As String
            ' The integer id is converted to String on return.
            Return FUNDID
        End Function

        Friend Shared Function loadBatchFromSageFile(nextRecordNumberToLoad As Integer) As SageDataBatch
            ' Hands LoadBatch the file names, the file types and the three readers, with Nothing
            ' in the slot between them.
            Return LoadBatch(nextRecordNumberToLoad, CharityFund.INDEX_FILE_NAME, CharityFund.INDEX_FILE_TYPE, CharityFund.DATA_FILE_NAME, CharityFund.DATA_FILE_TYPE, AddressOf getFundIdFromIndex, AddressOf getCharityFundDataFileRecordNumberFromIndex, Nothing, AddressOf getCharityFundFromDtaRecord)
        End Function

        Friend Shared Function getFundsAffectedByTransactions(transactionsInserted As List(Of HeaderData), useDefaultChartOfAccounts As Boolean, Optional chartOfAccountsNumber As Short = 1) As Dictionary(Of Integer, CharityFund)

            If useDefaultChartOfAccounts Then
                chartOfAccountsNumber = SetupData.getDefaultChartOfAccounts()
            End If

            ' The cache is reloaded on every call, so balance changes start from the stored values
            ' and land on the cached fund objects themselves.
            loadCharityFunds(Constants.ConnectionMode.live)
            Dim charityFundsAffected As New Dictionary(Of Integer, CharityFund)
            Dim fund As CharityFund
            For Each header As HeaderData In transactionsInserted
                For Each split As SplitData In header.splits
                    ' Splits with no fund or a zero net amount are ignored. Any other fund number
                    ' must exist, or getCharityFundFromList throws.
                    If split.fundNumber <> 0 And split.netAmount <> 0 Then
                        fund = getCharityFundFromList(split.fundNumber, False)
                        ' A split counts when its nominal code equals the fund's nominal or is a
                        ' profit and loss account in the chosen chart of accounts.
                        If fund.NOMINAL <> split.nominalCode And Not NominalCode.isNominalAProfitAndLossAccount(split.nominalCode, chartOfAccountsNumber) Then Continue For
                        If charityFundsAffected.ContainsKey(split.fundNumber) = False Then charityFundsAffected.Add(split.fundNumber, fund)
                        ' For example, fund 3 at 100 with a net 25 split becomes 125 for types 1,
                        ' 7, 12, 14 and 16, and 75 for types 2, 6, 11, 13 and 15. Other types are
                        ' still recorded as affected, with the balance unchanged.
                        Select Case header.typeAsSdoInteger
                            Case 1, 7, 12, 14, 16
                                fund.BALANCE += split.netAmount
                            Case 2, 6, 11, 13, 15
                                fund.BALANCE -= split.netAmount
                        End Select

                    End If
                Next
            Next
            Return charityFundsAffected
        End Function

        ''' <summary>
        ''' Overwrites each affected fund's record in place, using the record number stamped at
        ''' load.
        ''' </summary>
        Friend Shared Sub saveAffectedFundsBackToFundDtaFile(charityFundsAffected As Dictionary(Of Integer, CharityFund))

            Dim dtaFile As RecordFile = _
                New RecordFile(RecordFile.GetDataDirectory() & "\FUND.DTA", Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.FUND))

            Dim sageVersion = SageAccountsSession.GetProductCode()
            Dim records As List(Of Byte())
            Dim record As Byte()
            For Each fund As CharityFund In charityFundsAffected.Values
                records = dtaFile.ReadRecords(fund.recordNumber, 1)
                ' A fund whose record cannot be read is logged and skipped, and the remaining
                ' funds are still written.
                If records.Count <> 1 Then
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, "No fund data record found for fund (" & fund.FUNDID & ")", 46007, 0, 0)
                    Continue For
                End If

                record = records.Item(0)
                ' The balance is written as a double at byte 175 only for product codes 24 and 25.
                ' Any other code throws on the first fund reached, before that fund's record is
                ' written.
                Select Case sageVersion
                    Case 24, 25
                        Sage50FileLayout.WriteDouble(record, fund.BALANCE, 175)
                    Case Else
                        Throw New AdvantageCommonCode.VersionNotSupportedException
                End Select
                dtaFile.WriteRecord(record, fund.recordNumber, RecordFile.DataFileWriteMode.Overwrite)

            Next
        End Sub

    End Class

End Module
