' Caches the project list in shared collections, loaded in one of two ways: by reading the PROJIX
' index and PROJECT data files directly (product codes 21 to 31, unless a setting disables it), or
' through the COM session's project recordset. Both load paths pass their results to setProjects,
' which builds a reference-sorted list and an ID dictionary under projectLock, plus a blank
' placeholder project for "no project" choices. The lookup and dropdown helpers read from these
' collections. Each instance caches its own transactions, and these feed the committed cost check,
' which writes a corrected figure back through the session. The cost analysis classes at the end
' hold actual, committed and unapproved amounts and compute totals, with a percentage uplift on
' one cost code.
Imports System.IO
Imports System.Text

Module ProjectFunctions
    ''' <summary>
    ''' Holds one project record, plus the shared cache and lookup routines that callers go through;
    ''' each instance also keeps its own transaction list.
    ''' </summary>
    <Serializable()>
    <Reflection.Obfuscation(Exclude:=True, StripAfterObfuscation:=False, Feature:="renaming", ApplyToMembers:=True)>
    Public Class Project
        Inherits SageDataObject
        ''' <summary>
        ''' File names and types passed to SageDataObject.LoadBatch in loadBatchFromSageFile; the
        ''' direct-load methods below use the same names as literals, so a change here does not
        ''' reach them.
        ''' </summary>
        Friend Shared Property INDEX_FILE_NAME As String = "PROJIX"
        Friend Shared Property INDEX_FILE_TYPE As Integer = 53
        Friend Shared DATA_FILE_NAME As String = "PROJECT"
        Friend Shared Property DATA_FILE_TYPE As Integer = 54
        Public Property Reference As String
        Public Property Name As String
        Public Property ProjectID As Integer
        Public Property Description As String
        Public Property OrderNumber As String
        Public Property StartDate As DateTime
        Public Property EndDate As DateTime
        Public Property ActualCost As Decimal
        Public Property BilledNet As Decimal
        Public Property BilledVAT As Decimal
        Public Property CommittedCost As Decimal
        Public Property TotalBudget As Decimal
        Public Property CustomerReference As String
        Public Property StatusName As String
        Public Property StatusReference As String
        Public Property StatusPostings As Boolean
        Public Property Address1 As String
        Public Property Address2 As String
        Public Property Address3 As String
        Public Property Address4 As String
        Public Property Address5 As String
        Public Property Contact As String
        ''' <summary>
        ''' One-based position of the record in the PROJECT data file; within this module only
        ''' loadProjectByDirectFileAccess sets it, and updateProjectByDirectFileAccess uses it to
        ''' compute the byte offset it overwrites.
        ''' </summary>
        Friend Property RecordNumber As Integer

        ''' <summary>
        ''' Guards replacement of projects and projectsDictionary in setProjects and the building of
        ''' results in getProjects.
        ''' </summary>
        Private Shared projectLock As New Object
        ''' <summary>
        ''' Tells the lookups whether to call loadProjects first; setProjects sets it once both
        ''' collections exist and resetList clears it.
        ''' </summary>
        Private Shared projectListLoaded As Boolean = False
        Private Shared projects As SortedList(Of String, Project) = Nothing
        Private Shared projectsDictionary As Dictionary(Of Integer, Project) = Nothing
        ''' <summary>
        ''' Blank project (empty reference and name, ID 0, postings allowed) that stands for "no
        ''' project" in dropdowns and lookups; projects and projectsDictionary hold the same objects
        ''' keyed by Reference and by ProjectID.
        ''' </summary>
        Private Shared dummyProject As Project = Nothing

        ''' <summary>
        ''' Per-instance transaction cache filled by loadProjectTransactions; the load itself runs
        ''' outside the lock and only the swap of the list and the flag is locked.
        ''' </summary>
        Private Property projectTransactionsLoaded As Boolean = False
        Private Property projectTransactions As List(Of ProjectTransaction) = Nothing
        Private ReadOnly projectTransactionsSyncLockObject As New Object

        Public Sub New()
            Reference = String.Empty
            Name = String.Empty
        End Sub

        Friend Overrides Function getRecordNumber() As Integer
            Throw New NotImplementedException()
        End Function

        Friend Shared Function isProjectListLoaded() As Boolean
            Return projectListLoaded
        End Function
        ''' <summary>
        ''' Loads the list first when forced or not yet loaded, then builds a new list from the
        ''' cache: either the projects named in allowedList, or every project in reference order,
        ''' with dummyProject first when asked. A restriction rule on STATUS_REFERENCE of type
        ''' CONTAINED_IN then keeps only projects whose status reference is among the rule's values,
        ''' plus anything with ProjectID 0, which keeps the dummy in the result. Other rule fields
        ''' or types leave the list as built.
        ''' </summary>
        Friend Shared Function getProjects(connectionMode As Constants.ConnectionMode, forceReload As Boolean, includeDummyProject As Boolean, Optional restrict As Boolean = False, Optional allowedList As List(Of String) = Nothing, Optional dataRestrictionRules As DataLoadFunctions.RestrictionRules = Nothing) As List(Of Project)
            If (forceReload = True Or projectListLoaded = False) Then loadProjects(connectionMode)

            SyncLock projectLock
                Dim allowedProjects As List(Of Project) = Nothing
                If restrict Then
                    allowedProjects = restrictByAllowedList(allowedList, includeDummyProject)
                Else

                    If includeDummyProject = True Then
                        allowedProjects = (New List(Of Project) From {dummyProject}).Concat(projects.Values).ToList
                    Else
                        allowedProjects = projects.Values.ToList
                    End If
                End If
                If dataRestrictionRules IsNot Nothing _
                      AndAlso dataRestrictionRules.fieldName = "STATUS_REFERENCE" Then
                    If dataRestrictionRules.ruleType = DataLoadFunctions.RestrictionRuleType.CONTAINED_IN Then
                        allowedProjects = allowedProjects.Where(Function(c) dataRestrictionRules.fieldValues.Contains(c.StatusReference) Or c.ProjectID = 0).ToList
                    End If
                End If
                Return allowedProjects
            End SyncLock

        End Function
        ''' <summary>
        ''' Fills a late-bound list control with every cached project, dummy first; any object
        ''' exposing Items.Add works, and the text shown comes from ToString.
        ''' </summary>
        Friend Shared Sub populateDropdown(ByVal ctl As Object)
            For Each proj As Project In getProjects(connectionMode:=Constants.ConnectionMode.editOrNew, forceReload:=False, includeDummyProject:=True)
                ctl.Items.Add(proj)
            Next
        End Sub
        ''' <summary>
        ''' Adds only projects whose status allows postings, as their ToString text; the dummy has
        ''' StatusPostings True, so it appears as "-" at the top. getProjectStringFromList maps such
        ''' text back to a project.
        ''' </summary>
        Friend Shared Sub populateColumnList(ByVal col As Object)
            For Each proj As Project In getProjects(connectionMode:=Constants.ConnectionMode.editOrNew, forceReload:=False, includeDummyProject:=True)
                If proj.StatusPostings Then
                    col.Items.Add(proj.ToString)
                End If
            Next
        End Sub
        Friend Shared Sub setProjects(ByVal newProjects As List(Of Project))
            'Only replace the list when one has been supplied

            If newProjects IsNot Nothing Then
                ' A Nothing list leaves the cache untouched. References must be unique, since
                ' SortedList.Add throws on a duplicate and that is not caught here.
                SyncLock projectLock
                    'We nullify it so we can replace it when we've definitely got data.
                    projects = Nothing
                    projectsDictionary = Nothing
                    projectListLoaded = False
                    projects = New SortedList(Of String, Project)
                    For Each proj As Project In newProjects
                        projects.Add(proj.Reference, proj)
                    Next

                    'Create the dictionary from the SortedList
                    Try
                        ' ToDictionary walks the SortedList, keying each project by ProjectID.
                        ' Duplicate IDs make it throw; that is caught, logged as E41003 and
                        ' replaced by an empty dictionary, so ID lookups then fail while reference
                        ' lookups still find projects.
                        projectsDictionary = projects.ToDictionary(Function(c) c.Value.ProjectID, Function(c) c.Value)
                    Catch ex As Exception
                        projectsDictionary = New Dictionary(Of Integer, Project)
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, "E41003: Dictionary relating to list of projects is unreliable: " & ex.Message, 41003, 0, 0)
                    End Try

                    ' Created once and kept across reloads, so a dummy reference held by a caller
                    ' still points at the current dummy.
                    If dummyProject Is Nothing Then
                        dummyProject = New Project()
                        dummyProject.StatusPostings = True
                    End If
                    ' The whole rebuild sits inside projectLock, so getProjects never reads
                    ' half-built collections.
                    projectListLoaded = True

                    'Finally, remove any zero project refs as required by some functions
                    If projectsDictionary.ContainsKey(0) Then
                        ' A record with ID 0 is dropped from both collections, so ID 0 can only
                        ' resolve to dummyProject through getProjectFromList.
                        projects.Remove(projectsDictionary(0).Reference)
                        projectsDictionary.Remove(0)
                    End If
                End SyncLock
            End If
        End Sub
        ''' <summary>
        ''' Replaces the dictionary entry for the project's ID with the given object; the ID must
        ''' already be present or a ReportGenerationException is raised, and the list must be loaded
        ''' since projectsDictionary is Nothing before that.
        ''' </summary>
        Friend Shared Sub updateProjectInMemory(updatedProject As Project)
            If projectsDictionary.ContainsKey(updatedProject.ProjectID) Then
                projectsDictionary.Item(updatedProject.ProjectID) = updatedProject
            Else
                Throw New ReportGenerationException("Cannot update list, project " & updatedProject.ProjectID & " not present in the projects dictionary.")
            End If
        End Sub
        ''' <summary>
        ''' Writes the project's customer link back through the COM session. The customer handle is
        ''' positioned on CustomerReference when one is set, then the project record found by
        ''' Reference is given that customer object and saved. A failed save throws FatalException
        ''' and a missing project throws ReportGenerationException, so
        ''' updateCustomerCodeForAllProjects stops at the first failure.
        ''' </summary>
        Friend Sub update()
            Dim customerData As Object = SageAccountsSession.GetHandle(False, False).CustomerData
            If CustomerReference <> String.Empty Then
                customerData.Seek(CustomerReference)
            End If
            Dim projectData As Object = SageAccountsSession.GetHandle(False, False).ProjectData
            If projectData.Seek(Reference) Then
                projectData.CUSTOMER = customerData
                If Not projectData.Update Then
                    Throw New AdvantageCommonCode.FatalException("Error updating customer field: " & Reference & " passed value of: " & CustomerReference & ".")
                End If
            Else
                Throw New ReportGenerationException("Could not located project by reference: " & Reference & ".")
            End If
        End Sub
        ''' <summary>
        ''' Clears the cache without locking; the next caller that checks projectListLoaded reloads.
        ''' getProjectFromListByReference and getProjectStringFromList do not check it, so they need
        ''' a list loaded beforehand.
        ''' </summary>
        Friend Shared Sub resetList()
            projects = Nothing
            projectsDictionary = Nothing
            projectListLoaded = False
        End Sub
        ''' <summary>
        ''' Unless the setting OutlookExportDisableDirectFileAccess is True, a product code of 21 to
        ''' 31 goes to loadProjectsByDirectFileAccess and returns early. Any other code, or the
        ''' setting being True, falls through to the COM recordset; both paths end in setProjects.
        ''' </summary>
        Private Shared Sub loadProjects(connectionMode As Constants.ConnectionMode)

            'If we are not forced to load via ODBC------------------------------------------------------------------
            If (AdvantageCommonCode.Settings.getBooleanValue("OutlookExportDisableDirectFileAccess") = False) Then

                'We can load the projects with direct file access if the version is compatible
                Dim sageVersion As Integer = SageAccountsSession.GetProductCode()
                Select Case sageVersion
                    Case 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31
                        'MUST use indexed load - load from data file leads to repeated projects and "errors"!
                        loadProjectsByDirectFileAccess(sageVersion)
                        Exit Sub
                End Select
            End If

            Dim proj As Project = Nothing
            Dim projectArray As List(Of Project) = New List(Of Project)

            ' This local shadows the shared projects field; the shared SortedList is filled only
            ' later, by setProjects. CBool turns the connection mode into the session flag, True
            ' for any non-zero enum value.
            Dim projects As Object = SageAccountsSession.GetHandle(CBool(connectionMode), False).Recordset
            Dim projectRecord As Object = SageAccountsSession.GetHandle(CBool(connectionMode), False).ProjectRecord

            For Each projectRecord In projects
                proj = New Project
                proj.Reference = projectRecord.REFERENCE
                proj.Name = projectRecord.NAME
                proj.ProjectID = projectRecord.IRECORDID
                proj.Description = projectRecord.DESCRIPTION
                proj.OrderNumber = projectRecord.ORDER_NO
                proj.StartDate = projectRecord.DATE_START
                proj.EndDate = projectRecord.DATE_END
                proj.CommittedCost = projectRecord.COMMITTED_COST
                proj.TotalBudget = projectRecord.TOTAL_BUDGET
                ' Actual cost is stored net of committed cost: DETAIL_ACTUAL 1500 with
                ' COMMITTED_COST 400 gives ActualCost 1100.
                proj.ActualCost = projectRecord.DETAIL_ACTUAL - projectRecord.COMMITTED_COST
                proj.BilledNet = projectRecord.BILLED_NET
                proj.BilledVAT = projectRecord.BILLED_VAT
                If projectRecord.CUSTOMER IsNot Nothing Then
                    proj.CustomerReference = projectRecord.CUSTOMER.REFERENCE
                End If

                'Attributes
                Dim projStatus As Object = projectRecord.STATUS
                ' The status supplies the reference used by the STATUS_REFERENCE filter in
                ' getProjects and the postings flag checked by populateColumnList.
                proj.StatusName = projStatus.NAME
                proj.StatusReference = projStatus.REFERENCE
                proj.StatusPostings = projStatus.POSTINGS

                'Only ever add a project with a Reference
                If proj.Reference <> String.Empty Then
                    projectArray.Add(proj)
                End If
            Next

            If dummyProject Is Nothing Then
                dummyProject = New Project
                dummyProject.StatusPostings = True
            End If

            'Send data back to setProjects function so that dictionary is created as well as the list
            setProjects(projectArray)
        End Sub

        ''' <summary>
        ''' Reads the whole PROJIX index and PROJECT data file into byte arrays and walks the index,
        ''' so projects come out in index order, one per index row. Each row gives a reference and a
        ''' one-based data record number, and that record is parsed by the parser for the product
        ''' code. Project statuses are loaded first in direct-file mode. Rows are skipped when the
        ''' reference cannot be read, is empty or starts with Chr(255), or when the record number
        ''' falls outside the data file.
        ''' </summary>
        Friend Shared Sub loadProjectsByDirectFileAccess(sageVersion As Integer)

            ProjectStatus.getProjectStatuses(Constants.ConnectionMode.directFileAccess, False)

            Dim proj As Project = Nothing
            Dim projectArray As List(Of Project) = New List(Of Project)

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Loading project index...", 41000, 0, 0)
            Dim projectIndex As List(Of Byte()) = RecordFile.OpenRecords("PROJIX", Sage50FileLayout.Sage50AccountsDtaFile.PROJIX, -1, -1)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Loading projects...", 41001, 0, 0)
            Dim projectDta As List(Of Byte()) = RecordFile.OpenRecords("PROJECT", Sage50FileLayout.Sage50AccountsDtaFile.PROJECT, -1, -1)

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Sorting data...", 41002, 0, 0)
            For i As Integer = 0 To projectIndex.Count - 1
                Dim projixRow As Byte() = projectIndex(i)

                Dim projRef As String = Nothing

                ' getProjectReferenceFromIndex throws for a reference that is a lone Chr(0); such
                ' rows are skipped rather than ending the load.
                Try
                    projRef = getProjectReferenceFromIndex(projixRow)
                Catch ex As Exception
                    Continue For
                End Try

                If projRef.Length = 0 Then Continue For
                If projRef.Substring(0, 1) = Chr(255) Then Continue For
                Dim projDtaRecNum As Integer = getProjectDataFileRecordNumberFromIndex(projixRow)

                ' Record numbers are one-based: with 40 data records only 1 to 40 pass, and record
                ' 5 is element 4 of projectDta.
                If projDtaRecNum < 1 Or projDtaRecNum > projectDta.Count Then Continue For

                Dim projectRecord As Byte() = projectDta(projDtaRecNum - 1)
                ' loadProjects calls this method only for product codes 21 to 31, each of which
                ' has a parser in getProjectFromDtaRecord.
                proj = getProjectFromDtaRecord(sageVersion, projectRecord, projRef, projDtaRecNum, False)

                ' The parsed reference is checked again because the data record can still carry an
                ' empty or Chr(255)-marked reference after its index row passed.
                If proj.Reference <> String.Empty And Not proj.Reference.Contains(Chr(255)) Then
                    'All sorted - add to the list
                    projectArray.Add(proj)
                End If

            Next

            setProjects(projectArray)
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Projects loaded.", 41004, 41, 0)

        End Sub
        ''' <summary>
        ''' Scans the PROJECT data file one fixed-size record at a time from the start, parsing each
        ''' until one has the requested ProjectID. It stores that record's one-based position in
        ''' RecordNumber for a later updateProjectByDirectFileAccess. The file is opened read-only
        ''' with other readers allowed, and Nothing is returned if the end is reached without a
        ''' match. The data directory string is joined straight to the file name, so it must end
        ''' with a path separator.
        ''' </summary>
        Friend Shared Function loadProjectByDirectFileAccess(projectId As Integer) As Project

            'Project is existing
            Dim sageVersion As Integer = SageAccountsSession.GetProductCode()
            Dim sageDirectory As String = RecordFile.GetDataDirectory()

            Dim proj As Project = Nothing
            Dim projectRecordLength As Integer = Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.PROJECT)
            Dim projDtaRec(projectRecordLength - 1) As Byte
            Dim projectFound As Boolean = False

            Dim projDta As FileStream
            Dim itemsRead As Integer = 0

            projDta = New FileStream(sageDirectory & "PROJECT", FileMode.Open, FileAccess.Read, FileShare.Read)

            Using projDta
                'Read one record first and make the project available if it's ok

                Dim currentRecordNumber As Integer = 1

                itemsRead = projDta.Read(projDtaRec, 0, projDtaRec.Length)

                Do While itemsRead > 0 And projectFound = False

                    ' Each record is parsed in full just to compare its ID, so the cost grows with
                    ' the record's position in the file.
                    proj = getProjectFromDtaRecord(sageVersion, projDtaRec, Nothing, 0, False)

                    If proj.ProjectID = projectId Then
                        projectFound = True
                        proj.RecordNumber = currentRecordNumber
                    Else
                        itemsRead = projDta.Read(projDtaRec, 0, projDtaRec.Length)
                        currentRecordNumber += 1
                    End If
                Loop

            End Using

            If Not projectFound Then
                proj = Nothing
            End If

            Return proj

        End Function
        ''' <summary>
        ''' Overwrites the actual cost, billed net and billed tax fields of one PROJECT record in
        ''' place, keeping every other byte as read. The file is held with no sharing while this
        ''' runs. proj.RecordNumber must come from loadProjectByDirectFileAccess, because it fixes
        ''' where the write lands.
        ''' </summary>
        Friend Shared Sub updateProjectByDirectFileAccess(proj As Project)

            Dim correctedLength As Integer = Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.PROJECT)

            Const mode As FileMode = FileMode.Open
            Dim RecordBytes(correctedLength - 1) As Byte
            Dim fieldLen As Integer
            Dim sageVersionNumber As Integer = SageAccountsSession.GetProductCode()
            Dim sageDirectory As String = RecordFile.GetDataDirectory()

            Dim projectDta As FileStream = Nothing
            Dim startAddressForWrite As Integer

            projectDta = New FileStream(sageDirectory & "PROJECT", mode, FileAccess.ReadWrite, FileShare.None)
            Using projectDta
                ' With RecordNumber 3 and, say, a 1024-byte record, the record starts at byte
                ' 2048.
                startAddressForWrite = (proj.RecordNumber - 1) * correctedLength
                projectDta.Seek(startAddressForWrite, SeekOrigin.Begin)
                ' Reading the current record first means the fields not set below keep their
                ' stored values when the whole record is written back.
                projectDta.Read(RecordBytes, 0, RecordBytes.Length)

                'Actual cost
                fieldLen = Sage50FileLayout.GetFieldSize(StringTable.GetString(-54300763), StringTable.GetString(-54443252))
                ' The field size, looked up by table and field name, tells WriteDouble how many
                ' bytes to fill; the decimal amount is converted to Double first.
                Sage50FileLayout.WriteDouble(RecordBytes, Convert.ToDouble(proj.ActualCost), fieldLen)

                'Billed Net 
                fieldLen = Sage50FileLayout.GetFieldSize(StringTable.GetString(-54300763), StringTable.GetString(-54443138))
                Sage50FileLayout.WriteDouble(RecordBytes, Convert.ToDouble(proj.BilledNet), fieldLen)

                'Billed Tax
                fieldLen = Sage50FileLayout.GetFieldSize(StringTable.GetString(-54300763), StringTable.GetString(-54443167))
                Sage50FileLayout.WriteDouble(RecordBytes, Convert.ToDouble(proj.BilledVAT), fieldLen)

                ' Seeking back is needed because the Read above left the position at the end of
                ' this record.
                projectDta.Seek(startAddressForWrite, SeekOrigin.Begin)
                projectDta.Write(RecordBytes, 0, correctedLength)

            End Using

        End Sub
        ''' <summary>
        ''' Reads the first 12 bytes of the index row as code page 1252 text and trims it; a lone
        ''' Chr(0) is treated as an unbound record and raises RecoverableException. Also passed as a
        ''' delegate by loadBatchFromSageFile.
        ''' </summary>
        Friend Shared Function getProjectReferenceFromIndex(indexRow As Byte()) As String

            Dim ref As String = Sage50FileLayout.ReadCp1252String(indexRow, 0, 12).Trim
            If ref = Chr(0) Then Throw New AdvantageCommonCode.RecoverableException("Project with no reference (unbound record)")

            Return ref

        End Function
        ''' <summary>
        ''' The data record number is the 32-bit integer at byte offset 13 of the index row;
        ''' loadProjectsByDirectFileAccess treats it as one-based.
        ''' </summary>
        Friend Shared Function getProjectDataFileRecordNumberFromIndex(indexRow As Byte()) As Integer

            Return Sage50FileLayout.ReadInt32(indexRow, 13)

        End Function
        ''' <summary>
        ''' Picks a separate record parser for each product code, since each version's byte layout
        ''' differs; any code outside 21 to 31 returns Nothing. The signature is the one passed to
        ''' SageDataObject.LoadBatch in loadBatchFromSageFile, and callers here assign its result to
        ''' a Project.
        ''' </summary>
        Friend Shared Function getProjectFromDtaRecord(ByVal sageVersion As Integer, dataFileRow As Byte(), ByVal indexKey As Object, ByVal dataFileRecordNumber As Integer, ByVal isDataCacheLoad As Boolean) As SageDataObject
            Dim projectReturned As Project = Nothing
            Select Case sageVersion
                Case 21
                    projectReturned = SageRecordParser3.ParseProject(dataFileRow)
                Case 22
                    projectReturned = RecordParser.ParseProject(dataFileRow)
                Case 23
                    projectReturned = SageRecordParser4.ParseProject(dataFileRow)
                Case 24
                    projectReturned = RecordParsers.ParseProject(dataFileRow)
                Case 25
                    projectReturned = SageRecordParser2.ParseProject(dataFileRow)
                Case 26
                    projectReturned = SageRecordReader.BuildProject(dataFileRow)
                Case 27
                    projectReturned = SageRecordMapper.MapProject(dataFileRow)
                Case 28
                    projectReturned = RecordMapper.ReadProject(dataFileRow)
                Case 29
                    projectReturned = RecordLoader.LoadProject(dataFileRow)
                Case 30
                    projectReturned = SageRecordMapper2.ParseProject(dataFileRow)
                Case 31
                    projectReturned = RecordParser2.ParseProject(dataFileRow)
            End Select
            Return projectReturned

        End Function


        ''' <summary>
        ''' Looks a project up by ProjectID, loading the list first if needed. ID 0 returns
        ''' dummyProject only when includeDummyProject is True. Otherwise ID 0 goes to the
        ''' dictionary, where setProjects has already removed it, so it raises
        ''' ReportGenerationException. Every kind of lookup failure becomes the same
        ''' ReportGenerationException.
        ''' </summary>
        Friend Shared Function getProjectFromList(projectToFind As Integer, includeDummyProject As Boolean) As Project

            If projectListLoaded = False Then loadProjects(Constants.ConnectionMode.editOrNew)

            If projectToFind = 0 And includeDummyProject Then
                Return dummyProject
            End If

            Try

                Dim foundProject As Project = projectsDictionary.Item(projectToFind)
                Return foundProject

            Catch ex As KeyNotFoundException
                Throw New ReportGenerationException("Could not locate project Supplied: " & projectToFind & ".")
            Catch ex As ArgumentNullException
                Throw New ReportGenerationException("Could not locate project Supplied: " & projectToFind & ".")
            Catch ex As ArgumentException
                Throw New ReportGenerationException("Could not locate project Supplied: " & projectToFind & ".")
            End Try

        End Function
        ''' <summary>
        ''' Finds a project by exact Reference through a linear scan of the sorted list; Nothing,
        ''' empty or blank input returns dummyProject, and an unknown reference throws
        ''' ReportGenerationException.
        ''' </summary>
        Friend Shared Function getProjectFromListByReference(projectReferenceToFind As String) As Project

            If projectReferenceToFind Is Nothing OrElse projectReferenceToFind.Trim = String.Empty Then
                Return dummyProject
            End If


            For Each proj In projects.Values
                If proj.Reference = projectReferenceToFind Then
                    Return proj
                End If
            Next

            Throw New ReportGenerationException("Could not locate project Supplied: " & projectReferenceToFind & ".")

        End Function
        ''' <summary>
        ''' Reverses ToString: finds the project whose "Reference - Name" text equals the input, as
        ''' produced by populateColumnList; blank input returns dummyProject.
        ''' </summary>
        Friend Shared Function getProjectStringFromList(projectStringToFind As String) As Project

            If projectStringToFind Is Nothing OrElse projectStringToFind.Trim = String.Empty Then
                Return dummyProject
            End If


            For Each proj In projects.Values
                If proj.ToString() = projectStringToFind Then
                    Return proj
                End If
            Next

            Throw New ReportGenerationException("Could not locate project Supplied: " & projectStringToFind & ".")

        End Function
        ''' <summary>
        ''' Returns dummyProject first when asked, then, in reference order, each project whose
        ''' Reference or ProjectID appears in allowedProjects; a Nothing list yields only the dummy
        ''' or an empty list. The integer ID is compared against the string entries, so an entry
        ''' "12" selects the project with ID 12.
        ''' </summary>
        Friend Shared Function restrictByAllowedList(allowedProjects As List(Of String), includeDummyProject As Boolean) As List(Of Project)
            If projectListLoaded = False Then loadProjects(Constants.ConnectionMode.editOrNew)
            Dim results As New List(Of Project)

            If includeDummyProject Then
                results.Add(dummyProject)
            End If

            If allowedProjects IsNot Nothing Then
                For Each proj In projects.Values
                    If allowedProjects.Contains(proj.Reference) Or allowedProjects.Contains(proj.ProjectID) Then
                        results.Add(proj)
                    End If
                Next

            End If

            Return results

        End Function

        ''' <summary>
        ''' Joins reference and name with " - " and trims: "P01" and "Fit out" give "P01 - Fit out",
        ''' while the dummy's empty fields give "-".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return (Reference & " - " & Name).Trim()
        End Function

        ''' <summary>
        ''' Returns the ProjectID converted to its string form, e.g. 12 gives "12".
        ''' </summary>
        Public Overrides Function toCode() As String
            Return ProjectID
        End Function
        ''' <summary>
        ''' Hands the batch loader the index and data file names and types, together with the
        ''' reference, record number and record parsing routines above; the third routine slot is
        ''' passed Nothing.
        ''' </summary>
        Friend Shared Function loadBatchFromSageFile(nextRecordNumberToLoad As Integer) As SageDataBatch
            Return SageDataObject.LoadBatch(nextRecordNumberToLoad, INDEX_FILE_NAME, INDEX_FILE_TYPE, DATA_FILE_NAME, DATA_FILE_TYPE, AddressOf getProjectReferenceFromIndex, AddressOf getProjectDataFileRecordNumberFromIndex, Nothing, AddressOf getProjectFromDtaRecord)
        End Function

        ''' <summary>
        ''' Builds the notes path under the parent folder of the current settings key, naming the
        ''' file from the upper-cased reference, so p01 gives PROJECT_P01_NOTE_01.AHT; a missing
        ''' file gives an empty string rather than Nothing.
        ''' </summary>
        Friend Function getMemo() As String
            Dim memoText As String = Nothing
            Dim memoFilePath As String = Directory.GetParent(SageAccountsSession.ReadCurrentSettingsKey()).FullName & "\Sage_Companies\Project_Notes\PROJECT_" & Reference.ToUpper & "_NOTE_01.AHT"
            If File.Exists(memoFilePath) Then
                memoText = getMemoFileContents(memoFilePath)
            Else
                memoText = String.Empty
            End If

            Return memoText
        End Function
        ''' <summary>
        ''' Reads the whole file as code page 1252 text and deletes every CR LF pair, so lines run
        ''' together: "Line one" CRLF "Line two" becomes "Line oneLine two".
        ''' </summary>
        Private Function getMemoFileContents(memoFilePath As String) As String
            Return File.ReadAllText(memoFilePath, Encoding.GetEncoding(1252)).Replace(vbCrLf, String.Empty)
        End Function
        ''' <summary>
        ''' Reloads the list fresh, then, for every project whose CustomerReference equals the old
        ''' code, sets the new code and saves it through update. The cache is reset again at the
        ''' end, so the next reader reloads with the changed links.
        ''' </summary>
        Friend Shared Sub updateCustomerCodeForAllProjects(oldCustomerAccountRef As String, newCustomerAccountRef As String)
            resetList()
            loadProjects(Constants.ConnectionMode.editOrNew)

            For Each proj As Project In projects.Values
                If proj.CustomerReference = oldCustomerAccountRef Then
                    proj.CustomerReference = newCustomerAccountRef
                    proj.update()
                End If
            Next

            resetList()

        End Sub
        ''' <summary>
        ''' Example: a stored committed cost of 500 with an adjustment of -120 leaves 380. A failed
        ''' save or an unknown ID is only logged as critical, and the caller carries on.
        ''' </summary>
        Friend Shared Sub adjustProjectCommittedCost(projectId As Integer, adjustmentNetAmount As Decimal)
            'This function ADDs the SUPPLIED NET VALUE to the project committed COST
            'To be used when adding/removing committed costs in relation to the posting of stock invoices/credit/purchase returns

            Dim dtbProjects As Object = SageAccountsSession.GetHandle(False, False).ProjectCostData

            If dtbProjects.Seek(projectId) Then

                dtbProjects.COMMITTED_COST += adjustmentNetAmount

                If Not dtbProjects.Update() Then
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, "Committed Costs not adjusted", 41006, 0, 0)
                    Return
                End If
            Else
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, "Project " & projectId & " not found in Sage", 41007, 0, 0)
            End If
        End Sub
        ''' <summary>
        ''' Sets committed cost to an absolute figure, unlike adjustProjectCommittedCost, which adds
        ''' to it; failures are logged rather than thrown, and the COM handle is released
        ''' afterwards.
        ''' </summary>
        Friend Shared Sub setProjectCommittedCost(projectId As Integer, netAmount As Decimal)
            'This function sets the project committed to net amount
            'To be used when adjusting purchase costs as part of the adjust actual costs process.
            Dim dtbProjects As Object = SageAccountsSession.GetHandle(False, False).ProjectCostTable

            If dtbProjects.Seek(projectId) Then
                dtbProjects.COMMITTED_COST = netAmount
                If Not dtbProjects.Update() Then
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, "Project not set to committed cost passed", 41008, 0, 0)
                End If
            Else
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, "Project " & projectId & " not found in Sage", 41009, 0, 0)
            End If

            SystemHelpers.ReleaseComObject(dtbProjects)
        End Sub
        ''' <summary>
        ''' Returns the instance's cached transactions, loading them on first call or when
        ''' forceReload is True; overrideOdbcSetting forces the session route in the loader. The
        ''' cache is per instance, so another Project object with the same ID loads its own copy.
        ''' </summary>
        Friend Function getProjectTransactions(Optional overrideOdbcSetting As Boolean = False, Optional forceReload As Boolean = False) As List(Of ProjectTransaction)
            If projectTransactionsLoaded = False Or forceReload Then
                loadProjectTransactions(overrideOdbcSetting)
            End If

            SyncLock projectTransactionsSyncLockObject
                Return projectTransactions
            End SyncLock

        End Function
        ''' <summary>
        ''' With OutlookDisableDirectFileAccessJobs True and no override,
        ''' ProjectTransaction.GetTransactionsByProject supplies the list by ProjectID; otherwise
        ''' the transactions are read through the COM session by Reference. An empty Reference, or a
        ''' project that cannot be found, gives an empty list, which is still cached as loaded.
        ''' </summary>
        Private Sub loadProjectTransactions(overrideOdbcSetting As Boolean)

            Dim projectTransactionsArray As List(Of ProjectTransaction) = Nothing

            If overrideOdbcSetting = False AndAlso AdvantageCommonCode.Settings.getBooleanValue("OutlookDisableDirectFileAccessJobs") = True Then
                projectTransactionsArray = ProjectTransaction.GetTransactionsByProject(ProjectID)
            Else

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Loading project transactions directly from file for project " & ProjectID & " (" & Reference & ")", 41013, 0, 0)
                projectTransactionsArray = New List(Of ProjectTransaction)

                If Reference <> String.Empty Then

                    'Initialise variables
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Initialising objects", 41014, 0, 0)


                    Dim projectTransactionData As Object = SageAccountsSession.GetHandle(False, False).ProjectTransactionData

                    ' This local shadows the instance field of the same name inside this block;
                    ' the field is set only at the end, under the lock.
                    Dim projectTransactions As Object = Nothing
                    Dim projectTransaction As Object = Nothing
                    Dim details As Object = Nothing
                    Dim customer As Object = Nothing
                    Dim nominal As Object = Nothing

                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Initialised successfully, attempting to seek the project: " & Reference & ".", 41015, 0, 0)
                    If projectTransactionData.Seek(Reference) Then

                        projectTransactions = projectTransactionData.TRANSACTIONS
                        'If we have transactions, then develop a list
                        For Each projectTransaction In projectTransactions
                            Dim projectTran As New ProjectTransaction
                            projectTran.TransactionID = projectTransaction.IRECORDID
                            projectTran.AuditTrailID = projectTransaction.AUDIT_TRAIL_ID
                            ' BATCH_NUMBER becomes the transaction group that
                            ' calculateCommittedCostTotalFromTransactions compares with 23, and
                            ' the SUBJECT_ACCOUNT_TYPE value passed to SetAmount below is what
                            ' that total sums.
                            projectTran.SetTransactionGroup(CInt(projectTransaction.BATCH_NUMBER))
                            projectTran.transactionDate = projectTransaction.TRANSACTION_DATE
                            projectTran.SetBatchReference(CStr(projectTransaction.ACCOUNTING_DATE))
                            projectTran.SetReference(CStr(projectTransaction.REFERENCE))
                            projectTran.SetPostingReference(CStr(projectTransaction.ACCOUNT_REF))
                            projectTran.SetDebitAmount(CDec(projectTransaction.NET_AMOUNT))
                            projectTran.SetCreditAmount(CDec(projectTransaction.TAX_AMOUNT))
                            details = projectTransaction.DETAILS
                            If details IsNot Nothing Then
                                projectTran.CostCode = details.CODE
                            End If

                            projectTran.SetBatchReference(CStr(projectTransaction.ACCOUNTING_DATE))
                            projectTran.SetAmount(CDec(projectTransaction.SUBJECT_ACCOUNT_TYPE))
                            customer = projectTransaction.CUSTOMER
                            If customer IsNot Nothing Then
                                projectTran.SetDescription(CStr(customer.REFERENCE))
                            End If

                            nominal = projectTransaction.NOMINAL
                            If nominal IsNot Nothing Then
                                projectTran.SetUnitId(CInt(nominal.CODE))
                            End If

                            projectTran.SetQuantity(CInt(projectTransaction.NUMBER))

                            projectTransactionsArray.Add(projectTran)

                        Next

                    Else
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, "Project not found: " & Reference & ".", 0, 0, 0)

                    End If

                    ' The per-item objects and the collection handles are released in separate Try
                    ' blocks, so a failure in the first group still lets the second group be
                    ' released.
                    Try
                        SystemHelpers.ReleaseComObject(details)
                        SystemHelpers.ReleaseComObject(customer)
                        SystemHelpers.ReleaseComObject(nominal)
                    Catch ex As Exception
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "E41019: Project transaction objects could not be removed." & ex.ToString, 41019, 0, 0)
                    End Try

                    Try
                        SystemHelpers.ReleaseComObject(projectTransaction)
                        SystemHelpers.ReleaseComObject(projectTransactions)
                        SystemHelpers.ReleaseComObject(projectTransactionData)
                    Catch ex As Exception
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "E41020: Project transaction datafile could not be removed." & ex.ToString, 41020, 0, 0)
                    End Try

                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Load successful", 41018, 0, 0)
                End If
            End If

            SyncLock projectTransactionsSyncLockObject
                projectTransactions = projectTransactionsArray
                projectTransactionsLoaded = True
            End SyncLock

        End Sub

        ''' <summary>
        ''' Forces a reload by the session route, then sums the amounts of transactions in group 23,
        ''' rounding each to the unit price decimal places first. Math.Round on a Decimal rounds
        ''' halves to even: with 2 places, 10.005 and 3.333 give 10.00 and 3.33, for a total of
        ''' 13.33.
        ''' </summary>
        Friend Function calculateCommittedCostTotalFromTransactions() As Decimal
            Const CRDR_INVOICE_COST As Integer = 23
            Dim costTotal As Decimal = 0

            'Need to get decimal places in the unit price
            Dim decimalPlaces As Integer = SetupDataFunctions.SetupData.getUnitPriceDecimalPlaces

            'Get project transactions (FORCE RELOAD)
            getProjectTransactions(True, True)

            'Enumerate the transaction type (CRDR) for equivalence to 23 (Invoice Cost)
            For Each tran As ProjectTransaction In projectTransactions
                If tran.GetTransactionGroup = CRDR_INVOICE_COST Then
                    costTotal += Math.Round(tran.GetAmount, decimalPlaces)
                End If
            Next

            Return costTotal

        End Function

        ''' <summary>
        ''' Loads the project by ID through Globals.Database and recomputes its committed cost from
        ''' its transactions. If the stored value differs, it overwrites the value in both the
        ''' object and the accounts data through setProjectCommittedCost; a match is only logged.
        ''' Any exception is logged as critical code 41012 and swallowed, so the caller carries on.
        ''' </summary>
        Friend Shared Sub checkCommittedCostBucketValueMatchesTransactionTotal(projectId As Integer)

            Try

                Dim proj As Project = Globals.Database.GetRecord(Of Project)(StringTable.GetString(-54300763), CStr(projectId))
                Dim calcCost As Decimal = proj.calculateCommittedCostTotalFromTransactions()

                'Now check the value of the bucket..
                If proj.CommittedCost <> calcCost Then
                    'Now need to either add or remove the difference
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Project " & proj.Reference & " had a committed cost of a " & proj.CommittedCost & " when it should have been " & calcCost & ".", 41010, 0, 0)

                    proj.CommittedCost = calcCost
                    setProjectCommittedCost(proj.ProjectID, proj.CommittedCost)

                Else
                    'Committed costs match - no change required
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Project " & proj.Reference & " committed cost of a " & proj.CommittedCost & " matches the sum of associated transactions ", 41011, 0, 0)
                End If

            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Critical, "Error when adjusting cost.  Stage 2 for project ID: " & projectId & " failed. Transaction cost could not be corrected: " & ex.ToString, 41012, 0, 0)
            End Try


        End Sub


    End Class

    ''' <summary>
    ''' One actual cost or revenue line; getUpliftedCost reads netAmount and costCodeRef from the
    ''' actuals list.
    ''' </summary>
    <Serializable()>
    <Reflection.Obfuscation(Exclude:=True, StripAfterObfuscation:=False, Feature:="renaming", ApplyToMembers:=True)>
    Public Class ProjectActualCostOrRevenue
        Public Property tranDate As DateTime
        Public Property netAmount As Decimal
        Public Property tranType As String
        Public Property projTranNumber As Integer
        Public Property tranNumber As Integer
        Public Property accountRef As String
        Public Property reference As String
        Public Property departmentNumber As Short

        'Could be short, but sometimes has a decimal part which we don't care about
        Public Property quantity As Object
        Public Property costCodeRef As String
        Public Property details As String

    End Class

    ''' <summary>
    ''' Per-project cost summary: the totals are held as separate figures, while the line lists
    ''' support getUpliftedCost.
    ''' </summary>
    <Serializable()>
    <Reflection.Obfuscation(Exclude:=True, StripAfterObfuscation:=False, Feature:="renaming", ApplyToMembers:=True)>
    Public Class ProjectCostAnalysis
        'Initial analysis just storing the cost code and the amount, then we'll see what else we'll need
        Public Property projectId As Integer
        Public Property actualCosts As Decimal
        Public Property committedCosts As Decimal
        Public Property unapprovedCosts As Decimal

        Public Property revenue As Decimal
        'Individual actuals and committed after the 25.2.2022 release (or thereabouts)
        Public Property actuals As List(Of ProjectActualCostOrRevenue)
        'List of the actual invoices for costs that we can use (either in creating budgets or performing budget reviews - starts 3 or 4 months ago for now)
        Public Property committed As List(Of ProjectFutureCost)
        'This will need to have more info so that we don't post the same committed items again (or so will need to be matched up later)
        'These will be excluded from the above
        Public Property unapproved As List(Of ProjectFutureCost)

        Public Property revenueItems As List(Of ProjectActualCostOrRevenue)
        Friend Property mayBeOutOfDate As Boolean = False

        ''' <summary>
        ''' Example: actual 1000, committed 200 and unapproved 50 give 1000 with neither flag, 1200
        ''' with committed, and 1250 with both.
        ''' </summary>
        Friend Function getTotalCosts(includeCommitted As Boolean, includeUnapproved As Boolean) As Decimal

            getTotalCosts = actualCosts

            If includeCommitted Then getTotalCosts += committedCosts
            If includeUnapproved Then getTotalCosts += unapprovedCosts

        End Function

        ''' <summary>
        ''' Sums the actual and committed lines, raising those whose cost code reference equals the
        ''' setting's key by the setting's value as a percentage. Example with key "LAB" and value
        ''' 10: an actual of 200 on LAB adds 220. A committed line ordering 10, invoiced 4, at 5
        ''' each is worth 30, and adds 33 on LAB or 30 otherwise. Unapproved lines are not included,
        ''' and actuals and committed must both be set.
        ''' </summary>
        Friend Function getUpliftedCost(theUpliftSettings As KeyValuePair(Of String, Decimal)) As Decimal

            getUpliftedCost = 0.0

            For Each thisActual In actuals
                If thisActual.costCodeRef = theUpliftSettings.Key Then
                    getUpliftedCost += thisActual.netAmount * (1 + (theUpliftSettings.Value / 100))
                Else
                    getUpliftedCost += thisActual.netAmount
                End If
            Next


            For Each thisFutureCost In committed
                ' Only the uninvoiced quantity counts, priced at UNIT_PRICE; DISCOUNT_AMOUNT is
                ' not applied.
                Dim thisCostNetValue As Decimal = (thisFutureCost.QTY_ORDER - thisFutureCost.QTY_INVOICED) * thisFutureCost.UNIT_PRICE
                Dim thisCostCode As String = Nothing
                ' A cost code that cannot be found becomes an empty reference, so the line is
                ' counted without uplift unless the key itself is empty.
                Try
                    thisCostCode = CostCodeFunctions.CostCode.getCostCodeFromList(thisFutureCost.costCodeId, True).Reference
                Catch
                    thisCostCode = String.Empty
                End Try


                If thisCostCode = theUpliftSettings.Key Then
                    getUpliftedCost += thisCostNetValue * (1 + (theUpliftSettings.Value / 100))
                Else
                    getUpliftedCost += thisCostNetValue
                End If


            Next

        End Function

    End Class

    ''' <summary>
    ''' One ordered cost line; getUpliftedCost values it as (QTY_ORDER - QTY_INVOICED) times
    ''' UNIT_PRICE and maps costCodeId to a cost code reference.
    ''' </summary>
    <Serializable()>
    <Reflection.Obfuscation(Exclude:=True, StripAfterObfuscation:=False, Feature:="renaming", ApplyToMembers:=True)>
    Public Class ProjectFutureCost
        Public Property orderDate As DateTime
        Public Property costCodeId As Integer
        Public Property productCode As String
        Public Property orderNumber As Integer
        Public Property orderRef As String
        Public Property QTY_ORDER As Decimal
        Public Property QTY_INVOICED As Decimal
        Public Property UNIT_PRICE As Decimal
        Public Property DISCOUNT_AMOUNT As Decimal
        Public Property DESCRIPTION As String
        Public Property DEPT_NUMBER As String
        Public Property ACCOUNT_REF As String

    End Class

End Module
