' Loads, caches, looks up and writes back split records, each tied to a header record through
' HEADER_NUMBER. loadSplits fills one shared cache, either by parsing the raw data file with a
' parser chosen by product code or by reading each record through a late-bound session object.
' setSplitData then publishes that list with two dictionaries, one keyed by TRAN_NUMBER and one by
' recordNumber. The lookup and chain-walking methods load the cache on first use and follow the
' NEXT_SPLIT or NEXT_NOMINAL links stored in each record, while the Direct methods read the files
' and leave the cache alone. Changes go back either by patching bytes of the raw row or through
' the late-bound update path, which must pass two record checks before any value is assigned.
Imports ZenneRo.Constants
Imports AdvantageCommonCode
''' <summary>
''' Each instance holds one split record: raw file fields, derived amounts and project fields. The
''' Shared members keep one process-wide cache, so the lookups below return the same cached objects
''' that every other caller sees and may change.
''' </summary>
<Serializable(), System.Reflection.Obfuscation(Feature:="renaming", ApplyToMembers:=True, Exclude:=True, StripAfterObfuscation:=False)>
Public Class SplitData
    Inherits SageDataObject

    ''' <summary>
    ''' Returns the cached split whose TRAN_NUMBER equals transactionNumber, loading the cache first
    ''' if needed. An unknown number raises RecordFormatException with the number in its message, so
    ''' this method never returns Nothing for a missing key.
    ''' </summary>
    Friend Shared Function getSplitDataByTransactionNumber(transactionNumber As Integer) As SplitData
        If Not splitsLoaded Then loadSplits(Nothing)
        Try
            Return splitsLookup.Item(transactionNumber)
        Catch ex As System.Collections.Generic.KeyNotFoundException
            Throw New RecordExceptions.RecordFormatException(StringTable.GetString(-54026139) & transactionNumber & StringTable.GetString(-54300677))
        End Try
    End Function

    ''' <summary>
    ''' Finds one split without using the cache. It scans fixed-size index records, where the Int32
    ''' at offset 0 is a transaction number and the Int32 at offset 4 is a split record number, and
    ''' then loads that split from the data file. It returns Nothing when no index record matches.
    ''' SearchFromStartOrEnd sets the scan direction.
    ''' </summary>
    Friend Shared Function getSplitDataByTransactionNumberDirect(transactionNumber As Integer) As SplitData

        Dim od As SplitData = Nothing
        Dim RecLen As Integer = Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.SPLITIDX)
        ' The index path is a settings value joined with a fixed string, and the same extra suffix
        ' is added at both the search call and the open call, so those two must stay in step.
        Dim filePath As String = Settings.getValue(StringTable.GetString(-54327060)) & StringTable.GetString(-54300513)
        Dim SearchForwards As Boolean = True
        Dim MaxRecNo As Integer = 1
        ' SearchForwards and MaxRecNo are ByRef outputs, so the values set just above are
        ' overwritten here.
        SearchFromStartOrEnd(filePath & StringTable.GetString(-54026056), RecLen, transactionNumber, SearchForwards, MaxRecNo)

        Dim FileNo As Integer
        FileNo = FileSystem.FreeFile()
        ' Random mode with record length RecLen makes FileGet record numbers 1-based, so record n
        ' starts at byte (n-1)*RecLen.
        FileSystem.FileOpen(FileNo, filePath & StringTable.GetString(-54026056), OpenMode.Random, OpenAccess.Read, , RecLen)
        Dim Found As Boolean = False
        Dim tempRecord As Byte() = New Byte(RecLen - 1) {}
        ' A forward scan starts at record 1 and counts up. A backward scan starts at the last
        ' whole record and counts down. Either scan stops at the first match or when RecNo leaves
        ' 1..MaxRecNo.
        Dim RecNo As Integer = If(SearchForwards, 1, MaxRecNo)


        Do While (Not Found And (RecNo > 0 And RecNo <= MaxRecNo))

            FileSystem.FileGet(FileNo, tempRecord, RecNo)

            ' Only the first matching entry in scan order is used, so if the index held
            ' duplicates, a forward scan and a backward scan could return different splits.
            If Sage50FileLayout.ReadInt32(tempRecord, 0) = transactionNumber Then
                ' The Int32 at offset 4 is the split data record number.
                ' loadSingleRecordByDirectFileAccess can itself return Nothing if the row cannot
                ' be read or is discarded by the parser.
                od = loadSingleRecordByDirectFileAccess(Sage50FileLayout.ReadInt32(tempRecord, 4))

                Found = True

            End If

            If SearchForwards Then
                RecNo = RecNo + 1
            Else
                RecNo = RecNo - 1
            End If
        Loop
        FileSystem.FileClose(FileNo)

        Return od
    End Function

    ''' <summary>
    ''' Returns the cached split keyed by its record number in the data file, and raises
    ''' RecordFormatException for an unknown number. forceReload rebuilds the whole cache first,
    ''' which replaces every cached object.
    ''' </summary>
    Friend Shared Function getSplitDataByRecordNumber(recordNumber As Integer, Optional forceReload As Boolean = False) As SplitData
        If Not splitsLoaded Or forceReload Then loadSplits(Nothing)
        Try
            Return splitsRecNumLookup.Item(recordNumber)
        Catch ex As System.Collections.Generic.KeyNotFoundException
            Throw New RecordExceptions.RecordFormatException(StringTable.GetString(-54026067) & recordNumber & StringTable.GetString(-54300677))
        End Try
    End Function

    ''' <summary>
    ''' Picks a scan direction by comparing the target with half the transaction number in the last
    ''' whole index record. Example: last entry 1000 and target 700 gives Floor(1000/2)=500 &lt;
    ''' 700, so the scan runs backwards. Target 300 gives 500 &lt; 300, which is False, so the scan
    ''' runs forwards. maxRecNo returns the count of whole records: a 1000-byte file with 8-byte
    ''' records gives 125, and a trailing partial record is ignored.
    ''' </summary>
    Private Shared Sub SearchFromStartOrEnd(fileToSearch As String, recLen As Integer, transactionNumber As Integer,
                                            ByRef searchForwards As Boolean, ByRef maxRecNo As Integer)
        searchForwards = True

        Dim testRecord As Byte() = New Byte(recLen - 1) {}
        Dim fi As System.IO.FileInfo = New System.IO.FileInfo(fileToSearch)
        Dim size As Long = fi.Length
        ' Math.Floor returns a Double, which is converted to the ByRef Integer when assigned.
        maxRecNo = Math.Floor(size / recLen)

        Dim FileNo As Integer
        FileNo = FileSystem.FreeFile()
        FileSystem.FileOpen(FileNo, fileToSearch, OpenMode.Random, OpenAccess.Read, , recLen)
        ' Only the last whole record is read, and only its Int32 at offset 0 is used to choose the
        ' direction.
        FileSystem.FileGet(FileNo, testRecord, maxRecNo)

        Dim lastTransNumberInFile As Integer = Sage50FileLayout.ReadInt32(testRecord, 0)
        FileSystem.FileClose(FileNo)

        If Math.Floor(lastTransNumberInFile / 2) < transactionNumber Then
            searchForwards = False
        End If
    End Sub
    ''' <summary>
    ''' True when the split's numeric type is in customerTransactionTypes.
    ''' </summary>
    Friend Function isCustomerTransaction() As Boolean
        Return customerTransactionTypes.Contains(typeAsSdoInteger)
    End Function

    ''' <summary>
    ''' True when the split's numeric type is in supplierTransactionTypes.
    ''' </summary>
    Friend Function isSupplierTransaction() As Boolean
        Return supplierTransactionTypes.Contains(typeAsSdoInteger)
    End Function

    ''' <summary>
    ''' Collects a header's splits by following NEXT_SPLIT links through the record-number
    ''' dictionary, starting at firstSplit. A link of 0 ends the chain, and a firstSplit of 0 gives
    ''' an empty list. Example: firstSplit 12 with NEXT_SPLIT 13, and split 13 with NEXT_SPLIT 0,
    ''' gives splits 12 and 13 in that order.
    ''' </summary>
    Friend Shared Function getSplitsForHeader(firstSplit As Integer, Optional logNotFoundErrors As Boolean = True) As List(Of SplitData)
        Dim splitDataForHeader As New List(Of SplitData)
        If Not splitsLoaded Then loadSplits(Nothing)
        Dim nextRecNoToProcess As Integer = firstSplit
        Do While nextRecNoToProcess <> 0
            Dim thisSplit As SplitData
            Try
                thisSplit = splitsRecNumLookup.Item(nextRecNoToProcess)
                splitDataForHeader.Add(thisSplit)
                nextRecNoToProcess = thisSplit.NEXT_SPLIT
            Catch ex As System.Collections.Generic.KeyNotFoundException
                ' A link to a record missing from the cache stops the walk and returns the splits
                ' gathered so far. The error is logged only when logNotFoundErrors is True.
                If logNotFoundErrors Then EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54385806) & nextRecNoToProcess & StringTable.GetString(-54414167), 29004, 0, 0)
                Exit Do
            End Try
        Loop
        Return splitDataForHeader
    End Function

    ''' <summary>
    ''' Walks the same chain as getSplitsForHeader but reads each split straight from the data file,
    ''' so it sees current file contents and leaves the cache untouched. The walk ends on a link of
    ''' 0 or less, or when getSplitDataFromDtaRecord returns Nothing for a discarded row.
    ''' </summary>
    Friend Shared Function getSplitsForHeaderDirect(firstSplit As Integer, Optional logNotFoundErrors As Boolean = True) As List(Of SplitData)
        Dim splitDataForHeader As New List(Of SplitData)
        ' The product code selects the version-specific parser used inside
        ' getSplitDataFromDtaRecord.
        Dim sage50_version As Integer = SageAccountsSession.GetProductCode()
        Dim filePath As String = RecordFile.GetDataDirectory()
        Dim thisSplit As SplitData
        Dim nextRecNoToProcess As Integer = firstSplit

        Dim splitRecordLength As Integer = Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.SPLIT)
        Dim splitRecord(splitRecordLength - 1) As Byte

        ' FileShare.Read lets other readers open the file while this stream is open, and refuses
        ' anyone opening it for writing during that time.
        Using reader As New System.IO.FileStream(filePath & StringTable.GetString(-54358238), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Do While nextRecNoToProcess > 0
                ' Record n starts at (n-1) times the record length: record 3 with 200-byte records
                ' starts at byte 400.
                Dim startPos As Integer = (nextRecNoToProcess - 1) * splitRecordLength
                reader.Seek(startPos, IO.SeekOrigin.Begin)
                reader.Read(splitRecord, 0, splitRecord.Length)
                ' The record number passed here becomes the split's recordNumber, so it matches
                ' the key the cache would use for the same row.
                thisSplit = getSplitDataFromDtaRecord(sage50_version, splitRecord, Nothing, nextRecNoToProcess, False)
                If thisSplit IsNot Nothing Then
                    splitDataForHeader.Add(thisSplit)
                    nextRecNoToProcess = thisSplit.NEXT_SPLIT
                Else
                    Exit Do
                End If
            Loop
        End Using
        Return splitDataForHeader
    End Function

    ''' <summary>
    ''' Returns the splits posted to one nominal account. It walks either the account's NEXT_NOMINAL
    ''' chain or, for special accounts, consecutive record numbers, and filters by the optional
    ''' arguments. With no theReportFilter, every visited split is added, because addThisSplit
    ''' starts True and the tests below can only set it, never clear it. With a filter, a split must
    ''' pass the deletion, date, department, project and locked cost-code checks. It must then match
    ''' the account kind's type rules or carry the same NOMINAL_CODE.
    ''' </summary>
    Friend Shared Function getSplitsForNominalAccount(nc As NominalFunctions.NominalCode,
                                                      Optional includeDeletedTransactions As Boolean = False,
                                                      Optional departmentId As Integer = -1,
                                                      Optional projectsIncludedInReport As List(Of ProjectFunctions.Project) = Nothing,
                                                      Optional theReportFilter As SettingsBag = Nothing) _
        As List(Of SplitData)

        ' Project ids are gathered once so each split's projectId can be tested with a simple
        ' Contains.
        Dim projectIdsIncludedInReport As New List(Of Integer)
        If projectsIncludedInReport IsNot Nothing Then
            For Each rpi In projectsIncludedInReport
                projectIdsIncludedInReport.Add(rpi.ProjectID)
            Next
        End If
        Dim nominalCodesSplits As New List(Of SplitData)
        If Not splitsLoaded Then loadSplits(Nothing)
        ' The first split number comes from the nominal code object, and 0 means the loop is
        ' skipped and an empty list returned.
        Dim nextSplit As Integer = nc.getFirstSplitForNominal()
        Dim thisSplit As SplitData
        Do While nextSplit <> 0
            Dim addThisSplit As Boolean
            Try
                thisSplit = splitsRecNumLookup.Item(nextSplit)
                addThisSplit = False
                If theReportFilter Is Nothing Then
                    addThisSplit = True
                End If
                ' A DELETED_FLAG other than 0 passes only when includeDeletedTransactions is True.
                If includeDeletedTransactions Or thisSplit.DELETED_FLAG = 0 Then
                    ' The date range is inclusive at both ends, from the filter's GetCreatedAt
                    ' value to its GetUpdatedAt value.
                    If theReportFilter Is Nothing OrElse
                        ((thisSplit.transactionDate >= theReportFilter.GetCreatedAt()) And
                        (thisSplit.transactionDate <= theReportFilter.GetUpdatedAt())) Then
                        ' A departmentId of -1 turns the department test off.
                        If departmentId = -1 OrElse thisSplit.departmentCode = departmentId Then
                            ' When projects are supplied, splits whose type is in
                            ' journalTransactionTypeList get their project and cost code derived
                            ' from extraRef, once. All other types are marked as set, so their
                            ' loaded projectId is used as it stands. These changes stay on the
                            ' shared cached split after this call.
                            If (projectsIncludedInReport IsNot Nothing) Then
                                If journalTransactionTypeList.Contains(thisSplit.typeAsSdoInteger) Then
                                    If Not thisSplit.projectAndCostCodeSet Then
                                        thisSplit.setProjectAndCostCodeForJournal(projectsIncludedInReport)
                                    End If
                                Else
                                    thisSplit.projectAndCostCodeSet = True
                                End If
                            End If
                            ' With projects supplied, a split passes only if its project was
                            ' resolved and its projectId is in the report. A journal whose
                            ' extraRef matched no project stays unresolved and fails here. The
                            ' block also requires a filter, so without one none of the
                            ' account-kind rules run.
                            If ((thisSplit.projectAndCostCodeSet And projectIdsIncludedInReport.Contains(thisSplit.projectId)) Or
                                (projectsIncludedInReport Is Nothing)) AndAlso (theReportFilter IsNot Nothing) Then
                                ' When the filter is locked, the split's costCodeId, converted to
                                ' a string, must be in GetLockedItems: costCodeId 7 needs "7" in
                                ' that list.
                                If (Not theReportFilter.GetLocked()) OrElse (
                                    theReportFilter.GetLockedItems().Contains(CStr(thisSplit.costCodeId))) Then
                                    ' Only the first matching account kind is tested, in the order
                                    ' shown. Each kind adds the split when its type is in that
                                    ' kind's list. Bank accounts also need the header's BANK_CODE
                                    ' to equal this account's reference, and the two tax kinds
                                    ' also need a taxAmount above 0.
                                    If nc.isDebtorsControlAccount Then
                                        If debtorsControlTransactionTypeList.Contains(thisSplit.typeAsSdoInteger) Then
                                            addThisSplit = True
                                        End If
                                    ElseIf nc.isBankAccount Then
                                        ' AndAlso skips the header lookup unless the type test
                                        ' passes, so headers are fetched only for bank-type
                                        ' splits.
                                        If bankAccountTransactionTypeList.Contains(thisSplit.typeAsSdoInteger) AndAlso
                                            HeaderData.getHeaderDataByRecordNumber(thisSplit.HEADER_NUMBER, False).BANK_CODE = nc.ACCOUNT_REF Then
                                            addThisSplit = True
                                        End If
                                    ElseIf nc.isCreditorsControlAccount Then
                                        If creditorsControlTransactionTypeList.Contains(thisSplit.typeAsSdoInteger) Then
                                            addThisSplit = True
                                        End If
                                    ElseIf nc.isSalesTaxControlAccount Then
                                        If salesTaxControlTransactionTypeList.Contains(thisSplit.typeAsSdoInteger) And
                                            thisSplit.taxAmount > 0 Then
                                            addThisSplit = True
                                        End If
                                    ElseIf nc.isPurchaseTaxControlAccount Then
                                        If purchaseTaxControlTransactionTypeList.Contains(thisSplit.typeAsSdoInteger) And
                                            thisSplit.taxAmount > 0 Then
                                            addThisSplit = True
                                        End If
                                    End If
                                    ' A split posted directly to this nominal code is added even
                                    ' when the account-kind rules above did not add it.
                                    If thisSplit.NOMINAL_CODE = nc.ACCOUNT_REF Then
                                        addThisSplit = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                If addThisSplit Then
                    nominalCodesSplits.Add(thisSplit)
                End If

                ' Special accounts are walked by consecutive record numbers from the first split,
                ' stopping at the first number missing from the cache: a first split of 10 visits
                ' 10, 11, 12 and so on until a gap. Other accounts follow NEXT_NOMINAL until it is
                ' 0.
                If nc.isSpecialAccount() Then
                    nextSplit = nextSplit + 1
                    If Not splitsRecNumLookup.ContainsKey(nextSplit) Then
                        Exit Do
                    End If
                Else
                    nextSplit = thisSplit.NEXT_NOMINAL
                End If
            Catch ex As System.Collections.Generic.KeyNotFoundException
                ' A link to a record not in the cache is logged and ends the walk, returning what
                ' was gathered.
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54385806) & nextSplit & StringTable.GetString(-54414167), 0, 0, 0)
                Exit Do
            End Try
        Loop
        Return nominalCodesSplits
    End Function

    ''' <summary>
    ''' Derives project and cost code for a journal split from extraRef. An empty extraRef clears
    ''' the project fields and marks them set. Otherwise the first project whose Reference equals
    ''' extraRef is searched for a project transaction whose group and type pair fits this split and
    ''' whose amount, date, reference and batch reference match the split and its header. If no
    ''' project's Reference matches, nothing is set and projectAndCostCodeSet stays False, so a
    ''' later call tries again.
    ''' </summary>
    Private Sub setProjectAndCostCodeForJournal(projectsIncludedInReport As List(Of ProjectFunctions.Project))
        If Me.extraRef = String.Empty Then
            Me.projectRef = String.Empty
            Me.projectId = 0
            Me.costCodeId = 0
            Me.projectAndCostCodeSet = True
            Exit Sub
        End If

        For Each project In projectsIncludedInReport
            If Me.extraRef = project.Reference Then
                Dim ptCollectionForProject As List(Of ProjectTransaction) = project.getProjectTransactions(False, False)
                For Each pt In ptCollectionForProject
                    ' Group 19 pairs only with split type 16, and group 20 only with type 15;
                    ' other combinations are not compared.
                    If ((pt.GetTransactionGroup() = 19 And
                        Me.typeAsSdoInteger = 16) Or
                        (pt.GetTransactionGroup() = 20 And
                        Me.typeAsSdoInteger = 15)) Then
                        ' The header is fetched again for each candidate transaction, so that its
                        ' INV_REF and DETAILS can be compared with the transaction's reference and
                        ' batch reference.
                        Dim header As HeaderData = HeaderData.getHeaderDataByRecordNumber(Me.HEADER_NUMBER, False)
                        If (pt.GetAmount() = Me.netAmount) _
                            AndAlso (pt.transactionDate = Me.transactionDate) _
                            AndAlso (pt.GetReference() = header.INV_REF) _
                            AndAlso (pt.GetBatchReference() = header.DETAILS) Then
                            'if all of those attributes match of the transaction and the split then we can assume this is the split which posted to
                            'the project file and we can set the cost code from this
                            Me.projectRef = Me.extraRef
                            Me.projectId = project.ProjectID
                            Me.costCodeId = pt.CostCode
                            Me.projectAndCostCodeSet = True
                            Exit For
                        End If
                    End If
                Next
                ' Reached when no project transaction matched, in which case the project is still
                ' recorded, with cost code 0.
                If Not Me.projectAndCostCodeSet Then
                    'this should never happen
                    'but if it does then just set the project and zero cost code. The script will still work fine for the report but the split cost
                    'code may be inaccurate.
                    Me.projectRef = Me.extraRef
                    Me.projectId = project.ProjectID
                    Me.costCodeId = 0
                    Me.projectAndCostCodeSet = True
                End If
                ' Stops after the first project whose Reference matches extraRef, even if a later
                ' project has the same reference.
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reports whether the shared cache holds data, and becomes False after resetList.
    ''' </summary>
    Friend Shared Function isSplitListLoaded() As Boolean
        Return splitsLoaded
    End Function

    ''' <summary>
    ''' Replaces the whole cache under transactionLock, and a Nothing argument leaves the current
    ''' cache as it is. ToDictionary throws ArgumentException if two splits share a TRAN_NUMBER or a
    ''' recordNumber. Because resetList has already run, the cache is then left empty with
    ''' splitsLoaded False. newSplits must not be the list currently held, because resetList clears
    ''' that list in place before the assignment.
    ''' </summary>
    Friend Shared Sub setSplitData(newSplits As List(Of SplitData))
        If newSplits IsNot Nothing Then
            SyncLock (transactionLock)
                resetList()
                splits = newSplits
                splitsLookup = splits.ToDictionary(Function(x) x.TRAN_NUMBER)
                splitsRecNumLookup = splits.ToDictionary(Function(x) x.recordNumber)
                splitsLoaded = True
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Clear empties the old list and dictionaries in place, so a caller still holding the list
    ''' returned by getSplits sees it become empty. The fields are then set to Nothing and
    ''' splitsLoaded to False, so the next lookup reloads. This method takes no lock, and
    ''' setSplitData calls it from inside its lock.
    ''' </summary>
    Friend Shared Sub resetList()
        If splits IsNot Nothing Then
            splits.Clear()
        End If
        If splitsLookup IsNot Nothing Then
            splitsLookup.Clear()
        End If
        If splitsRecNumLookup IsNot Nothing Then
            splitsRecNumLookup.Clear()
        End If
        splits = Nothing
        splitsLookup = Nothing
        splitsRecNumLookup = Nothing
        splitsLoaded = False
    End Sub

    ''' <summary>
    ''' Held while setSplitData replaces the cache and while getSplits reads the list reference. The
    ''' dictionary lookups read without it.
    ''' </summary>
    Private Shared transactionLock As New Object
    Private Shared splitsLoaded As Boolean = False
    Private Shared splits As List(Of SplitData) = Nothing
    ''' <summary>
    ''' Keyed by TRAN_NUMBER, and used by getSplitDataByTransactionNumber.
    ''' </summary>
    Private Shared splitsLookup As Dictionary(Of Integer, SplitData) = Nothing
    ''' <summary>
    ''' Keyed by recordNumber, and used by every chain walk and by getSplitDataByRecordNumber.
    ''' </summary>
    Private Shared splitsRecNumLookup As Dictionary(Of Integer, SplitData) = Nothing

    ''' <summary>
    ''' Loads or reloads the cache when asked, then returns the shared list reference read under the
    ''' lock. The local variable shadows the shared field, so the field is reached as
    ''' SplitData.splits. The caller gets the cache's own list, which resetList clears on the next
    ''' reload.
    ''' </summary>
    Friend Shared Function getSplits(mode As ConnectionMode, forceReload As Boolean) As List(Of SplitData)
        If forceReload Or Not splitsLoaded Then
            loadSplits(mode)
        End If
        Dim splits As List(Of SplitData)
        SyncLock (transactionLock)
            splits = SplitData.splits
        End SyncLock
        Return splits
    End Function

    ''' <summary>
    ''' Picks the loader. Unless a boolean setting is True, product codes 21 through 31 use the raw
    ''' file parser. Any other code, or that setting being True, falls through to the late-bound
    ''' session reader. Both paths end in setSplitData.
    ''' </summary>
    Private Shared Sub loadSplits(mode As ConnectionMode)
        If Settings.getBooleanValue(StringTable.GetString(-54304161)) = False Then
            Dim sageVersion As Integer = SageAccountsSession.GetProductCode()
            Select Case sageVersion
                Case 21 To 31
                    loadSplitDataByDirectFileAccess(sageVersion)
                    Exit Sub
            End Select
        End If

        Dim dr As Object
        Dim thisSplit As SplitData

        Dim foundSplits As New List(Of SplitData)
        ' The split record set is obtained by late binding from the session handle. The numeric
        ' property tested above zero before the loop is the same one read inside it as each
        ' split's recordNumber. The loop ends when a Boolean property read after each record
        ' returns False.
        dr = CallByName(SageAccountsSession.GetHandle(CBool(mode), False), StringTable.GetString(-54026099), CallType.Get, StringTable.GetString(-54385020))
        CallByName(dr, StringTable.GetString(-54326975), CallType.Method)
        If CallByName(dr, StringTable.GetString(-54326900), CallType.Get) > 0 Then
            Do
                thisSplit = New SplitData
                ' Each field is read in the same three late-bound steps: a property of the record
                ' object, an indexed lookup by a field-name string, then the value property of
                ' that result. Each C conversion throws if the value cannot be converted.
                thisSplit.amountPaid = CDec(CallByName(CallByName(CallByName(dr, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54442523)), StringTable.GetString(-54304304), CallType.Get))
                thisSplit.transactionDate = CDate(CallByName(CallByName(CallByName(dr, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54296764)), StringTable.GetString(-54304304), CallType.Get))
                thisSplit.DELETED_FLAG = CUShort(CallByName(CallByName(CallByName(dr, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54381066)), StringTable.GetString(-54304304), CallType.Get))
                thisSplit.details = CStr(CallByName(CallByName(CallByName(dr, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54296696)), StringTable.GetString(-54304304), CallType.Get))
                thisSplit.departmentCode = CUShort(CallByName(CallByName(CallByName(dr, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54341845)), StringTable.GetString(-54304304), CallType.Get))
                thisSplit.extraRef = CStr(CallByName(CallByName(CallByName(dr, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54417792)), StringTable.GetString(-54304304), CallType.Get))
                thisSplit.HEADER_NUMBER = CInt(CallByName(CallByName(CallByName(dr, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54353093)), StringTable.GetString(-54304304), CallType.Get))
                thisSplit.netAmount = CDec(CallByName(CallByName(CallByName(dr, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54327574)), StringTable.GetString(-54304304), CallType.Get))
                thisSplit.NEXT_NOMINAL = CInt(CallByName(CallByName(CallByName(dr, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54442921)), StringTable.GetString(-54304304), CallType.Get))
                thisSplit.NEXT_SPLIT = CInt(CallByName(CallByName(CallByName(dr, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54442824)), StringTable.GetString(-54304304), CallType.Get))
                thisSplit.NOMINAL_CODE = CStr(CallByName(CallByName(CallByName(dr, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54417761)), StringTable.GetString(-54304304), CallType.Get))
                thisSplit.PREV_NOMINAL = CInt(CallByName(CallByName(CallByName(dr, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54442851)), StringTable.GetString(-54304304), CallType.Get))
                thisSplit.PREV_SPLIT = CInt(CallByName(CallByName(CallByName(dr, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54442866)), StringTable.GetString(-54304304), CallType.Get))
                thisSplit.RECORD_MODIFY_DATE = CDate(CallByName(CallByName(CallByName(dr, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54277140)), StringTable.GetString(-54304304), CallType.Get))
                thisSplit.taxAmount = CDec(CallByName(CallByName(CallByName(dr, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54442959)), StringTable.GetString(-54304304), CallType.Get))
                thisSplit.taxCode = CUShort(CallByName(CallByName(CallByName(dr, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54304525)), StringTable.GetString(-54304304), CallType.Get))
                thisSplit.TRAN_NUMBER = CInt(CallByName(CallByName(CallByName(dr, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54442767)), StringTable.GetString(-54304304), CallType.Get))
                thisSplit.typeAsSdoInteger = CInt(CallByName(CallByName(CallByName(dr, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54353148)), StringTable.GetString(-54304304), CallType.Get))
                ' The numeric type is mapped to a label that supplies both the type text and
                ' typeName.
                Dim lbl As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(thisSplit.typeAsSdoInteger)
                thisSplit.type = lbl.type
                thisSplit.typeName = lbl.name
                thisSplit.recordNumber = CInt(CallByName(dr, StringTable.GetString(-54326900), CallType.Get))
                ' Project and cost code come from optional late-bound sub-objects, and when either
                ' is Nothing the matching id stays 0.
                Dim projX As Object = CallByName(dr, StringTable.GetString(-54300763), CallType.Get)
                If projX IsNot Nothing Then
                    thisSplit.projectId = CInt(CallByName(projX, StringTable.GetString(-54026106), CallType.Get))
                    projX = Nothing
                End If
                Dim ccX As Object = CallByName(dr, StringTable.GetString(-54352354), CallType.Get)
                If ccX IsNot Nothing Then
                    thisSplit.costCodeId = CInt(CallByName(ccX, StringTable.GetString(-54519883), CallType.Get))
                    ccX = Nothing
                End If

                ' Outstanding is net plus tax less paid: 100 net, 20 tax and 50 paid gives 70.
                ' Foreign net, tax and paid are not read on this path, so they stay 0 and
                ' foreignOutstandingAmount is 0.
                thisSplit.outstandingAmount = (thisSplit.netAmount + thisSplit.taxAmount) - thisSplit.amountPaid
                thisSplit.foreignOutstandingAmount = (thisSplit.foreignNetAmount + thisSplit.foreignTaxAmount) - thisSplit.foreignAmountPaid
                ' deriveFieldsForPi uses the amounts, type and date, so it must run after they are
                ' filled.
                thisSplit.deriveFieldsForPi()
                foundSplits.Add(thisSplit)
            Loop Until Not CallByName(dr, StringTable.GetString(-54326799), CallType.Get)
        End If
        setSplitData(foundSplits)
    End Sub

    ''' <summary>
    ''' Reads every split row through RecordFile.OpenRecords and parses each one with the
    ''' product-specific parser, logging at start, after reading and at the end. The 1-based
    ''' position in the returned list is used as the record number, so the list must hold the file's
    ''' rows in order from the first record. Rows that parse to Nothing are skipped, so the cache
    ''' has no key for those record numbers, and chain walks that reach them stop there.
    ''' </summary>
    Private Shared Sub loadSplitDataByDirectFileAccess(sageVersion As Integer)
        Dim foundSplits As New List(Of SplitData)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54025994), 29000, 29, 0)
        Dim splitDTARecords As List(Of Byte()) = RecordFile.OpenRecords(StringTable.GetString(-54358238), Sage50FileLayout.Sage50AccountsDtaFile.SPLIT, -1, -1)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54026028), 29001, 29, 0)
        Dim nc As String
        Dim thisSplitdataRow As Byte()
        Dim thisSplit As SplitData
        For r As Integer = 1 To splitDTARecords.Count
            thisSplitdataRow = splitDTARecords.Item(r - 1)
            nc = getNominalCodeFromDtaRecord(thisSplitdataRow)
            thisSplit = getSplitDataFromDtaRecord(sageVersion, thisSplitdataRow, Nothing, r, False)
            Try

                If thisSplit IsNot Nothing Then
                    foundSplits.Add(thisSplit)
                End If
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54018253) & thisSplit.recordNumber &
                                    StringTable.GetString(-54018293), 29003, 29, 0)
            End Try
        Next
        setSplitData(foundSplits)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54018180), 29002, 29, 0)
    End Sub

    ''' <summary>
    ''' Reads one split row by record number with LoadWithRetry and parses it. It returns Nothing
    ''' when the read does not give exactly one row or when getSplitDataFromDtaRecord discards the
    ''' row.
    ''' </summary>
    Friend Shared Function loadSingleRecordByDirectFileAccess(recordNumber As Integer) As SplitData
        Dim resultSplit As SplitData = Nothing
        Dim sageVersion As Integer = SageAccountsSession.GetProductCode()
        Dim filePath As String = RecordFile.GetDataDirectory()
        Dim dff As RecordFile = New RecordFile(filePath & DATA_FILE_NAME, Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.SPLIT))
        Dim splitRec As List(Of Byte()) = dff.LoadWithRetry(recordNumber, 1)
        If splitRec IsNot Nothing AndAlso splitRec.Count = 1 Then
            Dim row As Byte() = splitRec.First
            resultSplit = getSplitDataFromDtaRecord(sageVersion, row, Nothing, recordNumber, False)
        End If
        Return resultSplit
    End Function

    ''' <summary>
    ''' Reads the nominal code straight from the raw row: the code-page 1252 string read with
    ''' arguments 1 and 8, with surrounding white space trimmed. With no As clause, the return type
    ''' is Object.
    ''' </summary>
    Friend Shared Function getNominalCodeFromDtaRecord(splitDataRow As Byte())
        Dim strNomCode As String
        strNomCode = Sage50FileLayout.ReadCp1252String(splitDataRow, 1, 8).Trim
        Return strNomCode
    End Function

    ''' <summary>
    ''' Builds a split from one raw row using the parser for the product code, fills the derived
    ''' amounts and sets the record number. A row whose NOMINAL_CODE contains character 255 or
    ''' equals one fixed string is discarded and Nothing is returned, and callers skip the row or
    ''' stop their walk on that. The parameter list matches the delegate passed by
    ''' loadBatchFromSageFile.
    ''' </summary>
    Friend Shared Function getSplitDataFromDtaRecord(sageVersion As Integer, splitDataRow As Byte(), nomCode As Object, splitDataFileRecordNumber As Integer, isDataCacheLoad As Boolean) As SplitData
        Dim thisSplit As SplitData = Nothing
        Select Case sageVersion
            Case 21
                thisSplit = SageRecordParser3.ParseSplitData(splitDataRow)
            Case 22
                thisSplit = RecordParser.ParseSplitData(splitDataRow)
            Case 23
                thisSplit = SageRecordParser4.ParseSplitData(splitDataRow)
            Case 24
                thisSplit = RecordParsers.ParseSplitData(splitDataRow)
            Case 25
                thisSplit = SageRecordParser2.ParseSplit(splitDataRow)
            Case 26
                thisSplit = SageRecordReader.BuildSplitData(splitDataRow)
            Case 27
                thisSplit = SageRecordMapper.MapSplitData(splitDataRow)
            Case 28
                thisSplit = RecordMapper.ReadSplit(splitDataRow)
            Case 29
                thisSplit = RecordLoader.LoadSplitData(splitDataRow)
            Case 30
                thisSplit = SageRecordMapper2.ParseSplitData(splitDataRow)
            Case 31
                thisSplit = RecordParser2.ParseSplitData(splitDataRow)
        End Select
        ' Derivation runs before the nominal-code test, so even discarded rows are fully parsed
        ' first.
        thisSplit.deriveFieldsForPi()
        thisSplit.recordNumber = splitDataFileRecordNumber
        If thisSplit.NOMINAL_CODE.Contains(Chr(255)) Or
                    thisSplit.NOMINAL_CODE.Equals(StringTable.GetString(-54304482)) Then
            thisSplit = Nothing
        End If
        Return thisSplit
    End Function

    ''' <summary>
    ''' Fills the gross, signed and date-part fields from the loaded values. Credit types keep a
    ''' positive sign and every other type is negated. Example: net 100 and tax 20 on a non-credit
    ''' type give grossAmt 120 and signedGrossAmt -120, while on sdoSC or sdoSA they give +120.
    ''' </summary>
    Private Sub deriveFieldsForPi()
        Dim signToUse As Short = 0
        ' The integer type is cast to the enum so it can be compared with creditTransactionTypes.
        If creditTransactionTypes.Contains(CType(typeAsSdoInteger, TransactionFunctions.TransactionTypes)) Then
            signToUse = 1
        Else
            signToUse = -1
        End If

        foreignGrossAmt = foreignNetAmount + foreignTaxAmount
        grossAmt = netAmount + taxAmount

        Me.signedForeignNetAmt = (Me.foreignNetAmount * signToUse)
        Me.signedNetAmt = (Me.netAmount * signToUse)
        Me.signedForeignGrossAmt = (Me.foreignGrossAmt * signToUse)
        Me.signedGrossAmt = (Me.grossAmt * signToUse)

        ' The date parts of transactionDate are copied into Int16 fields.
        Me.TransactionDay = Me.transactionDate.Day
        Me.TransactionMonth = Me.transactionDate.Month
        Me.TransactionYear = Me.transactionDate.Year
    End Sub

    ''' <summary>
    ''' Patches selected fields of the existing raw row in place. It reads the row at
    ''' thisSplit.recordNumber, overwrites the link, usage, paid-amount and paid-flag fields and
    ''' byte 0, then writes the row back in Replace mode. All other bytes stay as read, and when the
    ''' row cannot be read nothing is written.
    ''' </summary>
    Friend Shared Function updateRecordByDirectFileAccess(thisSplit As SplitData) As Boolean
        Dim updated As Boolean = True
        Dim sageVersion As Integer = SageAccountsSession.GetProductCode()
        Dim filePath As String = RecordFile.GetDataDirectory()
        Dim field As Integer
        Dim dff As RecordFile = New RecordFile(filePath & DATA_FILE_NAME, Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.SPLIT))
        Dim splitRec As List(Of Byte()) = dff.LoadWithRetry(thisSplit.recordNumber, 1)
        If splitRec IsNot Nothing AndAlso splitRec.Count = 1 Then
            Dim row As Byte() = splitRec.First
            ' Each helper result is passed as the third argument of the write call. Each field
            ' name is the same one the late-bound reader and writer use for that property.
            field = Sage50FileLayout.GetFieldSize(StringTable.GetString(-54385020), StringTable.GetString(-54442921))
            Sage50FileLayout.WriteInt32(row, thisSplit.NEXT_NOMINAL, field)

            field = Sage50FileLayout.GetFieldSize(StringTable.GetString(-54385020), StringTable.GetString(-54442824))
            Sage50FileLayout.WriteInt32(row, thisSplit.NEXT_SPLIT, field)

            field = Sage50FileLayout.GetFieldSize(StringTable.GetString(-54385020), StringTable.GetString(-54442851))
            Sage50FileLayout.WriteInt32(row, thisSplit.PREV_NOMINAL, field)

            field = Sage50FileLayout.GetFieldSize(StringTable.GetString(-54385020), StringTable.GetString(-54442866))
            Sage50FileLayout.WriteInt32(row, thisSplit.PREV_SPLIT, field)

            field = Sage50FileLayout.GetFieldSize(StringTable.GetString(-54385020), StringTable.GetString(-54442894))
            Sage50FileLayout.WriteInt32(row, thisSplit.FIRST_USAGE, field)

            field = Sage50FileLayout.GetFieldSize(StringTable.GetString(-54385020), StringTable.GetString(-54442908))
            Sage50FileLayout.WriteInt32(row, thisSplit.LAST_USAGE, field)

            field = Sage50FileLayout.GetFieldSize(StringTable.GetString(-54385020), StringTable.GetString(-54442837))
            Sage50FileLayout.WriteInt32(row, thisSplit.NO_OF_USAGE, field)

            field = Sage50FileLayout.GetFieldSize(StringTable.GetString(-54385020), StringTable.GetString(-54442523))
            ' Decimal amounts are stored as Double, so they go through CDbl before writing.
            Sage50FileLayout.WriteDouble(row, CDbl(thisSplit.amountPaid), field)

            field = Sage50FileLayout.GetFieldSize(StringTable.GetString(-54385020), StringTable.GetString(-54442537))
            Sage50FileLayout.WriteDouble(row, CDbl(thisSplit.foreignAmountPaid), field)

            field = Sage50FileLayout.GetFieldSize(StringTable.GetString(-54385020), StringTable.GetString(-54442608))
            Sage50FileLayout.WriteUInt16(row, thisSplit.PAID_FLAG, field)

            ' typeAsSdoInteger is written into byte 0. Assigning an Integer to a Byte throws
            ' OverflowException for values outside 0 to 255.
            row(0) = thisSplit.typeAsSdoInteger

            ' The loaded flag on this RecordFile is cleared before WriteRecord is called.
            dff._isLoaded = False
            dff.WriteRecord(row, thisSplit.recordNumber, RecordFile.DataFileWriteMode.Replace)
        End If
        Return updated
    End Function

    ''' <summary>
    ''' The record number is returned as the code, converted to a String.
    ''' </summary>
    Public Overrides Function toCode() As String
        Return recordNumber
    End Function


    Public Property splitId() As String = Nothing
    Private _nominalCodeAsInteger As Integer

    ''' <summary>
    ''' Relate deliveries for Supplier Returns grids
    ''' </summary>
    Public Property relatedDeliveries() As List(Of RelatedDelivery) = Nothing
    ''' <summary>
    ''' No index file exists for this data, so the Nothing name and type -1 are what LoadBatch
    ''' receives. DATA_FILE_NAME uses the same string as the direct readers above.
    ''' </summary>
    Friend Shared Property INDEX_FILE_NAME As String = Nothing
    Friend Shared Property INDEX_FILE_TYPE As Integer = -1 'no index file for this data file
    Friend Shared DATA_FILE_NAME As String = StringTable.GetString(-54358238)
    Friend Shared Property DATA_FILE_TYPE As Integer = 76
    ''' <summary>
    ''' Types for which setProjectAndCostCodeForJournal derives project and cost code.
    ''' </summary>
    Private Shared journalTransactionTypeList As New List(Of Integer)({15, 16})
    ''' <summary>
    ''' Type lists used per account kind by getSplitsForNominalAccount. A type can sit in more than
    ''' one list: 3 is in both the debtors and bank lists, and 8, 9 and 25 are in both the bank and
    ''' creditors lists.
    ''' </summary>
    Private Shared debtorsControlTransactionTypeList As New List(Of Integer)({1, 2,
                                                                             3, 5,
                                                                             4})
    Private Shared bankAccountTransactionTypeList As New List(Of Integer)({3, 8,
                                                                           11, 9,
                                                                           17, 24,
                                                                           13, 25})
    Private Shared creditorsControlTransactionTypeList As New List(Of Integer)({6, 8,
                                                                                9, 7,
                                                                                10, 25})
    Private Shared salesTaxControlTransactionTypeList As New List(Of Integer)({1, 14,
                                                                               18})
    Private Shared purchaseTaxControlTransactionTypeList As New List(Of Integer)({6, 7,
                                                                                  11, 13,
                                                                                  17})
    ''' <summary>
    ''' Only these two enum values give deriveFieldsForPi a positive sign.
    ''' </summary>
    Friend Shared ReadOnly creditTransactionTypes As New List(Of TransactionFunctions.TransactionTypes)(
        {TransactionFunctions.TransactionTypes.sdoSC, TransactionFunctions.TransactionTypes.sdoSA})
    ''' <summary>
    ''' Holds the debtors list values plus 24, while supplierTransactionTypes holds the same values
    ''' as the creditors list.
    ''' </summary>
    Friend Shared customerTransactionTypes As New List(Of Integer)({1, 2,
                                                                    3, 5,
                                                                    4, 24})
    Friend Shared supplierTransactionTypes As New List(Of Integer)({6, 7,
                                                                    8, 9,
                                                                    10, 25})
    Friend Shared bankTransactionTypes As New List(Of Integer)({11, 12, 13,
                                                                14, 17, 18})

    ''' <summary>
    ''' Leaves every field at its default, and the loaders then fill the fields one by one.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Builds a split in memory from a nominal code and net amount. With hasTax, taxCode is 1 and
    ''' taxAmount is 0.2 times net, so 100 gives 20; without it, both are 0. Only nominalCode is set
    ''' here, not NOMINAL_CODE, and recordNumber stays 0.
    ''' </summary>
    Public Sub New(nominalCode As String, hasTax As Boolean, netAmount As Decimal)
        Me.nominalCode = nominalCode
        Me.taxCode = IIf(hasTax, 1, 0)
        Me.departmentCode = 0
        Me.netAmount = netAmount
        ' IIf evaluates both branches and returns Object, which is converted to Decimal on
        ' assignment.
        Me.taxAmount = IIf(hasTax, 0.2 * netAmount, 0)
    End Sub


#Region "Database fields"

    Public Property type() As String
    Public Property typeAsSdoInteger() As Integer
    Public Property typeName() As String
    Public Property ACCOUNT_REF() As String
    Public Property nominalCode() As String
    Friend Property invoiceNominalCodeToMatch() As String

    Friend Property invoiceSplitRecordNumber() As Integer
    Public Property taxCode() As UInt16
    Public Property foreignNetAmount() As Decimal
    Public Property foreignTaxAmount() As Decimal
    Public Property foreignAmountPaid() As Decimal
    Public Property netAmount() As Decimal
    Public Property taxAmount() As Decimal
    Public Property amountPaid() As Decimal


    Public Property transactionDate() As Date
    Public Property details() As String
    Public Property departmentCode() As UInt16
    Public Property TRAN_NUMBER() As Integer
    Friend Overrides Function getRecordNumber() As Integer
        Return recordNumber
    End Function
    ''' <summary>
    ''' Parses NOMINAL_CODE once and keeps the number, so "4000" gives 4000. A non-numeric code, or
    ''' one that parses to 0, leaves the stored value at 0, so parsing repeats on every read. A
    ''' stored non-zero value is not refreshed if NOMINAL_CODE changes later.
    ''' </summary>
    Public ReadOnly Property NOMINAL_CODE_AS_INTEGER() As Integer
        Get
            If _nominalCodeAsInteger = 0 Then
                Integer.TryParse(NOMINAL_CODE, _nominalCodeAsInteger)

            End If
            Return _nominalCodeAsInteger
        End Get

    End Property

#End Region
#Region "data file fields"
    ''' <summary>
    ''' Fields carried by the raw records. NEXT_SPLIT and PREV_SPLIT link a header's splits,
    ''' NEXT_NOMINAL and PREV_NOMINAL link the splits of one nominal code, and the walks above treat
    ''' a link of 0 as the end.
    ''' </summary>
    Public Property DELETED_FLAG As UInt16
    Public Property HEADER_NUMBER As Integer
    Public Property NEXT_NOMINAL As Integer
    Public Property NEXT_SPLIT As Integer
    Public Property NOMINAL_CODE As String
    Public Property PREV_NOMINAL As Integer
    Public Property PREV_SPLIT As Integer
    Public Property RECORD_MODIFY_DATE As Date
    Public Property BANK_FLAG As UInt16
    Public Property DEPOSIT_DATE As Date
    Public Property DEPOSIT_FLAG As UInt16
    Public Property DISPUTE_TYPE As UInt16
    Public Property GASDS_CLAIM_SUBMITTED As UInt16
    Public Property GIFT_AID As UInt16
    Public Property HAS_EXTERNAL_LINK As UInt16
    Public Property PAID_FLAG As UInt16
    Public Property POSTED_DATE As Date
    Friend Property PROJECT_ID As UInt16
    Public Property STATUS As UInt16
    Public Property SMALL_DONATION As UInt16
    Public Property UNIQUE_REF As Integer
    Public Property USER_NAME As String
    ''' <summary>
    ''' When True, the late-bound update also writes the three VAT fields; otherwise their stored
    ''' values are left alone.
    ''' </summary>
    Friend Property vatDetailsSet As Boolean = False
    Friend Property VAT_FLAG As UInt16
    Friend Property VAT_RECONCILED_DATE As UInt16
    Friend Property VAT_RETURN_ID As Integer
    ''' <summary>
    ''' When True, the late-bound update also writes the three usage fields; otherwise their stored
    ''' values are left alone.
    ''' </summary>
    Friend Property usageFieldsSet As Boolean = False
    Friend Property FIRST_USAGE As Integer
    Friend Property LAST_USAGE As Integer
    Friend Property NO_OF_USAGE As Integer


#End Region
#Region "fields stored in SQL data layer"
    Public Property projectRef() As String
    Public Property costCodeRef() As String
    Public Property fundNumber() As Integer
    Public Property extraRef() As String
    Public Property projectId() As Integer
    Public Property costCodeId() As Integer
    ''' <summary>
    ''' Once True, getSplitsForNominalAccount skips the journal derivation and uses projectId and
    ''' costCodeId as they stand.
    ''' </summary>
    Friend Property projectAndCostCodeSet As Boolean = False
    Public Property outstandingAmount() As Decimal
    Public Property foreignOutstandingAmount() As Decimal
    Public Property netAmountDebit() As Decimal
    Public Property netAmountCredit() As Decimal
    Public Property projectOnlyTransactionType() As String
    Public Property poId() As Integer
    Public Property poItemId() As Integer
    Public Property qtyInvoiced() As Decimal
    ''' <summary>
    ''' The 1-based position in the data file, and the key of splitsRecNumLookup.
    ''' </summary>
    Public Property recordNumber() As Integer
#End Region

#Region "Fields for GDPdU"
    Public Property foreignGrossAmt() As Decimal
    Public Property grossAmt() As Decimal
    Public Property signedForeignNetAmt() As Decimal
    Public Property signedNetAmt() As Decimal
    Public Property signedForeignGrossAmt() As Decimal
    Public Property signedGrossAmt() As Decimal
    Public Property TransactionDay() As Int16
    Public Property TransactionMonth() As Int16
    Public Property TransactionYear() As Int16

    ''' <summary>
    ''' Copies most fields into a new split. Fields not assigned here, among them typeAsSdoInteger,
    ''' typeName, TRAN_NUMBER, NEXT_NOMINAL, PREV_NOMINAL, projectId, costCodeId and signedNetAmt,
    ''' keep their defaults in the copy.
    ''' </summary>
    Friend Function clone() As SplitData
        Dim newSplit As New SplitData
        newSplit.type = Me.type
        newSplit.nominalCode = Me.nominalCode
        newSplit.taxCode = Me.taxCode
        newSplit.foreignNetAmount = Me.foreignNetAmount
        newSplit.foreignTaxAmount = Me.foreignTaxAmount
        newSplit.foreignAmountPaid = Me.foreignAmountPaid
        newSplit.netAmount = Me.netAmount
        newSplit.taxAmount = Me.taxAmount
        newSplit.amountPaid = Me.amountPaid
        newSplit.transactionDate = Me.transactionDate
        newSplit.details = Me.details
        newSplit.departmentCode = Me.departmentCode

        newSplit.projectRef = Me.projectRef
        newSplit.costCodeRef = Me.costCodeRef
        newSplit.fundNumber = Me.fundNumber
        newSplit.extraRef = Me.extraRef
        newSplit.outstandingAmount = Me.outstandingAmount
        newSplit.foreignOutstandingAmount = Me.foreignOutstandingAmount
        newSplit.projectOnlyTransactionType = Me.projectOnlyTransactionType
        newSplit.recordNumber = Me.recordNumber

        newSplit.DELETED_FLAG = Me.DELETED_FLAG
        newSplit.HEADER_NUMBER = Me.HEADER_NUMBER
        newSplit.NEXT_SPLIT = Me.NEXT_SPLIT
        newSplit.NOMINAL_CODE = Me.NOMINAL_CODE
        newSplit.PREV_SPLIT = Me.PREV_SPLIT
        newSplit.RECORD_MODIFY_DATE = Me.RECORD_MODIFY_DATE

        newSplit.foreignGrossAmt = Me.foreignGrossAmt
        newSplit.grossAmt = Me.grossAmt
        newSplit.signedForeignNetAmt = Me.signedForeignNetAmt
        newSplit.signedForeignGrossAmt = Me.signedForeignGrossAmt
        newSplit.signedGrossAmt = Me.signedGrossAmt
        newSplit.TransactionDay = Me.TransactionDay
        newSplit.TransactionMonth = Me.TransactionMonth
        newSplit.TransactionYear = Me.TransactionYear
        newSplit.invoiceNominalCodeToMatch = Me.invoiceNominalCodeToMatch
        Return newSplit
    End Function
#End Region

#Region "support for matching"
    ''' <summary>
    ''' Running totals for matching during one import, starting at 0; nothing in this class changes
    ''' them.
    ''' </summary>
    Friend Property allocatedAlreadyForThisImport As Decimal = 0
    Friend Property foreignAllocatedAlreadyForThisImport As Decimal = 0
#End Region

    ''' <summary>
    ''' Loads a batch starting at the given record number through the shared base loader. It passes
    ''' no index file and hands over the two raw-row readers as delegates.
    ''' </summary>
    Friend Shared Function loadBatchFromSageFile(nextRecordNumberToLoad As Integer) As SageDataBatch
        Return SageDataObject.LoadBatch(nextRecordNumberToLoad, INDEX_FILE_NAME, INDEX_FILE_TYPE, DATA_FILE_NAME, DATA_FILE_TYPE,
                              Nothing, Nothing, AddressOf getNominalCodeFromDtaRecord, AddressOf getSplitDataFromDtaRecord)
    End Function

    ''' <summary>
    ''' Writes this split back through the late-bound session. It opens the split record set on a
    ''' handle, then runs two record-number checks that must both return True before any value is
    ''' assigned, then hands over to updateSplitDataRecordValues. Each failed check throws
    ''' InvalidRecordException naming the record number.
    ''' </summary>
    Friend Sub update()
        Dim dff As Object = CallByName(SageAccountsSession.GetHandle(False, False), StringTable.GetString(-54018220), CallType.Get, StringTable.GetString(-54385020))
        If Not CallByName(dff, StringTable.GetString(-54276976), CallType.Get, recordNumber) Then Throw New InvalidRecordException(StringTable.GetString(-54018152) & recordNumber & StringTable.GetString(-54419078))
        If Not CallByName(dff, StringTable.GetString(-54418699), CallType.Get, recordNumber) Then Throw New InvalidRecordException(StringTable.GetString(-54018239) & recordNumber & StringTable.GetString(-54419144))

        updateSplitDataRecordValues(dff)

    End Sub

    ''' <summary>
    ''' Assigns every written field with the same three late-bound steps used for reading, using
    ''' CallType.Let on the value property. The VAT and usage fields are written only when their
    ''' flags are set. A final call with recordNumber must return True; otherwise
    ''' InvalidRecordException is thrown, after all the assignments above have been made.
    ''' </summary>
    Private Sub updateSplitDataRecordValues(ByRef splitDataToUpdate As Object)

        CallByName(CallByName(CallByName(splitDataToUpdate, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54442523)), StringTable.GetString(-54304304), CallType.Let, amountPaid)
        CallByName(CallByName(CallByName(splitDataToUpdate, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54296764)), StringTable.GetString(-54304304), CallType.Let, transactionDate)
        CallByName(CallByName(CallByName(splitDataToUpdate, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54381066)), StringTable.GetString(-54304304), CallType.Let, DELETED_FLAG)
        CallByName(CallByName(CallByName(splitDataToUpdate, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54296696)), StringTable.GetString(-54304304), CallType.Let, details)
        CallByName(CallByName(CallByName(splitDataToUpdate, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54442537)), StringTable.GetString(-54304304), CallType.Let, foreignAmountPaid)
        CallByName(CallByName(CallByName(splitDataToUpdate, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54353093)), StringTable.GetString(-54304304), CallType.Let, HEADER_NUMBER)
        CallByName(CallByName(CallByName(splitDataToUpdate, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54417792)), StringTable.GetString(-54304304), CallType.Let, extraRef)
        CallByName(CallByName(CallByName(splitDataToUpdate, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54327574)), StringTable.GetString(-54304304), CallType.Let, netAmount)
        CallByName(CallByName(CallByName(splitDataToUpdate, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54442997)), StringTable.GetString(-54304304), CallType.Let, foreignNetAmount)
        CallByName(CallByName(CallByName(splitDataToUpdate, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54442824)), StringTable.GetString(-54304304), CallType.Let, NEXT_SPLIT)
        CallByName(CallByName(CallByName(splitDataToUpdate, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54417761)), StringTable.GetString(-54304304), CallType.Let, NOMINAL_CODE)
        CallByName(CallByName(CallByName(splitDataToUpdate, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54442866)), StringTable.GetString(-54304304), CallType.Let, PREV_SPLIT)
        CallByName(CallByName(CallByName(splitDataToUpdate, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54442959)), StringTable.GetString(-54304304), CallType.Let, taxAmount)
        CallByName(CallByName(CallByName(splitDataToUpdate, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54442976)), StringTable.GetString(-54304304), CallType.Let, foreignTaxAmount)
        CallByName(CallByName(CallByName(splitDataToUpdate, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54304525)), StringTable.GetString(-54304304), CallType.Let, taxCode)
        CallByName(CallByName(CallByName(splitDataToUpdate, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54442767)), StringTable.GetString(-54304304), CallType.Let, TRAN_NUMBER)
        CallByName(CallByName(CallByName(splitDataToUpdate, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54353148)), StringTable.GetString(-54304304), CallType.Let, typeAsSdoInteger)
        If vatDetailsSet Then
            CallByName(CallByName(CallByName(splitDataToUpdate, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54018061)), StringTable.GetString(-54304304), CallType.Let, VAT_FLAG)
            CallByName(CallByName(CallByName(splitDataToUpdate, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54018080)), StringTable.GetString(-54304304), CallType.Let, VAT_RECONCILED_DATE)
            CallByName(CallByName(CallByName(splitDataToUpdate, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54018102)), StringTable.GetString(-54304304), CallType.Let, VAT_RETURN_ID)
        End If
        If usageFieldsSet Then
            CallByName(CallByName(CallByName(splitDataToUpdate, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54442894)), StringTable.GetString(-54304304), CallType.Let, FIRST_USAGE)
            CallByName(CallByName(CallByName(splitDataToUpdate, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54442908)), StringTable.GetString(-54304304), CallType.Let, LAST_USAGE)
            CallByName(CallByName(CallByName(splitDataToUpdate, StringTable.GetString(-54304378), CallType.Get), StringTable.GetString(-54304267), CallType.Get, StringTable.GetString(-54442837)), StringTable.GetString(-54304304), CallType.Let, NO_OF_USAGE)
        End If
        If Not CallByName(splitDataToUpdate, StringTable.GetString(-54419126), CallType.Get, recordNumber) Then Throw New InvalidRecordException(StringTable.GetString(-54018498))
    End Sub

End Class
