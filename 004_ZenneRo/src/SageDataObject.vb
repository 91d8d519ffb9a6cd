' Loads records from binary data files in batches of up to 1000 and turns each one into an object
' through caller-supplied delegates, pairing it with an xxHash of its raw bytes. It also reads
' property values by field names taken from a checksum file, using reflection on the runtime type.
' Field names are first mapped to property names, and each PropertyInfo found is cached per
' object. Selection is a per-object flag: SetSelection writes it and GetSelectedCodes reads it
' back, so SetSelection must run first for the result to mean anything. IsFieldAllowed is a
' separate stateless filter that rejects fixed field names for record types 19 to 31, and
' LoadAllBatches drives a batch loader from record 1 until a batch reports no more data.
Imports AdvantageCommonCodeCSharp

''' <summary>
''' Derived types supply toCode and getRecordNumber. Everything else works either on one instance,
''' through reflection on its runtime type, or on lists of instances through the shared members.
''' </summary>
<Serializable()> Public MustInherit Class SageDataObject
    ' This should only be true if caller opts to filter data objects.
    Friend isSelected As Boolean = False
    ''' <summary>
    ''' Two-level cache. The outer key is the runtime type's simple Name, the inner key is the field
    ''' name exactly as passed in before mapping, and the value is the PropertyInfo found or Nothing
    ''' when no property matched. It is created lazily by getProperty and belongs to the instance,
    ''' so each object builds its own.
    ''' </summary>
    Private propInfoLookupByTableAndFieldName As Dictionary(Of String, Dictionary(Of String, Reflection.PropertyInfo)) = Nothing

    ''' <summary>
    ''' GetSelectedCodes uses this code for every object. SetSelection uses it for every type except
    ''' the two that it matches by Reference.
    ''' </summary>
    Public MustOverride Function toCode() As String

    Friend MustOverride Function getRecordNumber() As Integer

    ''' <summary>
    ''' With selectedCodes Nothing, every object is selected. Otherwise each object's flag is set to
    ''' True or False by exact membership of its code in selectedCodes, so an empty selectedCodes
    ''' list deselects everything. An empty dataObjects list with a non-null selectedCodes changes
    ''' nothing.
    ''' </summary>
    Friend Shared Sub SetSelection(ByRef dataObjects As List(Of SageDataObject), selectedCodes As List(Of String))
        If (selectedCodes Is Nothing) Then
            ' Select all
            For Each dataObj As SageDataObject In dataObjects
                dataObj.isSelected = True
            Next
        Else
            ' Only select ones whose codes are specified.
            If (dataObjects.Count > 0) Then
                ' Only the first element's type picks the matching rule, so the list is expected
                ' to hold a single type. In the Project or CostCode branch, DirectCast throws
                ' InvalidCastException for any element of another type.
                Dim objType As Type = dataObjects.First().GetType()
                Dim name As String = objType.ToString()

                For Each selectableObject As SageDataObject In dataObjects
                    ' toCode is the default code, and the Select Case below replaces it with the
                    ' Reference property for two types. Example: when the first object is a
                    ' ProjectFunctions.Project, an object whose Reference is in selectedCodes gets
                    ' selected even if its toCode result is not in the list.
                    Dim codeToCheck As String = selectableObject.toCode()

                    ' Select Case compares the Type values with equality, so only an exact runtime
                    ' type matches; a subclass of Project or CostCode falls through to the toCode
                    ' default.
                    Select Case objType
                        Case GetType(ProjectFunctions.Project)
                            codeToCheck = DirectCast(selectableObject, ProjectFunctions.Project).Reference

                        Case GetType(CostCodeFunctions.CostCode)
                            codeToCheck = DirectCast(selectableObject, CostCodeFunctions.CostCode).Reference
                    End Select

                    ' Every object gets an explicit True or False, so flags from an earlier call
                    ' are overwritten rather than added to. List.Contains uses default string
                    ' equality, which is case-sensitive.
                    If (selectedCodes.Contains(codeToCheck)) Then
                        selectableObject.isSelected = True
                    Else
                        selectableObject.isSelected = False
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the toCode result of each flagged object in enumeration order, duplicates included.
    ''' isSelected starts False, so before any SetSelection call the list is empty. For Project and
    ''' CostCode objects the strings returned are toCode values, not the Reference values that
    ''' SetSelection matched against.
    ''' </summary>
    Friend Shared Function GetSelectedCodes(dataObjects As IEnumerable(Of SageDataObject)) As List(Of String)
        Dim ret As New List(Of String)

        For Each dataObject As SageDataObject In dataObjects
            If (dataObject.isSelected) Then
                ret.Add(dataObject.toCode())
            End If
        Next

        Return ret
    End Function

    ''' <summary>
    ''' Maps a checksum-file field name to a property of the runtime type through getProperty and
    ''' reads it. There are three outcomes: the property value; String.Empty when no property
    ''' matches; or Nothing when the lookup or read throws, after an error is logged. Callers cannot
    ''' tell an absent property from one whose value is an empty string.
    ''' </summary>
    Friend Function GetPropertyValue(fieldNameFromChecksumFile As String) As Object
        Dim ret As Object = Nothing
        ' Me.GetType() gives the concrete derived type, so properties of the subclass are found,
        ' and its Name becomes the cache key and the case switched on by the name mapping.
        Dim objType As Type = Me.GetType()

        Try
            ' Get the property (field) to read.
            Dim propInfo As System.Reflection.PropertyInfo = getProperty(objType, fieldNameFromChecksumFile)

            ' Retrieve the value or use a literal.
            If (propInfo Is Nothing) Then
                ' An unknown field yields an empty string rather than Nothing, so a missing
                ' property still produces a value for the caller.
                ret = String.Empty
            Else
                ' Passing Nothing as the index arguments works for ordinary properties. An indexed
                ' property would throw here and end in the Catch below.
                ret = propInfo.GetValue(Me, Nothing)
            End If
        Catch ex As Exception
            ' The message joins two table strings with the field name and the type's simple name.
            ' ret stays Nothing on this path, which is how callers see a failure.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54354803) & fieldNameFromChecksumFile & StringTable.GetString(-54354726) & objType.Name, 47504, 0, 0)
        End Try

        Return ret
    End Function

    Private Function getProperty(objType As Type, fieldName As String) As Reflection.PropertyInfo
        Dim ret As Reflection.PropertyInfo = Nothing
        ' getProperty is only called with Me.GetType(), and the cache belongs to the instance, so
        ' the outer dictionary never holds more than one type name.
        Dim tableName As String = objType.Name

        ' Lazy creation means an object that never reads a property never allocates the cache.
        If (propInfoLookupByTableAndFieldName Is Nothing) Then
            propInfoLookupByTableAndFieldName = New Dictionary(Of String, Dictionary(Of String, Reflection.PropertyInfo))
        End If

        ' A fresh inner dictionary is added once per type name, so the indexing on the following
        ' lines cannot hit a missing outer key.
        If (Not propInfoLookupByTableAndFieldName.ContainsKey(tableName)) Then
            propInfoLookupByTableAndFieldName.Add(tableName, New Dictionary(Of String, Reflection.PropertyInfo))
        End If

        ' The check uses the unmapped name, so the mapping and both reflection searches run at
        ' most once per field name per instance, including for names that find nothing.
        If (Not propInfoLookupByTableAndFieldName(tableName).ContainsKey(fieldName)) Then
            ' The mapped name is used only for the reflection search, while the cache key stays
            ' the original name passed by the caller.
            Dim propName As String = mapFieldNameFromChecksumFileSageV1 _
                (tableName, fieldName)

            ' The DeclaredOnly search lets a property declared on the concrete type be taken
            ' before base classes are considered. No IgnoreCase flag is given, so the name must
            ' match the property's case exactly.
            ret = objType.GetProperty(propName, Reflection.BindingFlags.DeclaredOnly Or _
                                                Reflection.BindingFlags.Instance Or _
                                                Reflection.BindingFlags.Public)

            ' Dropping DeclaredOnly includes public properties inherited from base classes. If
            ' this search also fails, ret stays Nothing and that Nothing is cached.
            If (ret Is Nothing) Then
                ' Classes may inherit from one another - try once again searching includes those inherited from.
                ret = objType.GetProperty(propName, Reflection.BindingFlags.Instance Or _
                                                    Reflection.BindingFlags.Public)
            End If

            ' Put the result in the lookup for future use.
            propInfoLookupByTableAndFieldName(tableName)(fieldName) = ret
        Else
            ' A cached Nothing is returned as well, so a field known to be missing goes straight
            ' to the empty-string result in GetPropertyValue.
            ret = propInfoLookupByTableAndFieldName(tableName)(fieldName)
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Switches on the type's simple name. For each of three types exactly one field name is
    ''' renamed, and every other field name, and every name for other types, is returned unchanged.
    ''' Example: for a type whose name matches none of the three cases, a field name X comes back as
    ''' X.
    ''' </summary>
    Private Function mapFieldNameFromChecksumFileSageV1(tableName As String, fieldName As String) As String
        Select Case tableName
            ' For this type, one checksum field name differs from the property that holds it and
            ' is swapped for that property name; other names pass through.
            Case StringTable.GetString(-54384908)

                ' Special cases for fields that do not match DB class property names.
                Select Case fieldName
                    Case StringTable.GetString(-54353148)
                        fieldName = StringTable.GetString(-54353105)
                End Select

            ' Same pattern for a second type, with its own single renamed field.
            Case StringTable.GetString(-54306095)

                ' Special cases for fields that do not match DB class property names.
                Select Case fieldName
                    Case StringTable.GetString(-54443184)
                        fieldName = StringTable.GetString(-54044567)
                End Select

            ' Same pattern for a third type, with its own single renamed field.
            Case StringTable.GetString(-54385020)

                ' Special cases for fields that do not match DB class property names.
                Select Case fieldName
                    Case StringTable.GetString(-54341845)
                        fieldName = StringTable.GetString(-54044583)
                End Select

        End Select

        ' fieldName has only been reassigned when one of the special cases matched; otherwise it
        ' is the caller's value.
        Return fieldName
    End Function

    ''' <summary>
    ''' Returns False when fieldName equals one of the names listed for its record type, and True
    ''' otherwise. Every If runs with no early exit, but each can only set False, so check order
    ''' never matters and the result equals stopping at the first match. Each check fetches its name
    ''' from StringTable again.
    ''' </summary>
    Friend Shared Function IsFieldAllowed(recordType As Integer, fieldName As String) As Boolean
        Dim ret As Boolean = True

        ' Only record types 19 through 31 have lists; any other type falls through with every
        ' field allowed.
        Select Case recordType
            ' Record type 19 rejects six names.
            Case 19
                ' Each of these six names also appears in every later list, so they are rejected
                ' for all of types 19 through 31.
                If (fieldName = StringTable.GetString(-54385183)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385316)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54311163)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352605)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352623)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300749)) Then
                    ret = False
                End If
            ' Record type 20 rejects the same six names as 19.
            Case 20
                If (fieldName = StringTable.GetString(-54385183)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385316)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54311163)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352605)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352623)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300749)) Then
                    ret = False
                End If
            ' Record type 21 rejects 36 names, which include the six rejected for 19 and 20.
            Case 21
                If (fieldName = StringTable.GetString(-54327103)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54351921)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300836)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54276960)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338325)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338538)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352324)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352354)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54296107)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300850)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300823)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352369)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352267)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54384908)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385183)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385316)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300910)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54311163)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54310881)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352312)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352194)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300763)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352236)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352141)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352224)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352166)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300881)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352583)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300867)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338476)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352605)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352623)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385020)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54388754)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300749)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352639)) Then
                    ret = False
                End If
            ' Record type 22 rejects the same 36 names as 21 plus one more, checked next, for 37
            ' in all.
            Case 22
                If (fieldName = StringTable.GetString(-54327103)) Then
                    ret = False
                End If
                ' This is the only name checked for 22 that is not checked for 21, so it marks the
                ' difference between the two types' results.
                If (fieldName = StringTable.GetString(-54327749)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54351921)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300836)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54276960)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338325)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338538)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352324)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352354)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54296107)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300850)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300823)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352369)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352267)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54384908)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385183)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385316)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300910)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54311163)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54310881)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352312)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352194)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300763)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352236)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352141)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352224)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352166)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300881)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352583)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300867)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338476)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352605)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352623)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385020)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54388754)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300749)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352639)) Then
                    ret = False
                End If
            ' Record type 23 rejects the same 37 names as 22.
            Case 23
                If (fieldName = StringTable.GetString(-54327103)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54327749)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54351921)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300836)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54276960)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338325)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338538)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352324)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352354)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54296107)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300850)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300823)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352369)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352267)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54384908)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385183)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385316)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300910)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54311163)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54310881)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352312)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352194)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300763)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352236)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352141)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352224)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352166)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300881)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352583)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300867)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338476)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352605)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352623)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385020)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54388754)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300749)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352639)) Then
                    ret = False
                End If
            ' Record type 24 rejects the same 37 names as 22.
            Case 24
                If (fieldName = StringTable.GetString(-54327103)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54327749)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54351921)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300836)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54276960)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338325)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338538)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352324)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352354)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54296107)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300850)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300823)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352369)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352267)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54384908)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385183)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385316)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300910)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54311163)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54310881)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352312)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352194)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300763)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352236)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352141)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352224)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352166)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300881)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352583)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300867)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338476)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352605)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352623)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385020)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54388754)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300749)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352639)) Then
                    ret = False
                End If
            ' Record type 25 lists the same 37 names as 22. Two of the entries appear in swapped
            ' order, which has no effect because every check runs.
            Case 25
                If (fieldName = StringTable.GetString(-54327103)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54327749)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54351921)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300836)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54276960)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338325)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338538)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352324)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352354)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54296107)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300850)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300823)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352369)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352267)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54384908)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385183)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385316)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300910)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54311163)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54310881)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352312)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352194)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300763)) Then
                    ret = False
                End If
                ' The swapped entry; with no early exit, placing it before or after the next check
                ' gives the same result.
                If (fieldName = StringTable.GetString(-54352224)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352236)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352141)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352166)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300881)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352583)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300867)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338476)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352605)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352623)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385020)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54388754)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300749)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352639)) Then
                    ret = False
                End If
            ' Record type 26 repeats the 37-name list used for 25.
            Case 26
                If (fieldName = StringTable.GetString(-54327103)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54327749)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54351921)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300836)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54276960)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338325)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338538)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352324)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352354)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54296107)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300850)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300823)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352369)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352267)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54384908)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385183)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385316)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300910)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54311163)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54310881)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352312)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352194)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300763)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352224)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352236)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352141)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352166)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300881)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352583)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300867)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338476)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352605)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352623)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385020)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54388754)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300749)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352639)) Then
                    ret = False
                End If
            ' Record type 27 repeats the 37-name list used for 25.
            Case 27
                If (fieldName = StringTable.GetString(-54327103)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54327749)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54351921)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300836)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54276960)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338325)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338538)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352324)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352354)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54296107)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300850)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300823)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352369)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352267)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54384908)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385183)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385316)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300910)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54311163)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54310881)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352312)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352194)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300763)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352224)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352236)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352141)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352166)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300881)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352583)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300867)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338476)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352605)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352623)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385020)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54388754)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300749)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352639)) Then
                    ret = False
                End If
            ' Record type 28 repeats the 37-name list used for 25.
            Case 28
                If (fieldName = StringTable.GetString(-54327103)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54327749)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54351921)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300836)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54276960)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338325)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338538)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352324)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352354)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54296107)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300850)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300823)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352369)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352267)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54384908)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385183)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385316)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300910)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54311163)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54310881)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352312)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352194)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300763)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352224)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352236)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352141)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352166)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300881)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352583)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300867)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338476)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352605)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352623)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385020)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54388754)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300749)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352639)) Then
                    ret = False
                End If
            ' Record type 29 repeats the 37-name list used for 25.
            Case 29
                If (fieldName = StringTable.GetString(-54327103)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54327749)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54351921)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300836)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54276960)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338325)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338538)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352324)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352354)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54296107)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300850)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300823)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352369)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352267)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54384908)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385183)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385316)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300910)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54311163)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54310881)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352312)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352194)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300763)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352224)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352236)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352141)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352166)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300881)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352583)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300867)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338476)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352605)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352623)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385020)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54388754)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300749)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352639)) Then
                    ret = False
                End If
            ' Record type 30 repeats the 37-name list used for 25.
            Case 30
                If (fieldName = StringTable.GetString(-54327103)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54327749)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54351921)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300836)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54276960)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338325)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338538)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352324)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352354)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54296107)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300850)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300823)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352369)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352267)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54384908)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385183)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385316)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300910)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54311163)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54310881)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352312)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352194)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300763)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352224)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352236)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352141)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352166)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300881)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352583)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300867)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338476)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352605)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352623)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385020)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54388754)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300749)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352639)) Then
                    ret = False
                End If
            ' Record type 31 repeats the 37-name list used for 25.
            Case 31
                If (fieldName = StringTable.GetString(-54327103)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54327749)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54351921)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300836)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54276960)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338325)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338538)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352324)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352354)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54296107)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300850)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300823)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352369)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352267)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54384908)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385183)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385316)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300910)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54311163)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54310881)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352312)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352194)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300763)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352224)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352236)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352141)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352166)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300881)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352583)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300867)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54338476)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352605)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352623)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54385020)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54388754)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54300749)) Then
                    ret = False
                End If
                If (fieldName = StringTable.GetString(-54352639)) Then
                    ret = False
                End If
        End Select

        ' ret starts True, so a type without a Case, such as 18 or 32, or a name on no list, is
        ' allowed.
        Return ret
    End Function
    ''' <summary>
    ''' Reads a whole data file through a batch loader, one batch after another from record 1, for
    ''' the classes whose full lists come from the data files.
    ''' </summary>
    Friend Shared Function LoadAllBatches(loadBatch As Func(Of Integer, SageDataBatch)) As List(Of SageDataObject)
        ' Objects from every batch are collected here in load order; the hashes carried by the
        ' rows are dropped.
        Dim records As New List(Of SageDataObject)
        ' Record numbering starts at 1, and this is the value handed to the first call of the
        ' loader.
        Dim nextRecordNumber As Integer = 1
        Do
            ' The loader receives the record number to start from. When it wraps LoadBatch, that
            ' number travels as maxObjectsToFind.
            Dim batch As SageDataBatch = loadBatch(nextRecordNumber)
            ' Each row is reduced to its object, keeping row order within the batch.
            records.AddRange(batch.GetRows().Select(Function(row) row.GetObject()))
            ' This is the only exit, so the loader must eventually return a batch whose more-data
            ' flag is unset; an empty batch without the flag ends the load normally.
            If Not batch.GetHasMoreData() Then Return records
            ' With getBatchInternal behind the loader, a full first read from record 1 gives a
            ' next start of 1000, and the next batch begins there.
            nextRecordNumber = batch.GetNextBatchStartRecordNumber()
        Loop
    End Function

    ''' <summary>
    ''' Wraps getBatchInternal so that any exception is logged and replaced by a batch with an empty
    ''' row list. A failing batch therefore yields no objects at all rather than partial rows, and
    ''' this code leaves its more-data flag unset. The ByRef delegates are passed through unchanged.
    ''' </summary>
    Friend Shared Function LoadBatch(maxObjectsToFind As Integer, sageDir As String, dataFileToRead As Integer, tableName As String, tableNumber As Integer, ByRef fieldFuncStrings As RecordStatusGetter, ByRef fieldFuncInts As KeyExtractor, ByRef fieldFuncBytes As ValueExtractor, ByRef makeDataObjectFunc As ObjectFactory) As SageDataBatch
        Dim ret As SageDataBatch = Nothing

        Try
            ret = getBatchInternal(maxObjectsToFind, sageDir, dataFileToRead, tableName, tableNumber, fieldFuncStrings, fieldFuncInts, fieldFuncBytes, makeDataObjectFunc)
        Catch ex As Exception
            ' The log message carries the batch's start value, the table name and the full
            ' exception text.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, StringTable.GetString(-54044596) & maxObjectsToFind & StringTable.GetString(-54044423) & tableName & StringTable.GetString(-54312944) & ex.ToString(), 47503, 0, 0)
            ' The replacement batch gets a row list explicitly, so callers such as LoadAllBatches
            ' can enumerate GetRows() without a null check.
            ret = New SageDataBatch()
            ret.SetRows(New List(Of SageDataObjectWithHash))
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Has two modes chosen by sageDir. With a directory, records from one file are filtered by the
    ''' status delegate and keyed by the key delegate, and objects are then built from records
    ''' fetched by key from a second table. Without a directory, records are read straight from the
    ''' table and each is turned into an object, numbered by its position. Either way, each object
    ''' is stored with an xxHash of its bytes.
    ''' </summary>
    Private Shared Function getBatchInternal(maxObjectsToFind As Integer, sageDir As String, dataFileToRead As Integer, tableName As String, tableNumber As Integer, ByRef fieldFuncStrings As RecordStatusGetter, ByRef fieldFuncInts As KeyExtractor, ByRef fieldFuncBytes As ValueExtractor, ByRef makeDataObjectFunc As ObjectFactory) As SageDataBatch
        Dim ret As New SageDataBatch()

        ' Note that the name could be zero or blank when the bytes could have actual deleted data.
        ret.SetRows(New List(Of SageDataObjectWithHash))

        ' The product code is read once per batch and passed to every factory call.
        Dim productCode As Integer = SageAccountsSession.GetProductCode()

        ' Maps each integer key from fieldFuncInts to the value fieldFuncStrings returned for the
        ' same record. Its keys drive the indexed read below, and its values are handed to the
        ' factory.
        Dim linksParentChildByCode As New Dictionary(Of Integer, Object)

        If (sageDir IsNot Nothing) Then

            ' maxObjectsToFind and 1000 are passed to the read. The Count = 1000 test below treats
            ' 1000 as the largest batch this call returns.
            Dim objAnyDTARecordListByCode As List(Of Byte()) = RecordFile.OpenRecords(sageDir, CType(dataFileToRead, Sage50FileLayout.Sage50AccountsDtaFile), maxObjectsToFind, 1000)

            ' The Math.Min cap limits indexes to 0 through 998, so at most 999 records are handled
            ' per batch. When 1000 are read, the last is left for the next batch. With Count 0 the
            ' upper bound is -1 and the body never runs.
            For z As Integer = 0 To Math.Min(objAnyDTARecordListByCode.Count - 1, 998)
                Dim objBytesCode As Byte() = objAnyDTARecordListByCode(z)

                ' This stays Nothing when fieldFuncStrings is not supplied.
                Dim objFieldNameLinkFieldValueParentCode As Object = Nothing

                If (Not fieldFuncStrings Is Nothing) Then
                    Try
                        ' An exception from the status delegate skips only this record; the rest
                        ' of the batch continues.
                        objFieldNameLinkFieldValueParentCode = fieldFuncStrings(objBytesCode)
                    Catch ex As Exception
                        Continue For
                    End Try
                End If

                ' Examine if the field is a number and is -1 which indicates that it has been deleted.
                If (Not (IsNumeric(objFieldNameLinkFieldValueParentCode) AndAlso (objFieldNameLinkFieldValueParentCode = -1))) Then
                    ' Numeric values pass straight through. For other values, two members named by
                    ' StringTable entries are read by late binding, and the record is skipped only
                    ' when the first is greater than 0 and the second, called with arguments 0 and
                    ' 1, equals Chr(255). Example: first 3 and second Chr(255) skips the record;
                    ' first 3 and any other character keeps it.
                    If (IsNumeric(objFieldNameLinkFieldValueParentCode) OrElse _
                        Not (CallByName(objFieldNameLinkFieldValueParentCode, StringTable.GetString(-54044436), CallType.Get) > 0 AndAlso _
                             CallByName(objFieldNameLinkFieldValueParentCode, StringTable.GetString(-54044453), CallType.Get, 0, 1) = Chr(255))) Then

                        ' CInt rounds fractional numbers and throws on non-numeric or out-of-range
                        ' values. Nothing here catches that, so such a record aborts the whole
                        ' batch through LoadBatch's handler.
                        Dim parentCodeInt As Integer = CInt(fieldFuncInts(objBytesCode))
                        ' Keys below 1 are never collected, so they are never looked up in the
                        ' second read.
                        If parentCodeInt >= 1 Then
                            Try
                                ' Dictionary.Add throws ArgumentException on a repeated key, and
                                ' the empty Catch means the first record's value wins. Example:
                                ' two records both keyed 5 leave the value from the earlier one.
                                linksParentChildByCode.Add(parentCodeInt, objFieldNameLinkFieldValueParentCode)
                            Catch ex As ArgumentException
                                ' The key was already added.
                            End Try
                        End If
                    End If
                End If
            Next

            ' The flag is set only when exactly 1000 records came back. The next start is
            ' maxObjectsToFind + 999, so the 1000th record read now is the first one handled next
            ' time. Example: starting at 1 handles 1 to 999, and the next batch starts at 1000.
            If (objAnyDTARecordListByCode.Count = 1000) Then
                ret.SetHasMoreData(True)
                ret.SetNextBatchStartRecordNumber(maxObjectsToFind + 999)
            End If

            ' Key order follows the order in which records were added to the map.
            Dim parentCodeList As List(Of Integer) = linksParentChildByCode.Keys.ToList()
            ' The second read fetches records by key from tableName and tableNumber and returns
            ' them keyed the same way. Every returned key must be one that was requested, or the
            ' Item lookup below throws KeyNotFoundException and the whole batch is lost.
            Dim objAnyDTARecordListByChildCode As Dictionary(Of Integer, Byte()) = RecordFile.ReadIndexedRecords(tableName, CType(tableNumber, Sage50FileLayout.Sage50AccountsDtaFile), parentCodeList)

            For Each objByteRecord As KeyValuePair(Of Integer, Byte()) In objAnyDTARecordListByChildCode
                Dim objCode As Integer = objByteRecord.Key

                ' Requested keys are already at least 1, so this guard only matters for extra keys
                ' returned by the read.
                If (objCode >= 1) Then
                    ' The value taken from the first file travels into the factory together with
                    ' the second file's bytes for the same key.
                    Dim objFieldValueParentCode As Object = linksParentChildByCode.Item(objCode)
                    Dim objBytes As Byte() = objByteRecord.Value

                    ' Add to the batch of objects.
                    Dim carObj As SageDataObject = Nothing
                    Try
                        ' The key serves as the record number, and True is passed as the batch
                        ' flag. An InvalidRecordException skips only this record; any other
                        ' exception aborts the batch.
                        carObj = makeDataObjectFunc(productCode, objBytes, objFieldValueParentCode, objCode, True)
                    Catch ex As InvalidRecordException
                    End Try


                    ' The factory may return Nothing to drop a record without any error.
                    If Not carObj Is Nothing Then
                        ' The hash covers the bytes from the indexed read, not those of the first
                        ' file's record.
                        ret.GetRows().Add(New SageDataObjectWithHash(carObj, xxHashSharp.XxHash.calculateHash(objBytes, -1, 0UI)))
                    End If
                End If

            Next
        Else
            ' Without a directory, records are read directly from the table by number, starting at
            ' maxObjectsToFind, with no key lookup.
            Dim objAnyDTARecordList As List(Of Byte()) = RecordFile.OpenRecords(tableName, CType(tableNumber, Sage50FileLayout.Sage50AccountsDtaFile), maxObjectsToFind, 1000)
            For z As Integer = 0 To Math.Min(objAnyDTARecordList.Count - 1, 998)
                ' The record number is the batch start plus the index. Example: a start of 1000
                ' numbers indexes 0 to 998 as 1000 to 1998.
                Dim objRecordNumber As Integer = z + maxObjectsToFind

                If z >= objAnyDTARecordList.Count Then
                    Exit For
                End If

                Dim objBytes As Byte() = objAnyDTARecordList(z)
                Dim fieldValue As Object = Nothing

                If (Not fieldFuncBytes Is Nothing) Then
                    ' The extractor is optional; without it the factory receives Nothing as
                    ' fieldValue.
                    fieldValue = fieldFuncBytes(objBytes)
                End If

                ' Unlike the first path, this call has no Try. An InvalidRecordException or any
                ' other exception ends the batch, and LoadBatch returns it with empty rows.
                Dim carObj As SageDataObject = makeDataObjectFunc(productCode, objBytes, fieldValue, objRecordNumber, True)

                If Not carObj Is Nothing Then
                    ' Each kept object is paired with the xxHash of the same bytes it was built
                    ' from.
                    ret.GetRows().Add(New SageDataObjectWithHash(carObj, xxHashSharp.XxHash.calculateHash(objBytes, -1, 0UI)))
                End If
            Next

            ' Same continuation rule as the first path: more data only after a full read of 1000,
            ' with the next start 999 records on.
            If (objAnyDTARecordList.Count = 1000) Then
                ret.SetHasMoreData(True)
                ret.SetNextBatchStartRecordNumber(maxObjectsToFind + 999)
            End If
        End If

        Return ret
    End Function

    ''' <summary>
    ''' A single shared instance across all objects of every derived type. It stays Nothing until
    ''' some code assigns it.
    ''' </summary>
    Friend Shared latestUpdate As PendingUpdate = Nothing
    ''' <summary>
    ''' Holds four lists of Object. Each list is created empty with the instance, so a new
    ''' PendingUpdate never has a Nothing list unless a field is later reassigned.
    ''' </summary>
    Friend NotInheritable Class PendingUpdate
        Friend PendingEntries As New List(Of Object)
        Friend PendingKeys As New List(Of Object)
        Friend PendingHashes As New List(Of Object)
        Friend PendingCodes As New List(Of Object)
    End Class

    ''' <summary>
    ''' In the first path of getBatchInternal, its result decides whether a record is skipped (a
    ''' numeric -1 or the late-bound test) and becomes the value handed to the factory.
    ''' </summary>
    Friend Delegate Function RecordStatusGetter(recordBytes As Byte()) As Object
    ''' <summary>
    ''' Its result is converted with CInt into the key collected for the indexed read; keys below 1
    ''' are ignored.
    ''' </summary>
    Friend Delegate Function KeyExtractor(recordBytes As Byte()) As Object
    ''' <summary>
    ''' Used only in the second path of getBatchInternal. Its result is passed unchanged to the
    ''' factory as fieldValue.
    ''' </summary>
    Friend Delegate Function ValueExtractor(recordBytes As Byte()) As Object
    ''' <summary>
    ''' Receives the product code, the raw bytes, the extracted value, and a record number or key.
    ''' Both shown calls pass True for isBatch. Returning Nothing drops the record from the batch.
    ''' </summary>
    Friend Delegate Function ObjectFactory(productCode As Integer, recordBytes As Byte(), fieldValue As Object, recordNumber As Integer, isBatch As Boolean) As SageDataObject
End Class
