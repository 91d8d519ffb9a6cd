''' <summary>
''' Describes how objects of type T map to one SQLite table. The table takes T's type name, and each
''' qualifying public property becomes a column; a synthetic _ScoreVB key column comes first when
''' the settings list no key for the table. The constructor reads LighterSettings once and builds an
''' ordered field list. Every later method walks that same list, so column names, parameter lists
''' and value rows all line up by position. GetCreateTableDefinition supplies the column and key
''' text used by CREATE TABLE.
''' </summary>
Public Class TableBlueprint(Of T)
    Protected _fields As List(Of FieldBlueprint)
    ''' <summary>
    ''' The table name is the bare type name, so two types with the same name in different
    ''' namespaces map to the same table and the same settings.
    ''' </summary>
    Protected ReadOnly _genericType As Type = GetType(T)
    Protected ReadOnly _hasDefaultPrimaryKey As Boolean
    Protected ReadOnly _qualifiedTypeProperties As List(Of Reflection.PropertyInfo)
    Protected ReadOnly _tableName As String
    Private ReadOnly _fieldValueMethod As Reflection.MethodInfo
    Friend Sub New()
        _tableName = _genericType.Name
        Dim typeProperties() = _genericType.GetProperties()
        ' Order matters here: the settings lookups need _tableName, and CreateFieldBlueprints
        ' needs _qualifiedTypeProperties to be filled first.
        _hasDefaultPrimaryKey = LighterSettings.hasDefaultPrimaryKey(_tableName)
        _qualifiedTypeProperties = GetQualifiedProperties(typeProperties, _tableName, _genericType.Name)
        _fields = CreateFieldBlueprints()
    End Sub

    Private Function GetPrimaryFields() As List(Of String)
        Return LighterSettings.fetchPrimaryFields(_tableName)
    End Function

    Private Function GetPrimaryKeyDefinition() As String
        Dim primaryKeyString As String = String.Empty
        ' With no key entry, the key clause stays empty. Otherwise the key fields are taken in
        ' _fields order, not settings order. For example, if the settings list Code then Id but
        ' the type declares Id first, Id comes first in the clause.
        If Not _hasDefaultPrimaryKey Then
            Dim primaryFields As New List(Of String)
            For Each field In _fields
                If field.IsPrimaryKey() = True Then primaryFields.Add(field.GetFieldName())
            Next
            If primaryFields.Count > 0 Then primaryKeyString = String.Format("PRIMARY KEY({0})", (primaryFields.JoinItems))
        End If
        Return primaryKeyString
    End Function

    Friend Function GetAllFieldNames() As List(Of String)
        Return GetFieldNames(False)
    End Function

    Friend Function GetTableName() As String
        Return _tableName
    End Function

    ''' <summary>
    ''' Passes True, so the result holds only the primary-key field names, in field order.
    ''' </summary>
    Friend Function GetFilteredFieldNames() As List(Of String)
        Return GetFieldNames(True)
    End Function

    Private Function CreateFieldBlueprints() As List(Of FieldBlueprint)
        Dim completedFieldBlueprints As New List(Of FieldBlueprint)
        ' The synthetic key is added only when the settings give this table no key fields. Adding
        ' it first makes it position zero in every row and parameter list.
        If Not GetPrimaryFields.HasItems() Then completedFieldBlueprints.Add(New PrimaryKeyBlueprint("_ScoreVB", True))
        For Each [property] In _qualifiedTypeProperties
            ' Each column keeps the property's name and type. Whether it is a key is decided by an
            ' exact name match against the settings.
            Dim field As New PropertyFieldBlueprint([property].Name, [property].PropertyType, [property], LighterSettings.fieldIsPrimaryKey(_tableName, [property].Name))
            completedFieldBlueprints.Add(field)
        Next
        Return completedFieldBlueprints
    End Function

    ''' <summary>
    ''' Keeps one property per name, taking only those for which IsEnumerableNonString is False and
    ''' that are not excluded for the table. When GetProperties returns the same name twice, as when
    ''' a derived type hides a base property, the one declared on declaringTypeName wins and is
    ''' moved to the end; otherwise the first one seen stays. A replaced property therefore changes
    ''' the column order.
    ''' </summary>
    Friend Function GetQualifiedProperties(typeProperties() As Reflection.PropertyInfo, tableName As String, declaringTypeName As String) As List(Of Reflection.PropertyInfo)
        Dim qualifiedTypeProperties As New List(Of Reflection.PropertyInfo)
        Dim propertyIndex As Integer
        Dim excludedProperties = LighterSettings.fetchPropertiesToExclude(tableName)
        For propertyIndex = 0 To typeProperties.Count - 1
            Dim typeProperty = typeProperties(propertyIndex)
            If typeProperty.PropertyType.IsEnumerableNonString() = False AndAlso Not excludedProperties.Contains(typeProperty.Name) Then
                Dim qualifiedTypeProperty As Reflection.PropertyInfo = Nothing
                For Each [property] In qualifiedTypeProperties
                    If [property].Name = typeProperty.Name Then qualifiedTypeProperty = [property]
                Next
                If qualifiedTypeProperty IsNot Nothing Then
                    If typeProperty.DeclaringType.Name = declaringTypeName Then
                        qualifiedTypeProperties.Remove(qualifiedTypeProperty)
                        qualifiedTypeProperties.Add(typeProperty)
                    End If
                Else
                    qualifiedTypeProperties.Add(typeProperty)
                End If
            End If
        Next
        Return qualifiedTypeProperties
    End Function

    Friend Function GetFieldNames(onlyPrimaryFields As Boolean) As List(Of String)
        Dim fieldNames As New List(Of String)
        For Each field In _fields
            If onlyPrimaryFields = False OrElse field.IsPrimaryKey() Then fieldNames.Add(field.GetFieldName())
        Next
        Return fieldNames
    End Function

    Friend Function GetFieldValuesInRange(input As List(Of T), fromIndex As Integer, toIndex As Integer) As List(Of List(Of Object))
        Dim parameterListing As New List(Of List(Of Object))
        ' A bad range falls back to the whole list. Because fromIndex must be less than toIndex, a
        ' single-item range such as 3 to 3 also returns every row. Both bounds are inclusive, so 0
        ' to 4 gives five rows. An empty input gives toIndex -1 and therefore no rows.
        If fromIndex < 0 OrElse toIndex > input.Count - 1 OrElse fromIndex >= toIndex Then
            fromIndex = 0
            toIndex = input.Count - 1
        End If
        Dim itemIndex As Integer
        For itemIndex = fromIndex To toIndex
            Dim item As T = input(itemIndex)
            Dim parameters As New List(Of Object)
            For Each field In _fields
                Dim fieldValue As Object = field.calculateFieldValue(item)
                parameters.Add(fieldValue)
            Next
            parameterListing.Add(parameters)
        Next
        Return parameterListing
    End Function

    ''' <summary>
    ''' Each name is a resource prefix plus the field name, and the parameter carries no value.
    ''' GetFieldValueRows called with the same flag gives values in the same order as these
    ''' parameters.
    ''' </summary>
    Friend Function CreateSqliteParameters(onlyPrimaryFields As Boolean) As List(Of Data.SQLite.SQLiteParameter)
        Dim parameterListing As New List(Of Data.SQLite.SQLiteParameter)
        For Each field In _fields
            If onlyPrimaryFields = False OrElse field.IsPrimaryKey() Then
                Dim param As New Data.SQLite.SQLiteParameter(My.Resources.ParameterNamePrepender + field.GetFieldName())
                parameterListing.Add(param)
            End If
        Next
        Return parameterListing
    End Function

    Friend Function GetFieldValueRows(input As List(Of T), onlyPrimaryFields As Boolean) As List(Of List(Of Object))
        Dim lists As New List(Of List(Of Object))
        For Each item In input
            Dim parameters As New List(Of Object)
            For Each field In _fields
                If onlyPrimaryFields = False OrElse field.IsPrimaryKey() Then
                    Dim fieldValue As Object = field.calculateFieldValue(item)
                    parameters.Add(fieldValue)
                End If
            Next
            lists.Add(parameters)
        Next
        Return lists
    End Function

    Friend Function GetCreateTableDefinition() As String
        Dim fieldCreationTexts As New List(Of String)
        For Each field In _fields
            Dim fieldCreationText As String = field.getSqliteFieldCreationText()
            fieldCreationTexts.Add(fieldCreationText)
        Next
        ' Text_132 is a resource format string that receives the joined column texts and the key
        ' clause. The key clause is empty when the table has no key entry.
        Return String.Format(My.Resources.Text_132, fieldCreationTexts.JoinItems, GetPrimaryKeyDefinition)
    End Function

    ''' <summary>
    ''' Unlike CreateSqliteParameters, these parameters carry values and use the where-condition
    ''' prefix. Each item gets one list, holding its key fields only.
    ''' </summary>
    Friend Function CreateParameterRows(input As List(Of T)) As List(Of List(Of Data.SQLite.SQLiteParameter))
        Dim lists As New List(Of List(Of Data.SQLite.SQLiteParameter))
        For Each item In input
            Dim parameters As New List(Of Data.SQLite.SQLiteParameter)
            For Each field In _fields
                If field.IsPrimaryKey() Then
                    Dim fieldValue As Object = field.calculateFieldValue(item)
                    Dim param As New Data.SQLite.SQLiteParameter(My.Resources.ParameterNamePrepender_WhereCondition + field.GetFieldName(), fieldValue)
                    parameters.Add(param)
                End If
            Next
            lists.Add(parameters)
        Next
        Return lists
    End Function

    ''' <summary>
    ''' Gives the same result as GetFieldValueRows(input, True): key values only, in field order.
    ''' </summary>
    Friend Function GetFilteredValueRows(input As List(Of T)) As List(Of List(Of Object))
        Dim lists As New List(Of List(Of Object))
        For Each item In input
            Dim parameters As New List(Of Object)
            For Each field In _fields
                If field.IsPrimaryKey() Then
                    Dim fieldValue As Object = field.calculateFieldValue(item)
                    parameters.Add(fieldValue)
                End If
            Next
            lists.Add(parameters)
        Next
        Return lists
    End Function
End Class
