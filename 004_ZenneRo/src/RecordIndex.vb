' Reads a file of fixed-size records from a folder and files each record's text under a 32-bit
' type number read from the same record, then renders those groups as a text report. Load is the
' only shown way to fill an instance: it builds the path from the folder, a fixed fragment and the
' extension DescribeKind picks for the RecordKind, and folds any failure into the result instead
' of throwing. ToReport then walks the groups, writing each group's count and up to 100 of its
' lines. GetVersionType separately maps version type numbers to StringTable descriptions.
Imports System.Text

NotInheritable Friend Class RecordIndex
#Region "Fields"
    ''' <summary>Holds the records read from the file, grouped by their type number.</summary>
    Private _recordsByType As Dictionary(Of Integer, List(Of String))
    Private Shared _lpdlts As List(Of Integer) = New List(Of Integer)
#End Region

    ''' <summary>
    ''' Each instance starts with an empty dictionary, so ToReport on an instance that Load never
    ''' filled writes only the opening and closing entries instead of failing.
    ''' </summary>
    Friend Sub New()
        _recordsByType = Nothing
        _recordsByType = New Dictionary(Of Integer, List(Of String))
    End Sub

#Region "Methods"

#Region "Import/Export Formatted Files"
    ''' <summary>
    ''' All allowable record source type specifiers.
    ''' </summary>
    Friend Enum RecordKind
        Internal_Yaml = 0
        Internal_Xml = 1
        External_Yaml = 2
        External_Xml = 3
        Internal_Json = 4
        ''' <summary>
        ''' The values are not consecutive, and RegistrySettings has no case of its own in
        ''' DescribeKind, so it gets the default extension.
        ''' </summary>
        RegistrySettings = 99
    End Enum

    ''' <summary>
    ''' Returns the File Extension string which corresponds to the RecordKind.
    ''' </summary>
    ''' <param name="kind">The RecordKind whose extension is wanted.</param>
    ''' <returns>String, representing the file extension to be used.</returns>
    Friend Shared Function DescribeKind(ByVal kind As RecordKind) As String
        ' Only Internal_Xml, External_Yaml and External_Xml have their own extension;
        ' Internal_Yaml, Internal_Json, RegistrySettings and any number outside the enum all fall
        ' to Case Else and share one entry.
        Select Case kind
            Case RecordKind.Internal_Xml
                Return StringTable.GetString(-54277869)
            Case RecordKind.External_Yaml
                Return StringTable.GetString(-54277886)
            Case RecordKind.External_Xml
                Return StringTable.GetString(-54277769)
            Case Else
                Return StringTable.GetString(-54277800)
        End Select
    End Function

    ''' <summary>
    ''' Loads a new RecordIndex from a specified folder.
    ''' </summary>
    ''' <param name="folderPath">String path of the folder holding the file.</param>
    ''' <param name="kind">Record source</param>
    ''' <returns>New RecordIndex holding the records read from the file.</returns>
    Friend Shared Function Load(ByVal folderPath As String, ByVal kind As RecordKind) As RecordIndex
        ' Created before the Try so that the catch block can still write the failure into it and
        ' return it.
        Dim index As RecordIndex = New RecordIndex()
        Try
            ' The separator entry is added only when the path does not already end with it, so a
            ' folder given with or without it yields the same file path.
            If Right(folderPath, 1) <> StringTable.GetString(-54300513) Then folderPath = folderPath + StringTable.GetString(-54300513)
            ' A fixed fragment follows the folder, and the extension of the requested kind
            ' completes the file name on the next line.
            folderPath = folderPath + StringTable.GetString(-54277802)
            ' The record size always comes from the layout helper's check-data file, whatever the
            ' kind; the kind changes only the extension.
            Dim file As RecordFile = New RecordFile(folderPath + DescribeKind(kind), Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.CHECK_DATA))
            Dim records As List(Of Byte()) = file.ReadRecords(-1, -1)
            Dim recordType As Integer
            Dim recordText As String
            For Each record As Byte() In records
                ' Each record holds its type as a 32-bit integer at byte offset 260 and its text
                ' in the bytes before it, read from offset 0 with 259 as the bound.
                recordType = Sage50FileLayout.ReadInt32(record, 260)
                recordText = Sage50FileLayout.ReadCp1252String(record, 0, 259)
                ' A group is created the first time its type number is met; later records of that
                ' type are appended in file order, and duplicate texts are kept.
                If (Not index._recordsByType.ContainsKey(recordType)) Then index._recordsByType.Add(recordType, New List(Of String))
                index._recordsByType(recordType).Add(recordText)
            Next
        Catch ex As Exception
            ' Any failure is caught, so Load returns a RecordIndex instead of throwing. Groups
            ' read before the failure stay. The message is appended to group 0, which is created
            ' when it does not exist yet. It then shares key 0 with real type-0
            ' records, and ToReport prints both alike.
            If Not index._recordsByType.ContainsKey(0) Then
                index._recordsByType.Add(0, New List(Of String))
            End If
            index._recordsByType(0).Add(StringTable.GetString(-54277817) + ex.Message)
        End Try
        ' Success and a caught failure both return here, so a caller can tell them apart only from
        ' the report text.
        Return index
    End Function

    '''<summary>Returns some basic information about the records held, as text.</summary>
    Friend Function ToReport() As String
        ' The same StringTable entry opens the report and each group's listing.
        Dim sb As New StringBuilder(StringTable.GetString(-54277749))
        For Each recordType As Integer In _recordsByType.Keys
            ' The count is the group's full size, not the number of lines listed under it; the
            ' type number itself is not written, so groups are told apart only by order and
            ' content.
            sb.Append(StringTable.GetString(-54277756) + CStr(_recordsByType(recordType).Count) + StringTable.GetString(-54318096))
            sb.Append(StringTable.GetString(-54277749))
            Dim listed As Integer = 0
            For Each line As String In _recordsByType(recordType)
                listed = listed + 1
                If listed > 100 Then
                    sb.Append(StringTable.GetString(-54277648))
                    Exit For
                End If
                ' Each line is wrapped between an opening entry and the entry that is also used to
                ' close each group.
                sb.Append(StringTable.GetString(-54277671) + line + StringTable.GetString(-54277678))
            Next
            ' Closes this group's listing; the Append after the loop closes the whole report once.
            sb.Append(StringTable.GetString(-54277682))
            sb.Append(StringTable.GetString(-54277678))
        Next
        sb.Append(StringTable.GetString(-54277682))
        Return sb.ToString()
    End Function

    '''<summary>
    ''' Returns a human-readable form of a version type number.
    ''' </summary>
    ''' <param name="versionType">The integer representing the version type to be looked up.</param>
    Private Shared Function GetVersionType(ByVal versionType As Integer, ByVal fileName As String) As String
        Dim description As String = Nothing
        ' Several numbers share one description: 65 and 66, 101 and 102, 128 and 129, 151 and 152,
        ' 161 and 162.
        Select Case versionType
            Case 0
                description = StringTable.GetString(-54278086)
                Exit Select
            Case 2
                description = StringTable.GetString(-54278142)
                Exit Select
            Case 4
                description = StringTable.GetString(-54277974)
                Exit Select
            Case 10
                description = StringTable.GetString(-54277906)
                Exit Select
            Case 11
                description = StringTable.GetString(-54278364)
                Exit Select
            Case 27
                description = StringTable.GetString(-54278308)
                Exit Select
            Case 29
                description = StringTable.GetString(-54278245)
                Exit Select
            Case 36
                description = StringTable.GetString(-54278170)
                Exit Select
            Case 47
                description = StringTable.GetString(-54278594)
                Exit Select
            Case 55
                description = StringTable.GetString(-54278646)
                Exit Select
            Case 57
                description = StringTable.GetString(-54278476)
                Exit Select
            Case 65, 66
                description = StringTable.GetString(-54278498)
                Exit Select
            Case 79
                description = StringTable.GetString(-54278417)
                Exit Select
            Case 101, 102
                description = StringTable.GetString(-54278853)
                Exit Select
            Case 105
                description = StringTable.GetString(-54278890)
                Exit Select
            Case 109
                description = StringTable.GetString(-54278811)
                Exit Select
            Case 110
                description = StringTable.GetString(-54278752)
                Exit Select
            Case 111
                description = StringTable.GetString(-54278780)
                Exit Select
            Case 112
                description = StringTable.GetString(-54278688)
                Exit Select
            Case 125
                description = StringTable.GetString(-54278718)
                Exit Select
            Case 126
                description = StringTable.GetString(-54279140)
                Exit Select
            Case 128, 129
                description = StringTable.GetString(-54279061)
                Exit Select
            Case 141
                description = StringTable.GetString(-54278989)
                Exit Select
            Case 142
                description = StringTable.GetString(-54278927)
                Exit Select
            Case 149
                description = StringTable.GetString(-54279376)
                Exit Select
            Case 151, 152
                description = StringTable.GetString(-54279313)
                Exit Select
            Case 161, 162
                description = StringTable.GetString(-54279279)
                Exit Select
            Case 171
                description = StringTable.GetString(-54279224)
                Exit Select
            Case 172
                description = StringTable.GetString(-54279654)
                Exit Select
            Case 196
                description = StringTable.GetString(-54279569)
                Exit Select
            Case 197
                description = StringTable.GetString(-54279505)
                Exit Select
            Case 198
                description = StringTable.GetString(-54279441)
                Exit Select
            Case 199
                description = StringTable.GetString(-54279883)
                Exit Select
            Case 201
                description = StringTable.GetString(-54279821)
                Exit Select
            Case 202
                description = StringTable.GetString(-54279751)
                Exit Select
            Case 203
                description = StringTable.GetString(-54279730)
                Exit Select
            Case Else
                ' Unmatched numbers get the fallback entry followed by the number itself, so 300
                ' yields that entry plus 300.
                description = StringTable.GetString(-54280180) + CStr(versionType)
                Exit Select
        End Select
        Return description
    End Function

#End Region

#End Region

End Class
