''' <summary>
''' Caches the department list as shared state and serves dropdown fills and lookups from that
''' cache. Codes are loaded in one of two ways: raw department records are read from the data file
''' and each is passed to a parser chosen by product code, or the DEPARTM table is walked through an
''' accounts session. Both paths apply the same filter and finish in setDepartmentCodes, which swaps
''' in the new list and a lookup dictionary under a lock. The lookup methods load the list on first
''' use if nothing is loaded yet, then scan it. Separately, calculate works out a line item's
''' department number from the line itself, its product or the document's account.
''' </summary>
Module DepartmentFunctions
    <Serializable>
    <System.Reflection.Obfuscation(Feature:="renaming", ApplyToMembers:=True, Exclude:=True, StripAfterObfuscation:=False)>
    Public Class DepartmentCode : Inherits SageDataObject
        ''' <summary>
        ''' Guards the swap of the three fields below in setDepartmentCodes and the read in
        ''' getDepartmentCodes; the scanning lookups further down read departmentCodes without
        ''' taking it.
        ''' </summary>
        Private Shared departmentLock As New Object
        Private Shared departmentCodes As List(Of DepartmentCode) = Nothing
        ''' <summary>
        ''' Keyed by DEPT_REF. If building it fails, it is left as an empty dictionary rather than
        ''' Nothing.
        ''' </summary>
        Private Shared departmentCodesLookup As Dictionary(Of String, DepartmentCode) = Nothing
        ''' <summary>
        ''' Set to True only after a non-Nothing list has been swapped in; every lookup tests it to
        ''' decide whether to load first.
        ''' </summary>
        Private Shared departmentCodesLoaded As Boolean = False

        Public Property DEPT_REF As String
        Public Property NAME As String
        Public Property RecordNumber As Integer

        Friend Property codeGridRowNumber As Integer
        ''' <summary>
        ''' Set equal to DEPT_REF when a record is read through the session table.
        ''' </summary>
        Friend Property new_DEPT_REF As String

        Friend Overrides Function getRecordNumber() As Integer
            Return RecordNumber
        End Function
        Public ReadOnly Property DEPT_REF_AS_INTEGER As Integer
            Get
                ' Integer.Parse throws if DEPT_REF is not a whole number, for example an empty
                ' string.
                Return Integer.Parse(DEPT_REF)
            End Get
        End Property

        Friend Shared Function isDepartmentListLoaded() As Boolean
            Return departmentCodesLoaded
        End Function
        ''' <summary>
        ''' Drops the old list object without clearing it, so any caller still holding a list
        ''' returned earlier by getDepartmentCodes keeps its contents. This method takes no lock
        ''' itself; setDepartmentCodes calls it inside departmentLock.
        ''' </summary>
        Friend Shared Sub resetList()
            departmentCodes = Nothing
            departmentCodesLookup = Nothing
            departmentCodesLoaded = False
        End Sub
        Friend Shared Sub setDepartmentCodes(newDepartmentCodes As List(Of DepartmentCode))
            ' A Nothing list is ignored, so the previous cache and the loaded flag stay as they
            ' were.
            If newDepartmentCodes IsNot Nothing Then
                SyncLock departmentLock
                    resetList()
                    departmentCodes = newDepartmentCodes
                    Try
                        ' ToDictionary throws on a duplicate or Nothing key; the catch keeps the
                        ' list and marks it loaded, but the lookup stays empty.
                        departmentCodesLookup = departmentCodes.ToDictionary(Function(c) c.DEPT_REF)
                    Catch ex As Exception
                        departmentCodesLookup = New Dictionary(Of String, DepartmentCode)
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Exception building department code lookup: " & ex.Message, 39003, 0, 0)
                    End Try
                    departmentCodesLoaded = True
                End SyncLock
            End If

        End Sub
        Friend Shared Function getDepartmentCodes(connectionMode As Constants.ConnectionMode, forceReload As Boolean, includeBlankDepartmentNames As Boolean, Optional restrict As Boolean = False, Optional allowedList As List(Of String) = Nothing) As List(Of DepartmentCode)
            ' Loading happens outside the lock; the lock is taken afterwards only to choose which
            ' list to return.
            If forceReload Or Not departmentCodesLoaded Then
                loadDepartmentCodes(connectionMode, includeBlankDepartmentNames)
            End If
            SyncLock departmentLock
                If restrict Then
                    ' Returns a new list built on each call; when allowedList is Nothing that list
                    ' is empty.
                    Return restrictByAllowedList(allowedList)
                Else
                    ' Returns the cached list object itself, so a caller that changes it changes
                    ' what later calls see, until the next reload replaces it.
                    Return departmentCodes
                End If
            End SyncLock
        End Function
        Friend Shared Sub populateDropdown(ctl As Object)
            ' No reload is forced. If a load does happen here, blank-named departments other than
            ' ref 0 are left out.
            For Each dept As DepartmentCode In getDepartmentCodes(Constants.ConnectionMode.ADVANTAGE, False, False)
                ctl.Items.Add(dept)
            Next
        End Sub

        Friend Shared Sub populateColumnList(col As Object)
            For Each dept As DepartmentCode In getDepartmentCodes(Constants.ConnectionMode.ADVANTAGE, False, False)
                ' Adds the ToString text, such as "3 - Sales", which getDepartmentStringFromList
                ' can later match back to its department.
                col.Items.Add(dept.ToString())
            Next
        End Sub

        Friend Shared Sub loadDepartmentCodes(connectionMode As Constants.ConnectionMode, includeBlankDepartmentNames As Boolean)
            ' Records are read straight from the file unless this setting is True, and only for
            ' product codes 21 through 31; any other code falls through to the session table
            ' below.
            If AdvantageCommonCode.Settings.getBooleanValue("Debug.Connection.DisableDirectFileAccess") = False Then
                Dim sageVersion As Integer = SageAccountsSession.GetProductCode()
                If sageVersion >= 21 AndAlso sageVersion <= 31 Then
                    loadDepartmentsByDirectFileAccess(sageVersion, includeBlankDepartmentNames)
                    Return
                End If
            End If


            Dim newDepartmentList As New List(Of DepartmentCode)
            ' The first argument to GetHandle is True for every connection mode except ADVANTAGE.
            Dim departmentAccess As Object = SageAccountsSession.GetHandle(connectionMode <> Constants.ConnectionMode.ADVANTAGE, False).getTable("DEPARTM")
            departmentAccess.JumpFirst()

            ' Do...Loop Until runs the body before JumpNext is first tested, so the record reached
            ' by JumpFirst is read before moving on.
            Do
                Dim currentCode As New DepartmentCode()
                currentCode.DEPT_REF = departmentAccess.fields.item("DEPT_REF").ToString()
                currentCode.NAME = departmentAccess.fields.item("NAME").ToString()
                currentCode.RecordNumber = departmentAccess.RecordNumber
                currentCode.new_DEPT_REF = currentCode.DEPT_REF
                ' A record is kept when its ref is 0, its name is non-empty, or blanks were
                ' requested. By default, ref 5 with an empty name is dropped, while ref 0 with an
                ' empty name is kept.
                If (currentCode.DEPT_REF = 0 Or currentCode.NAME <> String.Empty Or includeBlankDepartmentNames = True) Then
                    newDepartmentList.Add(currentCode)
                End If
            Loop Until Not departmentAccess.JumpNext

            setDepartmentCodes(newDepartmentList)
        End Sub

        Friend Shared Sub loadDepartmentsByDirectFileAccess(sageVersion As Integer, includeBlankDepartmentNames As Boolean)
            Dim newDepartmentList As New List(Of DepartmentCode)

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Loading Department Codes by Direct File Access", 39000, 39, 0)
            Dim DepartmentRecords As List(Of Byte()) = RecordFile.OpenRecords(Constants.DataFileNames.Departments, Sage50FileLayout.Sage50AccountsDtaFile.DEPARTM, -1, -1)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Loading Department Codes by Direct File Access", 39001, 39, 0)
            ' i runs from 1 to Count and indexes i - 1, so RecordNumber is the 1-based position in
            ' the returned list, not a value read from the record.
            For i As Integer = 1 To DepartmentRecords.Count
                Dim deptRecord As Byte() = DepartmentRecords(i - 1)
                Dim currentCode As DepartmentCode = Nothing
                ' The caller only passes codes 21 through 31, and each has a case, so currentCode
                ' is assigned before it is used below.
                Select Case sageVersion
                    Case 21
                        currentCode = SageRecordParser3.ParseDepartment(deptRecord)
                    Case 22
                        currentCode = RecordParser.ParseDepartment(deptRecord)
                    Case 23
                        currentCode = SageRecordParser4.ParseDepartment(deptRecord)
                    Case 24
                        currentCode = RecordParsers.ParseDepartment(deptRecord)
                    Case 25
                        currentCode = SageRecordParser2.ParseDepartment(deptRecord)
                    Case 26
                        currentCode = SageRecordReader.BuildDepartment(deptRecord)
                    Case 27
                        currentCode = SageRecordMapper.MapDepartment(deptRecord)
                    Case 28
                        currentCode = RecordMapper.ReadDepartment(deptRecord)
                    Case 29
                        currentCode = RecordLoader.LoadDepartment(deptRecord)
                    Case 30
                        currentCode = SageRecordMapper2.ParseDepartment(deptRecord)
                    Case 31
                        currentCode = RecordParser2.ParseDepartment(deptRecord)
                End Select
                currentCode.RecordNumber = i
                If (currentCode.DEPT_REF = 0 Or currentCode.NAME <> String.Empty Or includeBlankDepartmentNames = True) Then
                    newDepartmentList.Add(currentCode)
                End If
            Next
            setDepartmentCodes(newDepartmentList)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Loading Department Codes by Direct File Access", 39002, 39, 0)
        End Sub

        ''' <summary>
        ''' Precedence is: the line's own value when overridden; otherwise the product's value;
        ''' otherwise the customer's or supplier's value; otherwise 0.
        ''' </summary>
        Friend Shared Function calculate(lineItem As LineItem) As Short
            Dim deptNumber As Short? = Nothing
            If lineItem.departmentCodeIsOverridden = True Then
                deptNumber = lineItem.DEPT_NUMBER
            Else
                ' A product whose DEPT_NUMBER is Nothing leaves deptNumber empty, so the account
                ' lookup below still runs.
                If lineItem.lineProduct.isNullObject = False Then
                    deptNumber = lineItem.lineProduct.DEPT_NUMBER
                End If
                ' Skipped when the document has no account ref; deptNumber then stays Nothing and
                ' becomes 0 below.
                If deptNumber Is Nothing AndAlso lineItem.parentDocument IsNot Nothing AndAlso String.IsNullOrEmpty(lineItem.parentDocument.ACCOUNT_REF) = False Then
                    Select Case lineItem.parentDocument.getAccountType()
                        Case Constants.AccountType.CUSTOMER
                            Dim cust As Customer = lineItem.parentDocument.getCustomer
                            If cust IsNot Nothing Then
                                deptNumber = cust.DEPT_NUMBER
                            End If
                        Case Constants.AccountType.SUPPLIER
                            Dim sup As SupplierCode = lineItem.parentDocument.getSupplier
                            If sup IsNot Nothing Then
                                deptNumber = sup.DEPT_NUMBER
                            End If
                        Case Else
                            ' Thrown only when an account ref is present, no earlier value was
                            ' found, and the account type is neither customer nor supplier.
                            Throw New Exception("Impossible Customer Supplier code")
                    End Select
                End If
            End If

            ' For example, with no override, a null product and an empty ACCOUNT_REF, the result
            ' is 0.
            If deptNumber Is Nothing Then deptNumber = 0
            Return deptNumber
        End Function

        Friend Shared Function departmentListContainsDeptRef(deptRefToFind As String) As Boolean
            If departmentCodesLoaded = False Then
                loadDepartmentCodes(Constants.ConnectionMode.ADVANTAGE, False)
            End If
            Dim result As Boolean = False
            ' A linear scan using exact string equality, so "03" does not match a stored "3".
            For Each dept As DepartmentCode In departmentCodes
                If dept.DEPT_REF = deptRefToFind Then
                    result = True
                    Exit For
                End If
            Next
            Return result
        End Function
        Friend Shared Function getDepartmentFromList(deptCodeToFind As String) As DepartmentCode
            If departmentCodesLoaded = False Then
                loadDepartmentCodes(Constants.ConnectionMode.ADVANTAGE, False)
            End If
            For Each dept As DepartmentCode In departmentCodes
                If dept.DEPT_REF = deptCodeToFind Then
                    Return dept
                End If
            Next
            ' Unlike departmentListContainsDeptRef, a miss here throws instead of returning a
            ' flag.
            Throw New Lookups.LookupException("Department Ref " & deptCodeToFind & " not found in department list")
        End Function
        Friend Shared Function getDepartmentStringFromList(deptCodeAndNameToFind As String) As DepartmentCode
            If departmentCodesLoaded = False Then
                loadDepartmentCodes(Constants.ConnectionMode.ADVANTAGE, False)
            End If
            For Each dept As DepartmentCode In departmentCodes
                ' Matches the whole display text, so both the ref and the name must agree with
                ' what ToString produces.
                If dept.ToString() = deptCodeAndNameToFind Then
                    Return dept
                End If
            Next
            Throw New Lookups.LookupException("Department Ref " & deptCodeAndNameToFind & " not found in department list")
        End Function

        Friend Shared Function restrictByAllowedList(allowedDepartmentCodes As List(Of String)) As List(Of DepartmentCode)
            ' The in-lock call from getDepartmentCodes only arrives after loading, so this branch
            ' matters only for direct callers.
            If departmentCodesLoaded = False Then loadDepartmentCodes(Constants.ConnectionMode.ADVANTAGE, False)
            Dim restrictedDepartmentCodes As New List(Of DepartmentCode)
            If allowedDepartmentCodes IsNot Nothing Then
                For Each dept As DepartmentCode In departmentCodes
                    ' Uses exact, case-sensitive string matching against each cached ref.
                    If allowedDepartmentCodes.Contains(dept.DEPT_REF) Then
                        restrictedDepartmentCodes.Add(dept)
                    End If
                Next
            End If
            Return restrictedDepartmentCodes
        End Function

        Public Overrides Function ToString() As String
            ' For ref "3" and name "Sales" this gives "3 - Sales"; a ref below 0 shows only the
            ' trimmed name.
            If DEPT_REF >= 0 Then
                Return (DEPT_REF & " - " & NAME).Trim()
            Else
                Return NAME.Trim()
            End If
        End Function

        ''' <summary>
        ''' Returns the ref text exactly as stored, with no trimming or name.
        ''' </summary>
        Public Overrides Function toCode() As String
            Return DEPT_REF
        End Function

    End Class
End Module
