' Holds project status records and a shared cache of them that is loaded on first use. The cache
' is kept as two views of the same objects: a SortedList keyed by reference and a Dictionary keyed
' by id. getProjectStatuses, getProjectStatusById and getProjectStatusByReference fill it through
' loadProjectStatuses. That method either parses the status file directly with a parser chosen by
' product code, or reads the list through late-bound calls on the Sage Accounts session. Both
' paths end in setProjectStatuses, which rebuilds both views and sets the loaded flag under
' projectStatusesLock, so the views are swapped together; resetList clears them so the next lookup
' reloads.
Imports System.Reflection

<Serializable> _
<Obfuscation(Feature:="renaming", Exclude:=True, StripAfterObfuscation:=False, ApplyToMembers:=True)>
Public Class ProjectStatus
  Inherits SageDataObject

  ''' <summary>
  ''' _id is the key of projectStatusesDictionary and _reference is the key of projectStatuses, so
  ''' changing either after a status is cached leaves it filed under the old key.
  ''' </summary>
  Dim _id As Integer
  Dim _name As String
  Dim _reference As String
  Dim _allowPostings As Boolean

  ''' <summary>
  ''' Starts reference and name as empty strings; the late-bound load path overwrites both, and a
  ''' status whose reference stays empty is dropped there.
  ''' </summary>
  Public Sub New()
    reference = String.Empty
    name = String.Empty
  End Sub

  Public Property id As Integer
    Get
      Return _id
    End Get
    Set(value As Integer)
      _id = value
    End Set
  End Property

  Public Property name As String
    Get
      Return _name
    End Get
    Set(value As String)
      _name = value
    End Set
  End Property

  Public Property reference As String
    Get
      Return _reference
    End Get
    Set(value As String)
      _reference = value
    End Set
  End Property


  Public Property allowPostings As Boolean
    Get
      Return _allowPostings
    End Get
    Set(value As Boolean)
      _allowPostings = value
    End Set
  End Property

  Friend Overrides Function getRecordNumber() As Integer
    Throw New NotImplementedException(StringTable.GetString(-54520698))
  End Function

  ''' <summary>
  ''' Guards the swap of both views and the loaded flag in setProjectStatuses, and the copy taken in
  ''' getProjectStatuses.
  ''' </summary>
  Private Shared projectStatusesLock As New Object
  Private Shared projectStatusesListLoaded As Boolean = False

  ' This is the primary project statuses list. All code should use this list.
  Private Shared projectStatuses As SortedList(Of String, ProjectStatus) = Nothing

  ' This is a secondary list to be used for code based lookups.
  '  it is initialized when the list is first loaded.
  Private Shared projectStatusesDictionary As Dictionary(Of Integer, ProjectStatus) = Nothing

    Friend Shared Function isProjectStatusListLoaded() As Boolean
        Return projectStatusesListLoaded
    End Function

    ''' <summary>
    ''' Reloads when forceReload is True or nothing is loaded yet, then copies the values under the
    ''' lock into a new list ordered by reference, since SortedList keeps its keys sorted. The list
    ''' is new but its ProjectStatus objects are the cached ones, so edits to them show up in later
    ''' lookups.
    ''' </summary>
    Friend Shared Function getProjectStatuses(mode As Constants.ConnectionMode, ByVal forceReload As Boolean) As List(Of ProjectStatus)
    If forceReload Or Not projectStatusesListLoaded Then
      loadProjectStatuses(mode)
    End If
    SyncLock projectStatusesLock
      Return projectStatuses.Values.ToList
    End SyncLock
  End Function

  ' Permits testing code to set the ProjectStatuses list manually
  '  NOTE: DO NOT USE THIS FIELD IN NORMAL OPERATION
  Friend Shared Sub setProjectStatuses(newProjectStatuses As List(Of ProjectStatus))
    ' Nothing is ignored and leaves the current cache as it is. Otherwise the flag drops to False
    ' first; a duplicate reference makes SortedList.Add throw and a duplicate id makes
    ' ToDictionary throw, either before the fields are replaced, so the old views remain while the
    ' flag stays False and the next lookup reloads.
    If newProjectStatuses IsNot Nothing Then
      SyncLock projectStatusesLock
        projectStatusesListLoaded = False

        Dim newProjectStatusesList As New SortedList(Of String, ProjectStatus)
        For Each status In newProjectStatuses
          newProjectStatusesList.Add(status.reference, status)
        Next
        ' Built from the sorted list rather than the input, so the dictionary holds exactly the
        ' statuses the sorted list accepted.
        Dim newProjectStatusesDictionary As Dictionary(Of Integer, ProjectStatus) = newProjectStatusesList.ToDictionary(Function(c) c.Value.id, Function(c) c.Value)
        projectStatuses = newProjectStatusesList
        projectStatusesDictionary = newProjectStatusesDictionary
        projectStatusesListLoaded = True
      End SyncLock
    End If
  End Sub

  ' Permits testing code to reset the ProjectStatuses list manually
  '  NOTE: DO NOT USE THIS FIELD IN NORMAL OPERATION
  Friend Shared Sub resetList()
    projectStatuses = Nothing
    projectStatusesDictionary = Nothing
    projectStatusesListLoaded = False
  End Sub

    ''' <summary>
    ''' Direct file reading is used only when the setting named by the table string is False and the
    ''' product code is 21 to 31; anything else falls through to late-bound reads on the session
    ''' handle. For example, code 25 goes to the file reader and returns, while code 32 uses the
    ''' session.
    ''' </summary>
    Private Shared Sub loadProjectStatuses(mode As Constants.ConnectionMode)
        If Not AdvantageCommonCode.Settings.getBooleanValue(StringTable.GetString(-54304161)) Then
            Dim sageVersion As Integer = SageAccountsSession.GetProductCode()
            Select Case sageVersion
                Case 21 To 31
                    loadProjectStatusesByDirectFileAccess(sageVersion)
                    Return
            End Select
        End If

        ' Reset the project statuses lists
        Dim projectStatuses As New List(Of ProjectStatus)
        Dim status As ProjectStatus

        ' Get the list of project statuses
        Dim projectStatusList As Object = CallByName(SageAccountsSession.GetHandle(mode <> Constants.ConnectionMode.Advantage, False), StringTable.GetString(-54520640), CallType.Get)
        Dim projectStatusListItem As Object = CallByName(SageAccountsSession.GetHandle(mode <> Constants.ConnectionMode.Advantage, False), StringTable.GetString(-54521027), CallType.Get)

        ' Loop through the project statuses list and get values
        For Each projectStatusListItem In projectStatusList
            status = New ProjectStatus
            ' Each field is read by name through CallByName and converted with CInt, CStr or
            ' CBool, so a missing member or an unconvertible value throws and ends the load before
            ' the cache is touched.
            status.id = CInt(CallByName(projectStatusListItem, StringTable.GetString(-54521034), CallType.Get))
            status.name = CStr(CallByName(projectStatusListItem, StringTable.GetString(-54303880), CallType.Get))
            status.reference = CStr(CallByName(projectStatusListItem, StringTable.GetString(-54303763), CallType.Get))
            status.allowPostings = CBool(CallByName(projectStatusListItem, StringTable.GetString(-54519168), CallType.Get))

            ' Skip adding ones without a code
            If status.reference <> String.Empty Then
                projectStatuses.Add(status)
            End If
        Next

        ' Set the class level list to this newly loaded list
        setProjectStatuses(projectStatuses)
    End Sub

  ''' <summary>
  ''' Reads every record of the status file as raw bytes and parses each with the parser matching
  ''' sageVersion; loadProjectStatuses only calls it with 21 to 31. The three log writes mark the
  ''' start, the file being opened and the end of the load.
  ''' </summary>
  Friend Shared Sub loadProjectStatusesByDirectFileAccess(sageVersion As Integer)
    Dim status As ProjectStatus
    Dim projectStatus_ As Byte()
    Dim index As Integer
    ' Reset the project statuses list
    Dim projectStatuses As New List(Of ProjectStatus)

    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54521049), 43000, 43, 0)

    Dim projectStatusBytesList As List(Of Byte()) = RecordFile.OpenRecords(StringTable.GetString(-54347731), Sage50FileLayout.Sage50AccountsDtaFile.PCSTAT, -1, -1)

    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54520964), 43001, 43, 0)

    ' index runs from 1, so each record is taken at index - 1; an empty file skips the loop and
    ' stores an empty cache that still counts as loaded.
    For index = 1 To projectStatusBytesList.Count
      projectStatus_ = projectStatusBytesList.Item(index - 1)
      status = Nothing
      Select Case sageVersion
        Case 21
          status = SageRecordParser3.ParseProjectStatus(projectStatus_)
        Case 22
          status = RecordParser.ParseProjectStatus(projectStatus_)
        Case 23
          status = SageRecordParser4.ParseProjectStatus(projectStatus_)
        Case 24
          status = RecordParsers.ParseProjectStatus(projectStatus_)
        Case 25
          status = SageRecordParser2.ParseProjectStatus(projectStatus_)
        Case 26
          status = SageRecordReader.BuildProjectStatus(projectStatus_)
        Case 27
          status = SageRecordMapper.MapProjectStatus(projectStatus_)
        Case 28
          status = RecordMapper.ReadProjectStatus(projectStatus_)
        Case 29
          status = RecordLoader.LoadProjectStatus(projectStatus_)
        Case 30
          status = SageRecordMapper2.ParseProjectStatus(projectStatus_)
        Case 31
          status = RecordParser2.ParseProjectStatus(projectStatus_)
      End Select

      ' Filter out deleted records
      If status.reference <> String.Empty And Not status.reference.Contains(Chr(255)) Then
        projectStatuses.Add(status)
      End If
    Next

    ' Set the class level list to this newly loaded list
    setProjectStatuses(projectStatuses)

    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54521006), 43002, 43, 0)
  End Sub

  ''' <summary>
  ''' Loads through the Advantage connection mode when nothing is loaded. Any failure of the
  ''' dictionary lookup, such as an unknown id raising KeyNotFoundException, is replaced by a
  ''' ReportGenerationException whose message embeds the requested id.
  ''' </summary>
  Friend Shared Function getProjectStatusById(ByVal projectStatusIdToFind As Integer) As ProjectStatus
    If projectStatusesListLoaded = False Then
      loadProjectStatuses(Constants.ConnectionMode.Advantage)
    End If

    Try
      Return projectStatusesDictionary(projectStatusIdToFind)
    Catch
      Throw New ReportGenerationException(StringTable.GetString(-54520923) & projectStatusIdToFind & StringTable.GetString(-54300677))
    End Try
  End Function

  ''' <summary>
  ''' Same pattern keyed by reference; the SortedList indexer matches the key with the list's
  ''' default string comparer, and a miss becomes a ReportGenerationException naming the reference.
  ''' </summary>
  Friend Shared Function getProjectStatusByReference(ByVal projectStatusReferenceToFind As String) As ProjectStatus
    If projectStatusesListLoaded = False Then
      loadProjectStatuses(Constants.ConnectionMode.Advantage)
    End If

    Try
      Return projectStatuses(projectStatusReferenceToFind)
    Catch
      Throw New ReportGenerationException(StringTable.GetString(-54520948) & projectStatusReferenceToFind & StringTable.GetString(-54300677))
    End Try
  End Function

  Public Overrides Function ToString() As String
    ' Joins reference, a separator from the string table and name, then trims outer whitespace
    ' from the whole result.
    Return (reference & StringTable.GetString(-54301985) & name).Trim
  End Function


  Public Overrides Function toCode() As String
    ' Returns the numeric id converted implicitly to a string, e.g. id 7 gives "7".
    Return id
  End Function

End Class
