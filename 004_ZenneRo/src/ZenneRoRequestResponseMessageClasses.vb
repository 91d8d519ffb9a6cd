''' <summary>
''' Holds details of connected contexts and a batch of record-name lists. SlotAvailability stores
''' the numbers and names of one connected context behind get/set pairs. Its shared checkContexts
''' compares the required contexts with a dictionary of connected ones keyed by process id and
''' returns True when a check fails. RecordBatch keeps three string lists, created empty by its
''' constructor, and BuildPayload serialises them as named JSON strings, optionally into a
''' dictionary the caller supplies.
''' </summary>
Friend NotInheritable Class SlotAvailability
    Private intMECode As Integer
    Private intRecordNumber As Integer
    Private strObjectName As String
    Private strObjectIncludes As String
    Private intObjectReaderRecordNumber As Integer
    Private intObjectWriterRecordNumber As Integer
    Private intSpareRecordNumber1 As Integer
    Private intSpareRecordNumber2 As Integer
    Public Sub New()
    End Sub

    Friend Function getMECode() As Integer
        Return intMECode
    End Function
    Friend Sub setMECode(ByVal value As Integer)
        intMECode = value
    End Sub
    Friend Function getRecordNumber() As Integer
        Return intRecordNumber
    End Function
    Friend Sub setRecordNumber(ByVal value As Integer)
        intRecordNumber = value
    End Sub
    Friend Function getObjectName() As String
        Return strObjectName
    End Function
    Friend Sub setObjectName(ByVal value As String)
        strObjectName = value
    End Sub
    Friend Function getObjectIncludes() As String
        Return strObjectIncludes
    End Function
    Friend Sub setObjectIncludes(ByVal value As String)
        strObjectIncludes = value
    End Sub
    Friend Function getObjectReaderRecordNumber() As Integer
        Return intObjectReaderRecordNumber
    End Function
    Friend Sub setObjectReaderRecordNumber(ByVal value As Integer)
        intObjectReaderRecordNumber = value
    End Sub
    Friend Function getObjectWriterRecordNumber() As Integer
        Return intObjectWriterRecordNumber
    End Function
    Friend Sub setObjectWriterRecordNumber(ByVal value As Integer)
        intObjectWriterRecordNumber = value
    End Sub
    Friend Function getSpareRecordNumber1() As Integer
        Return intSpareRecordNumber1
    End Function
    Friend Sub setSpareRecordNumber1(ByVal value As Integer)
        intSpareRecordNumber1 = value
    End Sub
    Friend Function getSpareRecordNumber2() As Integer
        Return intSpareRecordNumber2
    End Function
    Friend Sub setSpareRecordNumber2(ByVal value As Integer)
        intSpareRecordNumber2 = value
    End Sub

    ''' <summary>
    ''' Returns True on failure, not on success. The first pass requires every context that is not
    ''' level 1 and not hidden to have its process id among the dictionary keys. The second pass
    ''' fails on any connected context with a positive reader record number, or, outside the
    ''' settings dialog, a positive writer record number. Each pass stops and logs at its first
    ''' failure.
    ''' </summary>
    Friend Shared Function checkContexts(ByVal Contexts As List(Of ThreadFilterRule), ByVal connectedSageContexts As Dictionary(Of Integer, SlotAvailability), ByVal SettingsDialog As Boolean) As Boolean
        Dim contextChecksFailed As Boolean = False

        ' Check each needed context to confirm it is open.
        ' The exception to this is the company administration context.
        For Each scSageContext In Contexts
            If scSageContext.GetLevel <> 1 Then
                Try
                    ' If reading IsHidden throws, the error is logged and the context is treated
                    ' as not hidden, so it still goes through the key check.
                    If scSageContext.IsHidden Then
                        Continue For
                    End If
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Exception accessing contexts: " & ex.Message & StringTable.GetString(-54298159), 52500, 52, 0)
                End Try
                ' Use the contains function on the keys property of the connectedSageContexts as it is marginally faster.
                If Not connectedSageContexts.Keys.Contains(scSageContext.GetProcessId) Then
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Error: Context " & scSageContext.GetProcessId, 52501, 0, 0)
                    contextChecksFailed = True
                    Exit For
                End If
            End If
        Next

        ' Check to see if any of the open contexts have unknown users (created outside Sage) logged in.
        For Each cScageContext In connectedSageContexts.Values.ToList
            ' For example, reader 0 with writer 7 fails when SettingsDialog is False but passes
            ' when it is True, while reader 3 fails in either case. Or and And do not
            ' short-circuit, so every operand is evaluated.
            If cScageContext.getObjectReaderRecordNumber > 0 Or (cScageContext.getObjectWriterRecordNumber > 0 And Not SettingsDialog) Then
                Dim strError As String = "Error: Unknown users logged in. Context: " & cScageContext.getRecordNumber & ", Record " & cScageContext.getObjectReaderRecordNumber & " locked!"
                ' The writer number is added to the message only when it took part in the test
                ' above.
                If Not SettingsDialog Then
                    strError = strError & ", Writer record " & cScageContext.getObjectWriterRecordNumber & " locked!"
                End If
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, strError, 52502, 0, 0)
                contextChecksFailed = True
                Exit For
            End If
        Next

        Return contextChecksFailed
    End Function
End Class

Friend NotInheritable Class RecordBatch
    Private buyersToCopy As List(Of String)
    Private shelvesToCopy As List(Of String)
    Private usersToCopy As List(Of String)
    ''' <summary>
    ''' Each list is first set to Nothing and then replaced with a new empty list, so a new batch
    ''' never exposes null lists.
    ''' </summary>
    Friend Sub New()
        setBuyersToCopy(Nothing)
        setShelvesToCopy(Nothing)
        setUsersToCopy(Nothing)
        setBuyersToCopy(New List(Of String))
        setShelvesToCopy(New List(Of String))
        setUsersToCopy(New List(Of String))
    End Sub

    ''' <summary>
    ''' getRecordsToAdd returns the buyers list, getRecordsToUpdate the shelves list and
    ''' getRecordsToDelete the users list. BuildPayload writes them under the BuyersToCopy,
    ''' ShelvesToCopy and UsersToCopy keys.
    ''' </summary>
    Friend Function getRecordsToAdd() As List(Of String)
        Return buyersToCopy
    End Function
    Friend Sub setBuyersToCopy(value As List(Of String))
        buyersToCopy = value
    End Sub

    Friend Function getRecordsToUpdate() As List(Of String)
        Return shelvesToCopy
    End Function
    Friend Sub setShelvesToCopy(value As List(Of String))
        shelvesToCopy = value
    End Sub

    Friend Function getRecordsToDelete() As List(Of String)
        Return usersToCopy
    End Function
    Friend Sub setUsersToCopy(value As List(Of String))
        usersToCopy = value
    End Sub

    ''' <summary>
    ''' A supplied dictionary is written to in place, so the caller's instance receives the new
    ''' keys. If it already holds any of these keys, Dictionary.Add throws ArgumentException.
    ''' DocumentType is added only when buyerOrShelf is not None, as the integer value in text.
    ''' </summary>
    Friend Function BuildPayload(buyerOrShelf As LedgerDocumentFunctions.SageDocumentType, ByVal currentSerialisationStrings As Dictionary(Of String, String)) As String
        Dim ssReturnList As Dictionary(Of String, String) = Nothing
        If currentSerialisationStrings IsNot Nothing Then
            ssReturnList = currentSerialisationStrings
        Else
            ssReturnList = New Dictionary(Of String, String)
        End If

        If buyerOrShelf <> LedgerDocumentFunctions.SageDocumentType.None Then ssReturnList.Add("DocumentType", CStr(CInt(buyerOrShelf)))
        ' Each list is serialised on its own, so the outer object holds JSON arrays as string
        ' values. For example, buyers A and B become the text ["A","B"], which is escaped again
        ' inside the final JSON.
        ssReturnList.Add("BuyersToCopy", Newtonsoft.Json.JsonConvert.SerializeObject(getRecordsToAdd))
        ssReturnList.Add("ShelvesToCopy", Newtonsoft.Json.JsonConvert.SerializeObject(getRecordsToUpdate))
        ssReturnList.Add("UsersToCopy", Newtonsoft.Json.JsonConvert.SerializeObject(getRecordsToDelete))

        Return Newtonsoft.Json.JsonConvert.SerializeObject(ssReturnList)
    End Function
End Class
