' Builds the SQL text and SQLiteParameter objects that Crud executes. Statement templates,
' connectives and parameter prefixes are decoded at run time and filled in with String.Format.
' Placeholder names in the text come from BuildEqualityCondition and JoinPrefixedNames, so
' CreateNamedParameters and CreateParameterSets must get the same prefix for the bound names to
' match. Values are never written into the SQL and travel only as parameter values.
Imports System.Data.SQLite
Imports System.Text

Friend Module QueryBuilder

  Friend Function JoinPrefixedNames(Of T)(items As List(Of T), prefix As String) As String
    ' Each item is turned into text with ToString and given the prefix before joining.
    Return CollectionHelpers.JoinItems(items.Select(Function(item) prefix + item.ToString()).ToList())
  End Function

  Friend Function BuildDeleteStatement(tableName As String,
                                       whereFieldNames As List(Of String),
                                       whereValues As List(Of List(Of Object))) As String
    Dim whereString = BuildValueGroups(whereFieldNames, whereValues)
    Return String.Format(StringDecoder.Decode(1687647105), tableName, whereString)
  End Function

  Friend Function BuildEqualityCondition(fieldName As String, prefix As String) As String
    ' The format arguments are fieldName, prefix and fieldName again, so the same field name can
    ' appear in two places in the decoded template.
    Return String.Format(StringDecoder.Decode(1687647128), fieldName, prefix, fieldName)
  End Function

  Friend Function BuildSetList(fieldNames As List(Of String), prefix As String) As String
    Return CollectionHelpers.JoinItems(fieldNames.Select(Function(fieldName) BuildEqualityCondition(fieldName, prefix)).ToList())
  End Function

  Friend Function BuildInsertStatement(tableName As String, fieldNames As List(Of String)) As String
    Dim fieldList = CollectionHelpers.JoinItems(fieldNames)
    Dim parameterList = JoinPrefixedNames(fieldNames, StringDecoder.Decode(1687650270))
    Return String.Format(StringDecoder.Decode(1687647149), tableName, fieldList, parameterList)
  End Function

  Friend Function BuildValueGroups(fieldNames As List(Of String), values As List(Of List(Of Object))) As String
    Dim condition As String
    Dim whereBuilder = New StringBuilder()
    Dim isFirst As Boolean

    ' values is checked only for having items, and its contents never reach the text. When
    ' HasItems is false, the result is an empty string with no conditions.
    If CollectionHelpers.HasItems(values) Then
      isFirst = True
      For Each fieldName In fieldNames
        condition = String.Empty
        ' The first field gets one decoded connective and each later field gets another. Fields a
        ' and b produce the first connective plus condition(a), then the second connective plus
        ' condition(b).
        If isFirst Then
          condition = StringDecoder.Decode(1687647060) + BuildEqualityCondition(fieldName, StringDecoder.Decode(1687649477))
          isFirst = False
        Else
          condition = StringDecoder.Decode(1687647074) + BuildEqualityCondition(fieldName, StringDecoder.Decode(1687649477))
        End If
        whereBuilder.Append(condition)
      Next
    End If
    Return whereBuilder.ToString()
  End Function

  Friend Function BuildSelectStatement(tableName As String,
                                       selectFieldNames As List(Of String),
                                       whereFieldNames As List(Of String),
                                       whereValues As List(Of List(Of Object))) As String
    ' This decoded default is used when no select fields are given.
    Dim selectFields = StringDecoder.Decode(1687647086)
    If CollectionHelpers.HasItems(selectFieldNames) Then
      selectFields = CollectionHelpers.JoinItems(selectFieldNames)
    End If
    Dim whereString = BuildValueGroups(whereFieldNames, whereValues)
    Return String.Format(StringDecoder.Decode(1687647094), selectFields, tableName, whereString)
  End Function

  Friend Function CreateNamedParameters(fieldNames As List(Of String), paramPrefix As String) As List(Of SQLiteParameter)
    Dim parameterList = New List(Of SQLiteParameter)
    For i = 0 To fieldNames.Count - 1
      ' Parameters carry only a name here, and ExecuteTransaction assigns their values per row by
      ' position.
      Dim namedParameter = New SQLiteParameter(paramPrefix + fieldNames(i))
      parameterList.Add(namedParameter)
    Next
    Return parameterList
  End Function

  Friend Function BuildUpdateStatement(tableName As String,
                                       setFieldNames As List(Of String),
                                       whereFieldNames As List(Of String)) As String
    Dim setString = BuildSetList(setFieldNames, StringDecoder.Decode(1687650278))
    ' A one-row dummy list is passed only so BuildValueGroups emits the where conditions, and its
    ' object is never read.
    Dim whereString = BuildValueGroups(whereFieldNames, {(New Object() {New Object()}).ToList()}.ToList())
    Return String.Format(StringDecoder.Decode(1687646997), tableName, setString, whereString)
  End Function

  Friend Function CreateParameterSets(fieldNames As List(Of String),
                                      valueRows As List(Of List(Of Object))) As List(Of List(Of SQLiteParameter))
    Dim fieldIndex As Integer
    Dim parameterSets = New List(Of List(Of SQLiteParameter))
    Dim parameterSet As List(Of SQLiteParameter)
    Dim fieldName As String
    Dim fieldValue As Object
    Dim namedParameter As SQLiteParameter

    For Each valueRow In valueRows
      parameterSet = New List(Of SQLiteParameter)
      For fieldIndex = 0 To fieldNames.Count - 1
        fieldName = fieldNames(fieldIndex)
        ' Each row needs at least as many values as fieldNames, or the List indexer throws
        ' ArgumentOutOfRangeException. Extra values are ignored.
        fieldValue = valueRow(fieldIndex)
        ' Uses the same prefix as BuildValueGroups, so the names match the where placeholders.
        namedParameter = New SQLiteParameter(StringDecoder.Decode(1687649477) + fieldName, fieldValue)
        parameterSet.Add(namedParameter)
      Next
      parameterSets.Add(parameterSet)
    Next
    Return parameterSets
  End Function

End Module
