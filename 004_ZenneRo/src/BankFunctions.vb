Imports System.Data
Imports System.IO
Imports System.Linq
Imports Advantage.Classes.Common
Imports AdvantageCommonCode

Public Module BankFunctions

    ''' <summary>
    ''' One bank account record. The shared members below cache every bank in the company data,
    ''' loaded either by query or from the data files.
    ''' </summary>
    <Serializable,
        Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class BankCode
        Inherits SageDataObject

        ' internal instance variables to avoid running Val() unnecessarily
        Private _accountRefAsInteger As Integer

        Public Property ACCOUNT_REF As String
        Public Property ACCOUNT_TYPE As Integer
        Public Property CURRENCY As Integer
        Friend Property FIRST_SPLIT As Integer
        Friend Property FOREIGN_BALANCE As Decimal
        Friend Property LAST_SPLIT As Integer
        Public Property NAME As String
        Friend Property NO_OF_SPLIT As Integer
        Friend Property NO_OF_TRAN As Integer
        Public Property RecordNumber As Integer

        Public ReadOnly Property ACCOUNT_TYPE_NAME As String
            Get
                Return NominalFunctions.NominalCode.accountTypeNamesByAccountType(ACCOUNT_TYPE)
            End Get
        End Property

        ''' <summary>
        ''' The record number comes from the query cursor or from the 1-based BANK data file
        ''' position.
        ''' </summary>
        Friend Overrides Function getRecordNumber() As Integer
            Return RecordNumber
        End Function

        Public ReadOnly Property ACCOUNT_REF_AS_INTEGER As Integer
            Get
                ' Zero means not parsed yet. A ref that fails to parse, or parses to 0, is parsed
                ' again on every read.
                If _accountRefAsInteger = 0 Then
                    Integer.TryParse(ACCOUNT_REF, _accountRefAsInteger)
                End If

                Return _accountRefAsInteger
            End Get
        End Property

        ' banking and data cache
        Private Shared bankLock As New Object

        ''' <summary>
        ''' Shared by every BankCode. bankLock guards swapping the list and the lookup.
        ''' </summary>
        Private Shared bankCodes As List(Of BankCode) = Nothing                 ' the list of banks in the client database
        Private Shared bankCodesLookup As Dictionary(Of String, BankCode) = Nothing
        Private Shared bankCodesLoaded As Boolean = False                       ' whether the banklist has been loaded into bankCodes


        ''' <summary>
        ''' Read without taking bankLock.
        ''' </summary>
        Friend Shared Function isDataLoaded() As Boolean
            Return bankCodesLoaded
        End Function


        ''' <summary>
        ''' Takes no lock itself. setBankCodes calls it while holding bankLock.
        ''' </summary>
        Friend Shared Sub resetList()
            If bankCodes IsNot Nothing Then
                ' Clearing the old list also empties any list a caller got earlier from
                ' getBankCodes, because callers hold this same instance and not a copy.
                bankCodes.Clear()
            End If
            If bankCodesLookup IsNot Nothing Then
                bankCodesLookup.Clear()
            End If
            bankCodes = Nothing
            bankCodesLookup = Nothing
            bankCodesLoaded = False
        End Sub

        ''' <summary>
        ''' A Nothing list is ignored and the current cache is kept.
        ''' </summary>
        Friend Shared Sub setBankCodes(newBankCodes As List(Of BankCode))
            If newBankCodes IsNot Nothing Then
                SyncLock bankLock
                    resetList()
                    bankCodes = newBankCodes
                    Try
                        ' ToDictionary throws on a duplicate or Nothing ACCOUNT_REF. The lookup is
                        ' then left empty while the list is still kept and marked loaded.
                        bankCodesLookup = bankCodes.ToDictionary(Function(c) c.ACCOUNT_REF)
                    Catch ex As Exception
                        bankCodesLookup = New Dictionary(Of String, BankCode)
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Error creating bank code lookup dictionary: " & ex.Message, 37539, 0, 0)
                    End Try

                    bankCodesLoaded = True
                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' forceReload reloads even when the cache is loaded. The returned list is the cached
        ''' instance itself, and a later reload clears it.
        ''' </summary>
        Friend Shared Function getBankCodes(connectionMode As Constants.ConnectionMode, forceReload As Boolean) As List(Of BankCode)
            If Not bankCodesLoaded Or forceReload Then
                loadBankCodes(connectionMode)
            End If

            ' sync the getting of bank codes because importing entries may be running on a
            ' different thread, while bank codes also get refreshed within banking forms
            ' which are run through the UI thread
            SyncLock bankLock
                Return bankCodes
            End SyncLock
        End Function

        Friend Shared Function bankCodeListContainsAccountRef(accountRefToFind As String) As Boolean
            Dim containsAccountRef = False

            ' Always loads through odbc, whatever mode the caller uses.
            If Not bankCodesLoaded Then
                loadBankCodes(Constants.ConnectionMode.odbc)
            End If

            ' Searches by an exact, case-sensitive match on ACCOUNT_REF.
            SyncLock bankLock
                For Each b As BankCode In bankCodes
                    If b.ACCOUNT_REF = accountRefToFind Then
                        containsAccountRef = True
                        Exit For
                    End If
                Next
            End SyncLock

            Return containsAccountRef
        End Function

        Friend Shared Function findByAccountRef(accountRefToFind As String,
                                                Optional connectionMode As Constants.ConnectionMode = Constants.ConnectionMode.odbc,
                                                Optional forceReload As Boolean = False) As BankCode

            If Not bankCodesLoaded Then
                ' forceReload only takes effect here when nothing is loaded yet, because
                ' getBankCodes is skipped once the cache is loaded.
                getBankCodes(connectionMode, forceReload)
            End If

            ' if a particular bank is not in the list of banks kept in the HubData it may be new and the client has haven't yet been
            ' sdk-connected with it. However most times we are called concurrently when a whole day of entries were imported into a new bank
            ' (but we are also called on the same thread when a once-off transaction is processed).
            ' So cater for concurrent processing by having a bit of a wait and reloading bank codes once

            ' only try again if we are in sdk mode
            If connectionMode = Constants.ConnectionMode.sdk AndAlso Not bankCodeListContainsAccountRef(accountRefToFind) Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Bank code " & accountRefToFind & " not found in bank codes list. Loading bank codes again before rechecking...", 37538, 0, 0)
                ' Waits 2 seconds and reloads once, so a bank added on another thread can appear.
                ' If it is still missing, the search below throws.
                Threading.Thread.Sleep(2000)
                loadBankCodes(connectionMode)
            End If

            Dim currentBankCodes As List(Of BankCode)
            SyncLock bankLock
                currentBankCodes = New List(Of BankCode)(bankCodes)
            End SyncLock

            For Each existingBankCode As BankCode In currentBankCodes
                If existingBankCode.ACCOUNT_REF = accountRefToFind Then
                    Return existingBankCode
                End If
            Next

            ' Reached when the ref is missing even after the optional sdk reload.
            Throw New ReportGenerationException("Bank code " & accountRefToFind & " not found in bank code list.")
        End Function

        Private Shared Sub loadBankCodes(connectionMode As Constants.ConnectionMode)
            If Not AdvantageCommonCode.Settings.getBooleanValue(Constants.SettingsKeys.disableDirectFileAccess) Then
                ' see if we can do direct file access
                Dim sageVersion As Integer = SageAccountsSession.GetProductCode()
                ' Only product codes 21 to 31 use the data files. Any other code falls through to
                ' the query, and so does a run where direct access is disabled.
                If sageVersion >= 21 AndAlso sageVersion <= 31 Then
                    ' try and use dta file
                    loadBanksByDirectFileAccess(sageVersion)
                    Exit Sub
                End If
            End If

            Dim newBankCodes As List(Of BankCode) = New List(Of BankCode)

            ' read codes from db
            Dim cmd = SageAccountsSession.GetHandle(connectionMode <> Constants.ConnectionMode.odbc, False).getAccessTable("SELECT ACCOUNT_REF, ACCOUNT_TYPE, CURRENCY, NAME FROM BANK WHERE UPPER(DELETED) = 'N' ORDER BY ACCOUNT_REF")
            ' Read positions on the first row. The loop handles the current row before testing
            ' MoveNext, so that first row is included.
            If cmd.Read() Then
                Do
                    ' The query path fills only the ref, type, currency, name and record number. Split
                    ' counts, transaction counts and the foreign balance stay at zero.
                    Dim nextRow As New BankCode
                    nextRow.ACCOUNT_REF = CStr(cmd.Fields.Item("ACCOUNT_REF").Value)
                    nextRow.ACCOUNT_TYPE = CInt(cmd.Fields.Item("ACCOUNT_TYPE").Value)
                    nextRow.CURRENCY = CInt(cmd.Fields.Item("CURRENCY").Value)
                    nextRow.NAME = CStr(cmd.Fields.Item("NAME").Value)
                    nextRow.RecordNumber = CInt(cmd.RecordNumber)
                    newBankCodes.Add(nextRow)
                Loop Until Not cmd.MoveNext
            End If

            ' The cache is swapped only after the whole list is built, so readers under bankLock
            ' see either the old list or the new one.
            setBankCodes(newBankCodes)
        End Sub

        Private Shared Sub loadBanksByDirectFileAccess(sageVersion As Integer)
            Dim newBankCodes As List(Of BankCode) = New List(Of BankCode)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Loading bank data from dta files", 37532, 37, 0)

            Dim accountRef As String
            Dim bank As BankCode
            Dim bankRow As Byte()
            Dim bankDataFileRowsInIndexOrder As List(Of Byte())
            Dim bankDataFileRowsInDtaOrder As List(Of Byte()) ' the actual bank rows
            Dim i As Integer, linkDtaRecordNumber As Integer

            ' get index values - stored on the "BNKINDEX" file
            bankDataFileRowsInIndexOrder = RecordFile.OpenRecords(Sage50FileNames.ACCOUNTS_BNKINDEX_DTA, Sage50FileLayout.Sage50AccountsDtaFile.BNKINDEX, -1, -1)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Get bank bytes from index file", 37533, 37, 0)

            bankDataFileRowsInDtaOrder = RecordFile.OpenRecords(Sage50FileNames.ACCOUNTS_BANK_DTA, Sage50FileLayout.Sage50AccountsDtaFile.BANK, -1, -1)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Get bank bytes from bank data file", 37534, 37, 0)

            ' self doing a lookup as the a dta file index link stores the record number of the bank record in the BNKINDEX record.
            ' bank dta record index is zero based, but the BNKINDEX link is 1-based. So subtract 1 from the index
            For i = 0 To bankDataFileRowsInIndexOrder.Count - 1
                bankRow = bankDataFileRowsInIndexOrder(i)
                ' The account ref is the first 8 bytes of the index row, read as Windows-1252 and
                ' trimmed.
                accountRef = Sage50FileLayout.ReadCp1252String(bankRow, 0, 8).Trim()

                ' Index rows whose ref contains Chr(255), or equals "BNK", are skipped.
                If Not (accountRef.Contains(Chr(255)) Or accountRef.Equals("BNK")) Then
                    ' The index row holds a 1-based BANK record number at offset 9.
                    linkDtaRecordNumber = Sage50FileLayout.ReadInt32(bankRow, 9)

                    ' Links outside 1..Count are ignored. For example, a link of 0, or of 5 with
                    ' only 4 bank rows, adds nothing.
                    If linkDtaRecordNumber >= 1 AndAlso linkDtaRecordNumber <= bankDataFileRowsInDtaOrder.Count Then
                        ' the index file stores the record number of the key account code on the BANK file
                        ' get this record from the BANK cache. Record number is 1-based and rows() is zero-based
                        bankRow = bankDataFileRowsInDtaOrder(linkDtaRecordNumber - 1)
                        bank = Nothing
                        ' Each product code has its own parser. bank stays Nothing only for codes
                        ' outside 21 to 31, which loadBankCodes never passes here.
                        Select Case sageVersion
                            Case 21
                                bank = SageRecordParser3.ParseBankCode(bankRow, accountRef)
                            Case 22
                                bank = RecordParser.ParseBankCode(bankRow, accountRef)
                            Case 23
                                bank = SageRecordParser4.ParseBankCode(bankRow, accountRef)
                            Case 24
                                bank = RecordParsers.ParseBankCode(bankRow, accountRef)
                            Case 25
                                bank = SageRecordParser2.ParseBankCode(bankRow, accountRef)
                            Case 26
                                bank = SageRecordReader.BuildBankCode(bankRow, accountRef)
                            Case 27
                                bank = SageRecordMapper.MapBankCode(bankRow, accountRef)
                            Case 28
                                bank = RecordMapper.ReadBankCode(bankRow, accountRef)
                            Case 29
                                bank = RecordLoader.LoadBankCode(bankRow, accountRef)
                            Case 30
                                bank = SageRecordMapper2.ParseBankCode(bankRow, accountRef)
                            Case 31
                                bank = RecordParser2.ParseBankCode(bankRow, accountRef)
                        End Select
                        ' Keeps the 1-based BANK record number, which is the number
                        ' updateRecordByDirectFileAccess later loads and writes.
                        bank.RecordNumber = linkDtaRecordNumber

                        newBankCodes.Add(bank)
                    End If
                End If
            Next

            setBankCodes(newBankCodes)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Loaded banks", 37536, 37, 0)
        End Sub

        Friend Shared Function loadBankRecordByAccountRef(connectionMode As Constants.ConnectionMode, accountRef As String) As BankCode
            Dim result = New BankCode
            Dim cmd = SageAccountsSession.GetHandle(connectionMode <> Constants.ConnectionMode.odbc, False).getAccessTable("SELECT ACCOUNT_REF, ACCOUNT_TYPE, CURRENCY, NAME FROM BANK WHERE UPPER(DELETED) = 'N' ORDER BY ACCOUNT_REF")
            ' The ref is set on the field before Read(False). When Read returns False the ref
            ' counts as not found and ReportGenerationException is thrown.
            cmd.Fields.Item("ACCOUNT_REF").Value = accountRef

            If Not cmd.Read(False) Then
                Throw New ReportGenerationException("Bank code """ & accountRef & """ not found.")
            End If

            ' populate bank data
            result.ACCOUNT_REF = CStr(cmd.Fields.Item("ACCOUNT_REF").Value)
            result.ACCOUNT_TYPE = CInt(cmd.Fields.Item("ACCOUNT_TYPE").Value)
            result.CURRENCY = CInt(cmd.Fields.Item("CURRENCY").Value)

            result.NAME = CStr(cmd.Fields.Item("NAME").Value)
            result.RecordNumber = CInt(cmd.RecordNumber)
            Return result
        End Function

        Friend Shared Function loadBankRecordByAccountRefDirect(accountRef As String) As BankCode
            Dim bank As BankCode = Nothing


            ' use direct file access
            Dim bankRow As Byte()
            Dim recordSize As Integer
            Dim dtaFilePath As String, sageVersion As Integer

            Dim recNo As Integer = 0


            ''''''''''''''''''''''''''''''
            ' example - search for account ref "BK1"
            ''''''''''''''''''''''''''''''

            ' find the account ref record in the bank index file
            recordSize = Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.BNKINDEX)
            dtaFilePath = AdvantageCommonCode.Settings.getValue(Constants.Sage50.SettingsKeys.advDataFolder) & Sage50FileNames.ACCOUNTS_PREFIX
            sageVersion = SageAccountsSession.GetProductCode()

            Dim binIndexFile As New RecordFile(dtaFilePath & Sage50FileNames.ACCOUNTS_BNKINDEX_DTA, recordSize)

            ' search the first 8 chars of the byte array for the Name
            ' that are representing the account "BK1". These are letters, so no special treatment of
            ' the bytes are needed. The record number of the data file record we want
            ' is read from the index record at offset 9
            recNo = binIndexFile.FindRecordValue(accountRef, 0, 8, 9)

            ' has the record number been found?
            If recNo <> 0 Then
                Dim binAccountDataFile As FileStream
                ' FileShare.Read lets other readers open the file while it is read here.
                binAccountDataFile = New FileStream(dtaFilePath & Sage50FileNames.ACCOUNTS_BANK_DTA, FileMode.Open,
                                      FileAccess.Read, FileShare.Read)
                Try
                    recordSize = Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.BANK)

                    ' Reads and discards the recNo - 1 records before the wanted one to move the
                    ' stream forward. For example, with recordSize = 200 and recNo = 3, 400 bytes are
                    ' skipped and the next 200 bytes are record 3. When recNo = 1 the array has
                    ' zero length and nothing is skipped.
                    ReDim bankRow(recordSize * (recNo - 1) - 1)
                    binAccountDataFile.Read(bankRow, 0, bankRow.Length)

                    ReDim bankRow(recordSize - 1)
                    binAccountDataFile.Read(bankRow, 0, bankRow.Length)

                    binAccountDataFile.Close()

                    bank = getBankFromDtaRecord(sageVersion, bankRow, accountRef, recNo, False)

                Finally
                    binAccountDataFile.Dispose()
                End Try
            End If

            Return bank
        End Function

        Friend Shared Function getBankFromDtaRecord(sageVersion As Integer, dataFileRow() As Byte,
                                                         indexAccountRef As String, dataFileRecordNumber As Integer, isDataCacheLoad As Boolean) As SageDataObject
            Dim bank As BankCode = Nothing

            ' Callers must pass a product code from 21 to 31, or bank is still Nothing when
            ' RecordNumber is set below.
            Select Case sageVersion
                Case 21
                    bank = SageRecordParser3.ParseBankCode(dataFileRow, indexAccountRef)
                Case 22
                    bank = RecordParser.ParseBankCode(dataFileRow, indexAccountRef)
                Case 23
                    bank = SageRecordParser4.ParseBankCode(dataFileRow, indexAccountRef)
                Case 24
                    bank = RecordParsers.ParseBankCode(dataFileRow, indexAccountRef)
                Case 25
                    bank = SageRecordParser2.ParseBankCode(dataFileRow, indexAccountRef)
                Case 26
                    bank = SageRecordReader.BuildBankCode(dataFileRow, indexAccountRef)
                Case 27
                    bank = SageRecordMapper.MapBankCode(dataFileRow, indexAccountRef)
                Case 28
                    bank = RecordMapper.ReadBankCode(dataFileRow, indexAccountRef)
                Case 29
                    bank = RecordLoader.LoadBankCode(dataFileRow, indexAccountRef)
                Case 30
                    bank = SageRecordMapper2.ParseBankCode(dataFileRow, indexAccountRef)
                Case 31
                    bank = RecordParser2.ParseBankCode(dataFileRow, indexAccountRef)
            End Select

            bank.RecordNumber = dataFileRecordNumber

            Return bank
        End Function

        Friend Shared Function updateRecordByDirectFileAccess(bank As BankCode) As Boolean
            Dim success = True

            Dim sageVersion As Integer = SageAccountsSession.GetProductCode()
            Dim dtaFilePath As String = RecordFile.GetDataDirectory()

            Dim binNominalFile As New RecordFile(dtaFilePath & Sage50FileNames.ACCOUNTS_BANK_DTA, Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.BANK))
            ' set through all data records for account
            Dim tableRows As List(Of Byte()) = binNominalFile.LoadWithRetry(bank.RecordNumber, 1)

            Dim NOMINAI_FILE_Length As Integer

            If tableRows IsNot Nothing AndAlso tableRows.Count = 1 Then
                Dim row = tableRows.First
                NOMINAI_FILE_Length = Sage50FileLayout.GetFieldSize(StringTable.GetString(-54327103), Sage50FileLayout.Sage50BankDataFile.FIRSTSPLIT)
                Sage50FileLayout.WriteInt32(row, bank.FIRST_SPLIT, NOMINAI_FILE_Length)

                NOMINAI_FILE_Length = Sage50FileLayout.GetFieldSize(StringTable.GetString(-54327103), Sage50FileLayout.Sage50BankDataFile.LASTSPLIT)
                Sage50FileLayout.WriteInt32(row, bank.LAST_SPLIT, NOMINAI_FILE_Length)

                NOMINAI_FILE_Length = Sage50FileLayout.GetFieldSize(StringTable.GetString(-54327103), Sage50FileLayout.Sage50BankDataFile.NOOFSPLIT)
                Sage50FileLayout.WriteInt32(row, bank.NO_OF_SPLIT, NOMINAI_FILE_Length)

                NOMINAI_FILE_Length = Sage50FileLayout.GetFieldSize(StringTable.GetString(-54327103), Sage50FileLayout.Sage50BankDataFile.NOOFTRAN)
                Sage50FileLayout.WriteInt32(row, bank.NO_OF_TRAN, NOMINAI_FILE_Length)

                NOMINAI_FILE_Length = Sage50FileLayout.GetFieldSize(StringTable.GetString(-54327103), Sage50FileLayout.Sage50BankDataFile.FOREIGN_BALANCE)
                ' The Decimal balance is stored as a Double, so digits beyond Double precision are
                ' lost.
                Sage50FileLayout.WriteDouble(row, CDbl(bank.FOREIGN_BALANCE), NOMINAI_FILE_Length)

                binNominalFile._isLoaded = False
                binNominalFile.WriteRecord(row, bank.RecordNumber, RecordFile.DataFileWriteMode.autoDetect)
            End If

            Return success
        End Function

        Public Overrides Function toCode() As String
            Return ACCOUNT_REF
        End Function
    End Class
End Module
