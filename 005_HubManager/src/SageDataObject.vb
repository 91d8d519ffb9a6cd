' Defines the base class for records read from the accounts data files, plus shared helpers that
' load those records in batches, track which ones the user picked, and read their properties by
' field name. LoadBatch reads up to 1000 raw record buffers per call through RecordFile. It turns
' each buffer into a subclass instance through caller-supplied delegates and pairs that instance
' with an xxHash of its bytes; TryLoadBatch wraps it so that a failure yields an empty batch.
' ApplySelection and GetSelectedCodes move selection between each object's isSelected flag and
' lists of code strings. GetPropertyValue maps a field name to a public property through a
' per-instance reflection cache, and IsFieldIncluded filters field names by data file number.
Imports AdvantageCommonCodeCSharp.xxHashSharp

''' <summary>
''' Subclasses must supply toCode and getRecordNumber. Under the Serializable attribute, every
''' instance field is serialized, including isSelected and the reflection cache, because neither is
''' marked NonSerialized; the Shared latestUpdate is not part of any instance.
''' </summary>
<Serializable>
Public MustInherit Class SageDataObject

   ''' <summary>
   ''' Whether the user has selected this object.
   ''' </summary>
   ''' <remarks></remarks>
   Friend isSelected As Boolean = False

   ''' <summary>
   ''' Cache of property lookups, by type name and then by field name.
   ''' </summary>
   ''' <remarks></remarks>
   Private propInfoLookupByTableAndFieldName As Dictionary(Of String, Dictionary(Of String, System.Reflection.PropertyInfo)) = Nothing

   ''' <summary>
   ''' Returns the code that identifies this object.
   ''' </summary>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public MustOverride Function toCode() As String

   ''' <summary>
   ''' Record Number for sage 50.
   ''' </summary>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Friend MustOverride Function getRecordNumber() As Integer

   ''' <summary>
   ''' Shared by every SageDataObject and Nothing until some code assigns it. A newly constructed
   ''' UpdateState holds four empty lists.
   ''' </summary>
   Friend Shared latestUpdate As UpdateState = Nothing

   ''' <summary>
   ''' Sets each object's isSelected flag from a list of codes. A Nothing code list means "select
   ''' everything". Otherwise each object is selected exactly when its code appears in the list. An
   ''' empty object list with a non-Nothing code list changes nothing.
   ''' </summary>
   Friend Shared Sub ApplySelection(ByRef listOfSdos As List(Of SageDataObject), listOfSdoCodes As List(Of String))
      ' Nothing is treated as "no filter", not as "no codes": every object becomes selected. An
      ' empty, non-Nothing list does the opposite and clears every flag in the other branch.
      If (listOfSdoCodes Is Nothing) Then
         ' This branch only sets flags to True, so there is no object whose flag stays False after
         ' it.
         For Each sdo In listOfSdos
            sdo.isSelected = True
         Next
      ElseIf listOfSdos.Count > 0 Then
         ' The runtime type of the first element decides how codes are read for the whole list.
         ' The Count check above is what keeps First from throwing InvalidOperationException on an
         ' empty list.
         Dim sdoTypeFirst As System.Type = listOfSdos.First.GetType()
         Dim sdoTypeFirstName As String = sdoTypeFirst.ToString
         ' These two types are compared against the exact runtime type of the first element. A
         ' subclass of either one does not match and falls through to toCode.
         Dim sdoTypeCompany As System.Type = GetType(DataObjects.CompanyDataObject)
         Dim sdoTypeContact As System.Type = GetType(DataObjects.ContactDataObject)
         Dim sdoCode As String

         For Each sdo In listOfSdos
            ' toCode is the default code, and it is kept unless the first element's type matches
            ' one of the two cases below.
            sdoCode = sdo.toCode

            ' Select Case on Type values uses Type equality, so exactly one branch is taken for
            ' the whole list, based on the first element.
            Select Case sdoTypeFirst
               Case sdoTypeCompany
                  ' Every element is cast to CompanyDataObject once the first one is. The list
                  ' must therefore hold only that type in this case, or CType throws
                  ' InvalidCastException.
                  sdoCode = CType(sdo, DataObjects.CompanyDataObject).GetCompanyCode()
               Case sdoTypeContact
                  ' Same rule as the company case: every element in the list must be a
                  ' ContactDataObject once the first one is.
                  sdoCode = CType(sdo, DataObjects.ContactDataObject).GetContactCode()
               Case Else
            End Select

            ' List.Contains uses the default string comparer, so matching is case-sensitive and
            ' ordinal. For example, with codes {"A01"}, an object whose code is "a01" ends up
            ' unselected. Duplicate entries in the code list have no extra effect.
            If listOfSdoCodes.Contains(sdoCode) Then
               sdo.isSelected = True
            Else
               ' The flag is cleared explicitly, so a selection left over from an earlier call
               ' does not survive a new code list.
               sdo.isSelected = False
            End If
         Next
      End If
   End Sub

   ''' <summary>
   ''' Collects the codes of every selected object, in the order the objects are enumerated. It
   ''' returns an empty list when none are selected.
   ''' </summary>
   Friend Shared Function GetSelectedCodes(listOfSdos As IEnumerable(Of SageDataObject)) As List(Of String)
      Dim listOfSelectedSdoCodes As New List(Of String)

      For Each sdo In listOfSdos
         If sdo.isSelected Then
            ' Codes here always come from toCode, even for company and contact objects, whose
            ' codes in ApplySelection come from GetCompanyCode and GetContactCode.
            listOfSelectedSdoCodes.Add(sdo.toCode)
         End If
      Next

      Return listOfSelectedSdoCodes
   End Function

   ''' <summary>
   ''' Reads a property of this object by field name, using reflection. It returns the property
   ''' value, String.Empty when the type has no matching property, or Nothing when the lookup or the
   ''' read throws.
   ''' </summary>
   Friend Function GetPropertyValue(propertyName As String) As Object
      Dim retVal As Object = Nothing
      Dim sdoType As System.Type = Me.GetType

      Try
         ' The runtime type is passed in, so the lookup finds properties declared on the concrete
         ' subclass and not only on this base class.
         Dim propInfo As System.Reflection.PropertyInfo = getPropertyInfo(sdoType, propertyName)
         If (propInfo Is Nothing) Then
            ' A missing property is reported as an empty string, not as Nothing. Callers therefore
            ' cannot tell a missing property from one whose value is an empty string.
            retVal = String.Empty
         Else
            ' GetValue is called with no index arguments, so an indexed property would throw here
            ' and end up in the Catch below.
            retVal = propInfo.GetValue(Me, Nothing)
         End If
      Catch ex As Exception
         ' The failure is logged with the field name and the type name, and retVal is still
         ' Nothing at this point, so the caller receives Nothing.
         ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Error, ResourceStrings.GetString(-96063684) + propertyName + ResourceStrings.GetString(-96063733) + sdoType.Name, 47504, 0, 0)
      End Try

      Return retVal
   End Function

   ''' <summary>
   ''' Resolves and memoizes the PropertyInfo for one field of one type. The field name is first
   ''' passed through getPropertyIdForTableAndFieldName. The cache is an instance field, so each
   ''' object builds its own cache, starting with its first lookup.
   ''' </summary>
   Private Function getPropertyInfo(sdoType As System.Type, fieldName As String) As System.Reflection.PropertyInfo
      Dim propInfo As System.Reflection.PropertyInfo = Nothing
      ' The cache key uses the type's short Name, without its namespace. Two types with the same
      ' short name would therefore share an inner dictionary.
      Dim tableNameFromType As String = sdoType.Name

      ' Created lazily, so an object that is never asked for a property value never allocates the
      ' cache.
      If propInfoLookupByTableAndFieldName Is Nothing Then
         propInfoLookupByTableAndFieldName = New Dictionary(Of String, Dictionary(Of String, System.Reflection.PropertyInfo))
      End If

      ' One inner dictionary exists per type name, keyed by the field name as the caller passed
      ' it, before any remapping.
      If Not propInfoLookupByTableAndFieldName.ContainsKey(tableNameFromType) Then
         propInfoLookupByTableAndFieldName.Add(tableNameFromType, New Dictionary(Of String, System.Reflection.PropertyInfo))
      End If

      ' A field name already in the inner dictionary is answered from the cache, even when the
      ' cached value is Nothing. A missing property is looked up only once per object.
      If Not propInfoLookupByTableAndFieldName(tableNameFromType).ContainsKey(fieldName) Then
         ' The remap happens before reflection, so the property name used may differ from the
         ' cached key. For example, a remapped field is cached under its caller-facing name but
         ' resolved to a different property.
         Dim propName As String = getPropertyIdForTableAndFieldName(tableNameFromType, fieldName)
         ' Public instance properties declared directly on the runtime type are tried first. When
         ' a subclass redeclares a property name that also exists on a base type, the subclass's
         ' own declaration is taken. Matching is case-sensitive because IgnoreCase is not set.
         propInfo = sdoType.GetProperty(propName, Reflection.BindingFlags.Public Or Reflection.BindingFlags.DeclaredOnly Or
                                        Reflection.BindingFlags.Instance)
         If (propInfo Is Nothing) Then
            ' The second attempt drops DeclaredOnly, so public instance properties inherited from
            ' base types can also be found.
            propInfo = sdoType.GetProperty(propName, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
         End If

         ' The result is stored whether or not a property was found, which gives the
         ' negative-caching behaviour noted above.
         propInfoLookupByTableAndFieldName(tableNameFromType)(fieldName) = propInfo
      Else
         propInfo = propInfoLookupByTableAndFieldName(tableNameFromType)(fieldName)
      End If

      Return propInfo
   End Function

   ''' <summary>
   ''' Translates a caller-facing field name into the property name used on a particular type. Only
   ''' three type names have a translation, each covering a single field. Every other combination
   ''' returns the field name unchanged.
   ''' </summary>
   Private Function getPropertyIdForTableAndFieldName(tableName As String, fieldName As String) As String
      Select Case tableName
         ' The type name is compared with resource strings using ordinary string equality. The
         ' nested Select matches only one field name per type, and everything else falls through.
         Case ResourceStrings.GetString(-96009696)
            Select Case fieldName
               Case ResourceStrings.GetString(-96063512)
                  fieldName = ResourceStrings.GetString(-96063533)
            End Select
         Case ResourceStrings.GetString(-96063492)
            Select Case fieldName
               Case ResourceStrings.GetString(-96010141)
                  fieldName = ResourceStrings.GetString(-96063542)
            End Select
         Case ResourceStrings.GetString(-96009563)
            Select Case fieldName
               Case ResourceStrings.GetString(-96063558)
                  fieldName = ResourceStrings.GetString(-96063572)
            End Select
      End Select

      ' fieldName was overwritten only when both the type name and the field name matched, so this
      ' is either the remapped name or the original argument.
      Return fieldName
   End Function


   ''' <summary>
   ''' Determines whether the given field is valid for the given file number.
   ''' </summary>
   ''' <param name="fileNumber">Number of the data file.</param>
   ''' <param name="fieldName">Name of the field.</param>
   ''' <returns>True or false for whether or not the field is valid.</returns>
   ''' <remarks></remarks>
   Friend Shared Function IsFieldIncluded(fileNumber As Integer, fieldName As String) As Boolean
      ' Fields are included by default. Only file numbers 19 through 31 have exclusions, and any
      ' other number, such as 5 or 40, includes every field name.
      Dim retVal As Boolean = True

      ' Each Case lists the field names to exclude for that file number. Every If is evaluated,
      ' but since each one only sets False, the order inside a case does not change the result.
      Select Case fileNumber
         ' File numbers 19 and 20 exclude the same six field names. All six also appear in every
         ' list for 21 through 31.
         Case 19
            If fieldName = ResourceStrings.GetString(-96063615) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063885) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063897) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063915) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063933) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063949) Then retVal = False
         ' Same six exclusions as file number 19.
         Case 20
            If fieldName = ResourceStrings.GetString(-96063615) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063885) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063897) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063915) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063933) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063949) Then retVal = False
         ' File number 21 excludes 36 field names. Files 22 through 31 exclude the same 36 plus
         ' one more, the name from GetString(-96065526), which file 21 still includes.
         Case 21
            If fieldName = ResourceStrings.GetString(-96009329) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063963) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063980) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063994) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063754) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063790) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063804) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063834) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063851) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063859) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065184) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065195) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065205) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009696) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063615) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063885) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065246) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063897) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065258) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065274) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065028) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009725) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065042) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065077) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065116) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065128) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065419) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065430) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065468) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065482) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063915) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063933) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009563) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065498) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063949) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065510) Then retVal = False
         ' Files 22 through 31 share one set of 37 excluded names. From file 25 on, the order of
         ' three entries differs, but the set is identical, so the result is the same.
         Case 22
            If fieldName = ResourceStrings.GetString(-96009329) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065526) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063963) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063980) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063994) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063754) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063790) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063804) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063834) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063851) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063859) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065184) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065195) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065205) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009696) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063615) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063885) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065246) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063897) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065258) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065274) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065028) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009725) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065042) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065077) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065116) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065128) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065419) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065430) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065468) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065482) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063915) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063933) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009563) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065498) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063949) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065510) Then retVal = False
         ' Same 37-name exclusion set as file number 22.
         Case 23
            If fieldName = ResourceStrings.GetString(-96009329) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065526) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063963) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063980) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063994) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063754) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063790) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063804) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063834) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063851) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063859) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065184) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065195) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065205) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009696) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063615) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063885) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065246) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063897) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065258) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065274) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065028) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009725) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065042) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065077) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065116) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065128) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065419) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065430) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065468) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065482) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063915) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063933) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009563) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065498) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063949) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065510) Then retVal = False
         ' Same 37-name exclusion set as file number 22.
         Case 24
            If fieldName = ResourceStrings.GetString(-96009329) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065526) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063963) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063980) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063994) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063754) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063790) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063804) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063834) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063851) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063859) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065184) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065195) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065205) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009696) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063615) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063885) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065246) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063897) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065258) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065274) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065028) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009725) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065042) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065077) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065116) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065128) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065419) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065430) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065468) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065482) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063915) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063933) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009563) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065498) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063949) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065510) Then retVal = False
         ' Same 37-name exclusion set as file number 22, with three entries in a different order.
         Case 25
            If fieldName = ResourceStrings.GetString(-96009329) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065526) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063963) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063980) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063994) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063754) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063790) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063804) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063834) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063851) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063859) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065184) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065195) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065205) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009696) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063615) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063885) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065246) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063897) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065258) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065274) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065028) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009725) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065116) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065042) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065077) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065128) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065419) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065430) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065468) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065482) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063915) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063933) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009563) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065498) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063949) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065510) Then retVal = False
         ' Same 37-name exclusion set as file number 25.
         Case 26
            If fieldName = ResourceStrings.GetString(-96009329) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065526) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063963) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063980) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063994) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063754) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063790) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063804) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063834) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063851) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063859) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065184) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065195) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065205) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009696) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063615) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063885) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065246) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063897) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065258) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065274) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065028) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009725) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065116) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065042) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065077) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065128) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065419) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065430) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065468) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065482) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063915) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063933) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009563) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065498) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063949) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065510) Then retVal = False
         ' Same 37-name exclusion set as file number 25.
         Case 27
            If fieldName = ResourceStrings.GetString(-96009329) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065526) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063963) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063980) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063994) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063754) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063790) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063804) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063834) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063851) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063859) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065184) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065195) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065205) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009696) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063615) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063885) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065246) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063897) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065258) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065274) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065028) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009725) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065116) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065042) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065077) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065128) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065419) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065430) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065468) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065482) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063915) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063933) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009563) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065498) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063949) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065510) Then retVal = False
         ' Same 37-name exclusion set as file number 25.
         Case 28
            If fieldName = ResourceStrings.GetString(-96009329) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065526) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063963) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063980) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063994) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063754) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063790) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063804) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063834) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063851) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063859) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065184) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065195) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065205) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009696) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063615) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063885) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065246) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063897) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065258) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065274) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065028) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009725) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065116) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065042) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065077) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065128) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065419) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065430) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065468) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065482) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063915) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063933) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009563) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065498) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063949) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065510) Then retVal = False
         ' Same 37-name exclusion set as file number 25.
         Case 29
            If fieldName = ResourceStrings.GetString(-96009329) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065526) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063963) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063980) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063994) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063754) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063790) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063804) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063834) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063851) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063859) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065184) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065195) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065205) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009696) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063615) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063885) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065246) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063897) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065258) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065274) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065028) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009725) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065116) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065042) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065077) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065128) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065419) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065430) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065468) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065482) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063915) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063933) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009563) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065498) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063949) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065510) Then retVal = False
         ' Same 37-name exclusion set as file number 25.
         Case 30
            If fieldName = ResourceStrings.GetString(-96009329) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065526) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063963) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063980) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063994) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063754) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063790) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063804) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063834) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063851) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063859) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065184) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065195) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065205) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009696) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063615) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063885) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065246) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063897) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065258) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065274) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065028) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009725) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065116) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065042) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065077) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065128) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065419) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065430) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065468) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065482) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063915) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063933) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009563) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065498) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063949) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065510) Then retVal = False
         ' Same 37-name exclusion set as file number 25; this is the highest file number with
         ' exclusions.
         Case 31
            If fieldName = ResourceStrings.GetString(-96009329) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065526) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063963) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063980) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063994) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063754) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063790) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063804) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063834) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063851) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063859) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065184) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065195) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065205) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009696) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063615) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063885) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065246) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063897) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065258) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065274) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065028) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009725) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065116) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065042) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065077) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065128) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065419) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065430) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065468) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065482) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063915) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063933) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96009563) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065498) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96063949) Then retVal = False
            If fieldName = ResourceStrings.GetString(-96065510) Then retVal = False
      End Select

      ' True unless the file number is 19 through 31 and the field name matched one of that case's
      ' exclusions.
      Return retVal
   End Function


   ''' <summary>
   ''' Loads one batch through LoadBatch and turns any exception into a logged error plus an empty
   ''' batch. Callers therefore always get a batch object back. The delegate arguments are forwarded
   ''' unchanged.
   ''' </summary>
   Friend Shared Function TryLoadBatch(startIndex As Integer, sourcePath As String, sourceFileType As Integer, targetPath As String, targetFileType As Integer,
                                       ByRef primaryKeyOf As PrimaryKeySelector, ByRef recordNumberOf As RecordNumberSelector,
                                       ByRef secondaryKeyOf As SecondaryKeySelector, ByRef createRecord As RecordFactory) As SageDataBatch
      Dim batch As SageDataBatch = Nothing

      Try
         ' Any exception from LoadBatch lands in the Catch below. That includes exceptions from
         ' recordNumberOf, from createRecord in the target-only mode, and from RecordFile, so one
         ' bad record discards the whole batch.
         batch = LoadBatch(startIndex, sourcePath, sourceFileType, targetPath, targetFileType,
                           primaryKeyOf, recordNumberOf, secondaryKeyOf, createRecord)
      Catch ex As Exception
         ' The log message carries the start index, the target path and the full exception text.
         ReportLogger.ShowErrorMessage(ReportLogger.LogLevel.Error, ResourceStrings.GetString(-96065307) _
           + CStr(startIndex) + ResourceStrings.GetString(-96065392) _
               + targetPath + ResourceStrings.GetString(-96065403) _
               + ex.ToString(), 47503, 0, 0)

         ' The replacement batch gets only an empty list. Neither setHasMore nor
         ' setSourceListIndex is called, so paging state is whatever a new SageDataBatch holds by
         ' default.
         batch = New SageDataBatch
         batch.setSdos(New List(Of SageDataObjectWithHash))
      End Try

      Return batch
   End Function

   ''' <summary>
   ''' Reads one page of records and builds objects from them. It works in two modes. With a source
   ''' path, it reads source records, collects their record numbers and keys, and then fetches those
   ''' record numbers from the target file. Without one, it reads the target file directly from
   ''' startIndex. Each kept object is paired with an xxHash of the bytes it was built from.
   ''' </summary>
   Private Shared Function LoadBatch(startIndex As Integer, sourcePath As String, sourceFileType As Integer, targetPath As String, targetFileType As Integer,
                                     ByRef primaryKeyOf As PrimaryKeySelector, ByRef recordNumberOf As RecordNumberSelector,
                                     ByRef secondaryKeyOf As SecondaryKeySelector, ByRef createRecord As RecordFactory) As SageDataBatch

      ' The list is set first, so the batch always has a non-Nothing list, even when no record is
      ' read.
      Dim retVal As New SageDataBatch
      retVal.setSdos(New List(Of SageDataObjectWithHash))
      ' Maps target record number to the key taken from the source record. It is built in the
      ' first pass and consumed when the target records are read back.
      Dim intListOfTableIds As New Dictionary(Of Integer, Object)
      ' The version code is fetched once per batch and handed to every createRecord call.
      Dim versionCode As Integer = SageConnection.GetVersionCode()

      ' The choice between the two modes depends only on whether sourcePath is Nothing. In the
      ' first mode, primaryKeyOf is optional but recordNumberOf must be supplied.
      If sourcePath IsNot Nothing Then
         ' Up to 1000 records are read from the source file, starting at startIndex.
         Dim bufferList As List(Of Byte()) = RecordFile.OpenRecords(sourcePath, CType(sourceFileType, DtaFormat.Sage50AccountsDtaFile), startIndex, 1000)
         Dim lookupIdStr As Object
         Dim rowLookupIdentifier As Integer
         ' Rows 0 to 998 are processed, so at most 999 of the 1000 records read are used. For
         ' example, with 1000 records returned, row 999 is skipped here and becomes the first row
         ' of the next batch, through the start index set below.
         For rowProcessing As Integer = 0 To Math.Min(bufferList.Count - 1, 998)
            Dim buffer As Byte() = bufferList.Item(rowProcessing)
            ' The key is reset each row, so a row without a key selector, or a row from an earlier
            ' iteration, never carries over an old key.
            lookupIdStr = Nothing
            If primaryKeyOf IsNot Nothing Then
               Try
                  ' A key selector that throws causes only this row to be skipped. The rest of the
                  ' batch continues.
                  lookupIdStr = primaryKeyOf(buffer)
               Catch ex As Exception
                  Continue For
               End Try
            End If

            ' Numeric keys equal to -1 drop the row. Because the comparison is late-bound, a
            ' numeric string such as "-1" is dropped too. Nothing and other values continue to the
            ' next check.
            If Not IsNumeric(lookupIdStr) OrElse Not lookupIdStr = -1 Then
               ' A string key whose first character is Chr(255) drops the record. Numeric keys
               ' and empty strings pass this check, as does a missing key.
               If lookupIdStr Is Nothing OrElse IsNumeric(lookupIdStr) OrElse Not lookupIdStr.Length > 0 OrElse Not lookupIdStr.Substring(0, 1) = Chr(255) Then
                  ' recordNumberOf has no try block, so an exception here, or a Nothing delegate,
                  ' fails the whole batch. CInt converts the returned Object, so a string such as
                  ' "42" becomes 42.
                  rowLookupIdentifier = CInt(recordNumberOf(buffer))
                  ' Record numbers of zero or below are never looked up in the target file.
                  If rowLookupIdentifier >= 1 Then
                     Try
                        ' Dictionary.Add throws ArgumentException on a duplicate key, which the
                        ' empty Catch swallows. When two source rows give the same record number,
                        ' the first row's key is kept.
                        intListOfTableIds.Add(rowLookupIdentifier, lookupIdStr)
                     Catch aex As ArgumentException
                     End Try
                  End If
               End If
            End If
         Next

         ' Exactly 1000 returned records signals that more may follow. Fewer than 1000 leaves
         ' hasMore untouched.
         If bufferList.Count = 1000 Then
            retVal.setHasMore(True)
            ' The next batch starts at startIndex plus 999, right after the last processed row.
            ' For example, startIndex 0 gives 999, and startIndex 999 gives 1998, so no row is
            ' read twice or skipped.
            retVal.setSourceListIndex(startIndex + 999)
         End If

         ' Only the collected record numbers are read from the target file. The result is keyed by
         ' record number, so objects are built from target bytes while the key comes from the
         ' source row.
         Dim sourceTargets As Dictionary(Of Integer, Byte()) = RecordFile.ReadIndexedRecords(targetPath, CType(targetFileType, DtaFormat.Sage50AccountsDtaFile),
                                                                                          intListOfTableIds.Keys.ToList)
         ' Output order follows the enumeration order of the dictionary returned by
         ' ReadIndexedRecords, not the order of the source rows.
         For Each target As KeyValuePair(Of Integer, Byte()) In sourceTargets
            Dim tblId As Integer = target.Key
            If tblId >= 1 Then
               ' The key taken from the matching source row goes to createRecord together with the
               ' target record's own bytes.
               Dim lookupId As Object = intListOfTableIds.Item(tblId)
               Dim bufferTarget As Byte() = target.Value
               Dim lookupSdo As SageDataObject = Nothing
               Try
                  ' The target record number is passed as the record number, and the final
                  ' argument is always True. A MutexLockException skips only this record; any
                  ' other exception fails the batch.
                  lookupSdo = createRecord(versionCode, bufferTarget, lookupId, tblId, True)
               Catch ex As MutexLockException
               End Try
               ' A factory result of Nothing is not added, so the batch can hold fewer objects
               ' than there were record numbers.
               If lookupSdo IsNot Nothing Then
                  ' The hash is computed over the target buffer, meaning the bytes the object was
                  ' built from, not the source row.
                  retVal.getSdos().Add(New SageDataObjectWithHash(lookupSdo, XxHash.calculateHash(bufferTarget, -1, 0UI)))
               End If
            End If
         Next
      Else
         ' Target-only mode: the target file is paged through directly, using the same 1000-record
         ' read and 999-row limit as the source mode.
         Dim bufferList As List(Of Byte()) = RecordFile.OpenRecords(targetPath, CType(targetFileType, DtaFormat.Sage50AccountsDtaFile), startIndex, 1000)
         Dim buffer As Byte() 'One recordBuffer.
         Dim recProcessing As Integer 'The index of the records.
         For rowProcessing2 As Integer = 0 To Math.Min(bufferList.Count - 1, 998)
            ' The record number handed to createRecord is derived from the position in the file.
            ' For example, startIndex 999 and row 5 give record number 1004.
            recProcessing = rowProcessing2 + startIndex
            If rowProcessing2 >= bufferList.Count Then
               Exit For
            End If
            buffer = bufferList(rowProcessing2)
            Dim lookupIdObj As Object = Nothing
            ' The secondary key is optional. Without a selector, createRecord receives Nothing as
            ' the key.
            If secondaryKeyOf IsNot Nothing Then
               lookupIdObj = secondaryKeyOf(buffer)
            End If

            ' Unlike the source mode, this call has no try block, so any exception from the
            ' factory, including MutexLockException, fails the whole batch through TryLoadBatch.
            Dim sdo As SageDataObject = createRecord.Invoke(versionCode, buffer, lookupIdObj, recProcessing, True)

            ' Rows for which the factory returns Nothing are left out. The record numbers of later
            ' rows still follow their position in the file.
            If sdo IsNot Nothing Then
               ' The hash covers the same buffer that the object was built from.
               retVal.getSdos.Add(New SageDataObjectWithHash(sdo, XxHash.calculateHash(buffer, -1, 0UI)))
            End If
         Next
         ' The same paging rule as the source mode: 1000 records read means the next batch starts
         ' at startIndex plus 999.
         If bufferList.Count = 1000 Then
            retVal.setHasMore(True)
            retVal.setSourceListIndex(startIndex + 999)
         End If
      End If

      ' The batch holds only records that produced a non-Nothing object. It carries a next start
      ' index only when a full page of 1000 was read.
      Return retVal
   End Function

   ''' <summary>
   ''' Holds four lists of untyped values, stored in the Shared latestUpdate field.
   ''' </summary>
   Friend NotInheritable Class UpdateState
      Friend Primary As List(Of Object) = Nothing
      Friend Secondary As List(Of Object) = Nothing
      Friend Tertiary As List(Of Object) = Nothing
      Friend Quaternary As List(Of Object) = Nothing

      ''' <summary>
      ''' All four lists are created here, so a new instance never exposes a Nothing list until code
      ''' reassigns one of these Friend fields.
      ''' </summary>
      Friend Sub New()
         Primary = New List(Of Object)
         Secondary = New List(Of Object)
         Tertiary = New List(Of Object)
         Quaternary = New List(Of Object)
      End Sub
   End Class

   ''' <summary>
   ''' Returns the target record number stored in a source record. LoadBatch converts the result
   ''' with CInt and ignores values below 1.
   ''' </summary>
   Friend Delegate Function RecordNumberSelector(record As Byte()) As Object
   ''' <summary>
   ''' Builds one object from a raw record buffer. It receives the version code, the key from the
   ''' selector (or Nothing), the record number, and a flag that LoadBatch always passes as True.
   ''' Returning Nothing leaves the record out of the batch.
   ''' </summary>
   Friend Delegate Function RecordFactory(versionCode As Integer, record As Byte(), lookupId As Object, recordNumber As Integer, enabled As Boolean) As SageDataObject
   ''' <summary>
   ''' Optional key selector used only in target-only mode. Its result goes straight to the factory,
   ''' without the -1 or Chr(255) filtering that primary keys go through.
   ''' </summary>
   Friend Delegate Function SecondaryKeySelector(record As Byte()) As Object
   ''' <summary>
   ''' Optional key selector used only in source mode. A numeric result equal to -1, or a string
   ''' starting with Chr(255), causes the record to be skipped, and an exception skips only that
   ''' row.
   ''' </summary>
   Friend Delegate Function PrimaryKeySelector(record As Byte()) As Object

End Class
