' Reads transaction headers and their line items through RecordsetReader queries and turns each
' row into a HeaderData or ProjectTransaction object. LoadHeaders returns a flat list in read
' order and links the headers of each account into a chain of record numbers.
' LoadProjectTransactions groups line items by the header record number stored on each line. Both
' map the stored type string through HeaderData to an integer code and then to a type and name.
' Column names come from StringTable and are read back by key after the query runs.
Imports AdvantageCommonCode

Friend Module ImportReader

#Region "Header and Body Transaction Functions"

    ''' <summary>
    ''' Each row becomes one HeaderData, and the returned list keeps the reader's row order, which
    ''' also sets the order of each account's chain.
    ''' </summary>
    Public Function LoadHeaders() As List(Of HeaderData)
        Dim header As List(Of HeaderData) = New List(Of HeaderData)()

        ' Retrieve all service transaction header records
        Dim transactionHeaderQuery As RecordsetReader = New RecordsetReader(StringTable.GetString(-54420509))
        ' Columns must be added before BuildAndExecute, and each key added here is read back by
        ' the same key inside the loop.
        transactionHeaderQuery.AddSelectColumn(StringTable.GetString(-54304274))
        transactionHeaderQuery.AddSelectColumn(StringTable.GetString(-54442523))
        transactionHeaderQuery.AddSelectColumn(StringTable.GetString(-54416218))
        transactionHeaderQuery.AddSelectColumn(StringTable.GetString(-54296764))
        transactionHeaderQuery.AddSelectColumn(StringTable.GetString(-54296698))
        transactionHeaderQuery.AddSelectColumn(StringTable.GetString(-54381066))
        transactionHeaderQuery.AddSelectColumn(StringTable.GetString(-54296696))
        transactionHeaderQuery.AddSelectColumn(StringTable.GetString(-54442537))
        transactionHeaderQuery.AddSelectColumn(StringTable.GetString(-54442997))
        transactionHeaderQuery.AddSelectColumn(StringTable.GetString(-54327637))
        transactionHeaderQuery.AddSelectColumn(StringTable.GetString(-54442976))
        transactionHeaderQuery.AddSelectColumn(StringTable.GetString(-54353093))
        transactionHeaderQuery.AddSelectColumn(StringTable.GetString(-54327672))
        transactionHeaderQuery.AddSelectColumn(StringTable.GetString(-54416249))
        transactionHeaderQuery.AddSelectColumn(StringTable.GetString(-54327574))
        transactionHeaderQuery.AddSelectColumn(StringTable.GetString(-54420524))
        transactionHeaderQuery.AddSelectColumn(StringTable.GetString(-54442959))
        transactionHeaderQuery.AddSelectColumn(StringTable.GetString(-54353148))
        transactionHeaderQuery.AddSelectColumn(StringTable.GetString(-54416166))

        'GROUPED maps each ACCOUNT_REF to the last header read for that account,
        'so that the headers of one account are linked through PREV_ACCOUNT and NEXT_ACCOUNT.
        Dim GROUPED As Dictionary(Of String, HeaderData) = New Dictionary(Of String, HeaderData)

        ' Runs the query. The loop reads the current row and must call AdvanceRecord at its end,
        ' or IsAtEnd never becomes true.
        transactionHeaderQuery.BuildAndExecute()

        While Not transactionHeaderQuery.IsAtEnd()
            Dim NewHeader = New HeaderData()

            NewHeader.ACCOUNT_REF = CStr(transactionHeaderQuery.GetFieldValue(StringTable.GetString(-54304274)))
            NewHeader.AMOUNT_PAID = CDec(transactionHeaderQuery.GetFieldValue(StringTable.GetString(-54442523)))
            NewHeader.BANK_CODE = CStr(transactionHeaderQuery.GetFieldValue(StringTable.GetString(-54416218)))
            NewHeader.DATE = CDate(transactionHeaderQuery.GetFieldValue(StringTable.GetString(-54296764)))
            NewHeader.DATE_DUE = CDate(transactionHeaderQuery.GetFieldValue(StringTable.GetString(-54296698)))
            NewHeader.DELETED_FLAG = CShort(transactionHeaderQuery.GetFieldValue(StringTable.GetString(-54381066)))
            NewHeader.DETAILS = CStr(transactionHeaderQuery.GetFieldValue(StringTable.GetString(-54296696)))

            'On the assumption that the FIRST SPLIT value in the header data is already implicit in the 
            'linked list of all documents that belong to an account, I can now set the FIRST_SPLIT to "unknown"=-1
            'for all header records.
            NewHeader.FIRST_SPLIT = -1

            NewHeader.FOREIGN_AMOUNT_PAID = CDec(transactionHeaderQuery.GetFieldValue(StringTable.GetString(-54442537)))
            NewHeader.FOREIGN_NET_AMOUNT = CDec(transactionHeaderQuery.GetFieldValue(StringTable.GetString(-54442997)))
            NewHeader.FOREIGN_RATE = CDec(transactionHeaderQuery.GetFieldValue(StringTable.GetString(-54327637)))
            NewHeader.FOREIGN_TAX_AMOUNT = CDec(transactionHeaderQuery.GetFieldValue(StringTable.GetString(-54442976)))
            NewHeader.headerRecordNumber = CInt(transactionHeaderQuery.GetFieldValue(StringTable.GetString(-54353093)))
            NewHeader.INV_REF = CStr(transactionHeaderQuery.GetFieldValue(StringTable.GetString(-54327672)))
            NewHeader.ISP_REFERENCE = CInt(transactionHeaderQuery.GetFieldValue(StringTable.GetString(-54416249)))
            NewHeader.NET_AMOUNT = CDec(transactionHeaderQuery.GetFieldValue(StringTable.GetString(-54327574)))
            NewHeader.POSTED_DATE = CDate(transactionHeaderQuery.GetFieldValue(StringTable.GetString(-54420524)))
            ' Not read from the query, so every header starts with DateTime.MinValue here.
            NewHeader.RECORD_MODIFY_DATE = DateTime.MinValue
            NewHeader.TAX_AMOUNT = CDec(transactionHeaderQuery.GetFieldValue(StringTable.GetString(-54442959)))
            NewHeader.username = CStr(transactionHeaderQuery.GetFieldValue(StringTable.GetString(-54416166)))

            ' The type string is turned into an integer code first, and that code, not the string,
            ' yields the type and name stored on the header.
            Dim typeString As String = CStr(transactionHeaderQuery.GetFieldValue(StringTable.GetString(-54353148)))
            NewHeader.typeAsSdoInteger = HeaderData.getSdoIntegerForTypeString(typeString)
            Dim transactionTypeLabel As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(NewHeader.typeAsSdoInteger)
            NewHeader.type = transactionTypeLabel.type
            NewHeader.typeName = transactionTypeLabel.name


            ' Headers are linked in read order. For example, rows for one account with record
            ' numbers 5, 9 and 12 give 5 (PREV 0, NEXT 9), 9 (PREV 5, NEXT 12) and 12 (PREV 9,
            ' NEXT 0). Setting NEXT_ACCOUNT on the earlier header changes the object already in
            ' the list, because the dictionary and the list hold the same instance.
            If GROUPED.ContainsKey(NewHeader.ACCOUNT_REF) Then
                NewHeader.PREV_ACCOUNT = GROUPED(NewHeader.ACCOUNT_REF).headerRecordNumber
                GROUPED(NewHeader.ACCOUNT_REF).NEXT_ACCOUNT = NewHeader.headerRecordNumber
            Else
                NewHeader.PREV_ACCOUNT = 0
            End If
            ' NEXT_ACCOUNT stays 0 until a later header for the same account arrives. The update
            ' above must run before this header replaces the dictionary entry, or the link to the
            ' previous header would be lost.
            NewHeader.NEXT_ACCOUNT = 0

            GROUPED(NewHeader.ACCOUNT_REF) = NewHeader

            ' For example, NET 100, TAX 20 and PAID 50 leave 70 outstanding. The foreign figures
            ' use the same formula on their own columns.
            NewHeader.outstandingAmount = NewHeader.NET_AMOUNT + NewHeader.TAX_AMOUNT - NewHeader.AMOUNT_PAID
            NewHeader.outstandingAmountForeign = NewHeader.FOREIGN_NET_AMOUNT + NewHeader.FOREIGN_TAX_AMOUNT - NewHeader.FOREIGN_AMOUNT_PAID
            ' Counted from the header's DATE to the current clock time. CInt rounds the fractional
            ' days to the nearest whole number, with halves going to even, so 2.6 days gives 3 and
            ' a future date gives a negative count.
            NewHeader.numberOfDaysOutstanding = CInt((DateTime.Now - NewHeader.DATE).TotalDays)

            header.Add(NewHeader)

            transactionHeaderQuery.AdvanceRecord()

        End While

        ' close the result set after all records were read
        transactionHeaderQuery.CloseAll()

        Return header
    End Function


    ''' <summary>
    ''' Returns line items keyed by the header record number read from each line, with each list in
    ''' read order. A header with no lines has no key at all.
    ''' </summary>
    Public Function LoadProjectTransactions() As Dictionary(Of Int32, List(Of ProjectTransaction))

        Dim transactionBodyQuery As RecordsetReader
        Dim ProjectTransaction As ProjectTransaction
        Dim transactionsByHeader As Dictionary(Of Int32, List(Of ProjectTransaction)) = New Dictionary(Of Int32, List(Of ProjectTransaction))

        ' The filter is added before execution, so only rows that pass it reach the loop.
        transactionBodyQuery = New RecordsetReader(StringTable.GetString(-54420935))
        transactionBodyQuery.AddFilter(StringTable.GetString(-54420950), StringTable.GetString(-54420974))
        transactionBodyQuery.AddSelectColumn(StringTable.GetString(-54352432))
        transactionBodyQuery.AddSelectColumn(StringTable.GetString(-54420818))
        transactionBodyQuery.AddSelectColumn(StringTable.GetString(-54420861))
        transactionBodyQuery.AddSelectColumn(StringTable.GetString(-54353148))
        transactionBodyQuery.AddSelectColumn(StringTable.GetString(-54296764))
        transactionBodyQuery.AddSelectColumn(StringTable.GetString(-54296696))
        transactionBodyQuery.AddSelectColumn(StringTable.GetString(-54296655))
        transactionBodyQuery.AddSelectColumn(StringTable.GetString(-54420746))
        transactionBodyQuery.AddSelectColumn(StringTable.GetString(-54296981))
        transactionBodyQuery.AddSelectColumn(StringTable.GetString(-54420762))
        transactionBodyQuery.AddSelectColumn(StringTable.GetString(-54413954))
        transactionBodyQuery.AddSelectColumn(StringTable.GetString(-54304274))
        transactionBodyQuery.AddSelectColumn(StringTable.GetString(-54304525))
        transactionBodyQuery.AddSelectColumn(StringTable.GetString(-54442959))

        transactionBodyQuery.BuildAndExecute()

        Try
            While Not transactionBodyQuery.IsAtEnd()
                ProjectTransaction = New ProjectTransaction()

                ProjectTransaction.TransactionID = CInt(transactionBodyQuery.GetFieldValue(StringTable.GetString(-54420781)))
                ProjectTransaction.AuditTrailID = CInt(transactionBodyQuery.GetFieldValue(StringTable.GetString(-54420861)))

                Dim typeString As String = CStr(transactionBodyQuery.GetFieldValue(StringTable.GetString(-54353148)))
                ' The type code is stored as the transaction group and then mapped as in
                ' LoadHeaders: the label's type becomes the detail and its name becomes the memo.
                ProjectTransaction.SetTransactionGroup(HeaderData.getSdoIntegerForTypeString(typeString))
                Dim transactionTypeLabel As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(ProjectTransaction.GetTransactionGroup())
                ProjectTransaction.SetDetail(transactionTypeLabel.type)
                ProjectTransaction.SetMemo(transactionTypeLabel.name)

                ProjectTransaction.transactionDate = CDate(transactionBodyQuery.GetFieldValue(StringTable.GetString(-54296764)))
                ProjectTransaction.SetBatchReference(CStr(transactionBodyQuery.GetFieldValue(StringTable.GetString(-54296696))))
                ProjectTransaction.SetReference(CStr(transactionBodyQuery.GetFieldValue(StringTable.GetString(-54296655))))
                ProjectTransaction.SetPostingReference(CStr(transactionBodyQuery.GetFieldValue(StringTable.GetString(-54420746))))
                ' The debit column is taken as an absolute value and credit is used as read, so a
                ' debit of -30 and a credit of 10 give an amount of 20 below.
                ProjectTransaction.SetDebitAmount(CDec(Math.Abs(transactionBodyQuery.GetFieldValue(StringTable.GetString(-54296981)))))
                ProjectTransaction.SetCreditAmount(CDec(transactionBodyQuery.GetFieldValue(StringTable.GetString(-54420762))))
                ProjectTransaction.CostCode = CInt(transactionBodyQuery.GetFieldValue(StringTable.GetString(-54413954)))
                ' Must follow both setters above, because it reads the debit and credit back.
                ProjectTransaction.SetAmount(ProjectTransaction.GetDebitAmount() - ProjectTransaction.GetCreditAmount())
                ' Uses the same column key that LoadHeaders reads into ACCOUNT_REF.
                ProjectTransaction.SetDescription(CStr(transactionBodyQuery.GetFieldValue(StringTable.GetString(-54304274))))
                ' Only a FatalException from DecodeTaxCode is caught. It is logged at ERR, which also raises a
                ' ticket, and the line is kept without a unit id. Any other exception ends the whole
                ' load.
                Try
                    ProjectTransaction.SetUnitId(TransactionFunctions.DecodeTaxCode(CStr(transactionBodyQuery.GetFieldValue(StringTable.GetString(-54304525)))))
                Catch ex As FatalException
                    EventLogWriter.WriteLog(LogLevel.[Error], ex.Message, 0, 0, 0)
                End Try

                ProjectTransaction.SetQuantity(CInt(transactionBodyQuery.GetFieldValue(StringTable.GetString(-54442959))))

    #Region "build a dictionary of lists of Line Items"
                ' For example, lines for headers 7, 7 and 9 give {7: [first, second], 9: [third]}.
                ' The first line seen for a header creates its list.
                Dim headerRecordNumber As Int32 = CInt(transactionBodyQuery.GetFieldValue(StringTable.GetString(-54352432)))

                If Not transactionsByHeader.Keys.Contains(headerRecordNumber) Then
                    transactionsByHeader.Add(headerRecordNumber, New List(Of ProjectTransaction)())
                End If
                transactionsByHeader(headerRecordNumber).Add(ProjectTransaction)

                ' The check runs after the line is already stored, so a line with group 0 stays in
                ' the result. The Error log also raises a support ticket.
                If ProjectTransaction.GetTransactionGroup() = 0 Then
                    EventLogWriter.WriteLog(LogLevel.[Error], StringTable.GetString(-54421197) & ProjectTransaction.TransactionID, 0, 0, 0)
                End If
    #End Region

                transactionBodyQuery.AdvanceRecord()
            End While
        Finally

            ' close the result set after all records were read, or after a read failed
            transactionBodyQuery.CloseAll()
        End Try

        Return transactionsByHeader
    End Function

    Friend Sub ProcessBatch(ByVal batchNumber As Integer)
    End Sub

#End Region

End Module
