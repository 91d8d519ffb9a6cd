' Loads financial budget records (actual and budget per department, nominal, category, period and
' year) into a shared cached list. getFinancialBudgets triggers loadFinancialBudgets, which reads
' the data files directly for product codes 21 to 31 unless the verification switch is set, and
' otherwise walks the session's FinancialBudgets collection. Both paths drop records whose Year is
' 0 and hand the result to setFinancialBudgets, which swaps the cache under a lock. On the direct
' path an index row gives a 1-based data record number, the data row's nominal reference filters
' out marker rows, and the product code selects the parser. loadBatchFromSageFile passes the same
' row functions to SageDataObject.LoadBatch.
Imports AdvantageCommonCode
Imports AdvantageCommonCodeCSharp

Module FinancialBudgetFunctions
    <Serializable>
    <Reflection.Obfuscation(Feature:="renaming", ApplyToMembers:=True, Exclude:=True, StripAfterObfuscation:=False)>
    Public Class FinancialBudget
        Inherits SageDataObject

        Friend Shared Property INDEX_FILE_NAME As String = FINBDGIX
        Friend Shared Property INDEX_FILE_TYPE As Integer = 20
        Friend Shared DATA_FILE_NAME As String = FINBDG
        Friend Shared Property DATA_FILE_TYPE As Integer = 19

        Public Property Actual As Decimal
        Public Property Budget As Decimal
        Public Property DepartmentID As Integer
        Public Property NomCategory As Short
        Public Property NominalRefn As String
        Public Property Period As Short
        Public Property PersistedActual As Decimal
        Public Property PersistedBudget As Decimal
        Public Property Year As Short

        Friend Overrides Function getRecordNumber() As Integer
            Throw New NotImplementedException("Not implemented.")
        End Function

#Region "List handling"
        ''' <summary>
        ''' financialBudgets holds the cached list and financialBudgetsLoaded says whether it is
        ''' populated; setFinancialBudgets writes both while holding financialBudgetLock.
        ''' </summary>
        Private Shared financialBudgetLock As New Object
        Private Shared financialBudgets As List(Of FinancialBudget) = Nothing
        Private Shared financialBudgetsLookup As Dictionary(Of String, FinancialBudget) = Nothing
        Private Shared financialBudgetsLoaded As Boolean = False

        Friend Shared Function isFinancialBudgetListLoaded() As Boolean

            Return financialBudgetsLoaded

        End Function

        ''' <summary>
        ''' The old list and lookup are dropped, not cleared, so a list that a caller already got
        ''' from getFinancialBudgets keeps its contents.
        ''' </summary>
        Friend Shared Sub resetList()

            financialBudgets = Nothing
            financialBudgetsLookup = Nothing
            financialBudgetsLoaded = False

        End Sub

        ''' <summary>
        ''' A Nothing argument is ignored, so the previous cache and loaded flag stay as they were.
        ''' A non-null list, even an empty one, is stored as the same instance and marks the cache
        ''' loaded.
        ''' </summary>
        Friend Shared Sub setFinancialBudgets(newFinancialBudgets As List(Of FinancialBudget))

            If Not newFinancialBudgets Is Nothing Then
                SyncLock financialBudgetLock
                    resetList()
                    financialBudgets = newFinancialBudgets
                    financialBudgetsLoaded = True
                End SyncLock
            End If

        End Sub

        ''' <summary>
        ''' Passing forceReload True reloads even when a list is cached. The shared list itself is
        ''' returned rather than a copy, so changes a caller makes are seen by later callers until a
        ''' reload replaces it.
        ''' </summary>
        Friend Shared Function getFinancialBudgets(connectionMode As Constants.ConnectionMode, forceReload As Boolean) As List(Of FinancialBudget)

            ' If the list is not yet loaded, then load it
            If forceReload Or Not financialBudgetsLoaded Then loadFinancialBudgets(connectionMode)

            SyncLock financialBudgetLock
                Return financialBudgets
            End SyncLock

        End Function

        Private Shared Sub loadFinancialBudgets(connectionMode As Constants.ConnectionMode)

            Dim sageVersion As Integer

            ' With the switch off, product codes 21 to 31 take the direct-file path and return.
            ' With the switch on, or for any other code, execution falls through to the session
            ' recordset.
            If Not AdvantageCommonCode.Settings.getBooleanValue(SWITCH_PERFORM_VERIFICATION_DIRECTLY) Then

                ' We can only support direct file access to these files on Sage v21 thru v31
                sageVersion = SageAccountsSession.GetProductCode()
                Select Case sageVersion

                    Case 21 To 31

                        loadFinancialBudgetsByDirectFileAccess(sageVersion)
                        Exit Sub

                End Select

            End If

            Dim financialBudgetObject As FinancialBudget
            Dim financialBudgetList As New List(Of FinancialBudget)

            ' The value assigned here is replaced by the For Each below, which reuses row as its
            ' loop variable.
            Dim row As Object = SageAccountsSession.GetHandle(CBool(connectionMode), False).GetRecordset

            ' CBool turns the connection mode into the flag GetHandle takes: zero gives False and
            ' any other value gives True. Every field on row is read late-bound.
            For Each row In SageAccountsSession.GetHandle(CBool(connectionMode), False).FinancialBudgets

                financialBudgetObject = New FinancialBudget

                financialBudgetObject.Actual = row.Actual
                financialBudgetObject.Budget = row.Budget
                financialBudgetObject.DepartmentID = row.DepartmentID
                financialBudgetObject.NomCategory = row.NomCategory
                financialBudgetObject.NominalRefn = row.NominalRefn
                financialBudgetObject.Period = row.Period
                financialBudgetObject.Year = row.Year
                financialBudgetObject.PersistedActual = row.PersistedActual
                financialBudgetObject.PersistedBudget = row.PersistedBudget

                ' When a record has been deleted then the ADO RecordSet appears to return a zero for the Year, so use this to work out which are the deleted records
                If financialBudgetObject.Year <> 0 Then financialBudgetList.Add(financialBudgetObject)

            Next

            ' An empty list still counts as loaded, so later calls do not reload unless
            ' forceReload is passed.
            setFinancialBudgets(financialBudgetList)

        End Sub

        Private Shared Sub loadFinancialBudgetsByDirectFileAccess(sageVersion As Integer)

            Dim index As Integer
            Dim dataRecordNumber As Integer

            Dim financialBudget As FinancialBudget
            Dim financialBudgetList As New List(Of FinancialBudget)

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, STATUS_BAR_ACCESSING_SAGE_DATA_FILE_OPEN_INDEX_FILE_KEY, 50000, 50, 0)
            ' Both files are read whole into lists of raw byte rows, and row n of a file sits at
            ' list position n - 1.
            Dim indexFileData As List(Of Byte()) = RecordFile.OpenRecords(FINBDGIX, Sage50FileLayout.Sage50AccountsDtaFile.FINBDGIX, -1, -1)
            Dim dataFileData As List(Of Byte()) = RecordFile.OpenRecords(FINBDG, Sage50FileLayout.Sage50AccountsDtaFile.FINBDG, -1, -1)

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, STATUS_BAR_ACCESSING_SAGE_DATA_START_PROCESSING_INDEX_ENTRIES_KEY, 50001, 50, 0)
            ' A record number outside 1 to dataFileData.Count is skipped. This includes -1, which
            ' marker index rows return. For example, with 10 data rows a value of 5 reads
            ' dataFileData(4), while 0 or 11 is skipped.
            For index = 1 To indexFileData.Count

                dataRecordNumber = getFinancialBudgetDataFileRecordNumberFromIndex(indexFileData(index - 1))
                If dataRecordNumber < 1 Or dataRecordNumber > dataFileData.Count Then Continue For

                Dim dataFileRecord As Byte() = dataFileData(dataRecordNumber - 1)

                ' Nothing comes back for marker rows and for product codes that have no parser,
                ' and those entries are skipped.
                financialBudget = getFinancialBudgetFromDtaRecord(sageVersion, dataFileRecord, Nothing, dataRecordNumber, False)

                ' When a record has been deleted then the highest index value appears to return a zero for the Year, so use this to work out which are the deleted records
                If Not financialBudget Is Nothing Then
                    If financialBudget.Year <> 0 Then financialBudgetList.Add(financialBudget)
                End If

            Next

            setFinancialBudgets(financialBudgetList)

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Financial budgets loaded", 50002, 50, 0)

        End Sub
#End Region

        ''' <summary>
        ''' The nominal reference is the first 8 bytes read as Windows-1252 and trimmed. The return
        ''' type is Object, but the value is a String.
        ''' </summary>
        Friend Shared Function getNominalAccountFromDataFileRow(dataFileRow As Byte()) As Object
            Return Sage50FileLayout.ReadCp1252String(dataFileRow, 0, 8).Trim
        End Function

        ''' <summary>
        ''' An index row returns -1 only when bytes 0 and 1 are both 255 and the 8-byte string at
        ''' offset 8 equals SQ. If any one of these differs, the data record number is the Int32
        ''' read at offset 19.
        ''' </summary>
        Friend Shared Function getFinancialBudgetDataFileRecordNumberFromIndex(indexFileRow As Byte()) As Object
            Dim dataRecordNumber As Integer = -1
            If indexFileRow(0) <> 255 OrElse indexFileRow(1) <> 255 OrElse Sage50FileLayout.ReadCp1252String(indexFileRow, 8, 8) <> SQ Then
                dataRecordNumber = Sage50FileLayout.ReadInt32(indexFileRow, 19)
            End If
            Return dataRecordNumber
        End Function

        Friend Shared Function getFinancialBudgetFromDtaRecord(sageVersion As Integer, ByVal dataFileRow As Byte(), ByVal notProvidedIndexKey As Object, ByVal dataFileRecordNumber As Integer, ByVal isDataCacheLoad As Boolean) As SageDataObject

            Dim financialBudget As FinancialBudget = Nothing
            Dim collectionKey As String = getNominalAccountFromDataFileRow(dataFileRow)

            ' A nominal reference that contains Chr(255) or equals SQ returns Nothing before any
            ' parsing.
            If collectionKey.Contains(Chr(255)) Or collectionKey.Equals(SQ) Then Return financialBudget

            ' Each product code from 21 to 31 has its own parser. Any other code leaves
            ' financialBudget as Nothing.
            Select Case sageVersion

                Case 21
                    financialBudget = SageRecordParser3.ParseFinancialBudget(dataFileRow, collectionKey)
                Case 22
                    financialBudget = RecordParser.ParseFinancialBudget(dataFileRow, collectionKey)
                Case 23
                    financialBudget = SageRecordParser4.ParseFinancialBudget(dataFileRow, collectionKey)
                Case 24
                    financialBudget = RecordParsers.ParseFinancialBudget(dataFileRow, collectionKey)
                Case 25
                    financialBudget = SageRecordParser2.ParseFinancialBudget(dataFileRow, collectionKey)
                Case 26
                    financialBudget = SageRecordReader.BuildFinancialBudget(dataFileRow, collectionKey)
                Case 27
                    financialBudget = SageRecordMapper.MapFinancialBudget(dataFileRow, collectionKey)
                Case 28
                    financialBudget = RecordMapper.ReadFinancialBudget(dataFileRow, collectionKey)
                Case 29
                    financialBudget = RecordLoader.LoadFinancialBudget(dataFileRow, collectionKey)
                Case 30
                    financialBudget = SageRecordMapper2.ParseFinancialBudget(dataFileRow, collectionKey)
                Case 31
                    financialBudget = RecordParser2.ParseFinancialBudget(dataFileRow, collectionKey)

            End Select

            Return financialBudget

        End Function

        Public Overrides Function ToString() As String

            ' With Period 3, Year 7, DepartmentID 1, NominalRefn "4000", Budget 100 and Actual 50,
            ' the result is "3/7 Dept 1/4000 Budget 100 Actual 50".
            Return Period & "/" & Year & " Dept " & DepartmentID & "/" & NominalRefn & " Budget " & Budget & " Actual " & Actual

        End Function

        Public Overrides Function toCode() As String

            ' The code joins department, nominal, category, period and year with FS. Budget and
            ' Actual are left out, so two records that differ only in their amounts give the same
            ' code.
            Return DepartmentID & FS & NominalRefn & FS & NomCategory & FS & Period & FS & Year

        End Function

        Friend Shared Function loadBatchFromSageFile(ByVal nextRecordNumberToLoad As Integer) As SageDataBatch

            ' getFinancialBudgetDataFileRecordNumberFromIndex is supplied for both index-handling
            ' arguments, so both derive the record number the same way.
            Return SageDataObject.LoadBatch(nextRecordNumberToLoad, FinancialBudget.INDEX_FILE_NAME, FinancialBudget.INDEX_FILE_TYPE, FinancialBudget.DATA_FILE_NAME, FinancialBudget.DATA_FILE_TYPE, AddressOf getFinancialBudgetDataFileRecordNumberFromIndex, AddressOf getFinancialBudgetDataFileRecordNumberFromIndex, AddressOf getNominalAccountFromDataFileRow, AddressOf getFinancialBudgetFromDtaRecord)

        End Function

    End Class

End Module
