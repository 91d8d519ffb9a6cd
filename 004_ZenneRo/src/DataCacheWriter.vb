' Pushes a batch of incoming records for one table into a local data cache, and optionally into
' two licensed external stores, by comparing them with the stored content hash kept for each
' record code. The constructor reads the licence flags and loads the stored code-to-hash map into
' coaNominalCodes. SyncFileData then drops unchanged records and sorts the rest into adds and
' updates, writing each group in chunks of up to 999 and removing every code it handles from
' coaNominalCodes. RemoveStaleRecords must run after the SyncFileData calls, because it deletes
' every code still left in that map. The add/update/delete codes are gathered in a RecordBatch
' that callers read through ExposeRecordBatch.
Imports AdvantageCommonCode
Imports Newtonsoft.Json

Friend NotInheritable Class DataCacheWriter

    Private _sageTable As String = Nothing
    Private _updateType As DataCacheUpdateType = DataCacheUpdateType.UPDATE
    ''' <summary>
    ''' Despite its name, this list holds the column names that generateHashForRecord does read and
    ''' put into each record's property dictionary; if it is Nothing, that dictionary is Nothing.
    ''' </summary>
    Private propertiesToIgnoreWhenHashing As List(Of String) = Nothing
    ''' <summary>
    ''' Maps record code to the stored hash for this table. It shrinks as records are matched or
    ''' processed, so once syncing ends it holds only codes that did not arrive, and
    ''' RemoveStaleRecords deletes those.
    ''' </summary>
    Private coaNominalCodes As Dictionary(Of String, UInt32) = Nothing
    Private isAuditTrailLicensed As Boolean = False
    Private isUnifiedAccessServicesLicensed As Boolean = False
    Private isUnifiedAccessOptionLicensed As Boolean = False
    Private isDatabaseRepopulation As Boolean = False
    ''' <summary>
    ''' A sample record kept so the delete calls in RemoveStaleRecords have an object of the table's
    ''' record type; only SyncFileData sets it.
    ''' </summary>
    Private firstRecord As SageDataObject = Nothing

    ''' <summary>
    ''' Created only when the unified access option is licensed, so every use of it has to sit
    ''' behind that flag.
    ''' </summary>
    Private pi As MySqlConduit.PiCrud = Nothing
    ''' <summary>
    ''' Built inside SyncFileData when the services licence is present and StartupCoordinator
    ''' reports the table, not in the constructor.
    ''' </summary>
    Private genericCrud As AnyBase.GenericCrud = Nothing

    ''' <summary>
    ''' Collects the codes that were added, updated and deleted in this run; callers read it through
    ''' ExposeRecordBatch.
    ''' </summary>
    Private recordBatch As RecordBatch = Nothing

    ''' <summary>
    ''' Setup order matters: the stored hash map must be loaded before any SyncFileData call, and on
    ''' a full load ExecuteStatement runs for the table before that map is read.
    ''' </summary>
    Friend Sub New(tableName As String, updateMode As DataCacheUpdateType)
        Me._sageTable = tableName
        Me._updateType = updateMode

        Me.propertiesToIgnoreWhenHashing = SageDataCache2.GetColumnNames(Me._sageTable)

        Try
            ' Each licence check has its own Try, so a failure while checking one operation leaves
            ' only that flag False and the other checks still run.
            Me.isAuditTrailLicensed = Licencing.Licence.getLicence() IsNot Nothing AndAlso Licencing.Licence.getLicence().isOperationLicensed(Licencing.Operation.getOperationById(Licencing.OperationId.AUDIT_TRAIL))
        Catch ex As FatalException

        End Try

        Try
            Me.isUnifiedAccessOptionLicensed = Licencing.Licence.getLicence() IsNot Nothing AndAlso Licencing.Licence.getLicence().isOperationLicensed(Licencing.Operation.getOperationById(Licencing.OperationId.UNIFIED_ACCESS))
        Catch ex As FatalException

        End Try

        Try
            Me.isUnifiedAccessServicesLicensed = Licencing.Licence.getLicence() IsNot Nothing AndAlso Licencing.Licence.getLicence().isOperationLicensed(Licencing.Operation.getOperationById(Licencing.OperationId.UNIFIED_ACCESS_SERVICES))
        Catch

        End Try

        Me.isDatabaseRepopulation = (Me._sageTable = GeneralFunctions.AddressesTable)

        If updateMode = DataCacheUpdateType.FULL_LOAD Then Globals.Database.ExecuteStatement(Me._sageTable)

        ' Fills coaNominalCodes with code-to-hash pairs for the table and update mode; the skip,
        ' update and stale-delete decisions all rest on this map.
        Me.coaNominalCodes = Globals.Database.GetUpdateValues(Me._sageTable, updateMode)

        Me.SetRecordBatch(New RecordBatch())

        ' The data cache store is set up from the DB_FILE setting before any insert, update or
        ' delete is sent to it.
        SQLighter.DataCacheCrud.setup(Settings.getValue(SettingKeys.DB_FILE))

        If Me.isUnifiedAccessOptionLicensed Then
            Me.pi = New MySqlConduit.PiCrud(Settings.getValue(SettingKeys.AB_SERVER), CInt(Settings.getValue(SettingKeys.AB_PORT)), Settings.getValue(SettingKeys.AB_DB))
        End If
    End Sub

    Protected Function GetRecordBatch() As RecordBatch
        Return Me.recordBatch
    End Function

    Protected Sub SetRecordBatch(value As RecordBatch)
        Me.recordBatch = value
    End Sub

    ''' <summary>
    ''' Gives Friend callers the batch that the protected accessor keeps, so they can see which
    ''' codes changed after a sync.
    ''' </summary>
    Friend Function ExposeRecordBatch() As RecordBatch
        Return Me.GetRecordBatch()
    End Function

    ''' <summary>
    ''' Consumes the passed list: records are removed from dataCacheFileData.data as they are
    ''' handled, so the caller's list is empty afterwards. Known codes whose JSON differs become
    ''' updates, unknown codes become adds, and each handled code leaves coaNominalCodes.
    ''' </summary>
    Friend Sub SyncFileData(dataCacheFileData As DataCacheClasses.SageDataCacheFileData)
        If dataCacheFileData.data.hasItems() Then
            Me.getFirstRecord(dataCacheFileData)
            Dim sageTableToDelete, code As String
            Dim recordsToAdd As New List(Of SageDataObject)
            Dim recordsToUpdate As New List(Of SageDataObject)
            Dim allCoaNominalCodesForTable As Dictionary(Of String, String)
            Dim oldCode As String
            Dim updatedRecords As New Dictionary(Of String, SQLighter.DataCacheCrud.SageDataObjectJsonStringWithHash)

            Dim updatedRecordsWithHash As New Dictionary(Of String, SQLighter.DataCacheCrud.SageDataObjectJsonStringWithHash)

            Dim updatedRecordsOldHashes As New Dictionary(Of String, UInt32)
            Dim updatedRecordsNewHashes As New Dictionary(Of String, UInt32)

            sageTableToDelete = dataCacheFileData.table

            ' A fresh GenericCrud is built on each call that has records; if the connection
            ' details fail, the error is logged and the previous instance, or Nothing, stays in
            ' place.
            If Me.isUnifiedAccessServicesLicensed AndAlso StartupCoordinator.HasTable(sageTableToDelete) Then
                Try
                    Dim connectionDetail As New AnyBase.SqlServerConnectionDetail(Settings.getValue(SettingKeys.UA_SQL_SERVER_SERVER),
                                                                                    Settings.getNumericValue(SettingKeys.UA_SQL_SERVER_PORT),
                                                                                    Settings.getValue(SettingKeys.UA_SQL_SERVER_DB),
                                                                                    Settings.getValue(SettingKeys.UA_SQL_SERVER_USERNAME),
                                                                                    Settings.getValue(SettingKeys.UA_SQL_SERVER_PASSWORD),
                                                                                    Nothing)
                    Me.genericCrud = New AnyBase.GenericCrud(connectionDetail)
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Error establishing Generic Crud connection " & ex.Message, 16618, 0, 0)
                End Try
            End If

            ' If there are any records in the data cache that are identical to the record being sent then delete them from the list of records to update
            ' so we don't process them again (these are most likely caused when a service is restarted.

            If Me.coaNominalCodes.Count > 0 Then
                ' Walks backwards so that RemoveAt does not shift the records still to be checked.
                For recordNumber As Integer = dataCacheFileData.data.Count - 1 To 0 Step -1
                    Dim sageRecord As SageDataObjectWithHash = dataCacheFileData.data(recordNumber)
                    oldCode = sageRecord.GetObject().toCode()
                    Try
                        ' A record is skipped only if its code is known, the stored hash is not
                        ' zero, and the stored hash equals the incoming one. For example, stored 0
                        ' against incoming 0 is still processed.
                        If Me.coaNominalCodes.ContainsKey(oldCode) AndAlso Me.coaNominalCodes(oldCode) <> 0 AndAlso sageRecord.GetHash() = Me.coaNominalCodes(oldCode) Then
                            ' Taking the code out of coaNominalCodes as well keeps
                            ' RemoveStaleRecords from deleting a record that arrived unchanged.
                            dataCacheFileData.data.RemoveAt(recordNumber)
                            ' Remove this from the dictionary as we don't need to do anything else with it.
                            Me.coaNominalCodes.Remove(oldCode)
                        End If
                    Catch ex As KeyNotFoundException
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "COA Error Removing " & oldCode, 16612, 0, 0)
                    End Try
                Next
            End If

            If dataCacheFileData.data.Count <> 0 Then
                ' Despite the method name, this returns the codes of the remaining records that
                ' already exist in coaNominalCodes, which are the ones whose stored JSON is needed
                ' for comparison.
                Dim readOnlyKeysForProcessedRecords As List(Of String) = Me.addToListOfPropertiesToIgnoreWhenHashing(dataCacheFileData.data)

                allCoaNominalCodesForTable = Nothing

                ' Stored JSON is loaded only for known codes; with none, an empty map stands in,
                ' so every remaining record takes the add path.
                If readOnlyKeysForProcessedRecords.Count > 0 Then
                    allCoaNominalCodesForTable = Globals.Database.LoadValuesInChunks(sageTableToDelete, readOnlyKeysForProcessedRecords)
                Else
                    allCoaNominalCodesForTable = New Dictionary(Of String, String)
                End If

                If Settings.getBooleanValue(SettingKeys.IS_DEBUG) Then
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "DataCache " & sageTableToDelete & " Delete Details For table: " & dataCacheFileData.data.Count & ", " & Me.coaNominalCodes.Count & ", " & readOnlyKeysForProcessedRecords.Count & ", " & allCoaNominalCodesForTable.Count & ", ", 16619, 0, 0)
                End If

                ' Always takes the head of the list and removes it at the end of the pass, so the
                ' loop ends when the list is empty and the flush checks can tell when the last
                ' record has been handled.
                While dataCacheFileData.data.Count > 0

                    Dim sageRecord As SageDataObjectWithHash = dataCacheFileData.data.First()
                    Dim storageReadyRecord As SageDataObject = sageRecord.GetObject()

                    ' Fallback for the sample record; getFirstRecord has normally set it already.
                    If Me.firstRecord Is Nothing Then Me.firstRecord = storageReadyRecord

                    code = storageReadyRecord.toCode()
                    ' The serialized form is both the comparison key against the stored JSON and
                    ' the payload written to the data cache.
                    Dim sageRecordJsonToCheck As String = JsonConvert.SerializeObject(storageReadyRecord, JsonSettings.DefaultOptions)

                    ' Presence in coaNominalCodes decides update or add; codes removed earlier as
                    ' unchanged or already handled fall through to the add branch.
                    If Me.coaNominalCodes.ContainsKey(code) Then
                        ' update record
                        Try

                            ' Compares JSON, not hashes: a known record whose JSON text matches
                            ' the stored JSON is left out of the update lists even if its hash
                            ' changed.
                            If sageRecordJsonToCheck <> allCoaNominalCodesForTable(code) Then
                                recordsToUpdate.Add(storageReadyRecord)

                                updatedRecordsWithHash.Add(code, New SQLighter.DataCacheCrud.SageDataObjectJsonStringWithHash(sageRecordJsonToCheck, sageRecord.GetHash(), Me.generateHashForRecord(storageReadyRecord)))
                                Me.GetRecordBatch().getRecordsToUpdate().Add(code)

                                updatedRecordsNewHashes.Add(code, sageRecord.GetHash())

                            End If

                            ' Removing the code from both maps marks it as handled. A second
                            ' record with the same code in the same call then lands in the add
                            ' branch.
                            allCoaNominalCodesForTable.Remove(code)
                            Me.coaNominalCodes.Remove(code)

                        Catch ex As KeyNotFoundException
                            ' When no stored JSON exists for the code, the lookup throws before
                            ' the removals above, so the code stays in coaNominalCodes and
                            ' RemoveStaleRecords will later treat it as stale.
                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "COA Error Updating " & code & " already created?", 16611, 0, 0)
                        End Try

                    Else
                        ' add record
                        recordsToAdd.Add(storageReadyRecord)

                        ' Holds the JSON, the incoming hash and the per-property dictionary from
                        ' generateHashForRecord for the cache insert.
                        updatedRecords.Add(code, New SQLighter.DataCacheCrud.SageDataObjectJsonStringWithHash(sageRecordJsonToCheck, sageRecord.GetHash(), Me.generateHashForRecord(storageReadyRecord)))
                        Me.GetRecordBatch().getRecordsToAdd().Add(code)

                        updatedRecordsOldHashes.Add(code, sageRecord.GetHash())

                    End If

                    ' Removing after classification lets the flush tests below see Count = 0 once
                    ' the final record is handled.
                    dataCacheFileData.data.RemoveAt(0)

                    ' Insert records into SQLite in batches of 999 (the SQLite limit for QueryOnly statements)

                    If recordsToAdd.hasItems() Then
                        ' Flushes when 999 adds have built up or nothing is left. For example,
                        ' 2,500 new records flush as 999, 999 and then 502.
                        If dataCacheFileData.data.Count = 0 OrElse recordsToAdd.Count >= 999 Then
                            If Settings.getBooleanValue(SettingKeys.IS_DEBUG) Then
                                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "DataCache " & sageTableToDelete & " : Add to Data Cache : " & recordsToAdd.Count & ", " & updatedRecords.Count & ", " & updatedRecordsOldHashes.Count & ", ", 16620, 0, 0)
                            End If

                            ' The data cache write comes first; the licensed stores and the hash
                            ' store follow for the same chunk.
                            SQLighter.DataCacheCrud.insertRecordsToDataCache(Globals.CurrentCompany.GetId(), sageTableToDelete, updatedRecords)

                            ' Each licensed store gets the chunk in order: base records, then
                            ' per-table extras from ReplaceRecordsByTable, then one error report.
                            If Me.isUnifiedAccessOptionLicensed Then
                                Me.pi.replaceBaseRecordsInPi(recordsToAdd, Globals.CurrentCompany.GetId())
                                Me.ReplaceRecordsByTable(sageTableToDelete, recordsToAdd, Globals.CurrentCompany.GetId())
                                Me.reportPiError()
                            End If

                            ' Errors from the generic store are logged and do not stop the loop,
                            ' so the data cache and hash store still get this chunk.
                            If Me.isUnifiedAccessServicesLicensed AndAlso StartupCoordinator.HasTable(sageTableToDelete) Then
                                Try
                                    Me.genericCrud.replaceGenericRecordsHeldAsBaseType(recordsToAdd)
                                Catch ex As Exception
                                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Error Replacing Generic Data: " & ex.Message, 16614, 0, 0)
                                End Try

                                Me.reportGenericCrudError()
                            End If

                            Try
                                ' Saves the incoming hashes for new codes, so an identical resend
                                ' is skipped by the check at the top of this method; a
                                ' RecoverableException is only logged.
                                Globals.Database.AddUpdateValues(sageTableToDelete, updatedRecordsOldHashes)
                            Catch ex As RecoverableException
                                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Saving Hash to File: " & ex.ToString, 16603, 0, 0)
                            End Try

                            recordsToAdd.Clear()
                        End If
                    End If

                    ' Process any records to be updated in batches of 999 (the SQLite limit for Updates)

                    If recordsToUpdate.hasItems() Then
                        ' Same chunking rule as the add path: flush at 999 pending updates or when
                        ' the input list is empty.
                        If dataCacheFileData.data.Count = 0 OrElse recordsToUpdate.Count >= 999 Then
                            If Settings.getBooleanValue(SettingKeys.IS_DEBUG) Then
                                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "DataCache " & sageTableToDelete & " : Replace in Data Cache : " & recordsToUpdate.Count & ", " & updatedRecordsWithHash.Count & ", " & updatedRecordsNewHashes.Count, 16621, 0, 0)
                            End If

                            ' Known changed records are updated in the data cache, not inserted.
                            SQLighter.DataCacheCrud.updateRecordsInDataCache(Globals.CurrentCompany.GetId(), sageTableToDelete, updatedRecordsWithHash)

                            If Me.isUnifiedAccessOptionLicensed Then
                                Me.pi.updateBaseRecordsInPi(recordsToUpdate, Globals.CurrentCompany.GetId())
                                ' ReplaceTableRecords handles the per-table follow-up for updates,
                                ' where ReplaceRecordsByTable handles it for adds.
                                Me.ReplaceTableRecords(sageTableToDelete, recordsToUpdate, Globals.CurrentCompany.GetId())
                                Me.reportPiError()
                            End If

                            If Me.isUnifiedAccessServicesLicensed AndAlso StartupCoordinator.HasTable(sageTableToDelete) Then
                                Try
                                    Me.genericCrud.updateGenericRecordsHeldAsBaseType(recordsToUpdate)
                                Catch ex As Exception
                                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Error Updating Generic Data: " & ex.Message, 16615, 0, 0)
                                End Try
                                Me.reportGenericCrudError()
                            End If

                            Try
                                ' Writes the new hashes for updated codes over the stored ones, so
                                ' the next identical resend counts as unchanged.
                                Globals.Database.SetUpdateValues(sageTableToDelete, updatedRecordsNewHashes)
                            Catch ex As RecoverableException
                                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Updating Hash to File: " & ex.ToString, 16602, 0, 0)
                            End Try

                            recordsToUpdate.Clear()
                        End If
                    End If

                End While
            End If
        End If

    End Sub

    ''' <summary>
    ''' Dispatches on the table name for extra writes to pi after base records are replaced. Callers
    ''' must check isUnifiedAccessOptionLicensed first, since pi is Nothing otherwise.
    ''' </summary>
    Public Sub ReplaceRecordsByTable(Of T)(sageTable As String, recordsToInsert As List(Of T), dbVersion As Integer)
        Select Case sageTable

            Case GeneralFunctions.NominalTable

                ' Need to deal with splits. Find out affected nominals and update them
                ' Work out how many records have been affected and send the splits for each nominal.

                Dim splits As New List(Of SplitDetails)

                ' Every record must convert to SplitData through Convert.ChangeType, or the
                ' conversion throws and ends the call.
                For Each record As T In recordsToInsert
                    Dim sageData As SplitData = CType(Convert.ChangeType(record, GetType(SplitData)), SplitData)
                    ' False here, against True in ReplaceTableRecords, builds the splits with
                    ' their normal sign.
                    splits.AddRange(SplitDetails.createSplitDetails(sageData, dbVersion, False))
                Next

                Me.pi.replaceBaseRecordsInPi(splits, dbVersion)

                ' Nominal totals are recalculated from the new splits only after the initial load
                ' has finished and at least one split was produced.
                If DataCacheRefresher.IsInitialLoadComplete() AndAlso splits.Count > 0 Then
                    Me.recalculateNominalRecordsFromSplits(splits, dbVersion)
                End If

            Case GeneralFunctions.CoaTable

                Dim sectionRecords As New List(Of ChartOfAccountsFunctions.CoaSection)
                Dim nominalCategoryNumber As UShort

                For Each record As T In recordsToInsert
                    Dim sageData As ChartOfAccountsFunctions.ChartData = CType(Convert.ChangeType(record, GetType(ChartOfAccountsFunctions.ChartData)), ChartOfAccountsFunctions.ChartData)
                    ' Each chart record becomes ten section rows, one per nominal category 1 to
                    ' 10, so three chart records give thirty sections.
                    For nominalCategoryNumber = 1 To 10

                        sectionRecords.Add(New ChartOfAccountsFunctions.CoaSection(CUShort(sageData.recordNumber), sageData.getHeadingForNominalCategory(CType(nominalCategoryNumber, ZenneRo.Constants.NominalCategory)), nominalCategoryNumber))

                    Next
                Next

                Me.pi.replaceBaseRecordsInPi(sectionRecords, dbVersion)

            ' Works from all split details in the database rather than the passed records; only
            ' splits whose header lookup succeeds are kept.
            Case GeneralFunctions.TranHeaderTable
                Dim splits As List(Of SplitDetails) = Globals.Database.LoadSplitDetails()
                Dim headerRecords As New List(Of SplitDetails)

                For Each split As SplitDetails In splits
                    Try
                        ' Used only as an existence test: if GetRecord throws for the header
                        ' number, the empty Catch leaves that split out.
                        Globals.Database.GetRecord(Of HeaderData)(GeneralFunctions.TranHeaderTable, CStr(split.HEADER_NUMBER))

                        headerRecords.Add(split)
                    Catch ex As Exception

                    End Try
                Next

                If headerRecords.Count > 0 Then
                    Me.recalculateNominalRecordsFromSplits(headerRecords, dbVersion)
                End If

                ' Marks each kept header only after the recalculation has been sent.
                For Each headerRecord As SplitDetails In headerRecords
                    Globals.Database.SetRecordStatus(headerRecord.HEADER_NUMBER)
                Next

            ' For the table name taken from StringTable, runs the UpdatedDaoKeys statement with no
            ' parameters or rows.
            Case StringTable.GetString(-54300910)
                Me.pi.executeCudQueries(GeneralFunctions.UpdatedDaoKeys, Nothing, Nothing, Nothing)
                Me.reportPiError()

        End Select
    End Sub

    ''' <summary>
    ''' Builds one or two 13-value rows per split and sends them all in a single executeCudQueries
    ''' call against the nominal-calculation insert.
    ''' </summary>
    Private Sub recalculateNominalRecordsFromSplits(splits As List(Of SplitDetails), dbVersion As Integer)
        Dim singleRow As List(Of Object)
        Dim rowList As List(Of List(Of Object))

        Dim nominalCodeAsInteger As Integer

        Dim sql As String = GeneralFunctions.InsertIntoPiNnextNominalCalcs

        ' Thirteen placeholder parameters, one for each value that every row adds below, in the
        ' same order.
        Dim paramList As List(Of MySql.Data.MySqlClient.MySqlParameter) = New List(Of MySql.Data.MySqlClient.MySqlParameter) From {
            DatabaseBase.CreateMySqlParameter(Nothing),
            DatabaseBase.CreateMySqlParameter(Nothing),
            DatabaseBase.CreateMySqlParameter(Nothing),
            DatabaseBase.CreateMySqlParameter(Nothing),
            DatabaseBase.CreateMySqlParameter(Nothing),
            DatabaseBase.CreateMySqlParameter(Nothing),
            DatabaseBase.CreateMySqlParameter(Nothing),
            DatabaseBase.CreateMySqlParameter(Nothing),
            DatabaseBase.CreateMySqlParameter(Nothing),
            DatabaseBase.CreateMySqlParameter(Nothing),
            DatabaseBase.CreateMySqlParameter(Nothing),
            DatabaseBase.CreateMySqlParameter(Nothing),
            DatabaseBase.CreateMySqlParameter(Nothing)
        }

        rowList = New List(Of List(Of Object))

        For Each split As SplitDetails In splits

            singleRow = New List(Of Object)
            rowList.Add(singleRow)

            ' Each row starts with code, month, year and financial year, then nine amount and
            ' version columns.
            nominalCodeAsInteger = split.NOMINAL_CODE_AS_INTEGER

            ' Record for TranDate in same Fin Year (E.g. Sale Auth) 
            singleRow.Add(nominalCodeAsInteger)
            singleRow.Add(split.tranDateMonth)
            singleRow.Add(split.tranDateYear)
            singleRow.Add(split.tranFinYear)

            ' Net Movement for Year and Month in which the Transaction was posted.

            singleRow.Add(split.AMOUNT)         ' MTD_NMV

            ' Example with AMOUNT 100 and equal financial years: one row of code, month, year, fin
            ' year, 100, 100, 0, 0, dbVersion, 100, 100, 0, 0.
            If split.tranFinYear = split.postFinYear Then
                singleRow.Add(split.AMOUNT)     ' YTD_NMV
                singleRow.Add(0)                ' YTD-1
                singleRow.Add(0)                ' YTD-2

                singleRow.Add(dbVersion)

                singleRow.Add(split.AMOUNT)     ' YEAR1_NMV
                singleRow.Add(split.AMOUNT)     ' FYTD1
                singleRow.Add(0)                ' MTD_1_NMV
                singleRow.Add(0)                ' YTD1_MTD1_NMV
            Else
                ' With different financial years, the transaction-date row puts 100 in MTD, YTD-1,
                ' YEAR1 and MTD_1, and a second row follows for the posting date.
                singleRow.Add(0)                ' YTD_NMV
                singleRow.Add(split.AMOUNT)     ' YTD-1
                singleRow.Add(0)                ' YTD-2
                singleRow.Add(dbVersion)

                singleRow.Add(split.AMOUNT)     ' YEAR1_NMV
                singleRow.Add(0)                ' FYTD1
                singleRow.Add(split.AMOUNT)     ' MTD_1_NMV
                singleRow.Add(0)                ' YTD1_MTD1_NMV

                ' Record for Post Date in a later Fin Year (Sale Despatch)

                singleRow = New List(Of Object)
                ' The posting-date row carries the amount only in YTD-2 and YTD1_MTD1, with zeros
                ' elsewhere apart from dbVersion.
                rowList.Add(singleRow)

                singleRow.Add(nominalCodeAsInteger)
                singleRow.Add(split.postDateMonth)
                singleRow.Add(split.postDateYear)
                singleRow.Add(split.postFinYear)

                singleRow.Add(0)            ' MTD_NMV
                singleRow.Add(0)            ' YTD_NMV
                singleRow.Add(0)            ' YTD-1
                singleRow.Add(split.AMOUNT) ' YTD-2

                singleRow.Add(dbVersion)

                singleRow.Add(0)                ' YEAR1_NMV
                singleRow.Add(0)                ' FYTD1
                singleRow.Add(0)                ' MTD_1_NMV
                singleRow.Add(split.AMOUNT)     ' YTD1_MTD1_NMV
            End If
        Next

        ' All rows go in one call; the error report right after covers any failure from it.
        Me.pi.executeCudQueries(sql, paramList, rowList, Nothing)

        Me.reportPiError()

    End Sub


    ''' <summary>
    ''' Update-path counterpart of ReplaceRecordsByTable; like it, it requires pi to exist. Chart
    ''' updates reuse the replace logic.
    ''' </summary>
    Public Sub ReplaceTableRecords(Of T)(sageTable As String, recordsToDelete As List(Of T), dbVersion As Integer)
        Select Case sageTable
            Case GeneralFunctions.NominalTable

                Dim splits As New List(Of SplitDetails)
                Dim singleRow As List(Of Object)
                Dim sql As String = GeneralFunctions.DeleteSplitsByTranNumberAndNominalCode
                Dim paramList As List(Of MySql.Data.MySqlClient.MySqlParameter) = New List(Of MySql.Data.MySqlClient.MySqlParameter) From {
                    DatabaseBase.CreateMySqlParameter(Nothing),
                    DatabaseBase.CreateMySqlParameter(Nothing)
                }
                Dim updateableRecords As New List(Of List(Of Object))

                ' Each delete row pairs the transaction number with dbVersion to match the two
                ' parameters above.
                For Each split As SplitDetails In splits
                    singleRow = New List(Of Object)

                    updateableRecords.Add(singleRow)

                    singleRow.Add(split.TRAN_NUMBER)
                    singleRow.Add(dbVersion)
                Next

                Me.pi.executeCudQueries(sql, paramList, updateableRecords, Nothing)

                ' Recreate records with sign reversed and insert them.

                For Each record As T In recordsToDelete
                    Dim sageData As SplitData = CType(Convert.ChangeType(record, GetType(SplitData)), SplitData)
                    splits.AddRange(SplitDetails.createSplitDetails(sageData, dbVersion, True))
                Next

                ' The reversed copies are written as base records before the nominal tables are
                ' cleared and rebuilt.
                Me.pi.replaceBaseRecordsInPi(splits, dbVersion)

                ' Recalculate from opening balances

                Me.pi.executeCudQueries(GeneralFunctions.DeleteFromPiNnominals, Nothing, Nothing, Nothing)
                ' The three delete statements empty the nominal, history and calculation tables
                ' before a single seed row is inserted, so totals are rebuilt from scratch.
                Me.pi.executeCudQueries(GeneralFunctions.DeleteFromPiNnominalHistory, Nothing, Nothing, Nothing)
                Me.pi.executeCudQueries(GeneralFunctions.DeleteFromPiNnextNominalCalcs, Nothing, Nothing, Nothing)
                Me.pi.executeCudQueries(GeneralFunctions.InsertSingleRecordIntoPiNnextNominalCalcs, Nothing, Nothing, Nothing)

                Me.reportPiError()

            Case GeneralFunctions.CoaTable
                Me.ReplaceRecordsByTable(sageTable, recordsToDelete, dbVersion)

            Case StringTable.GetString(-54300910)
                Me.pi.executeCudQueries(GeneralFunctions.UpdatedDaoKeys, Nothing, Nothing, Nothing)
                Me.reportPiError()
        End Select
    End Sub

    ''' <summary>
    ''' Gathers every error that pi holds into one log entry with items separated by "| "; nothing
    ''' is logged when the list is empty.
    ''' </summary>
    Private Sub reportPiError()
        ' Report any errors from the database.
        ' n.b. CUD = Create, Update, Delete.

        Dim piErrors As List(Of MySqlConduit.CrudError) = Me.pi.errors

        If piErrors.Count > 0 Then
            Dim errorMessage As New Text.StringBuilder("Generic CUD Errors: ")
            For Each err As MySqlConduit.CrudError In piErrors
                errorMessage.Append(err.concatenatedError & "| ")
            Next
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, errorMessage.ToString(), 16613, 0, 0)
        End If

    End Sub

    ''' <summary>
    ''' Same aggregation for the generic store; it reads genericCrud directly, so it needs an
    ''' instance from SyncFileData.
    ''' </summary>
    Private Sub reportGenericCrudError()
        Dim gcErrors As List(Of AnyBase.CrudError) = Me.genericCrud.errors

        If gcErrors.Count > 0 Then
            Dim errorMessage As New Text.StringBuilder("Generic CUD Errors: ")
            For Each err As AnyBase.CrudError In gcErrors
                errorMessage.Append(err.concatenatedError & "| ")
            Next
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, errorMessage.ToString(), 16617, 0, 0)
        End If
    End Sub


    ''' <summary>
    ''' Builds a property-name-to-value dictionary for one record from the column list. Some
    ''' StringTable names get fixed or computed values in place of reflection.
    ''' </summary>
    Private Function generateHashForRecord(ByRef storageReadyRecord As SageDataObject) As Dictionary(Of String, Object)

        Dim sagePropertyName As String
        Dim propertyValue As Object
        Dim hashFieldFound As Boolean
        Dim propertiesToHash As Dictionary(Of String, Object) = Nothing

        ' Returns Nothing when there is no column list, and that value is stored with the record.
        If Me.propertiesToIgnoreWhenHashing IsNot Nothing Then
            propertiesToHash = New Dictionary(Of String, Object)

            Dim propertyToHash As Reflection.PropertyInfo
            Dim sageRecordType As Type = storageReadyRecord.GetType()

            For Each propName As String In Me.propertiesToIgnoreWhenHashing

                sagePropertyName = Nothing
                propertyValue = Nothing
                hashFieldFound = False

                Select Case propName
                    ' These names are all stored under one property name taken from StringTable
                    ' with an empty string, so those columns add nothing that varies by record.
                    Case StringTable.GetString(-54352465), StringTable.GetString(-54352654), StringTable.GetString(-54352776)

                        sagePropertyName = StringTable.GetString(-54276854)

                        propertyValue = String.Empty

                        hashFieldFound = True

                    Case StringTable.GetString(-54352407)

                        sagePropertyName = TranHeaderCommonProperties.ITEMS_TOTAL

                        Dim invoice As SalesInvoiceFunctions.Invoice = DirectCast(storageReadyRecord, SalesInvoiceFunctions.Invoice)

                        ' The total passes through Single before Decimal, so only about seven
                        ' significant digits survive; for example, a sum of 12345678.91 becomes
                        ' 12345680.
                        propertyValue = CDec(CSng(invoice.ITEMS_NET + invoice.ITEMS_TAX))

                        hashFieldFound = True

                    Case StringTable.GetString(-54352796)

                        sagePropertyName = TranHeaderCommonProperties.ITEMS_TOTAL

                        Dim order As PurchaseOrderFunctions.PurchaseOrder = DirectCast(storageReadyRecord, PurchaseOrderFunctions.PurchaseOrder)

                        propertyValue = CDec(CSng(order.ITEMS_NET + order.ITEMS_TAX))

                        hashFieldFound = True

                    Case StringTable.GetString(-54352674)

                        sagePropertyName = TranHeaderCommonProperties.ITEMS_TOTAL

                        Dim order As SalesOrderFunctions.SalesOrder = DirectCast(storageReadyRecord, SalesOrderFunctions.SalesOrder)

                        propertyValue = CDec(CSng(order.ITEMS_NET + order.ITEMS_TAX))

                        hashFieldFound = True
                End Select

                ' Columns not handled above are read by reflection under their own name.
                If Not hashFieldFound Then

                    sagePropertyName = propName

                    Try
                        ' Looking at declared members first picks the record class's own property
                        ' when a base class has one with the same name.
                        propertyToHash = sageRecordType.GetProperty(propName, System.Reflection.BindingFlags.DeclaredOnly Or System.Reflection.BindingFlags.Instance Or
                        System.Reflection.BindingFlags.Public)

                        ' Falls back to inherited public properties when the class itself does not
                        ' declare the name.
                        If propertyToHash Is Nothing Then
                            propertyToHash = sageRecordType.GetProperty(propName, System.Reflection.BindingFlags.Instance Or
                            System.Reflection.BindingFlags.Public)
                        End If

                        ' If no property matched, the call on Nothing throws; the Catch logs the
                        ' name and the value stays Nothing.
                        propertyValue = propertyToHash.GetValue(storageReadyRecord, Nothing)

                    Catch ex As Exception
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Getting Property Value for computing hash - " & propName & ", Table - " & Me._sageTable, 16604, 0, 0)
                    End Try

                End If

                ' Every listed column gets an entry, even when the read failed; a name listed
                ' twice would make Add throw.
                propertiesToHash.Add(sagePropertyName, propertyValue)
            Next
        End If

        Return propertiesToHash

    End Function


    ''' <summary>
    ''' Returns codes in input order, with repeats if a code appears more than once; only codes
    ''' already in coaNominalCodes are kept.
    ''' </summary>
    Private Function addToListOfPropertiesToIgnoreWhenHashing(ByRef recordsToProcess As List(Of SageDataObjectWithHash)) As List(Of String)

        Dim readOnlyKeys As New List(Of String)

        For Each cachedRecord As SageDataObjectWithHash In recordsToProcess
            Dim thisRecordCacheKey As String = cachedRecord.GetObject().toCode()
            ' Keys.Contains scans the key collection linearly, unlike ContainsKey.
            If Me.coaNominalCodes.Keys.Contains(thisRecordCacheKey) Then
                readOnlyKeys.Add(thisRecordCacheKey)
            End If
        Next

        Return readOnlyKeys
    End Function


    ''' <summary>
    ''' Deletes every code still in coaNominalCodes, which after the sync calls means stored records
    ''' that did not arrive in this run.
    ''' </summary>
    Friend Sub RemoveStaleRecords(dataCacheFileData As DataCacheClasses.SageDataCacheFileData)
        If Settings.getBooleanValue(SettingKeys.IS_DEBUG) Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "DataCache " & dataCacheFileData.table & " : Remove From Data Cache : " & Me.coaNominalCodes.Count, 16622, 0, 0)
        End If

        If Me.coaNominalCodes.Count <> 0 Then
            ' Records the stale codes in the batch before any store is changed.
            Me.GetRecordBatch().getRecordsToDelete().AddRange(Me.coaNominalCodes.Keys)

            ' The whole remaining map is passed, so one call deletes all stale codes from the data
            ' cache.
            SQLighter.DataCacheCrud.deleteRecordsInDataCache(Globals.CurrentCompany.GetId(), Me._sageTable, Me.coaNominalCodes)

            Try
                ' Drops the stored hashes for the deleted codes; a RecoverableException is only
                ' logged as a warning and the other deletes continue.
                Globals.Database.RemoveUpdateValues(Me._sageTable, Me.coaNominalCodes)
            Catch ex As RecoverableException
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Delete Removed Unnecessary File", 16610, 0, 0)
            End Try

            If Me.isUnifiedAccessOptionLicensed Then
                ' firstRecord supplies the record type for the delete; it is Nothing if no
                ' SyncFileData call ever had records.
                Me.pi.deleteRecordsFromPIInCacheFormat(Me.firstRecord, Me.coaNominalCodes, Globals.CurrentCompany.GetId())
            End If

            If Me.isUnifiedAccessServicesLicensed AndAlso StartupCoordinator.HasTable(Me._sageTable) Then
                Try
                    ' Failures in the generic delete are logged and then any collected errors are
                    ' reported.
                    Me.genericCrud.deleteRecordsInCacheFormat(Me.firstRecord, Me.coaNominalCodes, Me._sageTable)
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Error Removing Generic Data: " & ex.Message, 16616, 0, 0)
                End Try
                Me.reportGenericCrudError()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Only the first call that brings records sets the sample; later calls keep it.
    ''' </summary>
    Private Sub getFirstRecord(dataCacheFileData As DataCacheClasses.SageDataCacheFileData)
        If Me.firstRecord Is Nothing Then
            Dim firstRec As SageDataObject = dataCacheFileData.data.First().GetObject()
            Me.firstRecord = firstRec
        End If
    End Sub

End Class
