''' <summary>
''' Builds table metadata in two ways. SqlColumn and SqlTable read an existing table's column rows
''' from information_schema.columns through a Crud. TableBlueprint(Of T) builds field blueprints by
''' reflection over T's public properties and QueryMetadata rules. TableCreation(Of T) uses such a
''' blueprint to drop, create and alter the matching MySQL table. The blueprint's _fields list is
''' built once in its constructor, and the SQL text, parameter lists and value rows it produces
''' follow that list's order, so parameters and values line up by position. TableCreation sends each
''' statement through GenericCrud.executeCudQueries together with an optional mutex name.
''' </summary>
Public Class SqlColumn
    Private ReadOnly _columnName As String
    Private ReadOnly _dataType As String
    Private ReadOnly _columnType As String
    Private ReadOnly _columnKey As String

    ''' <summary>
    ''' Reads row recordNo of an information_schema.columns result and turns any DBNull value into
    ''' an empty string, so DBNull never reaches the four properties.
    ''' </summary>
    Public Sub New(ByVal generalDataTable As DataTable, ByVal recordNo As Integer)
        Dim columnRecord As DataRow
        columnRecord = generalDataTable.Rows(recordNo)
        _columnName = If(IsDBNull(columnRecord.Item("COLUMN_NAME")), String.Empty, columnRecord.Item("COLUMN_NAME"))
        _dataType = If(IsDBNull(columnRecord.Item("DATA_TYPE")), String.Empty, columnRecord.Item("DATA_TYPE"))
        ' These lookups use lowercase names while the first two use uppercase; DataRow name lookup
        ' falls back to case-insensitive matching, so both forms find the selected columns.
        _columnType = If(IsDBNull(columnRecord.Item("column_type")), String.Empty, columnRecord.Item("column_type"))
        _columnKey = If(IsDBNull(columnRecord.Item("column_key")), String.Empty, columnRecord.Item("column_key"))
    End Sub

    Public ReadOnly Property columnName As String
        Get
            Return _columnName
        End Get
    End Property

    Public ReadOnly Property dataType As String
        Get
            Return _dataType
        End Get
    End Property

    Public ReadOnly Property column_type As String
        Get
            Return _columnType
        End Get
    End Property

    Public ReadOnly Property column_key As String
        Get
            Return _columnKey
        End Get
    End Property
End Class

Public Class SqlTable
    Private ReadOnly _columns As New List(Of SqlColumn)

    ''' <summary>
    ''' Queries information_schema.columns for rows whose TABLE_SCHEMA is the connected database's
    ''' name and whose TABLE_NAME is tableName, then wraps each row in a SqlColumn in result order.
    ''' </summary>
    Public Sub New(ByVal tableName As String, ByVal crud As Crud)
        Dim tableSchema As DataTable
        Dim rowIndex As Integer

        Dim fields As List(Of String) = {"COLUMN_NAME", "DATA_TYPE", "column_type", "column_key"}.ToList
        Dim criteriaFields As List(Of String) = {"TABLE_SCHEMA", "TABLE_NAME"}.ToList
        ' A single criteria row; its two values pair by position with criteriaFields.
        Dim criteriaValues As List(Of List(Of Object)) = {(New Object() {crud.database.getDatabaseName(), tableName}).ToList}.ToList

        tableSchema = crud.readRecords("information_schema.columns", fields, criteriaFields, criteriaValues, Nothing)
        ' If the query returns no rows, the loop does not run and columns stays empty.
        For rowIndex = 0 To tableSchema.Rows.Count - 1
            Dim column As New SqlColumn(tableSchema, rowIndex)
            columns.Add(column)
        Next
    End Sub

    ''' <summary>
    ''' Returns the live list, so changes made by callers also show up in columnNames.
    ''' </summary>
    Public ReadOnly Property columns As List(Of SqlColumn)
        Get
            Return _columns
        End Get
    End Property

    ''' <summary>
    ''' Projects a fresh list in columns order on each access.
    ''' </summary>
    Public ReadOnly Property columnNames As List(Of String)
        Get
            Return (From column As SqlColumn In columns Select column.columnName).ToList
        End Get
    End Property
End Class

Public Class TableBlueprint(Of T As Class)
    Protected _fields As List(Of FieldBlueprint)
    Protected ReadOnly _genericType As Type
    Protected ReadOnly _hasDefaultPrimaryKey As Boolean
    Protected ReadOnly _qualifiedTypeProperties As List(Of Reflection.PropertyInfo)
    Protected ReadOnly _tableName As String
    Private ReadOnly _valueMethod As Reflection.MethodInfo

    ''' <summary>
    ''' _qualifiedTypeProperties must be filled before createFieldBlueprints runs, because that
    ''' method iterates it; _tableName is T's simple type name and is the key for every
    ''' QueryMetadata lookup.
    ''' </summary>
    Friend Sub New()
        _genericType = GetType(T)
        _tableName = _genericType.Name
        Dim genericProperties() As Reflection.PropertyInfo = _genericType.GetProperties

        _hasDefaultPrimaryKey = QueryMetadata.HasDefaultPrimaryKey(_tableName)
        _qualifiedTypeProperties = GetQualifiedProperties(genericProperties, _tableName, _genericType.Name)
        _fields = createFieldBlueprints()
    End Sub

    Private Function getCurrentTablePrimaryKeyFields() As List(Of String)
        Return QueryMetadata.GetPrimaryKeyList(_tableName)
    End Function

    ''' <summary>
    ''' Builds a new list on each call, keeping _fields order minus autonumber fields, so changing
    ''' the result leaves _fields untouched.
    ''' </summary>
    Private Function getFieldsWithoutAutoIncrementingFields() As List(Of FieldBlueprint)
        Dim nonAutonumberFields As New List(Of FieldBlueprint)

        For Each field As FieldBlueprint In _fields
            If Not field.isAutonumber Then
                nonAutonumberFields.Add(field)
            End If
        Next
        Return nonAutonumberFields
    End Function

    Private Function getSqlPrimaryKeyText() As String
        Dim result As String = String.Empty

        ' Returns an empty string when _hasDefaultPrimaryKey is set or no field passes IsPrimaryKey(), and
        ' GetCreateTableSql then formats that empty text in.
        If Not _hasDefaultPrimaryKey Then
            Dim primaryFields As New List(Of String)
            For Each field As FieldBlueprint In _fields
                If field.IsPrimaryKey() Then
                    primaryFields.Add(field.GetFieldName())
                End If
            Next
            ' Example: with key fields Id and Code, the format receives the delimited batch of
            ' those two names as its only argument.
            If primaryFields.Count > 0 Then result = String.Format(ResourceStrings.bp(1875470209), primaryFields.ToDelimitedBatch())
        End If
        Return result
    End Function

    Friend Function GetAllFieldNames() As List(Of String)
        Return fieldNames()
    End Function

    Friend Function GetTableName() As String
        Return _tableName
    End Function

    Friend Function GetPrimaryKeyNames() As List(Of String)
        Return fieldNames(True)
    End Function

    Private Function createFieldBlueprints() As List(Of FieldBlueprint)
        Dim property_ As Reflection.PropertyInfo
        Dim fields As New List(Of FieldBlueprint)

        ' Unless CollectionHelpers.isNotNullOrEmpty returns True, the PrimaryKeyBlueprint is added
        ' first, so it comes ahead of every property column in the creation SQL.
        If Not CollectionHelpers.isNotNullOrEmpty(getCurrentTablePrimaryKeyFields()) Then
            Dim primaryKeyField As New PrimaryKeyBlueprint(ResourceStrings.bp(1875476464), _tableName, True)

            fields.Add(primaryKeyField)
        End If
        ' Each property becomes a field in _qualifiedTypeProperties order, and its key flag comes
        ' from QueryMetadata.IsPrimaryKeyField for this table and property name.
        For Each property_ In _qualifiedTypeProperties
            Dim propertyField As New PropertyFieldBlueprint(property_.Name, property_.PropertyType, property_, _tableName, QueryMetadata.IsPrimaryKeyField(_tableName, property_.Name))

            fields.Add(propertyField)
        Next
        Return fields
    End Function

    ''' <summary>
    ''' Keeps the properties that get a column and resolves repeated names, so result holds at most
    ''' one entry per name; tableName is used only to fetch the excluded-field list.
    ''' </summary>
    Friend Function GetQualifiedProperties(ByVal allProperties() As Reflection.PropertyInfo, ByVal tableName As String, ByVal genericTypeName As String) As List(Of Reflection.PropertyInfo)
        Dim result As New List(Of Reflection.PropertyInfo)
        Dim index As Integer

        Dim fieldsToIgnore As List(Of String) = QueryMetadata.GetExcludedFieldList(tableName)
        For index = 0 To allProperties.Count - 1
            Dim property_ As Reflection.PropertyInfo = allProperties(index)
            ' Properties whose type CollectionHelpers.IsCollectionType accepts, or whose name is in
            ' the excluded-field list, get no field.
            If Not CollectionHelpers.IsCollectionType(property_.PropertyType) Then
                If Not fieldsToIgnore.Contains(property_.Name) Then
                    Dim baseProperty As Reflection.PropertyInfo = Nothing
                    ' Linear scan by name; because at most one entry per name is ever kept, this
                    ' finds either that entry or nothing.
                    For Each currentProperty As Reflection.PropertyInfo In result
                        If currentProperty.Name = property_.Name Then
                            baseProperty = currentProperty
                        End If
                    Next
                    If Not baseProperty Is Nothing Then
                        ' Example: if T shadows a base property Id and the base Id arrives first,
                        ' T's Id replaces it and moves to the end of result, which shifts that
                        ' column after the others; if T's Id arrives first, the later base Id is
                        ' skipped.
                        If property_.DeclaringType.Name = genericTypeName Then
                            result.Remove(baseProperty)
                            result.Add(property_)
                        End If
                    Else
                        result.Add(property_)
                    End If
                End If
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Walks _fields in order; with primaryKeysOnly, fields whose IsPrimaryKey() is False are
    ''' skipped, otherwise every field name is returned.
    ''' </summary>
    Public Function fieldNames(Optional ByVal primaryKeysOnly As Boolean = False) As List(Of String)
        Dim result As List(Of String) = New List(Of String)
        For Each field In _fields
            If Not primaryKeysOnly OrElse field.IsPrimaryKey() Then
                result.Add(field.GetFieldName())
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' The range is inclusive, and any out-of-range or non-increasing pair resets to the whole
    ''' list. With 5 objects, (1, 3) yields records 1 to 3, while (2, 2) or (0, 7) yield records 0
    ''' to 4; an empty list yields no rows.
    ''' </summary>
    Friend Function GetRecordValues(ByVal theObjects As List(Of T), ByVal beginIndex As Integer, ByVal endIndex As Integer) As List(Of List(Of Object))
        Dim recordNo As Integer
        Dim result As New List(Of List(Of Object))

        If beginIndex < 0 OrElse endIndex > theObjects.Count - 1 OrElse beginIndex >= endIndex Then
            beginIndex = 0
            endIndex = theObjects.Count - 1
        End If
        For recordNo = beginIndex To endIndex
            Dim theObject As T = theObjects(recordNo)
            Dim fieldValues As New List(Of Object)
            ' Each record's values follow the non-autonumber field order, which matches
            ' CreateParameters by position; the filtered list is rebuilt for every record.
            For Each field In getFieldsWithoutAutoIncrementingFields()
                Dim fieldValue As Object = field.calculateFieldValue(theObject)

                fieldValues.Add(fieldValue)
            Next
            result.Add(fieldValues)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Only the names are set here and the values stay unset; the list matches, by position, the
    ''' rows from GetRecordValues or from GetRowValues with nonAutoNumberFieldsOnly.
    ''' </summary>
    Friend Function CreateParameters() As List(Of MySql.Data.MySqlClient.MySqlParameter)
        Dim result As New List(Of MySql.Data.MySqlClient.MySqlParameter)

        For Each field As FieldBlueprint In getFieldsWithoutAutoIncrementingFields()
            Dim parameter As New MySql.Data.MySqlClient.MySqlParameter

            parameter.ParameterName = ResourceStrings.bp(1875472796) & field.GetFieldName()
            result.Add(parameter)
        Next
        Return result
    End Function

    Friend Function GetRowValues(ByVal theObjects As List(Of T), ByVal nonAutoNumberFieldsOnly As Boolean, ByVal primaryKeyFieldsOnly As Boolean) As List(Of List(Of Object))
        Dim result As New List(Of List(Of Object))

        ' selectedFields refers to _fields itself unless it is narrowed, and it is only read
        ' below.
        Dim selectedFields As List(Of FieldBlueprint) = _fields
        If nonAutoNumberFieldsOnly Then
            selectedFields = getFieldsWithoutAutoIncrementingFields()
        End If
        For Each theObject As T In theObjects
            Dim fieldValues As New List(Of Object)

            ' Values follow the CreateParameters order. With primaryKeyFieldsOnly, only fields
            ' whose IsPrimaryKey() is True are kept.
            For Each field As FieldBlueprint In selectedFields
                ' With both flags set, autonumber key fields drop out, so such rows no longer
                ' match CreatePrimaryKeyParameters, which includes them.
                If Not primaryKeyFieldsOnly OrElse field.IsPrimaryKey() Then
                    Dim fieldValue = field.calculateFieldValue(theObject)

                    fieldValues.Add(fieldValue)
                End If
            Next
            result.Add(fieldValues)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Emits one declaration per field in _fields order, autonumber fields included, then formats
    ''' the delimited declarations and the possibly empty primary-key clause into the resource
    ''' template.
    ''' </summary>
    Friend Function GetCreateTableSql() As String
        Dim columnDeclarations As List(Of String) = New List(Of String)

        For Each field In _fields
            Dim columnDeclaration = field.getSqlFieldCreationText
            columnDeclarations.Add(columnDeclaration)
        Next
        Return String.Format(ResourceStrings.bp(1875470235), columnDeclarations.ToDelimitedBatch(), getSqlPrimaryKeyText)
    End Function

    Friend Function CreatePrimaryKeyParameters() As List(Of MySql.Data.MySqlClient.MySqlParameter)
        Dim result As List(Of MySql.Data.MySqlClient.MySqlParameter) = New List(Of MySql.Data.MySqlClient.MySqlParameter)

        ' This list and GetAllValues both walk the full _fields list filtered by IsPrimaryKey(), so
        ' autonumber key fields are included and the two stay aligned by position.
        For Each field As FieldBlueprint In _fields
            If field.IsPrimaryKey() Then
                Dim parameter As MySql.Data.MySqlClient.MySqlParameter = New MySql.Data.MySqlClient.MySqlParameter

                parameter.ParameterName = ResourceStrings.bp(1875473033) & field.GetFieldName()
                result.Add(parameter)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Each object yields one list holding only its key-field values; for example, with key fields
    ''' Id and Code, two objects give [[Id1, Code1], [Id2, Code2]].
    ''' </summary>
    Friend Function GetAllValues(ByVal theObjects As List(Of T)) As List(Of List(Of Object))
        Dim result As List(Of List(Of Object)) = New List(Of List(Of Object))
        For Each theObject In theObjects
            Dim fieldValues As New List(Of Object)
            For Each field In _fields
                If field.IsPrimaryKey() Then
                    Dim fieldValue = field.calculateFieldValue(theObject)
                    fieldValues.Add(fieldValue)
                End If
            Next
            result.Add(fieldValues)
        Next
        Return result
    End Function

End Class

Public Class TableCreation(Of T As Class)
    Protected ReadOnly _crud As GenericCrud
    ''' <summary>
    ''' Holds the optional name or Nothing and is passed unchanged to every executeCudQueries call.
    ''' </summary>
    Protected ReadOnly _mutexName As Object
    Protected _tableBlueprint As TableBlueprint(Of T)

    ''' <summary>
    ''' The blueprint must exist before createTable runs, because createTable reads _tableBlueprint
    ''' for the table name and the creation SQL; the table is created as part of construction.
    ''' </summary>
    Friend Sub New(ByVal crud_p As GenericCrud, ByVal recreateIfItAlreadyExists_p As Boolean, Optional ByVal mutexName_p As String = Nothing)
        _crud = crud_p
        _mutexName = mutexName_p
        createTableBlueprint()
        createTable(recreateIfItAlreadyExists_p)
    End Sub

    ''' <summary>
    ''' Leaves _crud and _mutexName at Nothing, since both are ReadOnly and are set only in the
    ''' other constructor; _tableBlueprint also stays unset.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub createTable(ByVal recreateIfItAlreadyExists As Boolean)
        Dim tableName As String = _tableBlueprint.GetTableName
        ' When recreating, the drop runs before the create and passes Nothing for both its
        ' parameters and its values.
        If recreateIfItAlreadyExists Then
            Dim dropTableCommand As String = ResourceStrings.bp(1875470187) & tableName

            _crud.executeCudQueries(dropTableCommand, Nothing, Nothing, _mutexName)
        End If
        ' The command is the resource prefix, then the table name, then the column and key text
        ' from GetCreateTableSql; it runs with empty parameter and value lists under the same
        ' mutex name.
        Dim creationCommand As String = ResourceStrings.bp(1875470159) & tableName & _tableBlueprint.GetCreateTableSql
        Dim creationParameters As List(Of MySql.Data.MySqlClient.MySqlParameter) = New List(Of MySql.Data.MySqlClient.MySqlParameter)()
        Dim primaryKeyFieldValues As List(Of List(Of Object)) = New List(Of List(Of Object))()
        _crud.executeCudQueries(creationCommand, creationParameters, primaryKeyFieldValues, _mutexName)
    End Sub

    ''' <summary>
    ''' Overridable, so a derived class can assign a different blueprint; createTable uses whatever
    ''' _tableBlueprint holds.
    ''' </summary>
    Protected Overridable Sub createTableBlueprint()
        _tableBlueprint = New TableBlueprint(Of T)
    End Sub

    ''' <summary>
    ''' Formats the table name, field name and SQL type into the resource template and runs it. Only
    ''' a MySqlException is caught, and it is returned as a CrudError carrying the field name. Other
    ''' exceptions propagate, and success returns Nothing.
    ''' </summary>
    Private Function tryToAddField(ByVal fieldName_p As String, ByVal fieldType_p As String) As CrudError
        Dim result As CrudError = Nothing
        Dim command As String = String.Format(ResourceStrings.bp(1875470121), _tableBlueprint.GetTableName, fieldName_p, fieldType_p)

        Try
            Dim parameters As List(Of MySql.Data.MySqlClient.MySqlParameter) = New List(Of MySql.Data.MySqlClient.MySqlParameter)()
            Dim values As List(Of List(Of Object)) = New List(Of List(Of Object))()
            _crud.executeCudQueries(command, parameters, values, _mutexName)
        Catch databaseError As MySql.Data.MySqlClient.MySqlException
            result = New CrudError(databaseError, fieldName_p)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Maps the .NET type name to a MySQL type through QueryMetadata.GetSqlTypeMap; an unmapped
    ''' name throws NotImplementedException before any statement is sent.
    ''' </summary>
    Private Sub addField(ByVal fieldName_p As String, ByVal netTypeName_p As String)
        Dim mysqlDataType As String = Nothing

        If Not QueryMetadata.GetSqlTypeMap().TryGetValue(netTypeName_p, mysqlDataType) Then
            Throw New NotImplementedException(ResourceStrings.bp(1875474899) & netTypeName_p & ResourceStrings.bp(1875474869))
        End If
        tryToAddField(fieldName_p, mysqlDataType)
    End Sub
End Class
