''' <summary>
''' Turns the first worksheet of an import spreadsheet into validated transaction headers, one
''' HeaderData with a single SplitData for each data row, and records why other rows were refused.
''' ImportFile clears all state and loads the workbook, then calls BuildTransactions.
''' BuildTransactions matches the columns from row 0, maps cell values through the optional
''' foreign-key lookup tables, validates each row, and keeps it either in Headers or in ErrorsByRow
''' and RejectedRows. It then checks the balance, gathers duplicate-reference warnings into
''' ReferenceMatches, may move warned rows out of Headers, and consolidates the headers.
''' RecordSummary, BuildExportDocument, HasErrors and HasReferenceMatches only read this shared
''' state, so they give meaningful results only after ImportFile; WriteTextFile and WriteCsvFile
''' write the output files.
''' </summary>
Public NotInheritable Class TransactionImporter

    ''' <summary>
    ''' Accepted transactions. A reversal header is appended straight after the header of its row.
    ''' At the end of BuildTransactions the list is replaced by the result of ConsolidateHeaders.
    ''' </summary>
    Friend Headers As List(Of HeaderData)
    ''' <summary>
    ''' Raw rows that failed validation or, depending on a setting, raised duplicate warnings.
    ''' Whenever the list is non-empty, the spreadsheet's header row sits at index 0, so the list
    ''' can be written out as a sheet with titles.
    ''' </summary>
    Friend RejectedRows As List(Of Global.AdvantageCommonCode.SpreadsheetRow)

    ''' <summary>
    ''' Error messages keyed by the 1-based spreadsheet row number. Because it is sorted, the export
    ''' lists rows in ascending order. Balance errors use key 0, and file-level errors use the
    ''' dictionary's count at the moment they are added, so those keys are small as well.
    ''' </summary>
    Friend ErrorsByRow As SortedDictionary(Of Integer, List(Of String))
    ''' <summary>
    ''' Duplicate-reference warnings, keyed by the spreadsheet row number of the header that was
    ''' flagged. LoadReferenceMatches replaces this field with a new dictionary through its ByRef
    ''' parameter.
    ''' </summary>
    Friend ReferenceMatches As Dictionary(Of Integer, List(Of String))
    ''' <summary>
    ''' Text lines produced by RecordSummary; ImportFile clears them.
    ''' </summary>
    Friend ImportSummaries As List(Of String)

    ''' <summary>
    ''' Every collection is created here, so none of them is Nothing before ImportFile runs.
    ''' </summary>
    Public Sub New()
        Me.Headers = New List(Of HeaderData)
        Me.RejectedRows = New List(Of Global.AdvantageCommonCode.SpreadsheetRow)
        Me.ErrorsByRow = New SortedDictionary(Of Integer, List(Of String))
        Me.ReferenceMatches = New Dictionary(Of Integer, List(Of String))
        Me.ImportSummaries = New List(Of String)
    End Sub

    ''' <summary>
    ''' All five collections are cleared first, so repeated imports on one instance never mix
    ''' results. Problems are stored in ErrorsByRow instead of being thrown to the caller.
    ''' </summary>
    Friend Sub ImportFile(ByVal tempSpreadsheetFile As String)

        Me.ErrorsByRow.Clear()
        Me.ReferenceMatches.Clear()
        Me.Headers.Clear()
        Me.RejectedRows.Clear()
        Me.ImportSummaries.Clear()

        ' These start as Nothing. If loading fails, worksheet stays Nothing and the empty-sheet
        ' check below ends the import.
        Dim excelDocument As Global.AdvantageCommonCode.ExcelDocument = Nothing
        Dim worksheet As Global.AdvantageCommonCode.ExcelWorksheet = Nothing
        Try
            ' A RecoverableException during loading ends the import silently, with no error
            ' recorded. Any other exception records its message and falls through, and with
            ' worksheet still Nothing the method then stops at the empty-sheet check.
            excelDocument = JsonSettings.commonCodeLibrary.getExcelFileContents(tempSpreadsheetFile)
            worksheet = excelDocument.getFirstWorksheet()
        Catch ex As Global.AdvantageCommonCode.RecoverableException
            Return
        Catch ex As Exception
            Me.ErrorsByRow.Add(Me.ErrorsByRow.Count, New List(Of String)({ex.Message}))
        End Try

        'populate lookups.
        Dim foreignFieldLookupLists As Dictionary(Of String, Dictionary(Of String, String)) = populateForeignFieldListLookups()

        ' A sheet holding only its header row passes this check. In that case the row loop in
        ' BuildTransactions runs from 1 to 0, so it does nothing and no headers are produced.
        If worksheet Is Nothing OrElse worksheet.spreadsheetRows.Count = 0 Then
            Me.ErrorsByRow.Add(Me.ErrorsByRow.Count, New List(Of String)({"There are no lines to import!"}))
            Return
        Else

            ' The log and progress calls only report status, at 49 and then 50 percent, ahead of
            ' the row pass.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54108008), 32800US, 0S, 0)

            ProgressReporter.ReportProgress(49, "Identifying column headers.")

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54107928), 32801US, 0S, 0)

            ProgressReporter.ReportProgress(50, "Processing all lines from spreadsheet")
            Try
                ' The Return inside Try still runs the Finally block. The workbook is therefore
                ' disposed whether BuildTransactions succeeds or throws. Reaching this branch
                ' means the worksheet was loaded, so excelDocument is set.
                BuildTransactions(worksheet, foreignFieldLookupLists)
                Return
            Catch ex1 As Global.AdvantageCommonCode.RecoverableException
                ' A RecoverableException with an empty message aborts the import without adding an
                ' error. A non-empty message is recorded under the next count key and also logged.
                If ex1.Message = String.Empty Then
                    ' no message is needed
                Else
                    Me.ErrorsByRow.Add(Me.ErrorsByRow.Count, New List(Of String)({ex1.Message}))
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, ex1.Message, 32802US, 0S, 0)
                End If
                Return
            Catch ex As Exception
                ' Unexpected exceptions, including any not caught row by row inside
                ' BuildTransactions, end the whole import with a single error entry and are not
                ' logged.
                Me.ErrorsByRow.Add(Me.ErrorsByRow.Count, New List(Of String)({ex.Message}))
                Return
            Finally
                excelDocument.Dispose()
            End Try

        End If

    End Sub


    ''' <summary>
    ''' The lookups are read only when the spreadsheet-import operation is licensed. The settings
    ''' JSON has two levels: the outer key is a mapping name, and the inner dictionary maps a
    ''' foreign value to a native one. A parse failure logs a warning. Because of the fallback
    ''' below, the result is never Nothing, so getMappedValue can call ContainsKey without a null
    ''' check.
    ''' </summary>
    Private Function populateForeignFieldListLookups() As Dictionary(Of String, Dictionary(Of String, String))
        Dim foreignFieldLookupList As Dictionary(Of String, Dictionary(Of String, String)) = Nothing
        If Global.AdvantageCommonCode.Licencing.Licence.getLicence().isOperationLicensed(Global.AdvantageCommonCode.Licencing.Operation.getOperationById(Global.AdvantageCommonCode.Licencing.OperationId.spreadsheetImport)) Then
            Try
                foreignFieldLookupList = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Dictionary(Of String, String)))(Global.AdvantageCommonCode.Settings.getValue("transactionImportForeignKeysJson"))
            Catch
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "There was a problem with the foreign keys setup. Please go to Settings, Transaction, scroll down to Foreign Key screen and review all lookups.", 32807US, 0S, 0)
            End Try
        End If
        ' This covers the unlicensed case, a failed parse, and a setting whose JSON deserializes
        ' to Nothing.
        If foreignFieldLookupList Is Nothing Then
            foreignFieldLookupList = New Dictionary(Of String, Dictionary(Of String, String))
        End If
        Return foreignFieldLookupList
    End Function

    ''' <summary>
    ''' Returns the value unchanged when it is Nothing or empty, when there is no table for
    ''' mappingName, or when the table has no matching key. Example: table "acct" holds
    ''' {"C-1":"ABC001"}; "C-1" returns "ABC001" and "C-2" returns "C-2".
    ''' </summary>
    Private Function getMappedValue(ByVal originalValue As String, ByVal foreignFieldLookupList As Dictionary(Of String, Dictionary(Of String, String)), ByVal mappingName As String) As String
        Dim foreignKeyFound As String = originalValue
        If Not originalValue Is Nothing AndAlso originalValue <> String.Empty AndAlso foreignFieldLookupList.ContainsKey(mappingName) Then
            Dim foreignFieldLookupToSearch As Dictionary(Of String, String) = foreignFieldLookupList(mappingName)
            Dim mappingFound As Boolean = foreignFieldLookupToSearch.ContainsKey(originalValue)
            Dim multipliedMapping As Boolean = False
            ' This fallback applies only to the VAT mapping, and only when the value does not
            ' already contain the string-table prefix. The lookup is retried with that prefix
            ' added in front: if "T1" is missing but prefix+"T1" exists, the value stored under
            ' prefix+"T1" is used.
            If Not mappingFound AndAlso mappingName = "vatCodeTransactionLine" AndAlso originalValue.IndexOf(StringTable.GetString(-54033325)) < 0 Then
                'if the mapping could not be found, try the multiplied mapping prefix.
                mappingFound = foreignFieldLookupToSearch.ContainsKey(StringTable.GetString(-54033325) & originalValue)
                ' The flag is set even when the prefixed lookup also fails. That does no harm,
                ' because it is read only when mappingFound is True.
                multipliedMapping = True
            End If
            If mappingFound Then
                If multipliedMapping Then
                    foreignKeyFound = foreignFieldLookupToSearch(StringTable.GetString(-54033325) & originalValue)
                Else
                    foreignKeyFound = foreignFieldLookupToSearch(originalValue)
                End If
                ' For the VAT mapping, the mapped value is run through DecodeTaxCode and turned
                ' back into a string. If decoding throws, the mapped value is kept exactly as
                ' found.
                If mappingName = "vatCodeTransactionLine" Then
                    'decode the tax code here.
                    Try
                        foreignKeyFound = CStr(TransactionFunctions.DecodeTaxCode(foreignKeyFound))
                    Catch
                        ' it could not be decoded, there might have been a problem with the lookup. Use the original found value.
                    End Try
                End If
            End If
        End If
        Return foreignKeyFound
    End Function

    ''' <summary>
    ''' Runs the validation for every data row, then the checks across rows, the duplicate warnings,
    ''' the optional move of warned rows, and consolidation. It is called from ImportFile, whose
    ''' handlers catch anything this method does not.
    ''' </summary>
    Friend Sub BuildTransactions(ByVal worksheet As Global.AdvantageCommonCode.ExcelWorksheet, ByVal foreignFieldLookupList As Dictionary(Of String, Dictionary(Of String, String)))
        ' Row 0 supplies the column titles. The matches are stored on the worksheet, and every
        ' later getMatchedColumn call depends on them.
        worksheet.setMatchedColumns(getSpreadsheetColumns(worksheet, worksheet.spreadsheetRows(0)))
        ' Called once before the row loop, ahead of the FindRecord calls that
        ' getAccountInformation makes for each row.
        RecordExceptions.EmptyPlaceholder.Reset()
        Dim transactionHeader As HeaderData
        ' Both reversing prefixes are read once and passed to reverseJournal for each header that
        ' asks for a reversal.
        Dim reversingRefPrefix As String = Global.AdvantageCommonCode.Settings.getValue("transactionReversingRefPrefix")
        Dim reversingExtraRefPrefix As String = Global.AdvantageCommonCode.Settings.getValue("transactionReversingExtraRefPrefix")
        ' Index 0 is the title row. spreadsheetRowNumber is the index plus one, which gives the
        ' row number the user sees: index 1 becomes row 2.
        For rowCount As Integer = 1 To worksheet.spreadsheetRows.Count - 1 '0 is header row.
            transactionHeader = New HeaderData
            transactionHeader.spreadsheetRowNumber = rowCount + 1
            ' One split is created before any field is read, because every line-level value below
            ' is written to splits(0).
            transactionHeader.splits.Add(New SplitData)

            'only read rows that have a value in the type column.
            If worksheet.getCellValueString(rowCount, worksheet.getMatchedColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.Type)) <> String.Empty Then
                ' Rows whose type cell is blank are skipped silently: they are not rejected,
                ' recorded or counted. Each message added to errorLines counts against the row,
                ' and the row is accepted only if the list ends empty.
                Dim errorLines As New List(Of String)
                transactionHeader.type = getMappedValue(worksheet.getCellValueString(rowCount, worksheet.getMatchedColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.Type)), foreignFieldLookupList, StringTable.GetString(-54100222))

                ' The mapped type can be Nothing, for example when the cell read returns Nothing,
                ' so the value is trimmed only when it exists.
                If transactionHeader.type IsNot Nothing Then
                    transactionHeader.type = transactionHeader.type.Trim
                End If
                ' A result of 0 means the type is unrecognised. Both this case and a disallowed
                ' type set -1, so the row carries no usable type into the account lookup and the
                ' later checks.
                transactionHeader.typeAsSdoInteger = HeaderData.getSdoIntegerForTypeString(transactionHeader.type)
                If transactionHeader.typeAsSdoInteger = 0 Then
                    errorLines.Add("Transaction type not recognised: " & transactionHeader.type)
                    transactionHeader.typeAsSdoInteger = -1
                End If
                If HeaderData.disallowedTransactionType(transactionHeader.type) Then
                    errorLines.Add("The Transaction type " & transactionHeader.type & " is not supported.")
                    transactionHeader.typeAsSdoInteger = -1
                End If
                ' The account reference and both nominal fields go through getMappedValue. The
                ' nominal code and the invoice-search nominal code share the same mapping table.
                transactionHeader.ACCOUNT_REF = getMappedValue(worksheet.getCellValueString(rowCount, worksheet.getMatchedColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.AccountReference)), foreignFieldLookupList, StringTable.GetString(-54100062))
                transactionHeader.splits(0).nominalCode = getMappedValue(worksheet.getCellValueString(rowCount, worksheet.getMatchedColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.NominalCode)), foreignFieldLookupList, StringTable.GetString(-54100076))
                transactionHeader.splits(0).invoiceNominalCodeToMatch = getMappedValue(worksheet.getCellValueString(rowCount, worksheet.getMatchedColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.InvoiceSearchNominalCode)), foreignFieldLookupList, StringTable.GetString(-54100076))

                'set currency (if suitable), and department from the account.
                Dim accountInformation As Dictionary(Of String, Object) = Nothing
                ' Any failure in the account lookup, such as an unknown account or the exception
                ' raised for VAT types, becomes a row error. An empty dictionary takes its place,
                ' so the ContainsKey checks that follow fall back to their defaults.
                Try
                    accountInformation = getAccountInformation(transactionHeader)
                Catch ex As Exception
                    errorLines.Add(ex.Message)
                    accountInformation = New Dictionary(Of String, Object)
                End Try

                Dim selectedColumn As Global.AdvantageCommonCode.SpreadsheetColumn
                ' A value in a matched department column wins, otherwise the account's default
                ' department is used. CUShort throws on an empty or non-numeric mapped value,
                ' which sends the row to the general handler below.
                Try
                    selectedColumn = worksheet.getMatchedColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.Department)

                    If selectedColumn.isColumnMatched Then
                        transactionHeader.splits(0).departmentCode = CUShort(getMappedValue(worksheet.getCellValueString(rowCount, selectedColumn), foreignFieldLookupList, StringTable.GetString(-54028144)))
                    ElseIf accountInformation.ContainsKey(StringTable.GetString(-54341845)) Then
                        transactionHeader.splits(0).departmentCode = CUShort(accountInformation(StringTable.GetString(-54341845)))
                    End If

                Catch ex As Global.AdvantageCommonCode.ColumnNotMatchedException
                    ' With no department column at all, the account's default department is used
                    ' when there is one; otherwise departmentCode keeps its default value.
                    If accountInformation.ContainsKey(StringTable.GetString(-54341845)) Then
                        transactionHeader.splits(0).departmentCode = CUShort(accountInformation(StringTable.GetString(-54341845)))
                    End If
                Catch ex As Exception
                    ' The cell is read again to tell a blank cell, which uses the account default,
                    ' from a value that could not be converted. Example: the cell "abc" yields
                    ' "Department cannot be matched: abc" followed by the string-table suffix.
                    Dim departmentValue As String = worksheet.getCellValueString(rowCount, worksheet.getMatchedColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.Department))
                    If departmentValue = String.Empty Then
                        'this value is blank, use the default from account info.
                        If accountInformation.ContainsKey(StringTable.GetString(-54341845)) Then
                            transactionHeader.splits(0).departmentCode = CUShort(accountInformation(StringTable.GetString(-54341845)))
                        End If
                    Else
                        errorLines.Add("Department cannot be matched: " & departmentValue & StringTable.GetString(-54318096))
                    End If
                End Try

                Dim dateString As String
                Try
                    ' The date is required, so a missing column or a value IsDate rejects is a row
                    ' error. IsDate and CDate parse using the current culture.
                    dateString = worksheet.getCellValueString(rowCount, worksheet.getMatchedColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.DateSheet))
                    If IsDate(dateString) Then
                        transactionHeader.DATE = CDate(dateString)
                    Else
                        errorLines.Add(dateString & " is not a recognised date.")
                    End If
                Catch
                    errorLines.Add("Date cannot be matched.")
                End Try

                Dim dateDueString As String
                Try
                    ' The due date is optional, and a blank cell leaves it as Nothing. A bad value
                    ' or a missing column goes to lineErrors rather than errorLines, so by itself
                    ' it does not reject the row in this method.
                    dateDueString = worksheet.getCellValueString(rowCount, worksheet.getMatchedColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.DueDateSheet))
                    If dateDueString = String.Empty Then
                        transactionHeader.DATE_DUE = Nothing
                    ElseIf IsDate(dateDueString) Then
                        transactionHeader.DATE_DUE = CDate(dateDueString)
                    Else
                        transactionHeader.lineErrors.Add(dateDueString & " is not a recognised date.")
                    End If
                Catch
                    transactionHeader.lineErrors.Add("Date cannot be matched.")
                End Try

                ' A reversal date is read only for types 16 and 15. A blank cell means no
                ' reversal. A valid date sets doReversal, so a reversed header is added when the
                ' row is accepted. Bad values go to lineErrors.
                If transactionHeader.typeAsSdoInteger = 16 Or transactionHeader.typeAsSdoInteger = 15 Then
                    'VAT types
                    'get reversal date (if reversal required)
                    Try
                        Dim reversalDateString As String
                        reversalDateString = worksheet.getCellValueString(rowCount, worksheet.getMatchedColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.ReversalDate))
                        If reversalDateString = String.Empty Then
                            transactionHeader.doReversal = False
                        ElseIf IsDate(reversalDateString) Then
                            transactionHeader.reversalDate = CDate(reversalDateString)
                            transactionHeader.doReversal = True
                        Else
                            transactionHeader.lineErrors.Add(reversalDateString & " is not a recognised date.")
                        End If
                    Catch
                        transactionHeader.lineErrors.Add("Date cannot be matched.")
                    End Try
                Else
                    ' Every other type is forced not to reverse, even if a reversal date column
                    ' holds a value.
                    transactionHeader.doReversal = False
                End If


                ' The mapping names for ref and extraRef are the same string-table entries that
                ' the allocation setting selects below. In "movedToInvoices" mode, allocation refs
                ' are translated through the ref table; in "doNotMoveToInvoices" mode, through the
                ' extraRef table.
                transactionHeader.ref = getMappedValue(worksheet.getCellValueString(rowCount, worksheet.getMatchedColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.Ref)), foreignFieldLookupList, StringTable.GetString(-54303763))
                transactionHeader.splits(0).extraRef = getMappedValue(worksheet.getCellValueString(rowCount, worksheet.getMatchedColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.ExtraRef)), foreignFieldLookupList, StringTable.GetString(-54100005))
                transactionHeader.allocationRefs = New List(Of String)
                Dim allocationIdentifier As String = Nothing
                ' Any setting value other than these two leaves allocationIdentifier as Nothing,
                ' and allocationRefs stays empty.
                Select Case Global.AdvantageCommonCode.Settings.getValue("transactionAllocationReferences")
                    Case "movedToInvoices"
                        allocationIdentifier = StringTable.GetString(-54303763)
                    Case "doNotMoveToInvoices"
                        allocationIdentifier = StringTable.GetString(-54418504)
                End Select
                If allocationIdentifier IsNot Nothing Then
                    Dim foreignAllocationRefList As String = worksheet.getCellValueString(rowCount, worksheet.getMatchedColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.AllocationRefs))
                    If foreignAllocationRefList Is Nothing Then foreignAllocationRefList = String.Empty
                    ' The cell is split on commas and each piece is mapped on its own, with no
                    ' trimming. "A1,B2" gives two entries, while "A1, B2" keeps " B2" with its
                    ' space. A blank cell gives one empty entry, which getMappedValue returns
                    ' unchanged.
                    Dim foreignAllocationRefArray() As String = foreignAllocationRefList.Split(","c)
                    For Each foreignAllocationRef As String In foreignAllocationRefArray
                        Dim nativeAllocationRef As String = getMappedValue(foreignAllocationRef, foreignFieldLookupList, allocationIdentifier)
                        transactionHeader.allocationRefs.Add(nativeAllocationRef)
                    Next
                End If
                ' Details are stored as read, without mapping. Truncation to 60 characters happens
                ' only once the row is accepted.
                transactionHeader.splits(0).details = worksheet.getCellValueString(rowCount, worksheet.getMatchedColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.Details))


                Try
                    ' The cell's Double is converted to Decimal. A validation failure keeps the
                    ' library's own message. A missing net column is a row error, because the net
                    ' amount column is required. Any other exception type is not caught here and
                    ' ends the import.
                    transactionHeader.splits(0).foreignNetAmount = CDec(worksheet.getCellValueDouble(rowCount, worksheet.getMatchedColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.netAmount), True))
                Catch ex As Global.AdvantageCommonCode.CellValidationException
                    errorLines.Add(ex.Message) ' the error message is self-explanatory.
                Catch ex As Global.AdvantageCommonCode.ColumnNotMatchedException
                    errorLines.Add("Net Amount column header not recognised.")
                End Try


                Try
                    ' The cell is decoded first, then mapped through the VAT table (which decodes
                    ' again), and then converted with CUShort. Any failure, including a missing
                    ' column, falls back to the account's default tax code or to
                    ' getVatCodeOrHeld's default. Exceptions thrown by the fallback itself are not
                    ' caught here.
                    transactionHeader.splits(0).taxCode = CUShort(getMappedValue(CStr(TransactionFunctions.DecodeTaxCode(worksheet.getCellValueString(rowCount, worksheet.getMatchedColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.taxCode)))), foreignFieldLookupList, "vatCodeTransactionLine"))
                Catch
                    'get from account and type if possible.
                    If accountInformation.ContainsKey(StringTable.GetString(-54304525)) Then
                        transactionHeader.splits(0).taxCode = CUShort(TransactionFunctions.DecodeTaxCode(getVatCodeOrHeld(transactionHeader.type, CStr(accountInformation(StringTable.GetString(-54304525))))))
                    Else
                        transactionHeader.splits(0).taxCode = CUShort(TransactionFunctions.DecodeTaxCode(getVatCodeOrHeld(transactionHeader.type, Nothing)))
                    End If
                End Try


                Try
                    ' When there is no tax amount column, calculateNetAndTaxAmounts treats the net
                    ' amount cell as a gross figure and splits it using the tax code chosen above.
                    ' This is why the tax code is set before this step.
                    transactionHeader.splits(0).foreignTaxAmount = CDec(worksheet.getCellValueDouble(rowCount, worksheet.getMatchedColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.taxAmount), True))
                Catch ex As Global.AdvantageCommonCode.CellValidationException
                    errorLines.Add(ex.Message) ' the error message is self-explanatory.
                Catch ex As Global.AdvantageCommonCode.ColumnNotMatchedException
                    'See if we can calculate the net and tax amounts.
                    calculateNetAndTaxAmounts(transactionHeader)
                End Try

                Try
                    transactionHeader.exchangeRate = CDec(worksheet.getCellValueDouble(rowCount, worksheet.getMatchedColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.exchangeRate), False))
                    If accountInformation.ContainsKey(StringTable.GetString(-54326878)) Then
                        ' Only customer, supplier and bank accounts (the last including VAT
                        ' nominals that are bank accounts) provide a currency. For other accounts,
                        ' currencyId keeps its default before the lookup by id.
                        transactionHeader.currencyId = CInt(accountInformation(StringTable.GetString(-54326878)))
                    End If
                    Dim currencySetup As CurrencyFunctions.Currency = CurrencyFunctions.Currency.getCurrencyById(transactionHeader.currencyId)
                    transactionHeader.currencyCode = currencySetup.CODE
                Catch ex As Global.AdvantageCommonCode.CellValidationException
                    errorLines.Add(ex.Message) ' the error message is self-explanatory.
                Catch ex As Global.AdvantageCommonCode.ColumnNotMatchedException
                    ' The base currency, or an empty currency code, gets a rate of 1. Any other
                    ' currency takes its rate from the currency list.
                    If transactionHeader.currencyCode = String.Empty Or transactionHeader.currencyCode = CurrencyFunctions.Currency.getBaseCurrency().CODE Then
                        transactionHeader.exchangeRate = 1
                    Else
                        'set rate from list if possible.
                        transactionHeader.exchangeRate = CurrencyFunctions.Currency.getCurrencyFromList(transactionHeader.currencyCode).EXCHANGE_RATE
                    End If
                Catch ex As RecordExceptions.RecordFormatException
                    errorLines.Add(ex.Message)
                End Try


                ' Comparing a Decimal with Nothing tests for zero. A rate of 0 is therefore
                ' replaced here, with 1 for the base currency or the listed rate otherwise. This
                ' keeps the division below from seeing zero whenever a replacement rate exists.
                If transactionHeader.exchangeRate = Nothing Then
                    'no exchange rate was set
                    If transactionHeader.currencyCode = String.Empty Or transactionHeader.currencyCode = CurrencyFunctions.Currency.getBaseCurrency().CODE Then
                        transactionHeader.exchangeRate = 1
                    Else
                        'set rate from list if possible.
                        transactionHeader.exchangeRate = CurrencyFunctions.Currency.getCurrencyFromList(transactionHeader.currencyCode).EXCHANGE_RATE
                    End If
                End If

                ' Home amounts are the foreign amounts divided by the rate and rounded to cents.
                ' Example: foreign net 120.00 and tax 24.00 at rate 1.2 give 100.00 and 20.00. A
                ' zero rate throws here, and that exception is recorded as a row error.
                Try
                    'calculate the home net and tax amounts from the foreign amount and exchange rate.
                    transactionHeader.splits(0).netAmount = DataHelpers.RoundToCents(transactionHeader.splits(0).foreignNetAmount / transactionHeader.exchangeRate)
                    transactionHeader.splits(0).taxAmount = DataHelpers.RoundToCents(transactionHeader.splits(0).foreignTaxAmount / transactionHeader.exchangeRate)
                Catch ex As Exception
                    errorLines.Add(ex.Message)
                End Try

                ' The username is taken as read. The project and cost code references go through
                ' their own mapping tables.
                transactionHeader.username = worksheet.getCellValueString(rowCount, worksheet.getMatchedColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.username))
                transactionHeader.splits(0).projectRef = getMappedValue(worksheet.getCellValueString(rowCount, worksheet.getMatchedColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.projectRef)), foreignFieldLookupList, StringTable.GetString(-54300763))
                transactionHeader.splits(0).costCodeRef = getMappedValue(worksheet.getCellValueString(rowCount, worksheet.getMatchedColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.CostCodeRef)), foreignFieldLookupList, StringTable.GetString(-54100444))
                Try
                    ' The integer cell is turned into a string, mapped, and converted back with
                    ' CInt. A blank cell raises CellValidationException, which becomes fund 0.
                    ' Other invalid cells become row errors. Any other exception from this block
                    ' ends BuildTransactions.
                    transactionHeader.splits(0).fundNumber = CInt(getMappedValue(CStr(worksheet.getCellValueInteger(rowCount, worksheet.getMatchedColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.FundNumber), False)), foreignFieldLookupList, StringTable.GetString(-54100460)))
                Catch ex As Global.AdvantageCommonCode.CellValidationException
                    If worksheet.getCellValueString(rowCount, worksheet.getMatchedColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.FundNumber)) = String.Empty Then
                        transactionHeader.splits(0).fundNumber = 0
                    Else
                        errorLines.Add(ex.Message)
                    End If
                End Try

                ' The converted home amounts are tested, not the foreign ones, so either amount
                ' below zero rejects the row.
                If transactionHeader.splits(0).netAmount < 0 Or transactionHeader.splits(0).taxAmount < 0 Then
                    'negative amounts not allowed
                    errorLines.Add("Negative values not allowed on import.")
                End If

                ' Comparing with Nothing here means the amount is nonzero. For a recognised type
                ' in the no-VAT-code list, a nonzero tax amount is refused unless the VAT
                ' cash-accounting scheme is set.
                If HeaderData.getSdoIntegerForTypeString(transactionHeader.type) > 0 And TransactionFunctions.Constants.docTypesThatDoNotUseVatCodes.Contains(transactionHeader.type) Then
                    ' the type does not use a vat code
                    If transactionHeader.splits(0).taxAmount <> Nothing And Not SetupDataFunctions.SetupData.isVatCashAccountingScheme() Then
                        errorLines.Add("This transaction type does not use a VAT code. Cash-accounting is not selected, so the entered VAT code must be blank or zero.")
                    End If
                End If

                ' Messages from HeaderData's own check of required information, run in spreadsheet
                ' mode, are added to this row's list.
                errorLines.AddRange(transactionHeader.checkAllRequiredInformationIsPresent(HeaderData.RequiredInformationCheck.Spreadsheet))

                ' Account errors are added only if the exact text is not already present, so a
                ' message repeated from the account lookup appears once.
                Dim accountErrors As List(Of String) = transactionHeader.verifyAccountsExist()
                For Each errorLine As String In accountErrors
                    If Not errorLines.Contains(errorLine) Then errorLines.Add(errorLine)
                Next

                ' Only rows with a project reference are checked here. Types "5" and "6" must
                ' leave the cost code blank, and every other type must supply one. The message is
                ' built from string-table fragments placed around the type.
                If transactionHeader.splits(0).projectRef <> String.Empty Then
                    'project number could be valid - check if cost code is needed.
                    If transactionHeader.type = "5" Or transactionHeader.type = "6" Then
                        'cost code not needed for this transaction type.
                        If transactionHeader.splits(0).costCodeRef <> String.Empty Then
                            errorLines.Add(StringTable.GetString(-54100314) & transactionHeader.type & StringTable.GetString(-54100347))
                        End If
                    Else
                        'cost code needed
                        If transactionHeader.splits(0).costCodeRef = String.Empty Then
                            errorLines.Add(StringTable.GetString(-54100314) & transactionHeader.type & StringTable.GetString(-54100254))
                        End If
                    End If
                End If


                ' Truncation happens only for accepted rows, and the flags record it: details keep
                ' their first 60 characters, ref and extraRef their first 30. A value of Nothing
                ' becomes an empty string. Example: 75-character details keep characters 1 to 60
                ' and set detailsTruncated.
                If errorLines.Count = 0 Then
                    If transactionHeader.splits(0).details Is Nothing Then
                        transactionHeader.splits(0).details = String.Empty
                    ElseIf transactionHeader.splits(0).details.Length > 60 Then
                        transactionHeader.splits(0).details = transactionHeader.splits(0).details.Substring(0, 60)
                        transactionHeader.detailsTruncated = True
                    End If
                    If transactionHeader.splits(0).extraRef Is Nothing Then
                        transactionHeader.splits(0).extraRef = String.Empty
                    ElseIf transactionHeader.splits(0).extraRef.Length > 30 Then
                        transactionHeader.splits(0).extraRef = transactionHeader.splits(0).extraRef.Substring(0, 30)
                        transactionHeader.extraRefTruncated = True
                    End If
                    If transactionHeader.ref Is Nothing Then
                        transactionHeader.ref = String.Empty
                    ElseIf transactionHeader.ref.Length > 30 Then
                        transactionHeader.ref = transactionHeader.ref.Substring(0, 30)
                        transactionHeader.refTruncated = True
                    End If


                    ' The reversal is added directly after its original. RestoreRejectedRows later
                    ' removes headers by spreadsheet row number.
                    Me.Headers.Add(transactionHeader)
                    If transactionHeader.doReversal Then
                        Dim reversedHeader As HeaderData = transactionHeader.reverseJournal(reversingRefPrefix, reversingExtraRefPrefix)
                        Me.Headers.Add(reversedHeader)
                    End If
                Else
                    ' Each row number is used only once in this loop. The raw row is kept
                    ' unchanged so that it can be written back out for correction.
                    Me.ErrorsByRow.Add(transactionHeader.spreadsheetRowNumber, errorLines)
                    Me.RejectedRows.Add(worksheet.spreadsheetRows(rowCount))
                End If

            End If
        Next
        ' The title row is added only when at least one row was rejected. RestoreRejectedRows adds
        ' it itself if warnings move rows when this list is empty.
        If Me.RejectedRows.Count > 0 Then
            'insert header row in temp list of rows (in case of warnings being found later - rows without warnings will be added back to the import spreadsheet).
            Me.RejectedRows.Insert(0, worksheet.spreadsheetRows(0))
        End If

        ' The balance check runs over all accepted headers, including reversals. Its messages go
        ' under key 0, which the export shows with a blank row cell.
        Dim balanceErrors As List(Of String) = HeaderData.ensureTransactionImportsBalance(Me.Headers)
        If balanceErrors.Count > 0 Then
            Me.ErrorsByRow.Add(0, balanceErrors)
        End If

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Finished validating spreadsheet.", 32804US, 0S, 0)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Checking to see if there are any warnings as well as errors.", 32805US, 0S, 0)
        ' The field is passed ByRef, so it ends up holding the new dictionary that
        ' LoadReferenceMatches builds, sorted by key.
        LoadReferenceMatches(Me.ReferenceMatches)

        ' This step must follow LoadReferenceMatches because it reads ReferenceMatches. It must
        ' also come before consolidation, because it removes headers by their spreadsheet row
        ' numbers.
        RestoreRejectedRows(worksheet)

        ' Consolidation runs last, on the headers that survived validation and any removal of
        ' warned rows.
        Me.Headers = TransactionFunctions.ConsolidateHeaders(Me.Headers)

    End Sub

    ''' <summary>
    ''' Chooses the kind of account from the type group and returns its defaults under string-table
    ''' keys. Customers and suppliers give currency, department and default tax code; bank accounts
    ''' give currency only; any other type gives an empty dictionary. Lookup failures in the first
    ''' three branches reach the caller, which records them as row errors.
    ''' </summary>
    Private Function getAccountInformation(ByVal transactionHeader As HeaderData) As Dictionary(Of String, Object)
        Dim accountInformation As New Dictionary(Of String, Object)
        If SplitData.customerTransactionTypes.Contains(transactionHeader.typeAsSdoInteger) Then

            ' FindRecord takes a string-table record kind and the account reference, and its
            ' result is cast to the customer type.
            Dim customerCode As CustomerFunctions.Customer = CType(RecordExceptions.EmptyPlaceholder.FindRecord(StringTable.GetString(-54300867), transactionHeader.ACCOUNT_REF), CustomerFunctions.Customer)
            accountInformation.Add(StringTable.GetString(-54326878), customerCode.CURRENCY)
            accountInformation.Add(StringTable.GetString(-54341845), customerCode.DEPT_NUMBER)
            accountInformation.Add(StringTable.GetString(-54304525), customerCode.DEF_TAX_CODE)

        ElseIf SplitData.supplierTransactionTypes.Contains(transactionHeader.typeAsSdoInteger) Then
            Dim supplierCode As SupplierFunctions.SupplierCode = CType(RecordExceptions.EmptyPlaceholder.FindRecord(StringTable.GetString(-54300881), transactionHeader.ACCOUNT_REF), SupplierFunctions.SupplierCode)
            accountInformation.Add(StringTable.GetString(-54326878), supplierCode.CURRENCY)
            accountInformation.Add(StringTable.GetString(-54341845), supplierCode.DEPT_NUMBER)
            accountInformation.Add(StringTable.GetString(-54304525), supplierCode.DEF_TAX_CODE)

        ElseIf SplitData.bankTransactionTypes.Contains(transactionHeader.typeAsSdoInteger) Then
            Dim bankCode As BankFunctions.BankCode = CType(RecordExceptions.EmptyPlaceholder.FindRecord(StringTable.GetString(-54300922), transactionHeader.ACCOUNT_REF), BankFunctions.BankCode)
            ' Bank accounts contribute only a currency, so the department and tax code fall back
            ' to the defaults used in BuildTransactions.
            accountInformation.Add(StringTable.GetString(-54326878), bankCode.CURRENCY)

        ElseIf transactionHeader.typeAsSdoInteger = 16 Or transactionHeader.typeAsSdoInteger = 15 Then

            ' could be a bank or nominal code (VAT types 15 and 16 use the Nominal Code as Account Reference).
            Try
                ' For the VAT types, the first split's nominal code is looked up. Only when that
                ' nominal is of bank type is the bank record read for its currency.
                Dim nominalCode As NominalFunctions.NominalCode = CType(RecordExceptions.EmptyPlaceholder.FindRecord(StringTable.GetString(-54300910), transactionHeader.splits(0).nominalCode), NominalFunctions.NominalCode)
                If nominalCode.ACCOUNT_TYPE = NominalFunctions.NominalAccountType.sdoTypeBank Then
                    Dim bankCode As BankFunctions.BankCode = CType(RecordExceptions.EmptyPlaceholder.FindRecord(StringTable.GetString(-54300922), transactionHeader.splits(0).nominalCode), BankFunctions.BankCode)
                    accountInformation.Add(StringTable.GetString(-54326878), bankCode.CURRENCY)
                End If
            Catch ex As Exception
                ' Any failure while looking up the nominal or the bank is raised again as a
                ' RecoverableException naming the nominal code. BuildTransactions records it as a
                ' row error.
                Throw New Global.AdvantageCommonCode.RecoverableException("Nominal Code file not updated - cannot identify bank accounts for nominal code " & transactionHeader.splits(0).nominalCode & StringTable.GetString(-54318096))
            End Try
        End If
        Return accountInformation
    End Function

    Friend Sub RecordSummary()
        ' Warnings are worked out from the current Headers, so call this after ImportFile. Each
        ' call adds one more summary line.
        Dim warningList As List(Of String) = TransactionFunctions.IdentifyWarnings(ZenneRo.Constants.ConnectionMode.Standard, Me.Headers)
        ProgressReporter.ReportProgress(100, StringTable.GetString(-54100655))

        If warningList.Count = 0 Then
            ' Example: with 3 headers and no warnings, the line reads "3 transactions passed all
            ' tests."
            Me.ImportSummaries.Add(Me.Headers.Count.ToString & " transactions passed all tests.")
        Else
            Dim errorLine As String = Me.Headers.Count.ToString & " transactions passed initial checks. Warnings:"
            For Each errorLineHeader As String In warningList
                ' Each warning is followed by a string-table separator, and the combined text goes
                ' into a single summary entry.
                errorLine &= errorLineHeader & StringTable.GetString(-54354758)
            Next
            Me.ImportSummaries.Add(errorLine)
        End If
    End Sub

    ''' <summary>
    ''' Lists the 20 fields the importer knows, each with its settings name, a second string-table
    ''' entry, and a flag. The flag is True for the type, account reference, nominal code, date and
    ''' net amount, and False for the rest. The worksheet matches the header row against this list.
    ''' </summary>
    Private Function getSpreadsheetColumns(ByRef worksheet As Global.AdvantageCommonCode.ExcelWorksheet, ByVal columnHeaders As Global.AdvantageCommonCode.SpreadsheetRow) As List(Of Global.AdvantageCommonCode.SpreadsheetColumn)
        Dim requiredFields2 As New List(Of Global.AdvantageCommonCode.SpreadsheetColumn) From {
            New Global.AdvantageCommonCode.SpreadsheetColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.Type, StringTable.GetString(-54352734), StringTable.GetString(-54009896), True),
            New Global.AdvantageCommonCode.SpreadsheetColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.AccountReference, StringTable.GetString(-54010202), StringTable.GetString(-54010260), True),
            New Global.AdvantageCommonCode.SpreadsheetColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.NominalCode, StringTable.GetString(-54010620), StringTable.GetString(-54010157), True),
            New Global.AdvantageCommonCode.SpreadsheetColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.Department, StringTable.GetString(-54010400), StringTable.GetString(-54010441), False),
            New Global.AdvantageCommonCode.SpreadsheetColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.DateSheet, StringTable.GetString(-54418932), StringTable.GetString(-54010855), True),
            New Global.AdvantageCommonCode.SpreadsheetColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.DueDateSheet, StringTable.GetString(-54010648), StringTable.GetString(-54010707), False),
            New Global.AdvantageCommonCode.SpreadsheetColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.Ref, StringTable.GetString(-54303763), StringTable.GetString(-54011085), False),
            New Global.AdvantageCommonCode.SpreadsheetColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.Details, StringTable.GetString(-54418823), StringTable.GetString(-54011060), False),
            New Global.AdvantageCommonCode.SpreadsheetColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.netAmount, StringTable.GetString(-54011358), StringTable.GetString(-54010909), True),
            New Global.AdvantageCommonCode.SpreadsheetColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.taxCode, "vatCodeTransactionLine", StringTable.GetString(-54011295), False),
            New Global.AdvantageCommonCode.SpreadsheetColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.taxAmount, StringTable.GetString(-54011594), StringTable.GetString(-54011145), False),
            New Global.AdvantageCommonCode.SpreadsheetColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.exchangeRate, StringTable.GetString(-54011478), StringTable.GetString(-54011531), False),
            New Global.AdvantageCommonCode.SpreadsheetColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.ExtraRef, StringTable.GetString(-54418504), StringTable.GetString(-54011409), False),
            New Global.AdvantageCommonCode.SpreadsheetColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.username, StringTable.GetString(-54011735), StringTable.GetString(-54011797), False),
            New Global.AdvantageCommonCode.SpreadsheetColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.projectRef, StringTable.GetString(-54012106), StringTable.GetString(-54011661), False),
            New Global.AdvantageCommonCode.SpreadsheetColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.CostCodeRef, StringTable.GetString(-54011996), StringTable.GetString(-54012061), False),
            New Global.AdvantageCommonCode.SpreadsheetColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.FundNumber, StringTable.GetString(-54012408), StringTable.GetString(-54011938), False),
            New Global.AdvantageCommonCode.SpreadsheetColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.ReversalDate, StringTable.GetString(-54012175), StringTable.GetString(-54012343), False),
            New Global.AdvantageCommonCode.SpreadsheetColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.InvoiceSearchNominalCode, StringTable.GetString(-54023108), StringTable.GetString(-54022776), False),
            New Global.AdvantageCommonCode.SpreadsheetColumn(Global.AdvantageCommonCode.SpreadsheetImportFields.AllocationRefs, StringTable.GetString(-54023374), StringTable.GetString(-54022922), False)
        }

        Dim currentSettingValues As New Dictionary(Of String, String)
        For Each col As Global.AdvantageCommonCode.SpreadsheetColumn In requiredFields2
            ' The current value of each column's setting is passed in, keyed by
            ' settingsParameterName. Dictionary.Add throws if two columns share a name.
            currentSettingValues.Add(col.settingsParameterName, Global.AdvantageCommonCode.Settings.getValue(col.settingsParameterName))
        Next

        ' The info line about the matched columns is logged. The full column list goes back to
        ' setMatchedColumns.
        Dim matchedColumnInfo As Global.AdvantageCommonCode.MatchedColumnInformation = worksheet.getColumnHeadersInImportSpreadsheet(columnHeaders, requiredFields2, currentSettingValues)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, matchedColumnInfo.infoLine, 32806US, 0S, 0)
        Return matchedColumnInfo.fullColumnList
    End Function


    ''' <summary>
    ''' Runs only when there are warnings and the "warningshowDuplicates" setting is True. In that
    ''' case, warned rows are treated like rejected ones: their raw rows join RejectedRows, their
    ''' warnings join ErrorsByRow, and their headers leave Headers. Otherwise the warnings remain
    ''' only in ReferenceMatches.
    ''' </summary>
    Friend Sub RestoreRejectedRows(ByVal worksheet As Global.AdvantageCommonCode.ExcelWorksheet)
        If Me.ReferenceMatches.Count > 0 AndAlso Global.AdvantageCommonCode.Settings.getBooleanValue("warningshowDuplicates") = True Then
            ' Headers is rebuilt from a deep copy, leaving out every header whose row number has
            ' warnings.
            Dim completeSpreadsheetHeaders As List(Of HeaderData) = DataHelpers.DeepClone(Of List(Of HeaderData))(Me.Headers)
            Me.Headers.Clear()
            ' The title row has to come first in RejectedRows, and BuildTransactions adds it only
            ' when there were rejections.
            If Me.RejectedRows.Count = 0 Then
                'put the header row back in.
                Me.RejectedRows.Insert(0, worksheet.spreadsheetRows(0))
            End If
            For Each warningHeaderLine As KeyValuePair(Of Integer, List(Of String)) In Me.ReferenceMatches
                'add error row back into spreadsheetrows
                Me.RejectedRows.Add(worksheet.spreadsheetRows(warningHeaderLine.Key - 1))
                completeSpreadsheetHeaders.RemoveAll(Function(h) h.spreadsheetRowNumber = warningHeaderLine.Key)  ' prevent it (and its reversal) being re-imported.
                ' The warning keys come from the row numbers of headers in Headers, which were
                ' accepted rows, so they are separate from the rejected rows' keys. The key is the
                ' 1-based row number, so key 5 refers to spreadsheetRows(4).
                Me.ErrorsByRow.Add(warningHeaderLine.Key, warningHeaderLine.Value)
            Next

            ' Entries that are Nothing in the copy are skipped when Headers is refilled.
            For Each header As HeaderData In completeSpreadsheetHeaders
                If header IsNot Nothing Then
                    Me.Headers.Add(header)
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' The setting is compared with the option list. Index 0 means no warnings, 1 means header
    ''' references only (mode 0), 2 means extra references only (mode 1), and 3 means both (mode 2).
    ''' Any other value produces no warnings.
    ''' </summary>
    Friend Sub LoadReferenceMatches(ByRef warningList As Dictionary(Of Integer, List(Of String)))
        warningList.Clear()
        Dim optimiseOption As String = Global.AdvantageCommonCode.Settings.getValue("duplicateRefWarningsGenerate")
        If optimiseOption <> TransactionFunctions.duplicateReferenceWarningOptions(0) Then

            If optimiseOption = TransactionFunctions.duplicateReferenceWarningOptions(1) Then 'duplicate header references only.
                optimiseWarningList(warningList, 0)
            ElseIf optimiseOption = TransactionFunctions.duplicateReferenceWarningOptions(2) Then 'duplicate extra references only.
                optimiseWarningList(warningList, 1)
            ElseIf optimiseOption = TransactionFunctions.duplicateReferenceWarningOptions(3) Then 'both header and extra references.
                optimiseWarningList(warningList, 2)
            End If

        End If

        ' The warnings are rebuilt from a key-sorted sequence. Since warningList is ByRef, the
        ' caller's variable is replaced by this new dictionary.
        warningList = warningList.OrderBy(Function(p) p.Key).ToDictionary(Function(p) p.Key, Function(p) p.Value)

    End Sub

    Private Sub optimiseWarningList(ByVal warningList As Dictionary(Of Integer, List(Of String)), ByVal optimiseOption As Integer)
        ' Stored transactions are compared first, and only those with a non-empty INV_REF. After
        ' that, the spreadsheet's own headers are compared with each other.
        Dim headers As List(Of HeaderData) = HeaderData.getHeaders(ZenneRo.Constants.ConnectionMode.Standard, True)
        For Each header As HeaderData In headers
            If header.INV_REF <> String.Empty Then
                'consider this warning line for inclusion.
                optimiseCompareHeader(header, warningList, optimiseOption)
            End If
        Next
        optimiseCompareExistingSpreadsheet(Me.Headers, warningList, optimiseOption)

    End Sub


    ''' <summary>
    ''' Compares one stored transaction with every spreadsheet header. A warning is always placed on
    ''' the spreadsheet header's row. The stored transaction's numbers appear in the text, so the
    ''' user can check it.
    ''' </summary>
    Private Sub optimiseCompareHeader(ByVal transactionHeader As HeaderData, ByVal warningList As Dictionary(Of Integer, List(Of String)), ByVal optimiseOption As Integer)

        For Each existingHeader As HeaderData In Me.Headers

            If optimiseOption = 0 Or optimiseOption = 2 Then
                If referencesMatch(existingHeader.ref, transactionHeader.INV_REF, existingHeader.ACCOUNT_REF, transactionHeader.ACCOUNT_REF, existingHeader.type, transactionHeader.type) = True Then
                    ' The stored transaction's splits are read, and the first one's TRAN_NUMBER
                    ' goes into the message. If the spreadsheet header has no account, the stored
                    ' transaction's account is shown.
                    Dim splits As List(Of SplitData) = SplitData.getSplitsForHeader(transactionHeader.FIRST_SPLIT, True)
                    Dim accountRef As String = existingHeader.ACCOUNT_REF
                    If accountRef = String.Empty Then
                        accountRef = transactionHeader.ACCOUNT_REF
                    End If
                    addWarningToWarningsList(existingHeader.type, splits(0).TRAN_NUMBER, StringTable.GetString(-54303763), existingHeader.ref, accountRef, existingHeader.spreadsheetRowNumber, warningList, StringTable.GetString(-54100528))
                End If
            End If

            If optimiseOption = 1 Or optimiseOption = 2 Then
                ' In extra-reference mode, every stored split's extraRef is tested against every
                ' split of the spreadsheet header, using the stored split's type. The message
                ' quotes FIRST_SPLIT instead of TRAN_NUMBER.
                Dim splits As List(Of SplitData) = SplitData.getSplitsForHeader(transactionHeader.FIRST_SPLIT, True)
                For Each split As SplitData In splits
                    For Each existingSplit As SplitData In existingHeader.splits
                        If referencesMatch(existingSplit.extraRef, split.extraRef, existingHeader.ACCOUNT_REF, transactionHeader.ACCOUNT_REF, existingHeader.type, split.type) = True Then
                            addWarningToWarningsList(existingHeader.type, transactionHeader.FIRST_SPLIT, StringTable.GetString(-54418504), existingSplit.extraRef, existingHeader.ACCOUNT_REF, existingHeader.spreadsheetRowNumber, warningList, StringTable.GetString(-54100528))
                        End If
                    Next
                Next
            End If

        Next
    End Sub

    Private Function referencesMatch(ByVal existingHeaderRefToCompare As String, ByVal newHeaderRefToCompare As String, ByVal existingHeaderAccount As String, ByVal newHeaderAccount As String, ByVal existingType As String, ByVal newType As String) As Boolean
        Dim warning As Boolean = False
        ' Both references must be equal and the first must be non-empty, and the types must be
        ' equal. Only the first account acts as a wildcard when blank. Example:
        ' ("INV1","INV1","","ABC","1","1") is True, while ("INV1","INV1","XYZ","ABC","1","1") is
        ' False.
        If existingHeaderRefToCompare <> String.Empty And existingHeaderRefToCompare = newHeaderRefToCompare And existingType = newType And (existingHeaderAccount = String.Empty Or existingHeaderAccount = newHeaderAccount) Then
            warning = True
        End If
        Return warning
    End Function


    Private Sub optimiseCompareExistingSpreadsheet(ByVal list As List(Of HeaderData), ByVal warningList As Dictionary(Of Integer, List(Of String)), ByVal optimiseOption As Integer)
        For Each header As HeaderData In list
            ' A header acts as the source of a comparison only when its own ref is non-empty. This
            ' holds for the extra-reference checks too.
            If header.ref <> String.Empty Then
                If optimiseOption = 0 Or optimiseOption = 2 Then
                    'check the header reference against all rows.
                    compareReferenceAgainstSpreadsheet(header.spreadsheetRowNumber, 0, header.ref, header.ACCOUNT_REF, header.type, list, warningList, optimiseOption)
                End If
                If optimiseOption = 1 Or optimiseOption = 2 Then
                    'check each split's extra reference against all rows.
                    Dim splitCount As Integer = 0
                    For Each split As SplitData In header.splits
                        ' The position of the split is passed along so that the comparison can
                        ' skip the source split itself when it checks other splits on the same
                        ' row.
                        compareReferenceAgainstSpreadsheet(header.spreadsheetRowNumber, splitCount, split.extraRef, header.ACCOUNT_REF, header.type, list, warningList, optimiseOption)
                        splitCount += 1
                    Next
                End If
            End If
        Next
    End Sub

    Private Sub compareReferenceAgainstSpreadsheet(ByVal existingSpreadsheetRowNumber As Integer, ByVal existingSplitNumber As Integer, ByVal existingRef As String, ByVal existingAccount As String, ByVal existingType As String, ByVal list As List(Of HeaderData), ByVal warningList As Dictionary(Of Integer, List(Of String)), ByVal optimiseOption As Integer)
        Dim stopChecking As Boolean
        Dim laterSplitCount As Integer
        Dim warningType As String
        For Each laterHeader As HeaderData In list
            If Not stopChecking Then
                ' The warning goes on the other row, not the source row. Both rows of a pair act
                ' as source in turn, so both get flagged. Example: rows 2 and 5 share ref "INV9",
                ' type and account, which adds one warning at key 5 and another at key 2.
                If (optimiseOption = 0 Or optimiseOption = 2) AndAlso (Not (laterHeader.spreadsheetRowNumber = existingSpreadsheetRowNumber) And referencesMatch(laterHeader.ref, existingRef, laterHeader.ACCOUNT_REF, existingAccount, laterHeader.type, existingType)) Then
                    addWarningToWarningsList(laterHeader.type, -1, StringTable.GetString(-54303763), laterHeader.ref, existingAccount, laterHeader.spreadsheetRowNumber, warningList, StringTable.GetString(-54100937))
                End If
                If optimiseOption = 1 Or optimiseOption = 2 Then
                    laterSplitCount = 0
                    For Each laterSplit As SplitData In laterHeader.splits
                        ' Splits on other rows are compared, and so are the other splits on the
                        ' same row. With option 2 both checks run on every call, so a header
                        ' reference is also compared with other rows' extra references, and the
                        ' reverse.
                        If ((Not (laterHeader.spreadsheetRowNumber = existingSpreadsheetRowNumber)) Or (laterHeader.spreadsheetRowNumber = existingSpreadsheetRowNumber And Not (laterSplitCount = existingSplitNumber))) And referencesMatch(laterSplit.extraRef, existingRef, laterHeader.ACCOUNT_REF, existingAccount, laterHeader.type, existingType) Then
                            warningType = StringTable.GetString(-54100937)
                            ' A match within the same row uses a different string-table warning
                            ' text from a match between rows.
                            If laterHeader.spreadsheetRowNumber = existingSpreadsheetRowNumber And Not (laterSplitCount = existingSplitNumber) Then
                                warningType = StringTable.GetString(-54100977)
                            End If
                            addWarningToWarningsList(laterHeader.type, -1, StringTable.GetString(-54418504), laterSplit.extraRef, existingAccount, laterHeader.spreadsheetRowNumber, warningList, warningType)
                        End If
                        laterSplitCount += 1
                    Next
                End If
            End If
        Next
    End Sub

    Private Sub addWarningToWarningsList(ByVal transactionType As String, ByVal checkThisTransactionNumber As Integer, ByVal refHeader As String, ByVal refValue As String, ByVal accountValue As String, ByVal spreadsheetRow As Integer, ByVal warningList As Dictionary(Of Integer, List(Of String)), ByVal warningType As String)
        ' The message is built from string-table fragments. The account part is added only when it
        ' is non-empty, and the transaction-number part only when the number is not -1.
        Dim error1 As String = refHeader & StringTable.GetString(-54100899) & refValue & StringTable.GetString(-54100908) & warningType
        If accountValue <> String.Empty Then
            error1 = error1 & StringTable.GetString(-54100913) & accountValue & StringTable.GetString(-54100814)
        End If
        error1 = error1 & StringTable.GetString(-54100822) & transactionType & StringTable.GetString(-54100814)
        If checkThisTransactionNumber <> -1 Then
            error1 = error1 & StringTable.GetString(-54100846) & checkThisTransactionNumber.ToString & StringTable.GetString(-54298159)
        End If

        ' The first warning for a row creates its list. Later warnings are added only if they are
        ' not duplicates.
        If warningList.ContainsKey(spreadsheetRow) Then
            Dim errors As List(Of String) = warningList(spreadsheetRow)
            Dim multipleErrorIndex As Integer = -1
            ' When the message carries a transaction-number part, an existing warning containing
            ' the same text up to that part counts as a duplicate. So one reference matching
            ' several stored transactions is reported once, with the first number found.
            If error1.IndexOf(StringTable.GetString(-54100846)) >= 0 Then
                'the duplicate error might only differ (later in the string) by a transaction number.
                Dim errorPrefix As String = error1.Substring(0, error1.IndexOf(StringTable.GetString(-54100846)))
                multipleErrorIndex = errors.FindIndex(Function(existingError) existingError.Contains(errorPrefix))
            ElseIf errors.Contains(error1) Then
                ' Messages without a number are deduplicated by exact text.
                multipleErrorIndex = 0
            End If
            If multipleErrorIndex < 0 Then
                errors.Add(error1)
                warningList(spreadsheetRow) = errors
            End If
        Else
            Dim errors As New List(Of String) From {error1}
            warningList.Add(spreadsheetRow, errors) 'add the error as a warning.
        End If
    End Sub

    Friend Function HasErrors() As Boolean
        Dim linesPresent As Boolean = False
        ' This also returns True for file-level errors, balance errors under key 0, and warnings
        ' that RestoreRejectedRows moved into ErrorsByRow.
        If Me.ErrorsByRow.Count > 0 Then linesPresent = True
        Return linesPresent
    End Function

    ''' <summary>
    ''' This reflects the warnings even when they were not moved into the rejected rows.
    ''' </summary>
    Friend Function HasReferenceMatches() As Boolean
        Dim linesFound As Boolean = False
        If Me.ReferenceMatches.Count > 0 Then
            linesFound = True
        End If
        Return linesFound
    End Function

    ''' <summary>
    ''' Builds a single string from string-table markup fragments. The sections are: a heading with
    ''' projectId and creation time, a table of nine import settings, the reference-match table, the
    ''' error table, and the transaction table. Each section title shows its number of lines, and a
    ''' table is added only when its collection is non-empty.
    ''' </summary>
    Friend Function BuildExportDocument(ByVal projectId As String) As String
        Dim cellOpen As String
        Dim document As String
        Dim settingsTable As String
        Dim header As HeaderData
        Dim matchesTable As String
        Dim errorsTable As String
        Dim heading As String
        Dim tableOpen As String = StringTable.GetString(-54019758)
        cellOpen = StringTable.GetString(-54019705)
        Dim lineCount As Integer
        Dim sectionTitle As String
        Dim headerRowOpen As String
        Dim matchLine As String
        Dim errorLine As String
        Dim transactionLine As String
        Dim labelCell As String = StringTable.GetString(-54100862)
        Dim amountCell As String = StringTable.GetString(-54020021)
        headerRowOpen = StringTable.GetString(-54100780)
        sectionTitle = StringTable.GetString(-54101193)
        Dim nominalCode As String
        Dim details As String
        Dim extraRef As String
        Dim documentEnd As String = StringTable.GetString(-54020303)
        ' The boolean settings are shown as one of two string-table texts. The duplicate-warning
        ' and allocation-reference settings are shown as their raw values.
        Dim setting1 As Boolean = Global.AdvantageCommonCode.Settings.getBooleanValue(StringTable.GetString(-54013108))
        Dim setting2 As Boolean = Global.AdvantageCommonCode.Settings.getBooleanValue(StringTable.GetString(-54013436))
        Dim setting3 As Boolean = Global.AdvantageCommonCode.Settings.getBooleanValue(StringTable.GetString(-54013737))
        Dim allocationReferences As String = Global.AdvantageCommonCode.Settings.getValue("transactionAllocationReferences")
        Dim setting4 As Boolean = Global.AdvantageCommonCode.Settings.getBooleanValue(StringTable.GetString(-54417455))
        Dim setting5 As Boolean = Global.AdvantageCommonCode.Settings.getBooleanValue(StringTable.GetString(-54417870))
        Dim duplicateWarnings As String = Global.AdvantageCommonCode.Settings.getValue("duplicateRefWarningsGenerate")
        Dim showDuplicates As Boolean = Global.AdvantageCommonCode.Settings.getBooleanValue("warningshowDuplicates")
        Dim setting6 As Boolean = Global.AdvantageCommonCode.Settings.getBooleanValue(StringTable.GetString(-54023549))
        Dim setting1Name As String = Global.AdvantageCommonCode.Settings.getParameter(StringTable.GetString(-54013108)).displayName
        Dim setting2Name As String = Global.AdvantageCommonCode.Settings.getParameter(StringTable.GetString(-54013436)).displayName
        Dim duplicateWarningsName As String = Global.AdvantageCommonCode.Settings.getParameter("duplicateRefWarningsGenerate").displayName
        Dim setting3Name As String = Global.AdvantageCommonCode.Settings.getParameter(StringTable.GetString(-54013737)).displayName
        Dim allocationReferencesName As String = Global.AdvantageCommonCode.Settings.getParameter("transactionAllocationReferences").displayName
        Dim setting4Name As String = Global.AdvantageCommonCode.Settings.getParameter(StringTable.GetString(-54417455)).displayName
        Dim setting5Name As String = Global.AdvantageCommonCode.Settings.getParameter(StringTable.GetString(-54417870)).displayName
        Dim showDuplicatesName As String = Global.AdvantageCommonCode.Settings.getParameter("warningshowDuplicates").displayName
        Dim setting6Name As String = Global.AdvantageCommonCode.Settings.getParameter(StringTable.GetString(-54023549)).displayName
        ' Now is formatted with a string-table pattern for the heading's creation time.
        Dim createdAt As String = Now.ToString(StringTable.GetString(-54332550))

        heading = StringTable.GetString(-54020107) & tableOpen & StringTable.GetString(-54299034)
        heading = heading & StringTable.GetString(-54020128) & labelCell & StringTable.GetString(-54101151) & projectId & StringTable.GetString(-54020607)
        heading = heading & StringTable.GetString(-54020128) & labelCell & StringTable.GetString(-54101103) & createdAt & StringTable.GetString(-54020607)
        heading &= StringTable.GetString(-54392556)
        document = heading & StringTable.GetString(-54104492)
        document = document & StringTable.GetString(-54020231) & sectionTitle & StringTable.GetString(-54101055)

        settingsTable = StringTable.GetString(-54020107) & tableOpen & StringTable.GetString(-54299034)
        settingsTable = settingsTable & StringTable.GetString(-54020128) & cellOpen & StringTable.GetString(-54299034) & setting1Name & StringTable.GetString(-54020798) & cellOpen & StringTable.GetString(-54299034) & If(setting1, StringTable.GetString(-54302385), StringTable.GetString(-54054059)) & StringTable.GetString(-54020607)
        settingsTable = settingsTable & StringTable.GetString(-54020128) & cellOpen & StringTable.GetString(-54299034) & setting2Name & StringTable.GetString(-54020798) & cellOpen & StringTable.GetString(-54299034) & If(setting2, StringTable.GetString(-54302385), StringTable.GetString(-54054059)) & StringTable.GetString(-54020607)
        settingsTable = settingsTable & StringTable.GetString(-54020128) & cellOpen & StringTable.GetString(-54299034) & duplicateWarningsName & StringTable.GetString(-54020798) & cellOpen & StringTable.GetString(-54299034) & duplicateWarnings & StringTable.GetString(-54020607)
        settingsTable = settingsTable & StringTable.GetString(-54020128) & cellOpen & StringTable.GetString(-54299034) & showDuplicatesName & StringTable.GetString(-54020798) & cellOpen & StringTable.GetString(-54299034) & If(showDuplicates, StringTable.GetString(-54302385), StringTable.GetString(-54054059)) & StringTable.GetString(-54020607)
        settingsTable = settingsTable & StringTable.GetString(-54020128) & cellOpen & StringTable.GetString(-54299034) & setting3Name & StringTable.GetString(-54020798) & cellOpen & StringTable.GetString(-54299034) & If(setting3, StringTable.GetString(-54302385), StringTable.GetString(-54054059)) & StringTable.GetString(-54020607)
        settingsTable = settingsTable & StringTable.GetString(-54020128) & cellOpen & StringTable.GetString(-54299034) & allocationReferencesName & StringTable.GetString(-54020798) & cellOpen & StringTable.GetString(-54299034) & allocationReferences & StringTable.GetString(-54020607)
        settingsTable = settingsTable & StringTable.GetString(-54020128) & cellOpen & StringTable.GetString(-54299034) & setting4Name & StringTable.GetString(-54020798) & cellOpen & StringTable.GetString(-54299034) & If(setting4, StringTable.GetString(-54302385), StringTable.GetString(-54054059)) & StringTable.GetString(-54020607)
        settingsTable = settingsTable & StringTable.GetString(-54020128) & cellOpen & StringTable.GetString(-54299034) & setting5Name & StringTable.GetString(-54020798) & cellOpen & StringTable.GetString(-54299034) & If(setting5, StringTable.GetString(-54302385), StringTable.GetString(-54054059)) & StringTable.GetString(-54020607)
        settingsTable = settingsTable & StringTable.GetString(-54020128) & cellOpen & StringTable.GetString(-54299034) & setting6Name & StringTable.GetString(-54020798) & cellOpen & StringTable.GetString(-54299034) & If(setting6, StringTable.GetString(-54302385), StringTable.GetString(-54054059)) & StringTable.GetString(-54020607)
        settingsTable &= StringTable.GetString(-54020694)
        document &= settingsTable

        ' The count is per message, not per row: a row with three warnings adds 3.
        lineCount = 0
        matchesTable = String.Empty
        If Me.ReferenceMatches.Count > 0 Then
            matchesTable = matchesTable & StringTable.GetString(-54020107) & tableOpen & StringTable.GetString(-54299034)
            matchLine = StringTable.GetString(-54020427) & headerRowOpen & StringTable.GetString(-54020433) & cellOpen & StringTable.GetString(-54101459) & cellOpen & StringTable.GetString(-54101487)
            matchesTable &= matchLine
            For Each referenceMatch As KeyValuePair(Of Integer, List(Of String)) In Me.ReferenceMatches
                For matchIndex As Integer = 0 To referenceMatch.Value.Count - 1
                    matchLine = StringTable.GetString(-54020128) & cellOpen & StringTable.GetString(-54299034) & referenceMatch.Key.ToString & StringTable.GetString(-54020798) & cellOpen & StringTable.GetString(-54299034) & referenceMatch.Value(matchIndex) & StringTable.GetString(-54020607)
                    matchesTable &= matchLine
                    lineCount += 1
                Next
            Next
            matchesTable &= StringTable.GetString(-54020694)
        End If
        ' The section title is written even when there are no matches; in that case it shows 0 and
        ' no table follows.
        document = document & StringTable.GetString(-54020231) & sectionTitle & StringTable.GetString(-54101382) & lineCount.ToString & StringTable.GetString(-54020543)
        document &= matchesTable

        lineCount = 0
        errorsTable = String.Empty
        If Me.ErrorsByRow.Count > 0 Then
            errorsTable = errorsTable & StringTable.GetString(-54020107) & tableOpen & StringTable.GetString(-54299034)
            errorLine = StringTable.GetString(-54020427) & headerRowOpen & StringTable.GetString(-54020433) & cellOpen & StringTable.GetString(-54101459) & cellOpen & StringTable.GetString(-54101394)
            errorsTable &= errorLine
            For Each rowErrors As KeyValuePair(Of Integer, List(Of String)) In Me.ErrorsByRow
                For errorIndex As Integer = 0 To rowErrors.Value.Count - 1
                    ' Keys of 0 or below are the balance and file-level entries, which belong to
                    ' no single row, so their row cell is left blank.
                    errorLine = StringTable.GetString(-54020128) & cellOpen & StringTable.GetString(-54299034) & If(rowErrors.Key <= 0, String.Empty, rowErrors.Key.ToString) & StringTable.GetString(-54020798) & cellOpen & StringTable.GetString(-54299034) & rowErrors.Value(errorIndex) & StringTable.GetString(-54020607)
                    errorsTable &= errorLine
                    lineCount += 1
                Next
            Next
            errorsTable &= StringTable.GetString(-54020694)
        End If
        document = document & StringTable.GetString(-54020231) & sectionTitle & StringTable.GetString(-54101417) & lineCount.ToString & StringTable.GetString(-54020543)
        document &= errorsTable

        ' The count is of headers after any removal and consolidation. Each row shows the first
        ' split's nominal, details and extraRef, and the header's totals from getNetAmount and
        ' getTaxAmount to 2 decimals.
        document = document & StringTable.GetString(-54020231) & sectionTitle & StringTable.GetString(-54101433) & Me.Headers.Count.ToString & StringTable.GetString(-54020543)
        If Me.Headers.Count > 0 Then
            document = document & StringTable.GetString(-54020107) & tableOpen & StringTable.GetString(-54299034)
            transactionLine = StringTable.GetString(-54020427) & headerRowOpen & StringTable.GetString(-54020433) & cellOpen & StringTable.GetString(-54101459) & cellOpen & StringTable.GetString(-54101340) & cellOpen & StringTable.GetString(-54101368) & cellOpen & StringTable.GetString(-54101259) & cellOpen & StringTable.GetString(-54101295) & cellOpen & StringTable.GetString(-54101307) & cellOpen & StringTable.GetString(-54101716) & cellOpen & StringTable.GetString(-54101739) & cellOpen & StringTable.GetString(-54101633) & cellOpen & StringTable.GetString(-54101671)
            document &= transactionLine
            For Each header In Me.Headers
                nominalCode = String.Empty
                details = String.Empty
                extraRef = String.Empty
                If header.splits.Count > 0 Then
                    nominalCode = header.splits(0).nominalCode
                    details = header.splits(0).details
                    extraRef = header.splits(0).extraRef
                End If
                transactionLine = StringTable.GetString(-54020128) & cellOpen & StringTable.GetString(-54299034) & header.spreadsheetRowNumber.ToString &
                    StringTable.GetString(-54020798) & cellOpen & StringTable.GetString(-54299034) & header.type &
                    StringTable.GetString(-54020798) & cellOpen & StringTable.GetString(-54299034) & header.ACCOUNT_REF &
                    StringTable.GetString(-54020798) & cellOpen & StringTable.GetString(-54299034) & nominalCode &
                    StringTable.GetString(-54020798) & cellOpen & StringTable.GetString(-54299034) & header.DATE.ToString(StringTable.GetString(-54383628)) &
                    StringTable.GetString(-54020798) & cellOpen & StringTable.GetString(-54299034) & header.ref &
                    StringTable.GetString(-54020798) & cellOpen & StringTable.GetString(-54299034) & details &
                    StringTable.GetString(-54020798) & amountCell & StringTable.GetString(-54299034) & FormatNumber(header.getNetAmount(), 2) &
                    StringTable.GetString(-54020798) & amountCell & StringTable.GetString(-54299034) & FormatNumber(header.getTaxAmount(), 2) &
                    StringTable.GetString(-54020798) & cellOpen & StringTable.GetString(-54299034) & extraRef & StringTable.GetString(-54020607)
                document &= transactionLine
            Next
            document &= StringTable.GetString(-54020694)
            ' The closing fragments are added only when at least one transaction is listed.
            document = document & StringTable.GetString(-54101694) & documentEnd & StringTable.GetString(-54020652)
        End If
        Return document
    End Function

    Friend Function WriteTextFile(ByVal importJsonFolder As String, ByVal spreadsheetFilePath As String, ByVal importSettingsText As String) As String
        ' The spreadsheet's folder and extension are dropped and ".json" is added. Example:
        ' "Jan.xlsx" becomes "Jan.json" inside importJsonFolder. WriteAllText overwrites any
        ' existing file.
        spreadsheetFilePath = IO.Path.GetFileName(spreadsheetFilePath)
        spreadsheetFilePath = IO.Path.ChangeExtension(spreadsheetFilePath, Nothing)
        spreadsheetFilePath &= ".json"
        Dim jsonFilePath As String = IO.Path.Combine(importJsonFolder, spreadsheetFilePath)
        IO.File.WriteAllText(jsonFilePath, importSettingsText)
        Return jsonFilePath
    End Function

    Friend Sub WriteCsvFile(ByVal warningsFolder As String, ByVal srcFileName As String, ByVal exportRows As List(Of Global.AdvantageCommonCode.SpreadsheetRow))
        srcFileName = IO.Path.GetFileName(srcFileName)
        srcFileName = IO.Path.ChangeExtension(srcFileName, Nothing)
        srcFileName &= ".csv"
        Dim csvFilePath As String = IO.Path.Combine(warningsFolder, srcFileName)
        ' The file is named like the JSON file but with ".csv". StreamWriter replaces an existing
        ' file, and Using closes it even if writing fails.
        Using sw As New IO.StreamWriter(csvFilePath)

            For Each sheetRow As Global.AdvantageCommonCode.SpreadsheetRow In exportRows
                Dim delimitedRow As String = String.Empty
                Dim fieldValue As String = String.Empty
                For Each cell As Global.AdvantageCommonCode.SpreadsheetCell In sheetRow.cells
                    ' Cells whose value was never retrieved, or whose value is Nothing, are
                    ' written as empty fields.
                    If cell.cellValueRetrieved Then
                        fieldValue = If(cell.cellValue Is Nothing, String.Empty, cell.cellValue.ToString())
                    Else
                        fieldValue = String.Empty
                    End If

                    ' Values are joined with a string-table separator and written as they are,
                    ' without quoting.
                    delimitedRow &= fieldValue & StringTable.GetString(-54370969)
                Next
                ' Rows with no cells produce no text and are skipped, so the file contains no
                ' blank lines.
                If delimitedRow <> String.Empty Then
                    ' The trailing separator is removed by dropping the last character.
                    delimitedRow = delimitedRow.Remove(delimitedRow.Length - 1)
                    sw.WriteLine(delimitedRow)
                End If
            Next
        End Using
    End Sub

    Private Function getVatCodeOrHeld(ByVal transactionTypeString As String, ByVal accountVatCodeAsString As String) As String
        ' The account's code is used when one is given, and a string-table default otherwise.
        Dim taxCodeId As String = If(accountVatCodeAsString IsNot Nothing, accountVatCodeAsString, StringTable.GetString(-54101620))
        ' Cash transaction types always get a second string-table code, whatever the account's
        ' code.
        If TransactionFunctions.cashTransactionTypes.Contains(transactionTypeString) Then
            taxCodeId = StringTable.GetString(-54101625)
        End If
        Return taxCodeId
    End Function

    Private Sub calculateNetAndTaxAmounts(ByRef transactionHeader As HeaderData)
        ' The rate comes from the first split's tax code as a percentage, divided by 100. A rate
        ' of 20 gives 0.2.
        Dim taxRate As Decimal = CType(CDbl(TaxFunctions.TaxCode.getTaxRate(transactionHeader.splits(0).taxCode)) / 100, Decimal)
        transactionHeader.splits(0).taxAmount = transactionHeader.splits(0).foreignNetAmount
        ' The net cell is treated as gross, and taxAmount briefly holds it. Example: gross 120 at
        ' 0.2 gives net round(120/1.2, 2) = 100 and tax 120 − 100 = 20. BuildTransactions later
        ' recomputes the home taxAmount from foreignTaxAmount.
        transactionHeader.splits(0).foreignNetAmount = CDec(Math.Round(CDbl(transactionHeader.splits(0).foreignNetAmount) / (1 + CDbl(taxRate)), 2))
        transactionHeader.splits(0).foreignTaxAmount = transactionHeader.splits(0).taxAmount - transactionHeader.splits(0).foreignNetAmount
        transactionHeader.splits(0).taxAmount = transactionHeader.splits(0).foreignTaxAmount
    End Sub

    Private Function disallowedTransactionTypeUSingAllocationsOptionB(ByVal transactionType As String, ByVal allocationValue As Integer) As Boolean
        Dim isDisallowed As Boolean = True
        ' Returns False only for a cash type whose allocation value is neither 0 nor 9; every
        ' other case returns True. Example: a cash type with value 3 gives False, and the same
        ' type with 9 gives True.
        If TransactionFunctions.cashTransactionTypes.Contains(transactionType) And allocationValue <> 0 And Not (allocationValue = 9) Then
            isDisallowed = False
        End If
        Return isDisallowed
    End Function

End Class
